Imports System.Reflection
Imports System.IO.Compression
Imports System.Net
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Support.UI
Imports Newtonsoft.Json
Imports System.Threading
Imports Microsoft.Win32
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Collections.ObjectModel
Imports OpenQA.Selenium.Chromium
Imports OpenQA.Selenium.Edge

''' <summary>
''' Drives a headless Chrome or Edge session against the GST portal and exposes the steps a host
''' calls in sequence. Chk4Prerequisite makes sure a driver executable matching the installed
''' browser is present, downloading and unzipping one if not. GetCaptcha validates the app details
''' once, opens the login page and returns the captcha image as JPEG bytes, and LoginToGSTPortal
''' then submits the credentials with the user's captcha text and hands back the session cookies in
''' a dictionary. ProcessFunctions routes each numbered request to the helper objects with those
''' cookies, and ChkUserSessionExist replays saved cookies to test whether a session is still alive.
''' All browser work goes through the shared global g_driver, which CreateDriverObject builds only
''' when it is Nothing and CloseDriver quits and clears, so every call reuses one browser until it
''' is closed.
''' </summary>
Public Class BusyLib

    ''' <summary>
    ''' Cached result of the app-details validation. Once it is True, later GetCaptcha calls on this
    ''' instance skip the remote validation.
    ''' </summary>
    Private m_ValidateAppDtls As Boolean
    ''' <summary>
    ''' Set only while GetCaptcha retries itself after relaunching the browser, so that a second
    ''' failure of the same kind is not retried again and the recursion stops after one extra
    ''' attempt.
    ''' </summary>
    Private m_RelaunchingBrowser As Boolean

    Private m_ObjGSTFunct1 As New GSTFunctions1
    Private m_ObjGSTFunct2 As New GSTFunctions2
    Private m_ObjGSTFunct3 As New GSTFunctions3
    Private m_ObjBFPFunct1 As New BFPFunctions1
    Private m_ObjBFPFunct2 As New BFPFunctions2
    ''' <summary>
    ''' Fixed paths built from g_DriverDirectory when the class is first used. The download routines
    ''' unzip into the same "chrome" and "edge" subfolders, and CreateDriverObject starts the driver
    ''' service from those folders.
    ''' </summary>
    Private Shared ReadOnly m_ChromeDriverExePath As String = System.IO.Path.Combine(g_DriverDirectory, "chrome\chromedriver.exe")
    Private Shared ReadOnly m_EdgeDriverExePath As String = System.IO.Path.Combine(g_DriverDirectory, "edge\msedgedriver.exe")

    ''' <summary>
    ''' Takes the request code from p_ICol(1) and hands the whole call to the helper object that
    ''' serves it, returning that helper's Boolean. An unknown code, or any exception thrown by a
    ''' helper, gives False, and p_OCol is left as the helper set it.
    ''' </summary>
    Public Function ProcessFunctions(ByVal p_Cookiesdict As Object, ByVal p_ICol As Object, ByRef p_OCol As Object) As Boolean
        ProcessFunctions = False

        Try
            Select Case CInt(p_ICol(1))
                Case CONFIG_GST_AUTO_SEARCH_ORDER_DATA, CONFIG_GST_AUTO_SEARCH_NOTICE_DATA
                    ProcessFunctions = m_ObjGSTFunct2.FetchGSTNoticeOrderData(p_Cookiesdict, p_ICol, p_OCol)
                Case CONFIG_GST_AUTO_DOWNLOAD_NOTICE, CONFIG_GST_AUTO_DOWNLOAD_ORDER
                    ProcessFunctions = m_ObjGSTFunct2.DownloadGSTNoticeOrderPDF(p_ICol, p_OCol)
                Case CONFIG_GST_AUTO_DOWNLOAD_REG_CERTIFICATE
                    ProcessFunctions = m_ObjGSTFunct3.DownloadRegCertificate(p_Cookiesdict, p_OCol)
                Case CONFIG_GST_AUTO_SEARCH_GSTIN_DATA
                    ProcessFunctions = m_ObjGSTFunct1.ValidateGSTIN(p_Cookiesdict, p_ICol, p_OCol)
                Case CONFIG_GST_AUTO_DOWNLOAD_GSTR1_PDF
                    ProcessFunctions = m_ObjGSTFunct3.DownloadGSTR1PDF(p_Cookiesdict, p_ICol, p_OCol)
                Case CONFIG_GST_AUTO_CHALLAN_BANK_LIST
                    ProcessFunctions = m_ObjGSTFunct2.GetBankList4Challan(p_Cookiesdict, p_ICol, p_OCol)
                Case CONFIG_GST_AUTO_CHALLAN_REMITBANK_LIST
                    ProcessFunctions = m_ObjGSTFunct2.GetRemitBankList4Challan(p_Cookiesdict, p_ICol, p_OCol)
                Case CONFIG_GST_AUTO_CREATE_CHALLAN
                    ProcessFunctions = m_ObjGSTFunct2.CreateChallan(p_Cookiesdict, p_ICol, p_OCol)
                Case CONFIG_GST_AUTO_DOWNLOAD_CHALLAN_PDF
                    ProcessFunctions = m_ObjGSTFunct2.DownloadChlnPDF(p_ICol, p_OCol)
                Case CONFIG_GST_AUTO_DOWNLOAD_GSTR3B_PDF
                    ProcessFunctions = m_ObjGSTFunct3.DownloadGSTR3BPDF(p_Cookiesdict, p_ICol, p_OCol)
                Case CONFIG_GST_AUTO_AGGREGATE_TURNOVER
                    ProcessFunctions = m_ObjGSTFunct3.GetPANTurnoverDetails(p_Cookiesdict, p_ICol, p_OCol)
                Case CONFIG_GST_AUTO_DOWNLOAD_GSTR4_ANNUAL_PDF
                    ProcessFunctions = m_ObjGSTFunct3.DownloadGSTR4AnnualPDF(p_ICol, p_OCol)
                Case CONFIG_GST_AUTO_VIEW_FILING_DETAILS
                    ProcessFunctions = m_ObjGSTFunct3.GetGSTFilingDetails(p_Cookiesdict, p_ICol, p_OCol)
                Case CONFIG_GST_AUTO_CHANGE_FILING_FREQUENCY
                    ProcessFunctions = m_ObjGSTFunct3.ChangeFilingFrequency(p_ICol)
                Case SC_BFP_TDSTCS_LATEST_DLL_INFO
                    ProcessFunctions = m_ObjBFPFunct1.CheckTDSTCSLatestDllInfo(p_ICol, p_OCol)
                Case SC_BFP_PAN_GET_CAPTCHA
                    ProcessFunctions = m_ObjBFPFunct1.GetCaptchaforPANValidation(p_ICol, p_OCol)
                Case SC_BFP_PAN_VALIDATE
                    ProcessFunctions = m_ObjBFPFunct1.ValidatePAN(p_ICol, p_OCol)
                Case CONFIG_GST_AUTO_DOWNLOAD_GSTR9_PDF
                    ProcessFunctions = m_ObjGSTFunct3.DownloadGSTR9PDF(p_ICol, p_OCol)
                Case Else
                    ProcessFunctions = False
            End Select
        Catch ex As Exception
            ProcessFunctions = False
        End Try
    End Function

    ''' <summary>
    ''' Stores host settings in globals that other code reads. The export path becomes the browser
    ''' download folder in online mode, and online mode also makes Chk4Prerequisite skip the driver
    ''' checks.
    ''' </summary>
    Public Sub SetAppPathForExport(ByVal p_Path As String, ByVal p_BusyOnlineMode As Boolean, ByVal p_DEBUG_MODE As Boolean)
        g_AppPathForExport = p_Path
        g_BusyOnlineMode = p_BusyOnlineMode
        DEBUG_MODE = p_DEBUG_MODE
    End Sub

    ''' <summary>
    ''' AssemblyResolve handler. When the runtime cannot find an assembly, it looks for "&lt;simple
    ''' name&gt;.dll" next to this library's own file and loads it from there. Returning Nothing
    ''' lets the original load failure continue.
    ''' </summary>
    Private Function ResolveFromCustomFolder(sender As Object, args As ResolveEventArgs) As Assembly
        Try
            Dim folder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
            ' AssemblyName drops the version, culture and key parts of the requested full name, so
            ' any version of the assembly with a matching file name is accepted.
            Dim assemblyName = New AssemblyName(args.Name).Name & ".dll"
            Dim fullPath = Path.Combine(folder, assemblyName)

            If File.Exists(fullPath) Then
                CreateLogFile("DLL file path found" & vbCrLf)
                Return Assembly.LoadFrom(fullPath)
            End If
        Catch ex As Exception
            CreateLogFile("DLL file path Not found" & vbCrLf)
        End Try
        ' Reached both when the file is absent and after an exception, so the failure is logged in
        ' either case.
        CreateLogFile("DLL file path Not found" & vbCrLf)
        Return Nothing
    End Function

    Public Sub New()

        ' The handler is added each time an instance is constructed and is never removed here.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveFromCustomFolder
        ' The log path comes from g_AppPathForExport as it stands at construction time, before any
        ' later SetAppPathForExport call. An existing log is emptied so that each instance starts
        ' a fresh log.
        Dim LogFilePath As String = g_AppPathForExport & "\Info_log.txt"
        If File.Exists(LogFilePath) Then
            File.WriteAllText(LogFilePath, "")
        End If
        CreateLogFile("Inside constructor" & vbCrLf)
    End Sub

    ''' <summary>
    ''' Must run before GetCaptcha so that CreateDriverObject finds a driver executable. p_ICol(2)
    ''' selects the browser: Chrome when it equals BROWSER_CHROME, Edge for any other value.
    ''' </summary>
    Public Function Chk4Prerequisite(ByVal p_ICol As Object, ByRef p_ErrMsg As String, ByRef p_ErrCode As Integer) As Boolean
        ' In online mode no local driver check is done and the call always succeeds.
        If g_BusyOnlineMode = True Then
            Return True
        End If

        ' A live driver means the executable was already verified or downloaded, so no check is
        ' repeated.
        If g_driver Is Nothing Then
            If p_ICol(2) = BROWSER_CHROME Then
                Return DownloadChromeDriver(p_ICol, p_ErrMsg, p_ErrCode)
            Else
                Return DownloadEdgeDriver(p_ICol, p_ErrMsg, p_ErrCode)
            End If
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Validates app details on the first call only, opens the portal login page in the selected
    ''' browser, waits for the login form, and returns the captcha image through p_screenshotBytes.
    ''' The result is True only if the screenshot succeeds. LoginToGSTPortal must follow on the same
    ''' driver while this captcha is still on screen.
    ''' </summary>
    Public Function GetCaptcha(ByRef p_screenshotBytes As Object, ByRef p_ErrMsg As String, ByRef p_ErrCode As Integer, ByVal p_ICol As Object) As Boolean
        GetCaptcha = False


        Dim retryCount As Integer = 0
        Dim maxRetries As Integer = 10
        Try
            ' Set to an empty array up front so the caller never receives Nothing when validation
            ' fails or an exception occurs before the screenshot.
            p_screenshotBytes = New Byte() {}
            Dim p_AppValidateDetJSON As String
            p_AppValidateDetJSON = p_ICol(4)

            If m_ValidateAppDtls = False Then
                m_ValidateAppDtls = ValidateAppDetFromGWS(p_AppValidateDetJSON, p_ErrMsg)
                ' The JSON is saved globally even when validation fails, so other code reads
                ' whatever was last passed in.
                g_AppValidateDetJSONStr = p_AppValidateDetJSON
            End If

            If m_ValidateAppDtls = True Then
                CreateLogFile("AppValidate API called and Validate Successfully" & vbCrLf)
                m_ValidateAppDtls = True

                ' Reuses g_driver if it already exists; otherwise a new headless browser is
                ' started for p_ICol(2).
                CreateDriverObject(p_ICol(2))
                g_driver.Navigate().GoToUrl("https://services.gst.gov.in/services/login")
                CreateLogFile("Chrome opened and login page loaded Successfully" & vbCrLf)

                Thread.Sleep(500)

                If g_driver Is Nothing Then
                    CreateLogFile("driver is nothing" & vbCrLf)
                Else
                    CreateLogFile("driver is not nothing" & vbCrLf)
                End If
                ' Token Missing Page
                ' https://www.gst.gov.in/gst-challan/tokenmissing.html

                Do While retryCount < maxRetries
                    CreateLogFile("Just before xPath condition" & vbCrLf)
                    ' FindElements returns an empty collection instead of throwing, so a missing
                    ' field counts as a failed attempt rather than an exception.
                    Dim elements = g_driver.FindElements(By.XPath("//*[@id='username']"))
                    CreateLogFile("element.count " & elements.Count & vbCrLf)

                    ' The field has to be present and visible. For example, if it only appears
                    ' after the third refresh, retryCount ends at 3 and the loop exits early.
                    If elements.Count > 0 AndAlso elements(0).Displayed Then
                        ' Types a character into the username field. LoginToGSTPortal clears this
                        ' field before entering the real username.
                        g_driver.FindElement(By.Id("username")).SendKeys("a")
                        Exit Do
                    Else
                        retryCount += 1
                        CreateLogFile("Content not visible, refreshing... Attempt: " & retryCount & vbCrLf)
                        ' Each failed attempt reloads the page. After 10 failed attempts
                        ' retryCount equals maxRetries and the loop ends.
                        g_driver.Navigate().Refresh()
                    End If
                Loop

                ' Tells the early exit apart from running out of attempts. retryCount is below 10
                ' only if the field was found.
                If retryCount < maxRetries Then
                    CreateLogFile("username element finded" & vbCrLf)

                    Dim wait As New WebDriverWait(g_driver, TimeSpan.FromSeconds(10))
                    ' Waits up to 10 seconds for the captcha image. If it never appears,
                    ' WebDriverWait throws and the Catch below handles it.
                    wait.Until(Function(d) d.FindElement(By.XPath("//*[@id='imgCaptcha']")))
                    Thread.Sleep(1000)

                    ' Scrolls the page before the element screenshot is taken.
                    CType(g_driver, IJavaScriptExecutor).ExecuteScript("window.scrollBy(0,200);")

                    GetCaptcha = TakeSS(p_screenshotBytes, p_ErrMsg)
                    CreateLogFile("Got Captcha" & vbCrLf)
                Else
                    ' All refresh attempts failed. GetCaptcha stays False and no screenshot is
                    ' taken.
                    p_ErrMsg = "Kindly check Your Internet conection."
                End If
            Else
                CreateLogFile("AppValidate API called And Not Validate Successfully" & vbCrLf)
            End If

        Catch ex As Exception
            ' The raw exception text is the default message. The branches below replace it for the
            ' two known failure patterns.
            p_ErrMsg = ex.Message

            ' A crashed tab is reported as a browser problem, with a message naming the browser
            ' chosen by p_ICol(2).
            If InStr(1, p_ErrMsg, "tab crashed", vbTextCompare) <> 0 Then
                p_ErrCode = ERR_INVALID_BROWSER
                If p_ICol(2) = BROWSER_CHROME Then
                    p_ErrMsg = "Kindly update your Chrome Browser"
                ElseIf p_ICol(2) = BROWSER_EDGE Then
                    p_ErrMsg = "Kindly update your Ms Edge Browser"
                End If
            ElseIf (InStr(1, p_ErrMsg, "An error occurred while sending the request", vbTextCompare) <> 0 Or InStr(1, p_ErrMsg, "Invalid Session Id", vbTextCompare) <> 0) AndAlso Not m_RelaunchingBrowser Then
                ' For request-send or invalid-session failures, the message is cleared and the
                ' whole sequence is run again on a fresh browser. The result of the retry replaces
                ' this call's result.
                p_ErrMsg = ""

                ' Quitting and clearing g_driver forces CreateDriverObject in the recursive call
                ' to launch a new browser.
                CloseDriver()
                m_RelaunchingBrowser = True
                GetCaptcha = GetCaptcha(p_screenshotBytes, p_ErrMsg, p_ErrCode, p_ICol)
                m_RelaunchingBrowser = False
            End If

            ' Inner exception messages are only logged. They do not change p_ErrMsg or the return
            ' value.
            If TypeOf ex Is AggregateException Then
                Dim aggEx As AggregateException = CType(ex, AggregateException)
                For Each innerEx As Exception In aggEx.InnerExceptions
                    CreateLogFile("Inner Error: " & innerEx.Message & vbCrLf)
                Next
            ElseIf ex.InnerException IsNot Nothing Then
                CreateLogFile("Inner Exception: " & ex.InnerException.Message & vbCrLf)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Captures only the captcha image element, not the whole page, and converts it to JPEG bytes.
    ''' It returns False without touching the browser when g_driver is Nothing.
    ''' </summary>
    Public Function TakeSS(ByRef p_screenshotBytes As Object, ByRef p_ErrMsg As String) As Boolean

        p_screenshotBytes = New Byte() {}
        TakeSS = False
        Try
            If g_driver IsNot Nothing Then
                CreateLogFile("in TakeSS function" & vbCrLf)
                ' Matches the first image whose src contains "captcha". Other pages reached
                ' through the same driver would need such an image for this to succeed.
                Dim captchaElement = g_driver.FindElement(By.XPath("//img[contains(@src, 'captcha')]"))
                CreateLogFile("Find captcha element" & vbCrLf)

                Dim screenshot = CType(captchaElement, ITakesScreenshot).GetScreenshot()
                CreateLogFile("Screen Shot taken" & vbCrLf)
                ' Selenium returns the screenshot as base64 PNG data. It is decoded to bytes and
                ' then re-encoded as JPEG.
                p_screenshotBytes = ConvertPngToJpgBytes(Convert.FromBase64String(screenshot.AsBase64EncodedString))
                CreateLogFile("Conversted to base64 string" & vbCrLf)
                TakeSS = True
            End If
        Catch ex As Exception
            p_ErrMsg = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Decodes the bytes with System.Drawing and saves them as JPEG into a new stream. On any
    ''' decoding error it returns Nothing instead of throwing, and TakeSS still reports True in that
    ''' case.
    ''' </summary>
    Private Function ConvertPngToJpgBytes(pngBytes As Byte()) As Object
        Try
            Using ms As New MemoryStream(pngBytes)
                Using img As Image = Image.FromStream(ms)
                    Using jpgMs As New MemoryStream()
                        img.Save(jpgMs, ImageFormat.Jpeg)
                        Return jpgMs.ToArray()
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Expects the login page left open by GetCaptcha. p_ICol(1), (2) and (3) are the username,
    ''' password and captcha text. Success is judged from the cookies, and portal error text on the
    ''' page overrides p_ErrMsg. The Scripting.Dictionary of cookies returned here is what
    ''' ProcessFunctions and ChkUserSessionExist later take as p_Cookiesdict.
    ''' </summary>
    Public Function LoginToGSTPortal(ByVal p_ICol As Object, ByRef p_Cookiesdict As Object, ByRef p_ErrMsg As String) As Boolean
        LoginToGSTPortal = False
        Try

            ' Clears the character typed during GetCaptcha so the real username is not prefixed by
            ' it.
            g_driver.FindElement(By.Id("username")).Clear()
            g_driver.FindElement(By.Id("username")).SendKeys(p_ICol(1))
            g_driver.FindElement(By.Id("user_pass")).SendKeys(p_ICol(2))
            g_driver.FindElement(By.Id("captcha")).SendKeys(p_ICol(3))
            ' Clicks the first element with class "btn" on the page, which is assumed to be the
            ' login button.
            g_driver.FindElement(By.ClassName("btn")).Click()

            ' A fixed pause gives the portal time to answer and set its cookies before they are
            ' read.
            Thread.Sleep(1500)

            ' A late-bound COM dictionary keyed by cookie name. Scripting.Dictionary.Add throws if
            ' the same name is added twice.
            p_Cookiesdict = CreateObject("Scripting.Dictionary")

            Dim cookieContainer As New CookieContainer()
            For Each cookie As OpenQA.Selenium.Cookie In g_driver.Manage().Cookies.AllCookies

                cookieContainer.Add(New System.Net.Cookie(cookie.Name, cookie.Value, cookie.Path, cookie.Domain))

                p_Cookiesdict.Add(cookie.Name, cookie.Value)
                ' Login counts as successful when any cookie value equals the username, ignoring
                ' case. The loop keeps going so that every cookie is still copied.
                If LCase(cookie.Value) = LCase(p_ICol(1)) Then
                    LoginToGSTPortal = True
                    CreateLogFile("LoggedIn on GST Portal" & vbCrLf)
                End If
            Next

            ' These checks run whether or not login succeeded. Each later match overwrites
            ' p_ErrMsg, so a visible captcha error wins over a password error, and that wins over
            ' the expiry notice.
            Dim expAlrtError As ReadOnlyCollection(Of IWebElement) = g_driver.FindElements(By.XPath("//*[@id=""expAlrt""]/span"))
            If expAlrtError.Count > 0 Then
                If expAlrtError(0).Displayed Then
                    p_ErrMsg = "Your GST Portal password has been expired. Kindly change your password on GST Portal."
                End If
            End If

            Dim PasswordErrorElements As ReadOnlyCollection(Of IWebElement) = g_driver.FindElements(By.XPath("/html/body/div[2]/div[2]/div/div[2]/div/div/div/div/div/div/div/div/alert-message/div"))
            If PasswordErrorElements.Count > 0 Then
                If PasswordErrorElements(0).Displayed Then
                    p_ErrMsg = g_driver.FindElement(By.XPath("/html/body/div[2]/div[2]/div/div[2]/div/div/div/div/div/div/div/div/alert-message/div")).Text

                    ' Portal messages that mention the password-reset link or a wrong username or
                    ' password are replaced by fixed texts for the user. Any other alert text is
                    ' passed through unchanged.
                    If InStr(1, p_ErrMsg, "Forgot Password", vbTextCompare) <> 0 Then
                        p_ErrMsg = "You have entered a wrong password For 3 consecutive times. Your account has been locked. Kindly access 'Forgot Password’ link on GST Portal to reset your password."
                    End If
                    If InStr(1, p_ErrMsg, "Invalid Username or Password", vbTextCompare) <> 0 Then
                        p_ErrMsg = "Invalid GST Portal Username Or Password. Specify them from Administration -> Configuration -> Features/Options -> GST/VAT."
                    End If
                End If
            End If

            Dim CaptchaError As ReadOnlyCollection(Of IWebElement) = g_driver.FindElements(By.XPath("/html/body/div[2]/div[2]/div/div[2]/div/div/div/div/div/form/div[4]/div/span"))
            If CaptchaError.Count > 0 Then
                If CaptchaError(0).Displayed Then
                    p_ErrMsg = "Enter valid Captcha."
                End If
            End If


            ' After a successful login, up to three "Remind me later" prompts are dismissed. The
            ' loop stops as soon as none is found.
            If LoginToGSTPortal Then
                Thread.Sleep(2000)
                For i = 1 To 3
                    Dim elements As ReadOnlyCollection(Of IWebElement) =
                        g_driver.FindElements(By.XPath("//a[contains(text(), 'Remind me later')]"))

                    If elements.Count > 0 Then
                        Dim toast = elements(0)


                        Thread.Sleep(500)

                        ' A visible, enabled link gets a normal click. Otherwise the click is done
                        ' through JavaScript, which works even when the element is hidden or
                        ' covered.
                        If toast.Displayed AndAlso toast.Enabled Then
                            toast.Click()
                            CreateLogFile("Popup dismissed using regular click." & vbCrLf)
                        Else
                            CreateLogFile("Popup found but not displayed/clickable." & vbCrLf)

                            CType(g_driver, IJavaScriptExecutor).ExecuteScript("arguments[0].click();", toast)

                        End If
                    Else
                        Exit For
                    End If

                Next
            End If
        Catch ex As WebDriverTimeoutException
            ' Only timeouts are caught here. Any other exception leaves the function after the
            ' Finally block has logged the failed login.
            p_ErrMsg = ex.Message
            CreateLogFile("No popup to dismiss." & vbCrLf)
        Finally
            If Not LoginToGSTPortal Then
                CreateLogFile("Not LoggedIn on GST Portal" & vbCrLf)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns True if a browser was closed and False if none was open. Either way g_driver ends as
    ''' Nothing, so the next CreateDriverObject call starts a new browser.
    ''' </summary>
    Public Function CloseDriver() As Boolean
        If g_driver IsNot Nothing Then
            CreateLogFile("Closing Chrome driver at: " & Now & vbCrLf)
            g_driver.Quit()
            g_driver = Nothing
            CreateLogFile("Chrome driver successfully closed." & vbCrLf)
            Return True
        Else
            CreateLogFile("Chrome driver object was already Nothing." & vbCrLf)
            Return False
        End If
    End Function


    ''' <summary>
    ''' Reads the installed Chrome version, keeps the existing chromedriver if it reports the same
    ''' version, and otherwise downloads a new one. A failed download sets a browser-update message
    ''' and ERR_INVALID_BROWSER. If Chrome is not found, the message and code come from
    ''' GetInstalledChromeVersion.
    ''' </summary>
    Private Function DownloadChromeDriver(ByVal p_ICol As Object, ByRef p_ErrMsg As String, ByRef p_ErrCode As Integer) As Boolean
        DownloadChromeDriver = False
        Dim chromeFullVersion As String = ""

        Try
            If GetInstalledChromeVersion(chromeFullVersion, p_ErrMsg, p_ErrCode) Then
                CreateLogFile("chromeFullVersion = " & chromeFullVersion & vbCrLf)
                ' Only the part before the first dot is used for the lookup. For example,
                ' "114.0.5735.90" gives "114".
                Dim majorVersion As String = chromeFullVersion.Split("."c)(0)
                CreateLogFile("majorVersion = " & majorVersion & vbCrLf)

                CreateLogFile("DriverDirectory = " & g_DriverDirectory & vbCrLf)
                CreateLogFile("DriverExePath = " & m_ChromeDriverExePath & vbCrLf)

                ' Or evaluates both sides, so IsDriverCompatible also runs when the file is
                ' missing. In that case it returns False, which means the driver is downloaded.
                If Not File.Exists(m_ChromeDriverExePath) Or Not IsDriverCompatible(m_ChromeDriverExePath, chromeFullVersion) Then
                    ' Val turns the major version into a number. Below 115 a matching driver
                    ' version is looked up first; from 115 the full browser version is passed as
                    ' it is.
                    If Val(majorVersion) < 115 Then
                        Dim matchingDriverVersion As String = GetMatchingChromeDriverVersion(majorVersion)
                        CreateLogFile("matchingDriverVersion = " & matchingDriverVersion)
                        ' If the lookup fails, matchingDriverVersion is an empty string and that
                        ' empty string is what gets passed on.
                        DownloadChromeDriver = DownloadAndExtractChromeDriver(p_ICol, matchingDriverVersion)
                    Else
                        DownloadChromeDriver = DownloadAndExtractChromeDriver(p_ICol, chromeFullVersion)
                    End If

                    If Not DownloadChromeDriver Then
                        p_ErrMsg = "Kindly update your Google Chrome to use this feature."
                        p_ErrCode = ERR_INVALID_BROWSER
                    End If

                Else
                    DownloadChromeDriver = True
                    CreateLogFile("Matching ChromeDriver already exists. No need to download Again." & vbCrLf)
                End If

            End If
        Catch ex As Exception
            p_ErrMsg = ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Reads the "version" value from three registry locations in turn: current user first, then
    ''' machine-wide, then the 32-bit view. The first one present wins. If none is found it sets a
    ''' not-installed message and ERR_INVALID_BROWSER. A registry error sets only a message, and in
    ''' both cases it returns False.
    ''' </summary>
    Private Function GetInstalledChromeVersion(ByRef p_chromeVersion As String, ByRef p_ErrMsg As String, ByRef p_ErrCode As Integer) As Boolean

        Dim IsChromeInstalled As Boolean = False
        Try

            Dim chromeVersionRegistryKeys As String() = {
                "HKEY_CURRENT_USER\Software\Google\Chrome\BLBeacon",
                "HKEY_LOCAL_MACHINE\SOFTWARE\Google\Chrome\BLBeacon",
                "HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Google\Chrome\BLBeacon"
            }

            For Each registryKey As String In chromeVersionRegistryKeys
                Dim value As String = Registry.GetValue(registryKey, "version", Nothing)
                If value IsNot Nothing Then
                    p_chromeVersion = value.ToString()
                    IsChromeInstalled = True
                    Exit For
                End If
            Next
            If Not IsChromeInstalled Then
                p_ErrMsg = "To use this feature kindly install Google Chrome."
                p_ErrCode = ERR_INVALID_BROWSER
            End If

        Catch ex As Exception
            p_ErrMsg = "Error while fetching Chrome version: " & ex.Message
            CreateLogFile(p_ErrMsg & vbCrLf)
        End Try

        Return IsChromeInstalled
    End Function

    ''' <summary>
    ''' Fetches the driver version published for a Chrome major version as a trimmed string. Any web
    ''' or other error is only logged, and an empty string is returned.
    ''' </summary>
    Private Function GetMatchingChromeDriverVersion(ByVal majorVersion As String) As String
        Dim errNumber As Integer
        Dim tmpErrMsg As String = ""
        Dim response As String = ""

        Try
            Dim driverVersionUrl As String = $"https://chromedriver.storage.googleapis.com/LATEST_RELEASE_{majorVersion}"

            Using webClient As New WebClient()
                response = webClient.DownloadString(driverVersionUrl).Trim()
            End Using

            CreateLogFile("Got Matching driver version for exe" & vbCrLf)

        Catch webEx As WebException
            HandleWebException(errNumber, webEx, tmpErrMsg)
            CreateLogFile("WebException Error in GetMatchingChromeDriverVersion Function :  " & tmpErrMsg & vbCrLf)

        Catch ex As Exception
            CreateLogFile("Exception Error in GetMatchingChromeDriverVersion Function :  " & ex.Message & vbCrLf)
        End Try

        Return response

    End Function

    ''' <summary>
    ''' Asks GetAutomationAPIURLFromGWS for the driver zip address, downloads the zip into
    ''' g_DriverDirectory, replaces the "chrome" subfolder with its flattened contents and deletes
    ''' the zip. It returns True unless a step throws, or unless the old driver cannot be replaced
    ''' because a chromedriver process is running.
    ''' </summary>
    Private Function DownloadAndExtractChromeDriver(ByVal p_ICol As Object, ByVal p_Fullversion As String) As Boolean

        Dim errNumber As Integer
        Dim col As Collection
        Dim AutomationAPIURL As String = ""
        Dim tmpErrMsg As String = ""
        Try
            DownloadAndExtractChromeDriver = True

            FlushCol(col)

            ' The request collection holds p_ICol(3) followed by the Chrome browser constant.
            ' GetAutomationAPIURLFromGWS receives it together with p_ICol(4) and the version.
            col.Add(p_ICol(3))
            col.Add(CONFIG_GST_AUTO_CHROME_BROWSER_URL)

            If Not Directory.Exists(g_DriverDirectory) Then
                Directory.CreateDirectory(g_DriverDirectory)
            End If

            ' The returned message is not checked here. If no usable address comes back, the
            ' download below throws and the Catch blocks turn that into False.
            GetAutomationAPIURLFromGWS(AutomationAPIURL, p_ICol(4), col, tmpErrMsg, p_Fullversion)

            Dim tempZipFile As String = Path.Combine(g_DriverDirectory, "chromedriver.zip")

            CreateLogFile("DriverDirectory = " & g_DriverDirectory & vbCrLf)
            CreateLogFile("zipUrl = " & AutomationAPIURL & vbCrLf)

            Using webClient As New WebClient()
                webClient.DownloadFile(AutomationAPIURL, tempZipFile)
            End Using

            Dim extractFolder As String = Path.Combine(g_DriverDirectory, "chrome")

            If (Directory.Exists(extractFolder)) Then
                ' The old folder is deleted only when no chromedriver process of any origin is
                ' running, because a running executable cannot be removed.
                If IsDriverRunning("chromedriver") = False Then
                    Directory.Delete(extractFolder, True)
                    CreateLogFile("File Delete successfully" & vbCrLf)
                Else
                    ' When the old driver is in use, the new zip is thrown away and the existing
                    ' folder is left untouched.
                    File.Delete(tempZipFile)
                    CreateLogFile("Driver Exe File already used by other prcoess" & vbCrLf)
                    DownloadAndExtractChromeDriver = False
                    Exit Function
                End If

            End If

            Directory.CreateDirectory(extractFolder)

            ' The zip is extracted into a new, empty folder, so no files from an older driver
            ' remain.
            ExtractDriverFlat(tempZipFile, extractFolder)
            CreateLogFile("ExtractedToDirectory" & vbCrLf)
            File.Delete(tempZipFile)

        Catch webEx As WebException
            HandleWebException(errNumber, webEx, tmpErrMsg)
            CreateLogFile("WebException Error in DownloadAndExtractChromeDriver Function :  " & tmpErrMsg & vbCrLf)

            DownloadAndExtractChromeDriver = False
        Catch ex As Exception
            CreateLogFile("Exception Error In DownloadAndExtractChromeDriver function = " & ex.Message & vbCrLf)
            DownloadAndExtractChromeDriver = False
        End Try
    End Function

    ''' <summary>
    ''' The extension is stripped because process names have none. "chromedriver.exe" and
    ''' "chromedriver" both give True when any process of that name is running.
    ''' </summary>
    Public Function IsDriverRunning(ByVal driverExeName As String) As Boolean
        Dim processName As String = Path.GetFileNameWithoutExtension(driverExeName)
        Return Process.GetProcessesByName(processName).Length > 0
    End Function

    ''' <summary>
    ''' Writes every file entry directly into p_ExtractTo, dropping the folder structure of the zip,
    ''' so the driver executable ends up at the fixed path the class expects. If two entries share a
    ''' file name, the later one overwrites the earlier.
    ''' </summary>
    Private Sub ExtractDriverFlat(ByVal p_zipPath As String, p_ExtractTo As String)

        Using archive As ZipArchive = ZipFile.OpenRead(p_zipPath)
            For Each entry As ZipArchiveEntry In archive.Entries

                ' Entries for folders have an empty Name and are skipped.
                If Not String.IsNullOrEmpty(entry.Name) Then
                    Dim destinationPath As String = Path.Combine(p_ExtractTo, entry.Name)
                    entry.ExtractToFile(destinationPath, True)
                End If
            Next
        End Using

    End Sub

    ''' <summary>
    ''' Runs the driver with "--version", reads its standard output and compares the extracted
    ''' version with the browser version as exact strings. A missing file or any error gives False,
    ''' which leads the callers to download a new driver.
    ''' </summary>
    Private Function IsDriverCompatible(ByVal p_DriverExePath As String, ByVal p_BrowserFullVersion As String) As Boolean

        Dim driverFullVersion As String = ""
        Try

            If File.Exists(p_DriverExePath) Then

                Dim versionInfoProcess As New Process()
                versionInfoProcess.StartInfo.FileName = p_DriverExePath
                versionInfoProcess.StartInfo.Arguments = "--version"
                versionInfoProcess.StartInfo.UseShellExecute = False
                versionInfoProcess.StartInfo.RedirectStandardOutput = True
                versionInfoProcess.StartInfo.CreateNoWindow = True

                versionInfoProcess.Start()
                ' All output is read before WaitForExit, so the process cannot block on a full
                ' output buffer while this method waits for it.
                Dim output As String = versionInfoProcess.StandardOutput.ReadToEnd()
                CreateLogFile("output = " & output & vbCrLf)


                ' -- Earlier version >= 114
                '    OutputData : ChromeDriver 114.0.5735.90(a11c84dcc6a4a48ed9d4f26a3f57f3b682b8212d-refs/branch-heads/5735@#625)
                '    Expected Output : 114.0.5735.90

                ' -- Latest version >= 115
                '    OutputData : "ChromeDriver 115.0.5790.75 (9d6929f41ea4c975d2f37656da2a71c9bf555272-refs/branch-heads/5790@{#1143})"
                '    Expected Output : 115.0.5790.75

                versionInfoProcess.WaitForExit()
                versionInfoProcess.Dispose()

                ' The output is split on single spaces, and the trailing line break stays attached
                ' to the last word.
                Dim parts As String() = output.Split(" "c)

                ' With three words the version is the second. For example, "ChromeDriver
                ' 115.0.5790.75 (…)" gives "115.0.5790.75". With five words the fourth is taken.
                ' Any other count leaves the version empty, so the comparison fails.
                If parts.Length = 3 Then
                    driverFullVersion = parts(1).Trim()
                ElseIf parts.Length = 5 Then
                    driverFullVersion = parts(3).Trim()
                End If

                CreateLogFile("driver exe FullVersion = " & driverFullVersion & vbCrLf)

                Return driverFullVersion = p_BrowserFullVersion
            Else
                CreateLogFile("Driver.exe not found at path." & vbCrLf)
                Return False
            End If

        Catch ex As Exception
            CreateLogFile("Error In IsDriverCompatible Function = " & ex.Message & vbCrLf)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Edge counterpart of DownloadChromeDriver. It uses the full version from the registry for
    ''' both the compatibility check and the download, with no major-version lookup. If Edge is not
    ''' found, or the download fails, it sets the message and ERR_INVALID_BROWSER.
    ''' </summary>
    Private Function DownloadEdgeDriver(ByVal p_ICOl As Object, ByRef p_ErrMsg As String, ByRef p_ErrCode As Integer) As Boolean
        DownloadEdgeDriver = False
        Dim edgeVersion As String = ""

        Try

            If GetInstalledEdgeVersion(edgeVersion, p_ErrMsg) Then
                CreateLogFile("edgeVersion = " & edgeVersion & vbCrLf)

                ' As with Chrome, Or evaluates both sides, and a missing executable makes
                ' IsDriverCompatible return False.
                If Not File.Exists(m_EdgeDriverExePath) Or Not IsDriverCompatible(m_EdgeDriverExePath, edgeVersion) Then
                    DownloadEdgeDriver = DownloadAndExtractEdgeDriver(p_ICOl, edgeVersion)

                    If Not DownloadEdgeDriver Then
                        p_ErrMsg = "Kindly update your Microsoft Edge to use this feature."
                        p_ErrCode = ERR_INVALID_BROWSER
                    End If

                Else
                    DownloadEdgeDriver = True
                    CreateLogFile("Matching EdgeDriver already exists. No need to download Again." & vbCrLf)
                End If
            Else
                p_ErrMsg = "To use this feature kindly install Microsoft Edge."
                p_ErrCode = ERR_INVALID_BROWSER
            End If

        Catch ex As Exception
            p_ErrMsg = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Compares the file-version resource of the Edge driver at m_EdgeDriverExePath with
    ''' p_FullVersion as exact strings, without running the executable. It returns False when the
    ''' file is missing or reading the version fails.
    ''' </summary>
    Private Function IsEdgeDriverCompatible(ByVal p_driverExePath As String, p_FullVersion As String) As Boolean
        Try

            If File.Exists(m_EdgeDriverExePath) Then
                Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(m_EdgeDriverExePath)
                CreateLogFile("versionInfo.FileVersion = " & versionInfo.FileVersion & vbCrLf)
                Dim FullVersion As String = versionInfo.FileVersion

                CreateLogFile("driver exe FullVersion = " & FullVersion & vbCrLf)

                Return FullVersion = p_FullVersion
            Else
                CreateLogFile("EdgeDriver.exe not found at path." & vbCrLf)
                Return False
            End If

        Catch ex As Exception
            CreateLogFile("Error In IsDriverCompatible Function = " & ex.Message & vbCrLf)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same steps as the Chrome download, using the Edge constant, "edgedriver.zip" and the "edge"
    ''' subfolder. Unlike the Chrome version it does not check for running driver processes. If a
    ''' file in the old folder is in use, Directory.Delete throws and the method returns False.
    ''' </summary>
    Private Function DownloadAndExtractEdgeDriver(ByVal p_ICOl As Object, p_Fullversion As String) As Boolean
        Dim AutomationAPIURL As String = ""
        Dim errNumber As Integer
        Dim tmpErrMsg As String = ""
        Dim col As Collection

        Try
            DownloadAndExtractEdgeDriver = True

            FlushCol(col)

            col.Add(p_ICOl(3))
            col.Add(CONFIG_GST_AUTO_EDGE_BROWSER_URL)

            If Not Directory.Exists(g_DriverDirectory) Then
                Directory.CreateDirectory(g_DriverDirectory)
            End If

            ' This switches the whole process to TLS 1.2 for later ServicePointManager-based
            ' connections, not only for this download.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            GetAutomationAPIURLFromGWS(AutomationAPIURL, p_ICOl(4), col, tmpErrMsg, p_Fullversion)

            Dim tempZipFile As String = Path.Combine(g_DriverDirectory, "edgedriver.zip")

            CreateLogFile("DriverDirectory = " & g_DriverDirectory & vbCrLf)
            CreateLogFile("zipUrl = " & AutomationAPIURL & vbCrLf)


            Using webClient As New WebClient()
                webClient.DownloadFile(AutomationAPIURL, tempZipFile)
            End Using

            Dim extractFolder As String = Path.Combine(g_DriverDirectory, "edge")

            If (Directory.Exists(extractFolder)) Then
                Directory.Delete(extractFolder, True)
                CreateLogFile("File Delete successfully")
            End If

            Directory.CreateDirectory(extractFolder)

            ExtractDriverFlat(tempZipFile, extractFolder)
            CreateLogFile("ExtractedToDirectory" & vbCrLf)
            File.Delete(tempZipFile)

        Catch webEx As WebException
            HandleWebException(errNumber, webEx, tmpErrMsg)
            CreateLogFile("WebException Error in DownloadAndExtractEdgeDriver Function :  " & tmpErrMsg & vbCrLf)
            DownloadAndExtractEdgeDriver = False
        Catch ex As Exception
            CreateLogFile("Exception Error In DownloadAndExtractEdgeDriver function = " & ex.Message & vbCrLf)
            DownloadAndExtractEdgeDriver = False

        End Try
    End Function

    ''' <summary>
    ''' Only the current-user registry location is read. It returns True with the version when the
    ''' value exists, and False otherwise, with p_ErrMsg set only when reading the registry throws.
    ''' </summary>
    Private Function GetInstalledEdgeVersion(ByRef p_FullVersion As String, ByRef p_ErrMsg As String) As Boolean
        Dim IsEdgeInstalled As Boolean = False
        Try
            Dim value As String = Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Edge\BLBeacon", "version", Nothing)
            If value IsNot Nothing Then
                p_FullVersion = value.ToString()
                IsEdgeInstalled = True
            End If
        Catch ex As Exception
            p_ErrMsg = ex.Message
        End Try

        Return IsEdgeInstalled
    End Function

    ''' <summary>
    ''' Loads the GST home page in the shared browser, adds every saved cookie, reloads, and reports
    ''' False if the login link is visible. It starts as True, so a page without a visible login
    ''' link counts as a live session. Any exception gives False.
    ''' </summary>
    Public Function ChkUserSessionExist(ByVal p_Cookiesdict As Object, p_SelectedBrowser As Integer) As Boolean
        ChkUserSessionExist = True
        Try
            CreateDriverObject(p_SelectedBrowser)
            ' Selenium only accepts cookies for the domain currently loaded, so the site is opened
            ' before any cookie is added.
            g_driver.Navigate().GoToUrl("https://www.gst.gov.in/")

            Dim d_Keys
            Dim d_Key

            If p_Cookiesdict IsNot Nothing Then
                d_Keys = p_Cookiesdict.Keys()

                For Each d_Key In d_Keys
                    Dim cookieName = d_Key.ToString()
                    Dim cookieValue = p_Cookiesdict.Item(d_Key)
                    ' Cookies are made with only a name and value, so they take the current page's
                    ' domain and the default path.
                    Dim cookie As New OpenQA.Selenium.Cookie(cookieName, cookieValue.ToString())
                    g_driver.Manage().Cookies.AddCookie(cookie)
                Next
            End If

            ' The reload makes the site read the added cookies.
            g_driver.Navigate().Refresh()
            Thread.Sleep(500)

            ' Looks for the login link at a fixed position in the header. If the layout changes,
            ' nothing is found and the session is reported as live.
            Dim loginLinks As ReadOnlyCollection(Of IWebElement) = g_driver.FindElements(By.XPath("/html/body/div[1]/header/div[2]/div/div/ul/li[2]/a"))
            If loginLinks.Count > 0 Then
                If loginLinks(0).Displayed Then
                    Return False
                End If
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Starts a headless Chrome or Edge only when g_driver is Nothing, so repeated calls reuse the
    ''' existing browser. The driver service runs from the subfolder that the download routines
    ''' fill.
    ''' </summary>
    Private Sub CreateDriverObject(p_SelectedBrowser As Integer)
        If g_driver Is Nothing Then

            If p_SelectedBrowser = BROWSER_CHROME Then
                Dim chromeoptn As New ChromeOptions()

                CreateLogFile("Created chrome NewOption" & vbCrLf)

                ' Download preferences are set only in online mode: files go to g_AppPathForExport
                ' without a prompt.
                If g_BusyOnlineMode Then
                    chromeoptn.AddUserProfilePreference("download.default_directory", g_AppPathForExport)
                    chromeoptn.AddUserProfilePreference("download.prompt_for_download", False)
                    chromeoptn.AddUserProfilePreference("profile.default_content_settings.popups", 0)
                    chromeoptn.AddUserProfilePreference("download.directory_upgrade", True)
                    chromeoptn.AddUserProfilePreference("safebrowsing.enabled", True)
                End If

                ' Uses the executable placed in g_DriverDirectory\chrome by
                ' DownloadAndExtractChromeDriver, not one found on the system path.
                Dim service As ChromeDriverService = ChromeDriverService.CreateDefaultService(g_DriverDirectory & "\chrome")

                CreateLogFile("Created chrome Default services" & vbCrLf)

                service.HideCommandPromptWindow = True

                ' The browser runs without a window. The remaining switches turn off GPU use,
                ' sandboxing, shared-memory use and background throttling, and reduce log output.
                chromeoptn.AddArgument("--headless=new")
                chromeoptn.AddArgument("--disable-gpu")
                chromeoptn.AddArgument("--no-sandbox")
                chromeoptn.AddArgument("--disable-dev-shm-usage")
                chromeoptn.AddArgument("--disable-background-timer-throttling")
                chromeoptn.AddArgument("--disable-backgrounding-occluded-windows")
                chromeoptn.AddArgument("--disable-renderer-backgrounding")
                chromeoptn.AddArgument("--log-level=3")

                CreateLogFile("chrome Option Added" & vbCrLf)

                g_driver = New ChromeDriver(service, chromeoptn)
                CreateLogFile("chrome Launched" & vbCrLf)

            ElseIf p_SelectedBrowser = BROWSER_EDGE Then

                Dim edgeoptn As New EdgeOptions()

                CreateLogFile("Created Edge NewOption" & vbCrLf)

                If g_BusyOnlineMode Then
                    edgeoptn.AddUserProfilePreference("download.default_directory", g_AppPathForExport)
                    edgeoptn.AddUserProfilePreference("download.prompt_for_download", False)
                    edgeoptn.AddUserProfilePreference("profile.default_content_settings.popups", 0)
                    edgeoptn.AddUserProfilePreference("download.directory_upgrade", True)
                    edgeoptn.AddUserProfilePreference("safebrowsing.enabled", True)
                End If

                Dim service As EdgeDriverService = EdgeDriverService.CreateDefaultService(g_DriverDirectory & "\edge")

                CreateLogFile("Created Edge Default services" & vbCrLf)

                service.HideCommandPromptWindow = True

                edgeoptn.AddArgument("--headless=new")
                edgeoptn.AddArgument("--disable-gpu")
                edgeoptn.AddArgument("--no-sandbox")
                edgeoptn.AddArgument("--disable-dev-shm-usage")
                edgeoptn.AddArgument("--disable-background-timer-throttling")
                edgeoptn.AddArgument("--disable-backgrounding-occluded-windows")
                edgeoptn.AddArgument("--disable-renderer-backgrounding")
                edgeoptn.AddArgument("--log-level=3")

                CreateLogFile("Edge Option Added" & vbCrLf)

                g_driver = New EdgeDriver(service, edgeoptn)
                CreateLogFile("edge Launched" & vbCrLf)

            End If

            ' Maximizing gives headless pages a desktop-sized window.
            g_driver.Manage().Window.Maximize()
            CreateLogFile("Driver Object created Successfully" & vbCrLf)

        End If

    End Sub

    ''' <summary>
    ''' Kills every chromedriver and msedgedriver process on the machine, including ones this class
    ''' did not start. Each failure is logged and the loop continues with the next process.
    ''' </summary>
    Public Sub StopRunningBrowserDrivers()
        Dim processNames As String() = {"chromedriver", "msedgedriver"}
        For Each driverProcess In processNames

            Dim runningInstances As Process() = Process.GetProcessesByName(driverProcess)

            If runningInstances.Length = 0 Then
                CreateLogFile("No running process found for """ & driverProcess & """ in Task Manager." & vbCrLf)
                Continue For
            End If


            For Each proc As Process In runningInstances
                Try
                    ' The executable path is only read for the log. Reading another process's
                    ' module can fail, so that error is ignored and the placeholder text is kept.
                    Dim fPath As String = "[Access Denied or Not Available]"
                    Try
                        fPath = proc.MainModule.FileName
                    Catch ex As Exception
                    End Try

                    proc.Kill()
                    CreateLogFile("Running process """ & driverProcess & """ (ID: " & proc.Id & ") was found at path: " & fPath & ". It was successfully terminated from Task Manager.")


                Catch ex As Exception
                    ' A process that cannot be killed, for example because access is denied or it
                    ' has already exited, is logged, and the remaining processes are still
                    ' handled.
                    CreateLogFile("Failed to stop the running process """ & driverProcess & """ (ID: " & proc.Id & ") from Task Manager. Reason: " & ex.Message)

                End Try
            Next
        Next
    End Sub

End Class
