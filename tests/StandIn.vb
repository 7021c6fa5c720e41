Imports System.IO

' Starts the stand-in server once in the test process, writes the DEBUG_MODE URL files for its
' port and points the library's exports at a folder of the tests, as the host would.
Friend Module StandIn
    Friend Const APP_DETAILS As String = "{""CompGSTIN"":""27AAAPZ9999K1ZX"",""AppSerialNo"":""TEST-0001"",""AppCompID"":""1"",""AppModel"":""Test"",""AppVersion"":""1.0"",""AppValidityDate"":""31 Mar 2027"",""AppCode"":""TEST"",""SubscriptionID"":""S1""}"
    Private m_Server As StubServer.HttpStandIn
    Friend ExportFolder As String

    Friend ReadOnly Property GwsUrl As String
        Get
            Return "http://127.0.0.1:" & m_Server.Port & "/GWSServices.ashx?"
        End Get
    End Property

    Friend Function Start() As GarroNia.BusyLib
        If m_Server Is Nothing Then
            Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            probe.Start()
            Dim port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
            probe.Stop()
            Dim setup = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/setup.sh"))
            Using proc = Process.Start(New ProcessStartInfo("bash", """" & setup & """ """ & Environment.CurrentDirectory & """ " & port) With {.UseShellExecute = False})
                proc.WaitForExit()
            End Using
            m_Server = StubServer.Program.Start(port, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".gst-standin", "portal.pfx"))
            ExportFolder = Path.Combine(Path.GetTempPath(), "garronia-tests")
            Directory.CreateDirectory(ExportFolder)
        End If
        Dim busy As New GarroNia.BusyLib()
        busy.SetAppPathForExport(ExportFolder, False, True)
        GarroNia.g_AppValidateDetJSONStr = APP_DETAILS
        Return busy
    End Function

    Friend Function Log() As String
        Return File.ReadAllText(Path.Combine(ExportFolder, "Info_log.txt"))
    End Function

    Friend Function ICol(ParamArray items As Object()) As Collection
        Dim col As New Collection()
        For Each item In items
            col.Add(item)
        Next
        Return col
    End Function
End Module
