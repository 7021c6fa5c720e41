' Stand-in for the GST portal (a government web site that can't be had): only the pages, menus and
' APIs the library uses, from the data file portal-data.json. Sign-in is a plain stand-in: users,
' passwords and the captcha text come from the data file. One session store serves the browser
' (https through the proxy) and the library's own plain-HTTP requests.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' Handle answers the login page, sign-in, captcha and taxpayer search without a session. For any
''' other request with no known AuthToken cookie, it returns a 401 JSON body when the path contains
''' /api/, or otherwise redirects to the login page. Signed-in requests go to the APIs here, and
''' anything else goes on to PortalPages.Handle. SignIn checks the captcha first, then the username
''' (ignoring case) and the password, then the expired flag. On success it stores the user's JObject
''' under a new GUID token and sets the AuthToken and UserName cookies. Data is parsed from
''' portal-data.json on first use and kept in memory. Challans added by CreateChallan and sessions
''' added by SignIn last until the process ends, and nothing is written back to the file.
''' </summary>
Public Module Portal
    Private ReadOnly m_Sessions As New Dictionary(Of String, JObject)
    Private m_Data As JObject

    Public ReadOnly Property Data As JObject
        Get
            If m_Data Is Nothing Then m_Data = JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "portal-data.json")))
            Return m_Data
        End Get
    End Property

    ''' <summary>The portal URL the gateway hands out for a report id, or "" for none.</summary>
    Public Function ApiUrl(reportId As String, request As StandInRequest) As String
        Select Case reportId
            Case "5002", "5003" : Return "https://services.gst.gov.in/services/auth/api/notices"
            Case "5006" : Return request.Origin & "/services/api/search/taxpayerDetails"
            Case "5008" : Return request.Origin & "/services/auth/api/challan/banks"
            Case "5009" : Return request.Origin & "/services/auth/api/challan/remitbanks"
            Case "5010" : Return request.Origin & "/services/auth/api/challan/create"
            Case "5016" : Return "https://services.gst.gov.in/services/auth/api/pan/turnover?pan="
            Case "5018" : Return request.Origin & "/returns/auth/api/filingdetails?"
        End Select
        Return ""
    End Function

    Public Function Handle(request As StandInRequest) As StandInResponse
        Dim user = SessionUser(request)
        Select Case request.Method & " " & request.Path
            Case "GET /" : Return Home(user)
            Case "GET /services/login" : Return LoginPage("")
            Case "POST /services/login" : Return SignIn(request)
            Case "GET /services/captcha" : Return Captcha()
            Case "POST /services/api/search/taxpayerDetails"
                If user Is Nothing Then Return Unauthorized()
                Return SearchTaxpayer(request)
        End Select
        If user Is Nothing Then
            If request.Path.Contains("/api/") Then Return Unauthorized()
            Return Redirect("https://services.gst.gov.in/services/login")
        End If
        Select Case request.Method & " " & request.Path
            Case "GET /services/auth/fowelcome" : Return Welcome(user)
            Case "GET /services/auth/dashboard" : Return Page("Dashboard", user, "<h2>Dashboard</h2><p>Welcome " & Html(user("username")) & "</p>")
            Case "POST /services/auth/api/notices" : Return Json(New JObject(New JProperty("data", Data("notices"))))
            Case "GET /services/auth/api/pan/turnover" : Return PANTurnover(request, user)
            Case "GET /services/auth/api/challan/banks" : Return Json(New JObject(New JProperty("banks", Data("banks"))))
            Case "GET /services/auth/api/challan/remitbanks" : Return Json(New JObject(New JProperty("banks", Data("remitBanks"))))
            Case "POST /services/auth/api/challan/create" : Return CreateChallan(request, user)
            Case "GET /returns/auth/api/filingdetails" : Return FilingDetails(request)
        End Select
        Return PortalPages.Handle(request, user)
    End Function

#Region "Sessions and responses"
    Public Function Cookies(request As StandInRequest) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For Each part In request.Header("Cookie").Split(";"c)
            Dim eq = part.IndexOf("="c)
            If eq > 0 Then result(part.Substring(0, eq).Trim()) = part.Substring(eq + 1).Trim()
        Next
        Return result
    End Function

    Private Function SessionUser(request As StandInRequest) As JObject
        Dim token As String = Nothing
        If Not Cookies(request).TryGetValue("AuthToken", token) Then Return Nothing
        SyncLock m_Sessions
            Dim user As JObject = Nothing
            m_Sessions.TryGetValue(token, user)
            Return user
        End SyncLock
    End Function

    Public Function Form(body As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For Each pair In body.Split("&"c)
            Dim eq = pair.IndexOf("="c)
            If eq > 0 Then result(Uri.UnescapeDataString(pair.Substring(0, eq))) = Uri.UnescapeDataString(pair.Substring(eq + 1).Replace("+", " "))
        Next
        Return result
    End Function

    Public Function Query(request As StandInRequest) As Dictionary(Of String, String)
        Return Form(request.Query)
    End Function

    Public Function Html(value As Object) As String
        Return WebUtility.HtmlEncode(Convert.ToString(value))
    End Function

    Public Function Json(value As JToken) As StandInResponse
        Return StandInResponse.Text(value.ToString(Newtonsoft.Json.Formatting.None))
    End Function

    Private Function Unauthorized() As StandInResponse
        Return StandInResponse.Text("{""status"":0,""error"":{""message"":""Session expired, kindly login again""}}", "application/json", 401, "Unauthorized")
    End Function

    Public Function Redirect(location As String) As StandInResponse
        Dim response = StandInResponse.Text("", "text/html", 302, "Found")
        response.AddHeader("Location", location)
        Return response
    End Function

    Private Const STYLE As String = "<style>body{font-family:sans-serif;margin:0}.menu li{display:inline-block;position:relative;margin:0 8px}" &
        ".menu ul{list-style:none}.dropdown-menu,.sub>ul{display:none;position:absolute;background:#eef;padding:4px;min-width:220px;z-index:5}" &
        ".open>.dropdown-menu,.open>ul,.sub:hover>ul{display:block}.sub>ul{left:200px;top:0}.menu .dropdown-menu li,.sub li{display:block}" &
        ".modal{position:fixed;top:30%;left:30%;background:#fff;border:1px solid #888;padding:20px;z-index:9}.hide{display:none}</style>" &
        "<script>function tog(a){a.parentNode.classList.toggle('open');return false;}</script>"

    ''' <summary>A portal page: the header (with the Login link when signed out), the menu when signed in, then the content.</summary>
    Public Function Page(title As String, user As JObject, content As String) As StandInResponse
        Dim s As New StringBuilder("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>" & Html(title) & " - GST portal stand-in</title>" & STYLE & "</head><body>")
        s.Append("<div class=""top""><header><div>Goods and Services Tax (stand-in)</div><div><div><div><ul>")
        If user Is Nothing Then
            s.Append("<li><a href=""https://www.gst.gov.in/"">Home</a></li><li><a href=""https://services.gst.gov.in/services/login"">Login</a></li>")
        Else
            s.Append("<li>Welcome " & Html(user("username")) & "</li>")
        End If
        s.Append("</ul></div></div></div></header>")
        If user IsNot Nothing Then s.Append(PortalPages.Menu(user))
        s.Append("</div><div class=""content"">" & content & "</div></body></html>")
        Return StandInResponse.Text(s.ToString(), "text/html; charset=utf-8")
    End Function
