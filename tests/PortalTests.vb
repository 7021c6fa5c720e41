Imports Newtonsoft.Json.Linq
Imports Xunit

' The jobs on the portal's sign-in, session and APIs, begun behind the licence check: the browser is
' started and the login page opened as GetCaptcha does once the check has passed.
<Collection("StandIn")>
Public Class PortalTests
    ' Runs a report that must succeed and be counted under its report id (5006 under 148).
    Private Shared Function Process(busy As GarroNia.BusyLib, cookies As Object, ParamArray items As Object()) As Object
        Dim oCol As Object = New Collection()
        ' oCol starts as an empty Collection so that oCol.Count works. On failure, item 2 becomes
        ' the assertion message.
        Assert.True(busy.ProcessFunctions(cookies, StandIn.ICol(items), oCol), If(oCol.Count > 1, CStr(oCol(2)), ""))
        StandIn.AssertCounted(If(CInt(items(0)) = 5006, GarroNia.CONFIG_SEARCH_GSTIN_DATA, CInt(items(0))))
        Return oCol
    End Function

    <Fact>
    Public Sub CaptchaComesBackAsJpeg()
        ' OpenLoginPage reuses an open browser 1 and closes a different browser first.
        Dim busy = StandIn.OpenLoginPage(1)
        Dim bytes As Object = Nothing, errMsg As String = ""
        Assert.True(busy.TakeSS(bytes, errMsg), errMsg)
        ' FF D8 is the JPEG start-of-image marker, so only the first two bytes are checked.
        Assert.Equal(New Byte() {&HFF, &HD8}, CType(bytes, Byte()).Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub SignInGivesTheSessionCookiesAndDismissesThePopup()
        Dim busy As GarroNia.BusyLib = Nothing
        Dim cookies = StandIn.SignIn(busy)
        Assert.Equal("demo_user", cookies.Item("UserName"))
        Assert.Equal(32, CStr(cookies.Item("AuthToken")).Length)
        Assert.Contains("LoggedIn on GST Portal", StandIn.Log())
        Assert.Contains("Popup dismissed using regular click.", StandIn.Log())
    End Sub

    <Theory>
    <InlineData("demo_user", "wrong", "483915", "Invalid GST Portal Username Or Password. Specify them from Administration -> Configuration -> Features/Options -> GST/VAT.")>
    <InlineData("demo_user", "Demo@1234", "000000", "Enter valid Captcha.")>
    <InlineData("expired_user", "Expired@123", "483915", "Your GST Portal password has been expired. Kindly change your password on GST Portal.")>
    Public Sub SignInFailuresGiveTheirMessages(user As String, password As String, captcha As String, message As String)
        ' fresh:=True closes and restarts the browser, so each failing sign-in starts on a new
        ' login page rather than one left by an earlier attempt.
        Dim busy = StandIn.OpenLoginPage(1, fresh:=True)
        Dim cookies As Object = Nothing, errMsg As String = ""
        Assert.False(busy.LoginToGSTPortal(StandIn.ICol(user, password, captcha), cookies, errMsg))
        Assert.Equal(message, errMsg)
    End Sub

    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    Public Sub SessionIsKnownOnlyWhileThePortalHasIt(browser As Integer)
        Dim busy As GarroNia.BusyLib = Nothing
        Dim cookies = StandIn.SignIn(busy, browser)
        ' With the browser closed, the result depends only on the cookies passed in: an unknown
        ' AuthToken is refused and the signed-in session's cookies are accepted.
        busy.CloseDriver()
        Dim unknown As New Scripting.Dictionary()
        unknown.Add("AuthToken", "0000")
        Assert.False(busy.ChkUserSessionExist(unknown, browser))
        Assert.True(busy.ChkUserSessionExist(cookies, browser))
    End Sub

    <Fact>
    Public Sub CloseDriverThenStopRunningDrivers()
        Dim busy = StandIn.OpenLoginPage(1)
        ' The first call closes the open browser and returns True. With none left open, the second
        ' call returns False.
        Assert.True(busy.CloseDriver())
        Assert.False(busy.CloseDriver())
        ' Starts a chromedriver process outside the library. The half-second sleep lets it come
        ' up, and StopRunningBrowserDrivers must end it within five seconds.
        Dim stray = Diagnostics.Process.Start(New ProcessStartInfo("/usr/bin/chromedriver", "--port=0") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Threading.Thread.Sleep(500)
        busy.StopRunningBrowserDrivers()
        Assert.True(stray.WaitForExit(5000))
    End Sub

    <Fact>
    Public Sub GSTINSearchReturnsTheTaxpayer()
        Dim busy As GarroNia.BusyLib = Nothing
        Dim cookies = StandIn.SignIn(busy)
        Dim oCol = Process(busy, cookies, 5006, "27AAAPZ9999K1ZX", StandIn.GwsUrl)
        ' lgnm in the returned JSON is the taxpayer's legal name.
        Assert.Equal("DEMO TRADERS PRIVATE LIMITED", JObject.Parse(CStr(oCol(1)))("lgnm").ToString())
    End Sub

    <Fact>
    Public Sub NoticesAndOrdersAreFilteredByTypeAndDates()
        Dim busy As GarroNia.BusyLib = Nothing
        Dim cookies = StandIn.SignIn(busy)
        Dim oCol As Object = Nothing
        ' Type "N" from 1 Apr to 30 Jun 2026 gives three notices in this order. The reused oCol is
        ' overwritten by the second call, where type "O" from May to August gives two orders.
        Assert.True(busy.ProcessFunctions(cookies, StandIn.ICol(5003, "N", New Date(2026, 4, 1), New Date(2026, 6, 30), StandIn.GwsUrl), oCol))
        Assert.Equal({"ZA2704260000011", "ZA2705260000033", "ZA2706260000055"}, JArray.Parse(CStr(oCol(1))).Select(Function(n) n("id").ToString()).ToArray())
        Assert.True(busy.ProcessFunctions(cookies, StandIn.ICol(5002, "O", New Date(2026, 5, 1), New Date(2026, 8, 31), StandIn.GwsUrl), oCol))
        Assert.Equal({"ZA2705260000044", "ZA2708260000077"}, JArray.Parse(CStr(oCol(1))).Select(Function(n) n("id").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub DirectCallsWithoutASessionAreRefused()
        Dim busy = StandIn.Start()
        Dim oCol As Object = Nothing
        ' With no cookies, the job fails with the session message in item 2. With an AuthToken the
        ' portal doesn't know, the error carries HTTP status 401.
        Assert.False(busy.ProcessFunctions(Nothing, StandIn.ICol(5003, "N", Date.Today, Date.Today, StandIn.GwsUrl), oCol))
        Assert.Equal("User not logged in or session timed out.", oCol(2))
        Dim expired As New Scripting.Dictionary()
        expired.Add("AuthToken", "0000")
        Assert.False(busy.ProcessFunctions(expired, StandIn.ICol(5006, "27AAAPZ9999K1ZX", StandIn.GwsUrl), oCol))
        Assert.Contains("(401)", CStr(oCol(2)))
    End Sub

    <Fact>
    Public Sub ChallanBankListsAndCreation()
        Dim busy As GarroNia.BusyLib = Nothing
        Dim cookies = StandIn.SignIn(busy)
        ' Reports 5008 and 5009 return different bank lists. Each is checked by a bank name at a
        ' known position.
        Assert.Equal("State Bank of India", JObject.Parse(CStr(Process(busy, cookies, 5008, StandIn.GwsUrl)(1)))("banks")(0)("bnkNm").ToString())
        Assert.Equal("Punjab National Bank", JObject.Parse(CStr(Process(busy, cookies, 5009, StandIn.GwsUrl)(1)))("banks")(1)("bnkNm").ToString())
        ' The created challan echoes the amount sent and has a 14-digit cpin.
        Dim challan = JObject.Parse(CStr(Process(busy, cookies, 5010, StandIn.GwsUrl, "{""amount"":2500,""mode"":""E-Payment""}")(1)))
        Assert.Matches("^[0-9]{14}$", challan("cpin").ToString())
        Assert.Equal(2500D, challan("amount").Value(Of Decimal)())
    End Sub

    <Fact>
    Public Sub TurnoverAndFilingDetails()
        Dim busy As GarroNia.BusyLib = Nothing
        Dim cookies = StandIn.SignIn(busy)
        ' Report 5016 takes a PAN and a financial year, while 5018 takes the GSTIN. Filings must
        ' come back as GSTR1 then GSTR3B.
        Dim turnover = JObject.Parse(CStr(Process(busy, cookies, 5016, StandIn.GwsUrl, "AAAPZ9999K", "2025-26")(1)))
        Assert.Equal("Slab: Rs. 1.5 Cr. to 5 Cr.", turnover("aggTurnover").ToString())
        Dim filings = JObject.Parse(CStr(Process(busy, cookies, 5018, StandIn.GwsUrl, "27AAAPZ9999K1ZX", "2025-26")(1)))
        Assert.Equal({"GSTR1", "GSTR3B"}, filings("filingStatus").Select(Function(f) f("rtntype").ToString()).ToArray())
        Assert.Contains("API successfully called", StandIn.Log())
    End Sub
End Class
