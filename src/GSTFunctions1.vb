' Looks up a GSTIN by posting it as JSON to an endpoint URL fetched from
' GetAutomationAPIURLFromGWS and sending the caller's cookies with the request. ValidateGSTIN
' picks items from the input collection and gets the URL. It turns the cookie dictionary into a
' CookieContainer tied to that URL's host, then hands the HTTP work to FetchGSTINData, which
' returns the raw response body. A successful call is counted through
' UpdateReportAPIUsageSumCounter. The output collection is filled in Finally, so callers get a
' response string and an error message even after an exception.
Imports System.Net
Imports System.Text
Imports System.IO

Public Class GSTFunctions1

    Public Function ValidateGSTIN(p_Cookiesdict As Object, p_ICol As Object, ByRef p_OCol As Object) As Boolean

        Dim ld_Cookies As New CookieContainer
        Dim ls_URL As String = ""
        Dim ls_ResponseJsonstr As String = ""
        Dim l_ICol, l_OCol As Collection
        Dim lo_ReportAPIUsage As UdtReportAPIUsage
        Dim ls_gstin As String
        Dim ls_ErrMsg As String
        Dim lb_Success As Boolean

        ls_ErrMsg = ""
        ' Items of the 1-based input collection: item 2 is the GSTIN, while items 3 and then 1 are
        ' passed, in that order, to the URL lookup.
        ls_gstin = p_ICol(2)
        lb_Success = False

        FlushCol(l_ICol)
        FlushCol(l_OCol)

        l_ICol.Add(p_ICol(3))
        l_ICol.Add(p_ICol(1))

        Try

            GetAutomationAPIURLFromGWS(ls_URL, g_AppValidateDetJSONStr, l_ICol, ls_ErrMsg, "")
            CreateLogFile("Got GST Portal URL" & vbNewLine)
            ' With no URL, no request is sent, but Finally still fills the output with an empty
            ' response and the lookup's error message.
            If ls_URL = "" Then
                Exit Try
            End If

            Dim lctr_uri As New Uri(ls_URL)

            If p_Cookiesdict IsNot Nothing Then
                Dim lo_Keys = p_Cookiesdict.Keys
                For Each lctr_Cookiestrkey In lo_Keys
                    ' Each cookie gets the URL's host as its domain, so GetCookieHeader for the
                    ' same URI in FetchGSTINData returns them all.
                    ld_Cookies.Add(New Cookie(lctr_Cookiestrkey.ToString, p_Cookiesdict.Item(lctr_Cookiestrkey).ToString) With {.Domain = lctr_uri.Host})
                Next
            End If

            CreateLogFile("Calling GSTIN API" & vbNewLine)
            If FetchGSTINData(ld_Cookies, ls_URL, ls_gstin, ls_ResponseJsonstr, ls_ErrMsg) = True Then
                lb_Success = True
                ' Usage is recorded only for successful calls; failures leave the counter alone.
                With lo_ReportAPIUsage
                    .ReportID = CONFIG_SEARCH_GSTIN_DATA
                    .ReportSubType = ""
                    .ReportFormat = "Direct"
                    .APIStatus = "S"
                    .ErrMsg = ls_ErrMsg
                End With
                UpdateReportAPIUsageSumCounter(lo_ReportAPIUsage)
            End If
            CreateLogFile("Called GSTIN API" & vbNewLine)

        Catch ex As Exception
            ls_ErrMsg = ex.Message
            CreateLogFile("Error: " & ls_ErrMsg & vbNewLine)
        Finally
            ' Output order is fixed: item 1 is the response JSON and item 2 is the error message.
            l_OCol.Add(ls_ResponseJsonstr)
            l_OCol.Add(ls_ErrMsg)
            p_OCol = l_OCol
        End Try
        Return lb_Success
    End Function

    Private Function FetchGSTINData(p_cookies As CookieContainer, p_url As String, p_Gstin As String, ByRef p_ResponseJsonstr As String, ByRef p_ErrMsg As String) As Boolean

        Dim li_Status As Integer
        Dim lb_Success As Boolean = False
        Dim lctr_Resp As HttpWebResponse
        Dim lctr_SrcStream As Stream
        ' Doubled braces give literal braces, so GSTIN ABC yields {"gstin":"ABC"}.
        Dim lstr_postdata As String = String.Format("{{""gstin"":""{0}""}}", p_Gstin)

        Try
            Dim data As Byte() = Encoding.UTF8.GetBytes(lstr_postdata)
            ' This setting is process-wide and applies to every later connection.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim lo_Request As HttpWebRequest = CType(WebRequest.Create(p_url), HttpWebRequest)

            ' Length is the UTF-8 byte count, not the character count, and it must be set before
            ' the request stream is opened.
            lo_Request.ContentLength = data.Length
            lo_Request.Method = "POST"
            lo_Request.ContentType = "application/json"
            ' The timeout is in milliseconds, so this is 15 seconds; a timeout surfaces as a
            ' WebException and goes to the handler below.
            lo_Request.Timeout = 15000
            lo_Request.UserAgent = "Mozilla/5.0"
            lo_Request.Referer = "https://services.gst.gov.in"
            lo_Request.Headers("Cookie") = p_cookies.GetCookieHeader(New Uri(p_url))

            lctr_SrcStream = lo_Request.GetRequestStream()
            lctr_SrcStream.Write(data, 0, data.Length)
            lctr_SrcStream.Close()

            lctr_Resp = CType(lo_Request.GetResponse(), HttpWebResponse)
            ' Any other success status leaves the result False and the response string unchanged.
            If lctr_Resp.StatusCode = HttpStatusCode.OK Then
                lctr_SrcStream = lctr_Resp.GetResponseStream

                Dim lctr_Reader = New IO.StreamReader(lctr_SrcStream)
                p_ResponseJsonstr = lctr_Reader.ReadToEnd()
                lb_Success = True
            End If
            lctr_SrcStream.Close()
            lctr_SrcStream.Dispose()

        Catch wex As WebException
            ' GetResponse throws WebException for HTTP error statuses as well as network failures,
            ' so both paths fill p_ErrMsg here.
            HandleWebException(li_Status, wex, p_ErrMsg)
        Catch ex As Exception
            p_ErrMsg = ex.Message
        Finally
            ' The response is closed on every path, including after exceptions.
            If lctr_Resp IsNot Nothing Then lctr_Resp.Close()
            lctr_Resp = Nothing
        End Try
        Return lb_Success
    End Function


End Class