#End Region

#Region "Sign-in"
    Private Function Home(user As JObject) As StandInResponse
        Return Page("Home", user, "<h2>Goods and Services Tax</h2>")
    End Function

    Private Function LoginPage(state As String, Optional expired As Boolean = False) As StandInResponse
        Dim passwordError = If(state = "password", "<div><div><div><alert-message><div>Invalid Username or Password. Please try again.</div></alert-message></div></div></div>", "")
        Dim expiredAlert = If(expired, "<div id=""expAlrt""><span>Your password has expired. Kindly change your password.</span></div>", "")
        Dim captchaError = If(state = "captcha", "<div><span>Enter valid Letters shown.</span></div>", "")
        Dim content = "<div>Login</div><div><div><div>Sign in</div><div><div><div><div><div><div>" & passwordError & expiredAlert &
            "<form method=""post"" action=""/services/login"">" &
            "<div><label for=""username"">Username</label><input id=""username"" name=""username"" type=""text""></div>" &
            "<div><label for=""user_pass"">Password</label><input id=""user_pass"" name=""user_pass"" type=""password""></div>" &
            "<div><img id=""imgCaptcha"" src=""/services/captcha"" alt=""captcha""><input id=""captcha"" name=""captcha"" type=""text""></div>" &
            "<div>" & captchaError & "</div>" &
            "<div><button type=""submit"" class=""btn btn-primary"">LOGIN</button></div></form></div></div></div></div></div></div></div></div>"
        Dim s = "<!DOCTYPE html><html><head><meta charset=""utf-8""><title>Login - GST portal stand-in</title>" & STYLE & "</head><body>" &
            "<div class=""top""><header><div>Goods and Services Tax (stand-in)</div></header></div><div>" & content & "</div></body></html>"
        Return StandInResponse.Text(s, "text/html; charset=utf-8")
    End Function

    Private Function SignIn(request As StandInRequest) As StandInResponse
        Dim fields = Form(request.Body)
        Dim value As String = Nothing
        If Not fields.TryGetValue("captcha", value) OrElse value <> Data("captcha").ToString() Then Return LoginPage("captcha")
        Dim user = Data("users").OfType(Of JObject).FirstOrDefault(Function(u) String.Equals(u("username").ToString(), fields("username"), StringComparison.OrdinalIgnoreCase))
        If user Is Nothing OrElse user("password").ToString() <> fields("user_pass") Then Return LoginPage("password")
        If user.Value(Of Boolean?)("expired").GetValueOrDefault() Then Return LoginPage("", True)
        Dim token = Guid.NewGuid().ToString("N")
        SyncLock m_Sessions
            m_Sessions(token) = user
        End SyncLock
        Dim response = Redirect("https://services.gst.gov.in/services/auth/fowelcome")
        response.AddHeader("Set-Cookie", "AuthToken=" & token & "; Domain=.gst.gov.in; Path=/; Secure")
        response.AddHeader("Set-Cookie", "UserName=" & user("username").ToString() & "; Domain=.gst.gov.in; Path=/; Secure")
        Return response
    End Function

    Private Function Captcha() As StandInResponse
        Dim svg = "<svg xmlns=""http://www.w3.org/2000/svg"" width=""160"" height=""50""><rect width=""160"" height=""50"" fill=""#f4f4f4""/>" &
            "<line x1=""0"" y1=""12"" x2=""160"" y2=""40"" stroke=""#99a""/><text x=""18"" y=""35"" font-family=""monospace"" font-size=""28"" fill=""#223"">" &
            Html(Data("captcha")) & "</text></svg>"
        Return StandInResponse.Text(svg, "image/svg+xml")
    End Function

    Private Function Welcome(user As JObject) As StandInResponse
        Return Page("Welcome", user, "<h2>Welcome to the GST portal</h2><div class=""modal"" id=""aadhaarPopup""><p>Kindly authenticate your Aadhaar.</p>" &
            "<a href=""#"" onclick=""document.getElementById('aadhaarPopup').className='hide';return false;"">Remind me later</a></div>")
    End Function
