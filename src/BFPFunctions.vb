' Wraps PAN validation and DLL-update checks behind a collection-based calling style: each public
' function reads positional inputs from p_ICol and writes results or an error message into p_OCol,
' returning True only on success. HTTP calls go to GWS endpoints from GetWebServiceURLForGWS, with
' headers set by GetAPIRequestHeaders4GWS, and JSON replies are judged by a status field and a
' data.response object. PAN validation first tries a stored GWS record, falls back to late-bound
' WebServiceBase COM objects, and saves DLL results back to GWS. Input positions used are 2
' license key, 3 captcha ID, 4 captcha text, 5 PAN, 6 TAN, 7 user ID, 8 password and 9 skip-search
' flag.
Option Explicit On
Option Infer On

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Holds no instance state besides the credential constants; every function builds its own requests
''' and COM objects on each call.
''' </summary>
Public Class BFPFunctions1
    ''' <summary>
    ''' Copied onto each PANRequest before ValidatePAN is called, both for the captcha fetch and for
    ''' the full validation.
    ''' </summary>
    Private Const WebTel_CDkey As String = "<CDKEY>"
    Private Const WebTel_ClientId As String = "<CLIENT_ID>"
    Private Const WebTel_ClientSec As String = "<CLIENT_SECRET>"


    ''' <summary>
    ''' Returns True only when GWS answers with the success status and a data.response object.
    ''' p_OCol then holds, in order, server DLL version, download URL, force-upgrade flag and server
    ''' error text; any of these is Nothing when its key is absent. On failure p_OCol holds one
    ''' error message or is empty.
    ''' </summary>
    Public Function CheckTDSTCSLatestDllInfo(p_ICol As Object, ByRef p_OCol As Object) As Boolean
        Dim lStrWSURL, lStrLicKey, lStrErr, lStrJsonRes As String
        Dim lOCol As New Collection
        Dim lReq As HttpWebRequest = Nothing
        Dim lResp As HttpWebResponse = Nothing
        lStrErr = "" : lStrJsonRes = ""
        CheckTDSTCSLatestDllInfo = False

        'Get WebServiceUrl for GWS Service & from INI File Info
        lStrWSURL = GetWebServiceURLForGWS("checklatestdllinfo")

        ' p_ICol is read by position; item 2 is the license key that GetAPIRequestHeaders4GWS puts
        ' on the request.
        lStrLicKey = p_ICol(2)
        CreateLogFile(lStrWSURL)
        Try
            ' lReq is Nothing until this call fills it; the header assignment and GetResponse
            ' below depend on that.
            GetAPIRequestHeaders4GWS(lReq, lStrLicKey, lStrWSURL)

            'Send Current installed Dll Version on Client Machine
            lReq.Headers("DllVerOnClientMachine") = GetDllVeronClientMachine()
            'Send Http Request to get Response
            lResp = lReq.GetResponse()

            ' HttpWebRequest.GetResponse raises WebException for error statuses such as 404 or
            ' 500, so those end in the Catch with the exception text rather than in the Else
            ' branch below.
            Using lResp
                CreateLogFile(lResp.StatusCode)
                ' Check the response status code
                If lResp.StatusCode = HttpStatusCode.OK Then
                    ' Get the response stream
                    Using lSR As New StreamReader(lResp.GetResponseStream())
                        ' Read the response stream into a string
                        lStrJsonRes = lSR.ReadToEnd()
                    End Using

                    ' Deserialize the JSON string into an object (using Newtonsoft.Json library)
                    Dim lObjRes As JObject = JObject.Parse(lStrJsonRes)
                    If lObjRes("status")?.ToString() = GWS_RESPONSE_STATUS_SUCCESS Then
                        ' The ?. chain yields Nothing when either data or response is missing,
                        ' which leaves the result False with nothing added to the output.
                        Dim lObjLatestDllInfo As JToken = lObjRes("data")?("response")
                        If lObjLatestDllInfo IsNot Nothing Then
                            lOCol.Add(lObjLatestDllInfo("DllVerOnServer")?.ToString())
                            lOCol.Add(lObjLatestDllInfo("LatestDllUrl")?.ToString())
                            lOCol.Add(lObjLatestDllInfo("ForceUpgrade")?.ToString())
                            lOCol.Add(lObjLatestDllInfo("ErrMsg")?.ToString())
                            CheckTDSTCSLatestDllInfo = True
                        End If
                    Else
                        ' On a non-success status only the server's message is passed back and the
                        ' result stays False.
                        lStrErr = lObjRes("errorMessage")?.ToString()
                        lOCol.Add(lStrErr)
                    End If
                Else
                    lStrErr = lResp.StatusDescription
                End If
            End Using

        Catch ex As Exception
            lStrErr = ex.Message
            lOCol.Add(lStrErr)
            CreateLogFile("Error: " & lStrErr & vbNewLine)
        Finally
            ' Runs on every path, so the caller always receives a new Collection, even when it is
            ' empty.
            p_OCol = lOCol
            lOCol = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns "0.0" when WebServiceBase.dll is not in g_DriverDirectory, so the version header is
    ''' still sent with a value.
    ''' </summary>
    Private Function GetDllVeronClientMachine() As String
        Dim lStrDllPath As String = Path.Combine(g_DriverDirectory, "WebServiceBase.dll")
        If Not File.Exists(lStrDllPath) Then
            Return "0.0"
        Else
            Return FileVersionInfo.GetVersionInfo(lStrDllPath).FileVersion
        End If
    End Function

    ''' <summary>
    ''' Fetches a captcha by calling the DLL's ValidatePAN with credentials only. On success p_OCol
    ''' holds the base64 image first and its captcha ID second; the caller then passes that ID as
    ''' item 3 and the typed text as item 4 of p_ICol to ValidatePAN.
    ''' </summary>
    Public Function GetCaptchaforPANValidation(p_ICol As Object, ByRef p_OCol As Object) As Boolean
        Dim lObjServBase, lObjPANReq As Object
        Dim lStrErr As String = ""
        GetCaptchaforPANValidation = False

        Dim lStrLicKey As String = p_ICol(2)
        ' Cleared first so that results and messages start at position 1.
        FlushCol(p_OCol)

        Try
            If Not ValidateAppDetFromGWS(lStrLicKey, lStrErr) Then
                p_OCol.add(lStrErr)
                Exit Function
            End If

            ' This failure passes its message back in p_OCol, as ValidatePANthruDLL does.
            If Not RegisteredTDSTCSDLL(lStrErr) Then
                p_OCol.add(lStrErr)
                Exit Function
            End If

            'Call DLL Function to ValidatePAN with MOD=2
            lObjServBase = Activator.CreateInstance(Type.GetTypeFromProgID("WebServiceBase.ServiceBase"))
            lObjPANReq = Activator.CreateInstance(Type.GetTypeFromProgID("WebServiceBase.PANRequest"))
            lObjPANReq.cdkey = WebTel_CDkey
            lObjPANReq.clientid = WebTel_ClientId
            lObjPANReq.clientsec = WebTel_ClientSec
            Dim lObjPANRes As Object = lObjServBase.ValidatePAN(lObjPANReq)
            ' Both values must be non-empty; otherwise the function returns False and p_OCol stays
            ' empty.
            If (lObjPANRes.CaptchaB64 <> "" And lObjPANRes.CaptchaID <> "") Then
                p_OCol.add(lObjPANRes.CaptchaB64)
                p_OCol.add(lObjPANRes.CaptchaID)
                GetCaptchaforPANValidation = True
            End If

            lObjServBase = Nothing
            lObjPANReq = Nothing
            lObjPANRes = Nothing

        Catch ex As Exception
            lStrErr = ex.Message
            p_OCol.add(lStrErr)
            CreateLogFile("Error: " & lStrErr & vbNewLine)
        End Try
    End Function

    ''' <summary>
    ''' Checks the license with GWS, then gets PAN details either from the stored GWS record or
    ''' through the DLL, and on success counts one API use. When item 9 is False and GWS has the
    ''' PAN, no DLL call or captcha is needed.
    ''' </summary>
    Public Function ValidatePAN(p_ICol As Object, ByRef p_OCol As Object) As Boolean
        Dim lStrErr As String = ""
        Dim lBlnAnyPANAvailableinGWS As Boolean = False
        Dim lUdtReportAPIUsage As New UdtReportAPIUsage
        ValidatePAN = False
        FlushCol(p_OCol)

        Try
            'Validate no. of API Requests is less than monthly API Req Limit and also validate PAN OPTION as DOWNLOADED  
            If Not ValidateAppDetFromGWS(p_ICol(2), lStrErr) Then
                p_OCol.Add(lStrErr)
                Exit Function
            End If

            'Search whether PAN Data already exists in GWS Server
            If Not CBool(p_ICol(9)) Then       '9th Index = False (Search in GWS)
                If SearchPANinGWS(p_ICol, p_OCol) Then
                    lBlnAnyPANAvailableinGWS = True
                    ValidatePAN = True
                Else
                    ' SearchPANinGWS may have appended an error to p_OCol; ValidatePANthruDLL
                    ' flushes p_OCol first, so that message does not shift the result positions.
                    ValidatePAN = ValidatePANthruDLL(p_ICol, p_OCol)
                End If
            Else
                ValidatePAN = ValidatePANthruDLL(p_ICol, p_OCol)
            End If

            If ValidatePAN Then
                lUdtReportAPIUsage.ReportID = SC_BFP_PAN_VALIDATE
                ' A result served from GWS is counted as 6031 and one from the DLL as 6032; for
                ' example a PAN found by SearchPANinGWS is counted as 6031.
                lUdtReportAPIUsage.ReportSubType = If(lBlnAnyPANAvailableinGWS, 6031, 6032)
                lUdtReportAPIUsage.ReportFormat = "Direct"
                lUdtReportAPIUsage.APIStatus = "S"
                lUdtReportAPIUsage.ErrMsg = lStrErr
                UpdateReportAPIUsageSumCounter(lUdtReportAPIUsage)
            End If


        Catch ex As Exception
            lStrErr = ex.Message
            p_OCol.Add(lStrErr)
            CreateLogFile("ValidatePAN Error: " & lStrErr)
        End Try
    End Function

    ''' <summary>
    ''' On success p_OCol holds Name, PanStatus, Status and Message, plus a fifth item, the Boolean
    ''' outcome of saving them to GWS. A failed save does not change the True result.
    ''' </summary>
    Private Function ValidatePANthruDLL(p_ICol As Object, ByRef p_OCol As Object) As Boolean
        Dim lStrErr As String = ""
        Dim lObjServBase, lObjPANReq, lObjPanRes As Object
        lObjServBase = Nothing
        lObjPANReq = Nothing
        lObjPanRes = Nothing
        ValidatePANthruDLL = False

        FlushCol(p_OCol)

        Try
            'Validate TDSTCS DLL is Installed & Registered
            If Not RegisteredTDSTCSDLL(lStrErr) Then
                p_OCol.Add(lStrErr)
                Exit Function
            End If

            'Call DLL Function to ValidatePAN
            lObjServBase = Activator.CreateInstance(Type.GetTypeFromProgID("WebServiceBase.ServiceBase"))
            lObjPANReq = Activator.CreateInstance(Type.GetTypeFromProgID("WebServiceBase.PANRequest"))
            With lObjPANReq
                .cdkey = WebTel_CDkey
                .clientid = WebTel_ClientId
                .clientsec = WebTel_ClientSec
                .CaptchaID = p_ICol(3)
                .Captcha = p_ICol(4)
                .Pan = p_ICol(5)
                .Tan = p_ICol(6)
                .UserID = p_ICol(7)
                .Password = p_ICol(8)
            End With
            lObjPanRes = lObjServBase.ValidatePAN(lObjPANReq)
            p_OCol.Add(lObjPanRes.Name)
            p_OCol.Add(lObjPanRes.PanStatus)
            p_OCol.Add(lObjPanRes.Status)
            p_OCol.Add(lObjPanRes.Message)
            'Save PAN Details in GWS for Future Use
            p_OCol.Add(SavePANDetInGWS(p_ICol, p_OCol))
            ValidatePANthruDLL = True
        Catch ex As Exception
            lStrErr = ex.Message
            p_OCol.Add(lStrErr)
            CreateLogFile("ValidatePANthruDLL Error: " & lStrErr)
        Finally
            lObjServBase = Nothing
            lObjPANReq = Nothing
            lObjPanRes = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends the PAN and the four DLL results as request headers. Returns True only on a success
    ''' status; any other outcome is logged without raising, so callers never see an exception from
    ''' here.
    ''' </summary>
    Private Function SavePANDetInGWS(p_ICol As Object, p_OCol As Object) As Boolean
        Dim lStrGWSAPIUrl As String = GetWebServiceURLForGWS("savepandet")
        Dim lStrLicKey As String = p_ICol(2)
        Dim lStrPANinReq As String = p_ICol(5)
        Dim lStrError As String = ""

        Try
            CreateLogFile("SavePANDetInGWS: " & lStrGWSAPIUrl)
            Dim lReq As HttpWebRequest = Nothing
            GetAPIRequestHeaders4GWS(lReq, lStrLicKey, lStrGWSAPIUrl)

            lReq.Headers.Add("PAN", lStrPANinReq)
            lReq.Headers.Add("Name", p_OCol(1))
            lReq.Headers.Add("PANStatus", p_OCol(2))
            lReq.Headers.Add("Status", p_OCol(3))
            lReq.Headers.Add("Msg", p_OCol(4))

            Using lResp As HttpWebResponse = CType(lReq.GetResponse(), HttpWebResponse)
                CreateLogFile("SavePANDetInGWS Status: " & lResp.StatusCode)
                If lResp.StatusCode = HttpStatusCode.OK Then
                    Using lSR As New StreamReader(lResp.GetResponseStream())
                        Dim lStrJSONRes As String = lSR.ReadToEnd()
                        Dim lObjRes As JObject = JObject.Parse(lStrJSONRes)
                        If lObjRes("status")?.ToString() = GWS_RESPONSE_STATUS_SUCCESS Then
                            Return True
                        Else
                            lStrError = lObjRes("errorMessage")?.ToString()
                        End If
                    End Using
                Else
                    lStrError = lResp.StatusDescription
                End If
            End Using
        Catch ex As Exception
            lStrError = ex.Message
        End Try

        If Not String.IsNullOrEmpty(lStrError) Then
            CreateLogFile("SavePANDetInGWS Error: " & lStrError)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Asks GWS for a stored record of the PAN in item 5. p_OCol is flushed only on a hit, leaving
    ''' exactly Name, PANStatus, Status and Msg; on a failure with an error, the message is appended
    ''' and False is returned.
    ''' </summary>
    Private Function SearchPANinGWS(p_ICol As Object, ByRef p_OCol As Object) As Boolean
        Dim lStrGWSAPIUrl As String = GetWebServiceURLForGWS("searchpan")
        Dim lStrLicKey As String = p_ICol(2)
        Dim lStrPANinReq As String = p_ICol(5)
        Dim lStrError As String = ""

        Try
            CreateLogFile("SearchPANinGWS: " & lStrGWSAPIUrl)
            Dim lReq As HttpWebRequest = Nothing
            GetAPIRequestHeaders4GWS(lReq, lStrLicKey, lStrGWSAPIUrl)

            lReq.Headers("PAN") = lStrPANinReq

            Using lResp As HttpWebResponse = CType(lReq.GetResponse(), HttpWebResponse)
                CreateLogFile("SearchPANinGWS Status: " & lResp.StatusCode)

                If lResp.StatusCode = HttpStatusCode.OK Then
                    Using lSR As New StreamReader(lResp.GetResponseStream())
                        Dim lStrJSONRes As String = lSR.ReadToEnd()
                        Dim lObjRes As JObject = JObject.Parse(lStrJSONRes)
                        If lObjRes("status")?.ToString() = GWS_RESPONSE_STATUS_SUCCESS Then

                            Dim lObjPANDet As JToken = lObjRes("data")?("response")
                            ' A success status without data.response counts as not found and adds
                            ' nothing to p_OCol, because lStrError stays empty.
                            If lObjPANDet IsNot Nothing Then
                                FlushCol(p_OCol)
                                p_OCol.Add(lObjPANDet("Name")?.ToString())
                                p_OCol.Add(lObjPANDet("PANStatus")?.ToString())
                                p_OCol.Add(lObjPANDet("Status")?.ToString())
                                p_OCol.Add(lObjPANDet("Msg")?.ToString())
                                Return True
                            End If
                        Else
                            lStrError = lObjRes("errorMessage")?.ToString()
                        End If
                    End Using
                Else
                    lStrError = lResp.StatusDescription
                End If
            End Using
        Catch ex As Exception
            lStrError = ex.Message
        End Try

        If Not String.IsNullOrEmpty(lStrError) Then
            CreateLogFile("SearchPANinGWS Error: " & lStrError)
            p_OCol.Add(lStrError)
        End If
        Return False
    End Function


End Class

Public Class BFPFunctions2

End Class
