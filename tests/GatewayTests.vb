Imports System.IO
Imports Microsoft.Win32
Imports Xunit

' The jobs that meet the gateway (GWS) stand-in: the browser driver, the helper DLL info, the
' licence refusal and, behind the licence, the PAN validation's cache on the gateway.
<Collection("StandIn")>
Public Class GatewayTests
    Private Const REFUSED As String = "Licence refused by the gateway stand-in"

    ' These jobs start with no browser open, as on the host before GetCaptcha.
    Public Sub New()
        ' xunit builds a new instance for each test, so every test here starts with the shared
        ' server up and any browser closed. A driver left open by an earlier test therefore can't
        ' hide a first download or GetCaptcha's own browser start.
        StandIn.Start().CloseDriver()
    End Sub

    ''' <summary>
    ''' Deletes the browser's driver folder, then runs the prerequisite check twice. The first run
    ''' must download both the bare driver file and its .exe without writing keptLine to the log.
    ''' The second run must find those files and write keptLine.
    ''' </summary>
    Private Shared Sub PrepareDriver(browser As Integer, folder As String, driverName As String, keptLine As String)
        Dim busy = StandIn.Start()
        Dim driverFolder = Path.Combine(GarroNia.g_DriverDirectory, folder)
        If Directory.Exists(driverFolder) Then Directory.Delete(driverFolder, True)
        Dim errMsg As String = "", errCode As Integer
        ' The ICol items are passed by position: an empty string, the browser number, the gateway
        ' URL and the app details JSON.
        Assert.True(busy.Chk4Prerequisite(StandIn.ICol("", browser, StandIn.GwsUrl, StandIn.APP_DETAILS), errMsg, errCode), errMsg)
        Assert.True(File.Exists(Path.Combine(driverFolder, driverName)))
        Assert.True(File.Exists(Path.Combine(driverFolder, driverName & ".exe")))
        Assert.DoesNotContain(keptLine, StandIn.Log())

        Assert.True(busy.Chk4Prerequisite(StandIn.ICol("", browser, StandIn.GwsUrl, StandIn.APP_DETAILS), errMsg, errCode), errMsg)
        Assert.Contains(keptLine, StandIn.Log())
    End Sub

    <Fact>
    Public Sub ChromeDriverIsDownloadedThenKept()
        PrepareDriver(1, "chrome", "chromedriver", "Matching ChromeDriver already exists")
    End Sub

    <Fact>
    Public Sub EdgeDriverIsDownloadedThenKept()
        PrepareDriver(2, "edge", "msedgedriver", "Matching EdgeDriver already exists")
    End Sub

    <Fact>
    Public Sub BrowserMissingFromRegistryIsReported()
        Dim busy = StandIn.Start()
        Dim version = Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Edge\BLBeacon", "version", Nothing)
        ' Deleting the whole BLBeacon key is what makes Edge look missing. The Finally writes the
        ' saved version back so that later Edge tests still find the browser.
        Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Edge\BLBeacon")
        Try
            Dim errMsg As String = "", errCode As Integer
            Assert.False(busy.Chk4Prerequisite(StandIn.ICol("", 2, StandIn.GwsUrl, StandIn.APP_DETAILS), errMsg, errCode))
            Assert.Equal("To use this feature kindly install Microsoft Edge.", errMsg)
            Assert.Equal(8, errCode)
        Finally
            Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Edge\BLBeacon", "version", version)
        End Try
    End Sub

    <Fact>
    Public Sub LatestDllInfoAsksForTheServerVersion()
        Dim busy = StandIn.Start()
        Dim oCol As Object = Nothing
        ' Report id 6001 takes only the app details. Items 1 to 3 of oCol come back as the
        ' server's DLL version, a download URL ending in WebServiceBase.dll, and the text "True".
        Assert.True(busy.ProcessFunctions(Nothing, StandIn.ICol(6001, StandIn.APP_DETAILS), oCol))
        Assert.Equal(StubServer.Gateway.DLL_VERSION_ON_SERVER, oCol(1))
        Assert.EndsWith("/downloads/WebServiceBase.dll", CStr(oCol(2)))
        Assert.Equal("True", oCol(3))
    End Sub

    <Fact>
    Public Sub LicenceRefusalStopsCaptchaAndPANJobs()
        Dim busy = StandIn.Start()
        Dim bytes As Object = Nothing, errMsg As String = "", errCode As Integer
        ' GetCaptcha is refused before any browser starts, and the constructor has already closed
        ' the previous one, so g_driver must still be Nothing afterwards.
        Assert.False(busy.GetCaptcha(bytes, errMsg, errCode, StandIn.ICol("", 1, StandIn.GwsUrl, StandIn.APP_DETAILS)))
        Assert.Contains(REFUSED, errMsg)
        Assert.Null(GarroNia.g_driver)

        ' Report ids 6002 and 6003 take the same PAN and both meet the same refusal. Here the
        ' refusal text is in item 1 of oCol.
        For Each reportId In {6002, 6003}
            Dim oCol As Object = Nothing
            Assert.False(busy.ProcessFunctions(Nothing, StandIn.ICol(reportId, StandIn.APP_DETAILS, "", "", "AAAPZ9999K", "", "", "", False), oCol))
            Assert.Contains(REFUSED, CStr(oCol(1)))
        Next
    End Sub

    <Fact>
    Public Sub PANCacheMissesThenSavesThenHits()
        StandIn.Start()
        Dim bfp As New GarroNia.BFPFunctions1()
        ' Both gateway calls are non-public instance methods, so they are reached through
        ' reflection. Invoke writes the ByRef second argument back into args, which is why args(1)
        ' is read after each call and args is rebuilt before the second search.
        Dim search = GetType(GarroNia.BFPFunctions1).GetMethod("SearchPANinGWS", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim save = GetType(GarroNia.BFPFunctions1).GetMethod("SavePANDetInGWS", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' Ticks mod 10000 gives up to four digits, so a tick count ending in 04321 yields
        ' "ZZZPZ4321Q" and a remainder of 42 yields "ZZZPZ42Q". This makes it unlikely that the
        ' first search hits a PAN the long-lived server already holds.
        Dim pan = "ZZZPZ" & DateTime.Now.Ticks Mod 10000 & "Q"
        Dim iCol = StandIn.ICol(6003, StandIn.APP_DETAILS, "", "", pan, "", "", "", False)

        Dim args As Object() = {iCol, New Collection()}
        Assert.False(CBool(search.Invoke(bfp, args)))
        Assert.Contains("is not saved", CStr(args(1)(1)))

        Dim details = StandIn.ICol("PERSON NAME", "Valid", "Active", "Found")
        ' The four details saved here must come back from the second search unchanged and in the
        ' same order.
        Assert.True(CBool(save.Invoke(bfp, {iCol, details})))

        args = {iCol, New Collection()}
        Assert.True(CBool(search.Invoke(bfp, args)))
        Assert.Equal({"PERSON NAME", "Valid", "Active", "Found"}, CType(args(1), Collection).Cast(Of Object).Select(Function(o) CStr(o)).ToArray())
    End Sub

    <Fact>
    Public Sub HelperDllStepStopsWhereTheDllIsMissing()
        StandIn.Start()
        Dim validate = GetType(GarroNia.BFPFunctions1).GetMethod("ValidatePANthruDLL", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' Unlike the other 6003 collections, this one ends in True. The step fails and leaves a
        ' single empty-string item in the output collection.
        Dim args As Object() = {StandIn.ICol(6003, StandIn.APP_DETAILS, "", "", "AAAPZ9999K", "", "", "", True), New Collection()}
        Assert.False(CBool(validate.Invoke(New GarroNia.BFPFunctions1(), args)))
        Assert.Equal({""}, CType(args(1), Collection).Cast(Of Object).ToArray())
    End Sub
End Class