#End Region

#Region "APIs"
    Private Function SearchTaxpayer(request As StandInRequest) As StandInResponse
        Dim gstin = JObject.Parse(request.Body)("gstin")?.ToString()
        Dim found = Data("taxpayers").FirstOrDefault(Function(t) t("gstin").ToString() = gstin)
        If found Is Nothing Then Return Json(New JObject(New JProperty("errorCode", "SWEB_9035"), New JProperty("message", "Invalid GSTIN / UID")))
        Return Json(found)
    End Function

    Private Function PANTurnover(request As StandInRequest, user As JObject) As StandInResponse
        If request.Header("At") <> Cookies(request)("AuthToken") Then Return Unauthorized()
        Dim q = Query(request)
        Dim found = Data("turnover").FirstOrDefault(Function(t) t("pan").ToString() = q("pan") AndAlso t("fy").ToString() = q("fy"))
        If found Is Nothing Then Return Json(New JObject(New JProperty("errorCode", "RET_404"), New JProperty("message", "No turnover found for the PAN and year")))
        Return Json(found)
    End Function

    Private Function CreateChallan(request As StandInRequest, user As JObject) As StandInResponse
        Dim body As JToken
        Try
            body = JToken.Parse(request.Body)
        Catch ex As Newtonsoft.Json.JsonException
            Return StandInResponse.Text("{""error"":{""message"":""Invalid request""}}", "application/json", 400, "Bad Request")
        End Try
        Dim challans = CType(Data("challans"), JArray)
        Dim challan As JObject
        SyncLock challans
            challan = New JObject(New JProperty("cpin", Date.Today.ToString("yyMM") & "27" & (challans.Count + 1).ToString("D8")),
                                  New JProperty("gstin", user("gstin")), New JProperty("crtDt", Date.Today.ToString("dd/MM/yyyy")),
                                  New JProperty("amount", If(body.Value(Of Decimal?)("amount"), 0D)), New JProperty("mode", If(body.Value(Of String)("mode"), "E-Payment")),
                                  New JProperty("request", body))
            challans.Add(challan)
        End SyncLock
        Return Json(challan)
    End Function

    Private Function FilingDetails(request As StandInRequest) As StandInResponse
        Dim q = Query(request)
        Dim rows = Data("filings").Where(Function(f) f("gstin").ToString() = q("gstin") AndAlso f("fy").ToString() = q("fy"))
        Return Json(New JObject(New JProperty("gstin", q("gstin")), New JProperty("fy", q("fy")), New JProperty("filingStatus", New JArray(rows))))
    End Function
#End Region
End Module
