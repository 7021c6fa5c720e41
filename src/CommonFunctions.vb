' Helpers for a client that calls two HTTP services and records report-API usage.
' GetWebServiceURLForGWS or ReadBWSURLFromFile picks the endpoint, from a text file in DEBUG_MODE
' or a fixed URL otherwise. GetAPIRequestHeaders4GWS builds a GET request whose headers come from
' an app-details JSON string; GetAutomationAPIURLFromGWS and ValidateAppDetFromGWS send it and
' route any WebException through HandleWebException. Failures come back as False plus a ByRef
' message or a line appended to Info_log.txt, not as exceptions. The module also holds date and
' string conversions, a hex RC4 decoder, a newest-PDF lookup and an elevated RegAsm batch run that
' registers a COM DLL, all sharing module-level globals such as g_AppPathForExport.
Imports System.Net
Imports System.IO
Imports Newtonsoft.Json.Linq

Friend Module CommonFunctions

    ''' <summary>
    ''' Turns a WebException into a status code and message for the caller. When the server
    ''' answered, its HTTP status is copied and the response is closed to release the connection.
    ''' </summary>
    Public Sub HandleWebException(ByRef p_StatusCode As Integer, ByVal p_ex As System.Net.WebException, ByRef p_ErrMsg As String)
        If p_ex.Response IsNot Nothing Then
            Dim resp As HttpWebResponse = TryCast(p_ex.Response, HttpWebResponse)
            p_StatusCode = CType(resp.StatusCode, Integer)
            resp.Close()
        Else
            ' Without a response only a timeout sets a code; other failures, such as a refused
            ' connection, leave p_StatusCode at whatever value the caller passed in.
            If p_ex.Status = WebExceptionStatus.Timeout Then
                p_StatusCode = GWS_ERR_REQTIMEOUT
            End If
        End If
        ' The message is copied on every path, so callers can rely on p_ErrMsg even when no status
        ' code was set.
        p_ErrMsg = p_ex.Message
    End Sub


    ''' <summary>
    ''' Appends a timestamp, " : " and the text to Info_log.txt under g_AppPathForExport. No line
    ''' break is added, so callers end their text with vbCrLf to keep entries on separate lines.
    ''' </summary>
    Public Sub CreateLogFile(ByVal val As String)
        File.AppendAllText(g_AppPathForExport + "\Info_log.txt", Now & " : " & val)
    End Sub


    ''' <summary>
    ''' Creates a fresh GET request for p_GWSUrl and copies fields of the app-details JSON into
    ''' same-named headers; only the GSTIN header reads from a differently named key, CompGSTIN. The
    ''' request is returned through the ByRef parameter so callers can add more headers before
    ''' sending.
    ''' </summary>
    Public Sub GetAPIRequestHeaders4GWS(ByRef p_Request As HttpWebRequest, ByVal p_AppValidateDetJSONStr As String, ByVal p_GWSUrl As String)
        Dim dtar As JObject
        Try
            dtar = JObject.Parse(p_AppValidateDetJSONStr)
            'enable all tls 12 protocol 
            System.Net.ServicePointManager.SecurityProtocol = 3072
            p_Request = DirectCast(WebRequest.Create(p_GWSUrl), HttpWebRequest)
            p_Request.ContentLength = 0
            p_Request.Method = "GET"
            p_Request.ContentType = "application/json"
            ' The timeout is in milliseconds, so a request may wait up to 150 seconds before
            ' GetResponse raises a timeout WebException.
            p_Request.Timeout = 150000

            ' Each JToken is turned into header text by implicit conversion when it is assigned.
            p_Request.Headers("GSTIN") = dtar("CompGSTIN")
            p_Request.Headers("APIVersion") = dtar("APIVersion")
            p_Request.Headers("AppSerialNo") = dtar("AppSerialNo")
            p_Request.Headers("AppCompID") = dtar("AppCompID")
            p_Request.Headers("AppModel") = dtar("AppModel")
            p_Request.Headers("AppVersion") = dtar("AppVersion")
            p_Request.Headers("AppValidityDate") = dtar("AppValidityDate")
            p_Request.Headers("IPAddress") = dtar("IPAddress")
            p_Request.Headers("HDDNoOld") = dtar("HDDNoOld")
            p_Request.Headers("HDDNoNew") = dtar("HDDNoNew")
            p_Request.Headers("MachineIDOld") = dtar("MachineIDOld")
            p_Request.Headers("MachineIDNew") = dtar("MachineIDNew")
            p_Request.Headers("IPInfo") = dtar("IPInfo")
            p_Request.Headers("WindowsUserName") = dtar("WindowsUserName")
            p_Request.Headers("ComputerName") = dtar("ComputerName")
            p_Request.Headers("RunningInRDP") = dtar("RunningInRDP")
            p_Request.Headers("ClientIP") = dtar("ClientIP")
            p_Request.Headers("RouterIP") = dtar("RouterIP")
            p_Request.Headers("AppCode") = dtar("AppCode")
            p_Request.Headers("AppSecret") = dtar("AppSecret")
            p_Request.Headers("SubscriptionID") = dtar("SubscriptionID")
            p_Request.Headers("SubscriptionExpDate") = dtar("SubscriptionExpDate")
            p_Request.Headers("IsVPN") = dtar("IsVPN")
            p_Request.Headers("VPNServiceName") = dtar("VPNServiceName")
        Catch ex As Exception
            Dim ErrMsg As String = ex.Message
            CreateLogFile("Error In GetAPIRequestHeaders4GWS Function : " & ErrMsg & vbCrLf)

        End Try
    End Sub

    ''' <summary>
    ''' Empty the existing COLL and create New
    ''' </summary>
    ''' <param name="p_Col"></param>
    ''' <remarks></remarks>
    Public Sub FlushCol(ByRef p_Col As Collection)
        ' The ByRef parameter lets the caller's variable receive the new empty instance. Any other
        ' variable still pointing at the old Collection keeps its items, because nothing is
        ' removed from it.
        p_Col = Nothing
        p_Col = New Collection
    End Sub

    ''' <summary>
    ''' Asks the service for an automation API URL. Returns True only when the service replies 200
    ''' with a success status, and then writes the URL into p_AutomationAPIUrl; otherwise p_ErrMsg
    ''' carries the reason.
    ''' </summary>
    Public Function GetAutomationAPIURLFromGWS(ByRef p_AutomationAPIUrl As String _
                                        , ByVal p_AppValidateDetJSONStr As String _
                                        , p_ICol As Collection _
                                        , ByRef p_ErrMsg As String _
                                        , Optional p_BrowserVersion As String = "") As Boolean
        ' VB Collections are 1-based: item 1 must be the service URL and item 2 the report id.
        ' These reads sit outside the Try block, so a short collection or a non-numeric id throws
        ' to the caller.
        Dim gwsurl As String = CStr(p_ICol.Item(1))
        Dim reportId As Integer = CInt(p_ICol.Item(2))
        Dim Request As HttpWebRequest = Nothing
        Dim Response As HttpWebResponse
        GetAutomationAPIURLFromGWS = False
        Try
            GetAPIRequestHeaders4GWS(Request, p_AppValidateDetJSONStr, gwsurl)
            'Set the remaining Headers
            Request.Headers("ReportId") = CStr(reportId)
            Request.Headers("BrowserFullversion") = p_BrowserVersion
            ' GetResponse raises WebException for HTTP error statuses, so the Else branch below
            ' only sees a status that is not 200 but did not raise.
            Response = DirectCast(Request.GetResponse(), HttpWebResponse)

            If Response.StatusCode = HttpStatusCode.OK Then
                Dim responsStream As Stream = Response.GetResponseStream()
                Dim responseReader As StreamReader = New StreamReader(responsStream)
                Dim s As String = responseReader.ReadToEnd()
                Dim jb As JObject = JObject.Parse(s)
                If CStr(jb("status")) = GWS_RESPONSE_STATUS_SUCCESS Then
                    ' The URL is read from the data.response.url path of the JSON. If a node is
                    ' missing, the resulting exception falls to the general Catch and is logged.
                    p_AutomationAPIUrl = jb("data")("response")("url").ToString()
                    GetAutomationAPIURLFromGWS = True
                Else
                    p_ErrMsg = CStr(jb("errorMessage"))
                    GetAutomationAPIURLFromGWS = False
                End If
                responseReader.Close() : responseReader.Dispose()
                responsStream.Close() : responsStream.Dispose()
            Else
                p_ErrMsg = Response.StatusDescription
                GetAutomationAPIURLFromGWS = False
            End If

        Catch ex As WebException
            ' The status code is discarded here; only the message reaches the caller.
            Dim statusCode As Integer
            HandleWebException(statusCode, ex, p_ErrMsg)
        Catch ex As Exception
            p_ErrMsg = ex.Message
            CreateLogFile("Error In GetAutomationAPIURLFromGWS Function :" & p_ErrMsg & vbCrLf)
        Finally
            ' Closing in Finally releases the connection on success, on a failure status and after
            ' an exception alike.
            If Response IsNot Nothing Then Response.Close()
            Request = Nothing
            Response = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reports one report-API call to the usage service, with every value sent as a header of a
    ''' POST that has no body. App identity comes from the global g_AppValidateDetJSONStr and the
    ''' call details from p_udtDet. Returns True unless the service answers "F", replies with a
    ''' status other than 200, or an exception occurs.
    ''' </summary>
    Public Function UpdateReportAPIUsageSumCounter(p_udtDet As UdtReportAPIUsage) As Boolean
        Dim AppDet As JObject

        Try
            AppDet = JObject.Parse(g_AppValidateDetJSONStr)
            UpdateReportAPIUsageSumCounter = False
            Dim webSerURL As String = ReadBWSURLFromFile()
            ' An empty URL happens in DEBUG_MODE when BWSURL.txt is missing, so the call stops
            ' before any request is made.
            If BlankStr(webSerURL) Then
                UpdateReportAPIUsageSumCounter = False
                p_udtDet.ErrMsg = "Not able to connect to server"
                Exit Function
            End If

            Dim request As HttpWebRequest
            request = DirectCast(WebRequest.Create(webSerURL), HttpWebRequest)
            request.ContentLength = 0
            request.Method = "POST"
            request.ContentType = "text/plain"

            'set headers
            request.Headers("SC") = "24"
            request.Headers("GSTIN") = AppDet("CompGSTIN")
            request.Headers("AppSerialNo") = AppDet("AppSerialNo")
            request.Headers("AppCompID") = AppDet("AppCompID")
            request.Headers("AppModel") = AppDet("AppModel")
            request.Headers("AppVersion") = AppDet("AppVersion")
            request.Headers("AppExpiryDate") = AppDet("AppValidityDate")
            request.Headers("AppCode") = AppDet("AppCode")
            request.Headers("SubscriptionID") = AppDet("SubscriptionID")
            request.Headers("ReportId") = CStr(p_udtDet.ReportID)
            request.Headers("ReportSubType") = p_udtDet.ReportSubType
            request.Headers("ReportFormat") = p_udtDet.ReportFormat
            ' The date is sent as day, short month name and four-digit year, as built by
            ' GetDate2strUniversal.
            request.Headers("RepDate") = GetDate2strUniversal(Now.Date)
            request.Headers("TotalValue") = 0
            request.Headers("APIVersion") = "1"
            request.Headers("APIStatus") = p_udtDet.APIStatus
            request.Headers("GSPCode") = CStr(GSP_AUTOMATION)
            request.Headers("ErrCode") = p_udtDet.ErrCode
            request.Headers("ErrMessage") = p_udtDet.ErrMsg

            Dim Response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
            'to know the response type
            If Response.StatusCode = HttpStatusCode.OK Then
                Dim responsStream As Stream = Response.GetResponseStream()
                Dim responseReader As StreamReader = New StreamReader(responsStream)
                ' Only a body of exactly "F" counts as a failure, and its reason is read from the
                ' ErrDesc response header. Any other body, including an empty one, counts as
                ' success.
                If responseReader.ReadToEnd() = "F" Then
                    'check for the Headers to capture the error reason from BWS service 
                    UpdateReportAPIUsageSumCounter = False
                    p_udtDet.ErrMsg = CStr(Response.Headers("ErrDesc"))
                Else
                    UpdateReportAPIUsageSumCounter = True
                End If
                responseReader.Close() : responseReader.Dispose()
                responsStream.Close() : responsStream.Dispose()
            Else
                UpdateReportAPIUsageSumCounter = False
            End If
        Catch ex As Exception
            ' WebExceptions from error statuses end up here as well, so every failure returns
            ' False rather than throwing.
            UpdateReportAPIUsageSumCounter = False
            p_udtDet.ErrMsg = ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Returns False only when TrackBWS.txt holds a line that equals "NO" in any letter case, or
    ''' when reading the file fails. If the file is missing, the result stays True.
    ''' </summary>
    Private Function CheckIfBWSTrackingReq() As Boolean
        CheckIfBWSTrackingReq = True

        Try

            Dim aFileName As String = "C:\SecurityFiles\GWS\TrackBWS.txt"
            Dim tsC As StreamReader
            If FileIO.FileSystem.FileExists(aFileName) Then
                tsC = New StreamReader(aFileName, System.Text.Encoding.Default)
                While Not tsC.EndOfStream
                    If UCase(tsC.ReadLine) = "NO" Then
                        CheckIfBWSTrackingReq = False
                    End If
                End While
                CloseTextStreamReader(tsC)
            End If
        Catch ex As Exception
            CheckIfBWSTrackingReq = False
        End Try
    End Function

    ''' <summary>
    ''' In DEBUG_MODE the URL is the first line of BWSURL.txt, or "" if that file is missing;
    ''' otherwise it is the fixed address below.
    ''' </summary>
    Public Function ReadBWSURLFromFile() As String

        Dim webSerURL As String = ""
        Dim burlFile As String = ""
        If DEBUG_MODE Then
            burlFile = "C:\SecurityFiles\GWS\BWSURL.txt"
            If FileIO.FileSystem.FileExists(burlFile) Then
                Dim tsC As StreamReader
                tsC = New StreamReader(burlFile, System.Text.Encoding.Default)
                webSerURL = tsC.ReadLine
                tsC.Close() : tsC.Dispose()
            End If
        Else
            webSerURL = "http://bws.example/BWSServices.ashx?"
        End If

        Return webSerURL
    End Function

    ''' <summary>
    ''' Errors while closing are swallowed so that closing never throws into the caller.
    ''' </summary>
    Private Sub CloseTextStreamReader(ByVal p_TS As StreamReader)
        Try
            p_TS.Close()
            p_TS.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds "d MMM yyyy"-style text without padding: day 5 of month 3 gives "5 Mar" followed by
    ''' the year. The month abbreviation comes from the current culture.
    ''' </summary>
    Public Function GetDate2strUniversal(ByVal p_Date As Date) As String

        Dim strDate As String
        Dim lDay As Integer = DateAndTime.Day(p_Date)
        Dim lMonth As String = DateAndTime.MonthName(DateAndTime.Month(p_Date), True)
        Dim lYear As String = DateAndTime.Year(p_Date)

        strDate = CStr(lDay) & " " & lMonth & " " & lYear
        Return strDate
    End Function

    Public Function BlankStr(ByVal p_str As String) As Boolean

        ' VB's Trim returns "" for Nothing, so Nothing, "" and whitespace-only strings all count
        ' as blank.
        If Trim(p_str) = "" Then
            BlankStr = True
        Else
            BlankStr = False
        End If
    End Function

    ''' <summary>
    ''' Returns the full path of the most recently written .pdf, or "" if there is none. In
    ''' g_BusyOnlineMode it searches g_AppPathForExport instead of the user's Downloads folder.
    ''' </summary>
    Public Function GetLatestDownloadedFilePath() As String
        Try
            ' Usually files like those download are saved in this downloads folder.
            Dim downloadFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\Downloads"

            If g_BusyOnlineMode Then
                downloadFolder = g_AppPathForExport
                CreateLogFile("downloadFolder Path :" & downloadFolder & vbCrLf)
            End If


            ' Get all .pdf files from the Downloads folder (top directory only).
            Dim pdfFiles = Directory.GetFiles(downloadFolder, "*.pdf", SearchOption.TopDirectoryOnly)
            If pdfFiles.Length = 0 Then Return ""

            ' Order the .pdf files by descending (latest) modified date.
            Dim latestFile = pdfFiles.OrderByDescending(Function(f) File.GetLastWriteTime(f)).First()
            CreateLogFile("latestFile Path :" & latestFile & vbCrLf)
            Return latestFile
        Catch ex As Exception
            CreateLogFile("Error :" & ex.Message & vbCrLf)
            ' On failure the result is "Error: " followed by the message rather than a path, so
            ' callers must check for that prefix before using the value as a file name.
            Return "Error: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Decrypts the hex response and splits it on ";". The first field goes to p_SC, with 0 if it
    ''' is not numeric, and the second to p_ServDate, with the zero date if it cannot be parsed. The
    ''' Object return value is never assigned, so only the ByRef outputs carry results.
    ''' </summary>
    Public Function GetAppDetFromRespStr(ByVal p_RespStr As String, _
                                ByRef p_SC As Integer, _
                                ByRef p_ServDate As Date) As Object
        Dim colData() As String
        Dim decryptStr As String
        decryptStr = RC4DecryptFromHex(p_RespStr, "")
        colData = Split(decryptStr, ";")
        p_SC = Text2Int(colData(0))
        ' A decrypted string without ";" has no second field, so this index throws.
        ' ValidateAppDetFromGWS catches that in its general handler.
        p_ServDate = GetUniversalDateStr2Date(colData(1))

    End Function
    ''' <summary>
    ''' Implements RC4: hex text becomes bytes, a 256-entry state table is shuffled with the key,
    ''' and each byte is XORed with the next keystream byte. Because XOR is its own inverse, the
    ''' same steps also encrypt.
    ''' </summary>
    Public Function RC4DecryptFromHex(ByVal hexCipher As String, ByVal StrKey As String) As String
        Dim sBox(255) As Integer, Cipher() As Byte, KeyB() As Byte, KeyL As Long, T As Long, J As Long, TT As Long, Temp As Integer, K As Long
        Cipher = HexToBytes(hexCipher)
        KeyB = System.Text.Encoding.Default.GetBytes(StrKey)
        KeyL = UBound(KeyB) - LBound(KeyB) + 1
        For T = 0 To 255
            sBox(T) = T
        Next T
        J = 0 : T = 0
        For T = 0 To 255
            ' Key scheduling: J accumulates the table entry plus the key byte, cycling through the
            ' key with T Mod KeyL, and then entries T and J are swapped.
            J = (J + sBox(T) + KeyB(T Mod KeyL)) Mod 256
            Temp = sBox(T) : sBox(T) = sBox(J) : sBox(J) = Temp
        Next T
        T = 0 : J = 0
        ' Keystream generation: T steps by one and J adds sBox(T), both mod 256, then the two
        ' entries are swapped, and their sum mod 256 selects the byte that is XORed in.
        For K = 0 To UBound(Cipher)
            T = (T + 1) Mod 256
            J = (J + sBox(T)) Mod 256
            Temp = sBox(T) : sBox(T) = sBox(J) : sBox(J) = Temp
            TT = (sBox(T) + sBox(J)) Mod 256
            Cipher(K) = Cipher(K) Xor sBox(TT)
        Next K
        ' The bytes are read back as text in the system's default ANSI code page, so the result
        ' depends on the machine's locale.
        RC4DecryptFromHex = System.Text.Encoding.Default.GetString(Cipher)
    End Function
    ''' <summary>
    ''' Reads two hex characters per byte. For example, "4A" becomes "&amp;H4A", which converts to
    ''' 74. An odd trailing character is ignored because the length is integer-divided by 2, and an
    ''' empty string yields an empty array.
    ''' </summary>
    Private Function HexToBytes(ByVal hex As String) As Byte()
        Dim L As Long, byt(Len(hex) \ 2 - 1) As Byte
        For L = 0 To UBound(byt)
            byt(L) = "&H" & Mid$(hex, 2 * L + 1, 2)
        Next L
        HexToBytes = byt
    End Function


    Public Function Text2Int(ByVal p_Text As String) As Integer

        ' CInt throws on text it can't convert; here that error is suppressed and the result
        ' becomes 0. For example, "abc" gives 0, while "12.6" rounds to 13.
        On Error Resume Next
        Text2Int = CInt(p_Text)
        If Err.Number > 0 Then
            Text2Int = 0
        End If
    End Function

    Public Function GetUniversalDateStr2Date(ByVal p_DateStr As String) As Date
        Try
            ' CDate parses according to the current culture. On failure, the zero date acts as a
            ' sentinel meaning "no date".
            GetUniversalDateStr2Date = CDate(p_DateStr)
        Catch ex As Exception
            GetUniversalDateStr2Date = GetZeroDate()
        End Try

    End Function

    Public Function GetZeroDate() As Date
        ' The year already has four digits, so Convert2Date applies no century adjustment here.
        GetZeroDate = Convert2Date(1, 1, 1900)

    End Function
    ''' <summary>
    ''' Builds the date by formatting the day, the full month name and the year as text and parsing
    ''' that with CDate.
    ''' </summary>
    Public Function Convert2Date(ByVal p_Day As Integer, ByVal p_Month As Integer, ByVal p_Year As Integer) As Date
        Dim strDay As String = CStr(p_Day)
        Dim strMonth As String = DateAndTime.MonthName(p_Month, False)
        Dim strYear As String = CStr(p_Year)
        Dim iTemp As Integer

        ' Years shorter than four digits use their first two digits with a cutoff of 80: 24
        ' becomes 2024, 95 becomes 1995, 5 becomes 2005, and 123 becomes 2012.
        If Len(strYear) < 4 Then
            iTemp = CInt(Left(strYear, 2))
            If iTemp < 80 Then
                iTemp = iTemp + 2000
            Else
                iTemp = iTemp + 1900
            End If

            strYear = CStr(iTemp)
        End If
        Convert2Date = CDate(strDay & " " & strMonth & " " & strYear)

    End Function

    ''' <summary>
    ''' Returns the service base URL; when a function name is given, it replaces the
    ''' "/GWSServices.ashx?" segment with "/" plus the lowercased name. In DEBUG_MODE the URL is the
    ''' whole text of GWSURL.txt, or "" when that file is missing, and then no substitution is made.
    ''' </summary>
    Public Function GetWebServiceURLForGWS(Optional p_GSTFunction As String = "") As String
        GetWebServiceURLForGWS = String.Empty
        Dim webSerURL As String = String.Empty
        Dim burlFile As String = "C:\SecurityFiles\GWS\GWSURL.txt"

        Try
            If DEBUG_MODE Then
                If File.Exists(burlFile) Then
                    webSerURL = File.ReadAllText(burlFile)
                End If
            Else
                webSerURL = "http://gws.example/GWSServices.ashx?"
            End If

            ' Modify the URL if a GST function is requested
            If Not String.IsNullOrWhiteSpace(webSerURL) AndAlso Not String.IsNullOrWhiteSpace(p_GSTFunction) Then

                ' For example, "validateappdetv2" turns "/GWSServices.ashx?" into
                ' "/validateappdetv2" and leaves the host part unchanged.
                webSerURL = webSerURL.Replace("/GWSServices.ashx?", "/" + LCase(p_GSTFunction))

            End If

            Return webSerURL

        Catch ex As Exception
            ' Fallback on exception
            webSerURL = "http://gws.example/GWSServices.ashx?"

            ' After any read error, the fixed URL is used with the same substitution, so the
            ' caller still receives a usable address.
            If Not String.IsNullOrWhiteSpace(webSerURL) AndAlso Not String.IsNullOrWhiteSpace(p_GSTFunction) Then

                webSerURL = webSerURL.Replace("/GWSServices.ashx?", "/" + LCase(p_GSTFunction))

            End If

            Return webSerURL

        End Try
    End Function


    ''' <summary>
    ''' Sends the app details to the validateappdetv2 endpoint. Returns True only when the decrypted
    ''' body reports 200 and its date equals the date in the SD response header.
    ''' </summary>
    Public Function ValidateAppDetFromGWS(ByVal p_AppValidateDetJSONStr As String, ByRef p_ErrMsg As String) As Boolean

        Dim Request As HttpWebRequest = Nothing
        Dim Response As HttpWebResponse

        Dim gwsurl As String
        gwsurl = GetWebServiceURLForGWS("validateappdetv2")
        ValidateAppDetFromGWS = False
        Try
            GetAPIRequestHeaders4GWS(Request, p_AppValidateDetJSONStr, gwsurl)
            'to execute the request
            Response = DirectCast(Request.GetResponse(), HttpWebResponse)
            'to know the response type
            If Response.StatusCode = HttpStatusCode.OK Then
                Dim responsStream As Stream = Response.GetResponseStream()
                Dim responseReader As StreamReader = New StreamReader(responsStream)
                Dim s As String = responseReader.ReadToEnd().ToString()

                Dim servDate As Date
                Dim sc As Integer
                Dim koutsc As Integer
                Dim outservDate As Date

                ' The server date arrives twice, in the SD header and inside the encrypted body;
                ' requiring the two to match is part of the success test.
                servDate = GetUniversalDateStr2Date(Response.Headers("SD"))
                GetAppDetFromRespStr(s, sc, outservDate)

                If sc = 200 Then
                    If servDate = outservDate Then
                        ValidateAppDetFromGWS = True
                    End If
                Else
                    ' On 400 the reason comes from the errMsg header. Other codes leave p_ErrMsg
                    ' unchanged while returning False.
                    If sc = 400 Then
                        koutsc = CInt(Response.Headers("errCode"))
                        p_ErrMsg = Response.Headers("errMsg")
                    End If
                End If
                responseReader.Close() : responseReader.Dispose()
                responsStream.Close() : responsStream.Dispose()
            Else
                p_ErrMsg = Response.StatusDescription
            End If
        Catch ex As WebException
            Dim statusCode As Integer
            HandleWebException(statusCode, ex, p_ErrMsg)
        Catch ex As Exception
            p_ErrMsg = ex.Message
        Finally
            Request = Nothing
            Response = Nothing
        End Try

    End Function

#Region "Register TDS,TCS Dlls"
    ''' <summary>
    ''' Ensures the WebServiceBase COM component can be created. If it can't, the component is
    ''' registered through an elevated RegAsm run and checked again. Returns False when
    ''' WebServiceBase.dll or RegAsm.exe is missing from g_DriverDirectory, when registration still
    ''' fails, or on an exception; p_errMsg is set only in the exception case.
    ''' </summary>
    Public Function RegisteredTDSTCSDLL(ByRef p_errMsg As String) As Boolean
        Try
            ' Set the path and DLL name
            Dim dllName As String = "WebServiceBase.ServiceBase"
            Dim dllPath As String = g_DriverDirectory

            ' Check if the DLL and RegAsm.exe exist in the path
            If FileIO.FileSystem.FileExists(Path.Combine(dllPath, "WebServiceBase.dll")) And FileIO.FileSystem.FileExists(Path.Combine(dllPath, "RegAsm.exe")) Then
                CreateLogFile("DLL and RegAsm found in path: " + dllPath)
                RegisteredTDSTCSDLL = True
                ' Check registration status
                Dim errMsg As String = ""
                If Not IsDLLRegistered(dllName, errMsg) Then
                    CreateLogFile("DLL not registered. Attempting to register")
                    ' Registration runs only when the first check fails, and the second check then
                    ' decides the result.
                    RegisterTdsTcsDLL(dllPath)
                    ' After registration, check again
                    If Not IsDLLRegistered(dllName, errMsg) Then
                        CreateLogFile("DLL registration failed after retry: " & errMsg)
                        RegisteredTDSTCSDLL = False
                    Else
                        CreateLogFile("DLL registered successfully after retry.")
                    End If
                Else
                    CreateLogFile("DLL already registered. " & DateTime.Now.ToString)
                End If
            End If
            Return RegisteredTDSTCSDLL
        Catch ex As Exception
            CreateLogFile("Error in CheckTDSTCSDLL: " & ex.Message)
            p_errMsg = ex.Message
            RegisteredTDSTCSDLL = False
        End Try
    End Function

    ''' <summary>
    ''' GetTypeFromProgID returns Nothing for an unknown ProgID, and CreateInstance then throws, so
    ''' any failure to create the object reads as "not registered". The created instance is only a
    ''' probe and is not kept.
    ''' </summary>
    Private Function IsDLLRegistered(ByVal p_DllName As String, ByRef p_ErrMsg As String) As Boolean
        Try
            ' Try creating an object instance
            Dim obj As Object = Activator.CreateInstance(Type.GetTypeFromProgID(p_DllName))
            Return True
        Catch ex As Exception
            ' If an exception is thrown, the DLL is not registered
            p_ErrMsg = "DLL (" & p_DllName & ") not registered: " & ex.Message
            Return False
        End Try
    End Function

    Private Sub RegisterTdsTcsDLL(ByVal p_Path As String)
        Try
            ' Rewrites the batch files first so that the file launched here always matches the
            ' current path.
            CreateTDSTCSDllBatchFile(p_Path)
            ' Temporary batch file that unregisters and registers the DLL with RegAsm.exe.
            Dim tempBatchFile As String = Path.Combine(p_Path, "tmpTDSTCS.bat")

            ' Create a ProcessStartInfo to execute the temporary batch file.
            Dim psi As New ProcessStartInfo() With {
            .FileName = tempBatchFile,
            .UseShellExecute = True,
            .Verb = "runas", ' Request elevation so the batch file runs as administrator
            .WorkingDirectory = p_Path,
            .WindowStyle = ProcessWindowStyle.Normal
        }

            ' Launch the batch file and wait for it, so that the caller's recheck sees its result.
            Process.Start(psi)?.WaitForExit()

        Catch ex As Exception
            ' If the user declines the elevation prompt, Process.Start throws and the error is
            ' only logged, so the caller's second registration check reports the failure.
            CreateLogFile("Error in RegisterTdsTcsDLL: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' This method creates the batch files that register and unregister the TDSTCS DLL.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateTDSTCSDllBatchFile(p_Path As String)
        Try
            ' Define file paths for the three batch files.
            Dim batchFilePath As String = Path.Combine(p_Path, "RegisterTDSTCS.bat")
            Dim unregBatchFilePath As String = Path.Combine(p_Path, "UnRegisterTDSTCS.bat")
            Dim tempBatchFilePath As String = Path.Combine(p_Path, "tmpTDSTCS.bat")

            ' Remove any existing files to ensure a fresh start.
            For Each filePath In New String() {tempBatchFilePath, batchFilePath, unregBatchFilePath}
                ' All three files are deleted first, so each run rewrites them with the current
                ' RegAsm path.
                If File.Exists(filePath) Then
                    File.Delete(filePath)
                End If
            Next

            ' Create the temporary batch file to run automatically in elevated mode.
            ' This file will attempt to unregister and then register the DLL.
            If Not File.Exists(tempBatchFilePath) Then
                Using sw As New StreamWriter(tempBatchFilePath, False)
                    ' The DLL is named without a path, so it resolves against the WorkingDirectory
                    ' that RegisterTdsTcsDLL sets. Unregistering first removes any earlier
                    ' registration before the fresh one.
                    sw.WriteLine(String.Format("""{0}"" WebServiceBase.dll /u /codebase /tlb", Path.Combine(p_Path, "RegAsm.exe")))
                    sw.WriteLine(String.Format("""{0}"" WebServiceBase.dll /codebase /tlb", Path.Combine(p_Path, "RegAsm.exe")))
                End Using
            End If

            ' Create the batch file for registration (for manual use).
            If Not File.Exists(batchFilePath) Then
                Using sw As New StreamWriter(batchFilePath, False)
                    sw.WriteLine(String.Format("""{0}"" WebServiceBase.dll /codebase /tlb", Path.Combine(p_Path, "RegAsm.exe")))
                    ' "pause" keeps the console window open for manual runs. The automatic file
                    ' has no pause, so WaitForExit in RegisterTdsTcsDLL can return.
                    sw.WriteLine("pause")
                End Using
            End If

            ' Create the batch file for unregistration (for manual use).
            If Not File.Exists(unregBatchFilePath) Then
                Using sw As New StreamWriter(unregBatchFilePath, False)
                    sw.WriteLine(String.Format("""{0}"" WebServiceBase.dll /u /codebase /tlb", Path.Combine(p_Path, "RegAsm.exe")))
                    sw.WriteLine("pause")
                End Using
            End If

        Catch ex As Exception
            ' If writing fails, the error is logged and RegisterTdsTcsDLL still tries to launch
            ' tmpTDSTCS.bat.
            CreateLogFile("Error in CreateTDSTCSDllBatchFile: " & ex.Message)
        End Try
    End Sub

#End Region

End Module
