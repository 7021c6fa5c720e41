' The stand-in server program: gateway (GWS), usage counter (BWS) and the GST portal, on
' 127.0.0.1. Arguments: --port N (default 18080), --cert PATH (the PFX the setup made).
Public Module Program
    Public Function Start(port As Integer, certificatePath As String) As HttpStandIn
        Dim server As New HttpStandIn(port, certificatePath)
        server.Start()
        Return server
    End Function

    Sub Main(args As String())
        Dim port = 18080
        Dim certificatePath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".gst-standin", "portal.pfx")
        For i = 0 To args.Length - 2
            If args(i) = "--port" Then port = CInt(args(i + 1))
            If args(i) = "--cert" Then certificatePath = args(i + 1)
        Next
        Start(port, certificatePath)
        Console.WriteLine("Stand-in server on 127.0.0.1:" & port)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
