' Dispatches the stand-in server's requests: the gateway and usage counter by path, everything
' else to the GST portal stand-in.
Public Module Router
    Public Function Handle(request As StandInRequest) As StandInResponse
        Select Case request.Path.ToLowerInvariant()
            Case "/gwsservices.ashx" : Return Gateway.AutomationUrl(request)
            Case "/validateappdetv2" : Return Gateway.RefuseLicence(request)
            Case "/checklatestdllinfo" : Return Gateway.LatestDllInfo(request)
            Case "/searchpan" : Return Gateway.SearchPAN(request)
            Case "/savepandet" : Return Gateway.SavePAN(request)
            Case "/bwsservices.ashx" : Return Gateway.RecordUsage(request)
        End Select
        If request.Path.StartsWith("/drivers/") Then Return Gateway.DriverZip(request)
        Return Portal.Handle(request)
    End Function
End Module
