Imports System.IO
Imports Xunit

' Starts the stand-in server once in the test process (after stubs/setup.sh for its port), points
' the browser at its proxy and the library's exports at a folder of the tests, as the host would.
Friend Module StandIn
    Friend Const APP_DETAILS As String = "{""CompGSTIN"":""27AAAPZ9999K1ZX"",""AppSerialNo"":""TEST-0001"",""AppCompID"":""1"",""AppModel"":""Test"",""AppVersion"":""1.0"",""AppValidityDate"":""31 Mar 2027"",""AppCode"":""TEST"",""SubscriptionID"":""S1""}"
    Private m_Server As StubServer.HttpStandIn
    Private m_Browser As Integer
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
            Environment.SetEnvironmentVariable("https_proxy", "http://127.0.0.1:" & port)
            Environment.SetEnvironmentVariable("no_proxy", "localhost,127.0.0.1")
            ExportFolder = Path.Combine(Path.GetTempPath(), "garronia-tests")
            Directory.CreateDirectory(ExportFolder)
        End If
        Dim busy As New GarroNia.BusyLib()
        busy.SetAppPathForExport(ExportFolder, False, True)
        GarroNia.g_AppValidateDetJSONStr = APP_DETAILS
        Return busy
    End Function

    ' Starts the browser (closing the other one) and opens the login page, as GetCaptcha does once
    ' the licence check has passed.
    Friend Function OpenLoginPage(browser As Integer, Optional fresh As Boolean = False) As GarroNia.BusyLib
        Dim busy = Start()
        If GarroNia.g_driver IsNot Nothing AndAlso (fresh OrElse m_Browser <> browser) Then busy.CloseDriver()
        m_Browser = browser
        Dim errMsg As String = "", errCode As Integer
        Assert.True(busy.Chk4Prerequisite(ICol("", browser, GwsUrl, APP_DETAILS), errMsg, errCode), errMsg)
        busy.ChkUserSessionExist(Nothing, browser)
        GarroNia.g_driver.Navigate().GoToUrl("https://services.gst.gov.in/services/login")
        Return busy
    End Function

    ' Signs in as the data file's user; returns the session's cookie dictionary.
    Friend Function SignIn(ByRef busy As GarroNia.BusyLib, Optional browser As Integer = 1) As Object
        busy = OpenLoginPage(browser)
        Dim cookies As Object = Nothing, errMsg As String = ""
        Assert.True(busy.LoginToGSTPortal(ICol("demo_user", "Demo@1234", "483915"), cookies, errMsg), errMsg)
        Return cookies
    End Function

    ' The usage counter's last record is a success for this report id.
    Friend Sub AssertCounted(reportId As Integer)
        Dim last = StubServer.Gateway.Usages.Last()
        Assert.Equal(CStr(reportId), last("ReportId").ToString())
        Assert.Equal("S", last("APIStatus").ToString())
    End Sub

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

' Every test class is in this one collection, so the tests run one at a time on the one browser,
' which is closed when they end.
<CollectionDefinition("StandIn")>
Public Class StandInCollection
    Implements ICollectionFixture(Of StandInCollection), IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        If GarroNia.g_driver IsNot Nothing Then GarroNia.g_driver.Quit()
    End Sub
End Class
