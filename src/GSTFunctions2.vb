' Automates GST notice, order and challan work in two ways: through the shared Selenium driver
' GlobalConst.g_driver, and through plain HTTP requests that carry the caller's session cookies.
' The public methods read their inputs by position from p_ICol. Each one produces a two-item
' result: the data first (JSON text or a downloaded file path), then an error message. Endpoint
' URLs come from CommonFunctions.GetAutomationAPIURLFromGWS, fed with selected p_ICol items. The
' notice fetch runs a JavaScript fetch inside the browser so the page's own session applies, while
' the bank-list and challan calls copy the cookie dictionary into a CookieContainer. The two PDF
' downloads click through the portal's Services menu, search the page, and record a usage entry on
' success, as do the bank lists and challan creation.
Imports System.Collections.ObjectModel
Imports System.Drawing.Drawing2D
Imports System.Net
Imports System.Text
Imports System.Threading
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Interactions
Imports OpenQA.Selenium.Support.UI
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Holds no fields of its own; every method works only through the shared driver, CommonFunctions
''' helpers and the collections passed in.
''' </summary>
Public Class GSTFunctions2
    ''' <summary>
    ''' Reads p_ICol(1) and p_ICol(5) for the URL lookup, p_ICol(2) as the type code, and p_ICol(3)
    ''' and p_ICol(4) as an inclusive date range. p_OCol is replaced by a new two-item collection.
    ''' True means a response was parsed, even when the filter left nothing and item one is empty.
    ''' </summary>
    Public Function FetchGSTNoticeOrderData(ByVal p_Cookiesdict As Object, ByVal p_ICol As Object, ByRef p_OCol As Object) As Boolean
        Dim l_RespJsonstr As String = "", l_ErrMsg As String = ""
        Dim l_OCol As Collection, l_filterParams As Collection
        Dim Success As Boolean = False

        ' Neither collection is created with New in this method; Add is called on them right after
        ' these calls, so they rely on FlushCol for an instance.
        CommonFunctions.FlushCol(l_OCol)
        CommonFunctions.FlushCol(l_filterParams)

        CommonFunctions.CreateLogFile("Calling GST Notice/Order API" & vbCrLf)

        ' Count is late bound on Object, so p_Cookiesdict only needs a Count member. The cookie
        ' values are never read here, only their presence, because the request below goes out with
        ' the browser's own session.
        If p_Cookiesdict Is Nothing OrElse p_Cookiesdict.Count = 0 Then
            l_ErrMsg = "User not logged in or session timed out."
            l_OCol.Add("")
            l_OCol.Add(l_ErrMsg)
            p_OCol = l_OCol
            CommonFunctions.CreateLogFile("Missing session cookies. Please ensure the user is logged in." & vbCrLf)
            Return False
        End If

        ' This code is later compared to "N" exactly and case-sensitively, so "n" or any other
        ' value selects orders.
        Dim l_NoticeType As String = p_ICol(2)
        ' The backslash makes each slash literal, so the text is dd/MM/yyyy whatever the current
        ' culture's date separator is; the invariant-culture ParseExact calls below depend on that
        ' shape. CDate itself parses by the current culture.
        Dim l_Datefrom = Format(CDate(p_ICol(3)), "dd\/MM\/yyyy")
        Dim l_DateTo = Format(CDate(p_ICol(4)), "dd\/MM\/yyyy")

        ' The URL lookup receives p_ICol(5) in position 1 and p_ICol(1) in position 2 of
        ' l_filterParams; swapping the Add calls swaps what GetAutomationAPIURLFromGWS sees.
        l_filterParams.Add(p_ICol(5))
        l_filterParams.Add(p_ICol(1))

        Dim l_APIURL = ""
        CommonFunctions.GetAutomationAPIURLFromGWS(l_APIURL, GlobalConst.g_AppValidateDetJSONStr, l_filterParams, l_ErrMsg, "")

        ' A blank URL skips every attempt, leaving Success False with whatever message the lookup
        ' put in l_ErrMsg.
        If Not CommonFunctions.BlankStr(l_APIURL) Then

            Dim attempt As Integer = 0

            ' At most three attempts. Timeouts, FETCH_ERROR results and thrown exceptions sleep 1
            ' s and go round again, but a body that is not valid JSON ends the loop at once.
            ' l_ErrMsg is not cleared between attempts, so after a success on attempt 2, item two
            ' still carries attempt 1's message; the Boolean is what tells success.
            Do While attempt < 3 AndAlso Not Success
                attempt += 1

                Try
                    ' Navigate browser to the API origin if not already on it.
                    ' This is required so the fetch is same-origin and cookies are sent automatically.
                    Dim apiUri As New Uri(l_APIURL)
                    ' GetLeftPart(UriPartial.Authority) keeps only scheme, host and port, so any
                    ' page already on that origin passes this test. The fixed 2 s sleep below is
                    ' the only wait for the landing page before the script runs.
                    If Not GlobalConst.g_driver.Url.StartsWith(apiUri.GetLeftPart(UriPartial.Authority)) Then
                        ' Navigate to a page on the API domain first
                        GlobalConst.g_driver.Navigate().GoToUrl(apiUri.GetLeftPart(UriPartial.Authority) & "/services/auth/notices")
                        Thread.Sleep(2000)
                        CommonFunctions.CreateLogFile("Navigated to API origin. Browser URL: " & GlobalConst.g_driver.Url & vbCrLf)
                    End If

                    ' Use chunked polling to avoid CDP WebdriverError(-32000): Input.dispatchKeyEvent timeout
                    Dim l_FetchScript As String = "window._fetchDone = false; window._fetchResult = null;" &
                    "fetch(" & JsonConvert.ToString(l_APIURL) & ", {" &
                    "  method: 'POST'," &
                    "  headers: {'Content-Type': 'application/json;charset=UTF-8'}," &
                    "  body: JSON.stringify({onLoad: true})," &
                    "  credentials: 'same-origin'" &
                    "}).then(function(r) { return r.text(); })" &
                    ".then(function(t) { window._fetchResult = t; window._fetchDone = true; })" &
                    ".catch(function(e) { window._fetchResult = 'FETCH_ERROR:' + e.message; window._fetchDone = true; });"

                    ' The script only starts the request and returns at once; the outcome is read
                    ' later from window._fetchDone and window._fetchResult. Resetting both first
                    ' stops a previous attempt's result from being read. JsonConvert.ToString puts
                    ' the URL in quotes with escaping, so it sits in the script as a JavaScript
                    ' string literal. A rejected fetch becomes a FETCH_ERROR: string with
                    ' _fetchDone set, so polling ends for it too. An HTTP error status still
                    ' resolves, and its body text comes back like any other.
                    Dim js = CType(GlobalConst.g_driver, IJavaScriptExecutor)
                    js.ExecuteScript(l_FetchScript)

                    ' Poll until fetch completes (max 10 seconds)
                    Dim l_WaitedMs As Integer = 0
                    ' l_WaitedMs grows in 500 ms steps, so there are at most 20
                    ' checks, about 10 s plus script round trips. If the loop runs out,
                    ' _fetchResult is still null and the attempt is treated as a timeout below.
                    While l_WaitedMs < 10000
                        ' ExecuteScript returns Nothing when the global is undefined, for example
                        ' if the page was replaced after the script ran; that case counts as not
                        ' done.
                        Dim l_ChkObj = js.ExecuteScript("return window._fetchDone;")
                        If l_ChkObj IsNot Nothing AndAlso CBool(l_ChkObj) Then Exit While
                        Thread.Sleep(500)
                        l_WaitedMs += 500
                    End While

                    CommonFunctions.CreateLogFile("Polling done. Waited: " & l_WaitedMs & "ms. Browser URL: " & GlobalConst.g_driver.Url & vbCrLf)

                    Dim l_ResultObj = js.ExecuteScript("return window._fetchResult;")
                    CommonFunctions.CreateLogFile("_fetchResult is Nothing: " & (l_ResultObj Is Nothing).ToString() & vbCrLf)
                    If l_ResultObj IsNot Nothing Then
                        l_RespJsonstr = l_ResultObj.ToString()
                    End If

                    ' Only the first 200 characters are logged, so a 500-character body appears as
                    ' 200 characters followed by "...".
                    CommonFunctions.CreateLogFile("Fetch response (Attempt " & attempt & "): " & If(l_RespJsonstr.Length > 200, l_RespJsonstr.Substring(0, 200) & "...", l_RespJsonstr) & vbCrLf)

                    ' An empty result means the poll ran out. A FETCH_ERROR result means the fetch
                    ' was rejected. Both wait 1 s and retry while attempt is below 3.
                    If String.IsNullOrEmpty(l_RespJsonstr) OrElse l_RespJsonstr.StartsWith("FETCH_ERROR:") Then
                        l_ErrMsg = If(String.IsNullOrEmpty(l_RespJsonstr), "Fetch timed out", l_RespJsonstr)
                        CommonFunctions.CreateLogFile("Fetch error: " & l_ErrMsg & vbCrLf)
                        ' Clearing matters because the next attempt overwrites l_RespJsonstr only
                        ' when _fetchResult is non-null.
                        l_RespJsonstr = ""
                        Thread.Sleep(1000)
                        Continue Do
                    End If

                    ' Validate JSON structure and filter by type and date range
                    Try
                        ' JToken.Parse throws on any text that is not JSON, which goes to the
                        ' inner catch and leaves the loop with an empty result.
                        Dim l_JsonData As JToken = JToken.Parse(l_RespJsonstr)

                        CommonFunctions.CreateLogFile("JSON validated successfully." & vbCrLf)

                        ' Separator for filtering: map N->Notice, O->Order
                        Dim l_TargetType As String = If(l_NoticeType = "N", "Notice", "Order")

                        ' Parse date parameters for filtering
                        Dim l_FilterDateFrom As Date = Date.ParseExact(l_Datefrom, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                        Dim l_FilterDateTo As Date = Date.ParseExact(l_DateTo, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

                        ' Locate the items array - top-level JSON array or nested under a known property
                        Dim l_Items As JArray = Nothing
                        ' A JSON object is searched for a "notices" array first, then "data"; a
                        ' top-level array is used as it is. Anything else, such as an object with
                        ' neither key, leaves l_Items Nothing, and the raw body then passes
                        ' through unfiltered with Success True.
                        If TypeOf l_JsonData Is JObject Then
                            Dim l_JsonObj As JObject = CType(l_JsonData, JObject)
                            If l_JsonObj("notices") IsNot Nothing AndAlso TypeOf l_JsonObj("notices") Is JArray Then
                                l_Items = CType(l_JsonObj("notices"), JArray)
                            ElseIf l_JsonObj("data") IsNot Nothing AndAlso TypeOf l_JsonObj("data") Is JArray Then
                                l_Items = CType(l_JsonObj("data"), JArray)
                            End If
                        ElseIf TypeOf l_JsonData Is JArray Then
                            l_Items = CType(l_JsonData, JArray)
                        End If

                        If l_Items IsNot Nothing Then
                            ' Filter items by type and date range
                            Dim l_FilteredArray As New JArray()
                            For Each item As JToken In l_Items
                                ' Indexing an element that is not a JSON object throws, landing in
                                ' the format catch and blanking the whole result. A missing key or
                                ' a JSON null gives "", so such an item never matches the type.
                                Dim l_ItemType As String = If(item("type")?.ToString(), "")
                                Dim l_ItemDateStr As String = If(item("dtOfIssue")?.ToString(), "")

                                ' Filter by type
                                If String.Equals(l_ItemType, l_TargetType, StringComparison.OrdinalIgnoreCase) Then
                                    ' Filter by date range if date is available
                                    Dim l_IsWithinDateRange As Boolean = True
                                    ' Items with no dtOfIssue, or with one not in exact dd/MM/yyyy
                                    ' form, are kept. A one-digit day fails TryParseExact, so
                                    ' l_IsWithinDateRange stays True.
                                    If Not String.IsNullOrEmpty(l_ItemDateStr) Then
                                        Dim l_ItemDate As Date
                                        If Date.TryParseExact(l_ItemDateStr, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, l_ItemDate) Then
                                            ' Both bounds are inclusive, so an item issued on the
                                            ' last day of the range is kept.
                                            l_IsWithinDateRange = (l_ItemDate >= l_FilterDateFrom AndAlso l_ItemDate <= l_FilterDateTo)
                                        End If
                                    End If

                                    If l_IsWithinDateRange Then
                                        l_FilteredArray.Add(item)
                                    End If
                                End If
                            Next item

                            CommonFunctions.CreateLogFile("Filtered: " & l_FilteredArray.Count & " " & l_TargetType & " items from " & l_Items.Count & " total (Date: " & l_Datefrom & " to " & l_DateTo & ")" & vbCrLf)

                            ' No matches gives an empty first item but still Success True, so an
                            ' empty result with True means nothing was in range, not a failure.
                            If l_FilteredArray.Count = 0 Then
                                l_RespJsonstr = ""
                            Else
                                l_RespJsonstr = l_FilteredArray.ToString(Formatting.None)
                            End If
                        End If

                        Success = True
                    Catch ex As Exception
                        l_ErrMsg = "Unexpected response format. Kindly try again after some time."
                        CommonFunctions.CreateLogFile("Received invalid JSON: " & ex.Message & vbCrLf)
                        l_RespJsonstr = ""
                        Exit Do  ' Exit loop on validation error
                    End Try
                Catch Ex As Exception
                    ' Exceptions from navigation, script execution or polling land here, and the
                    ' loop goes round again while attempts remain.
                    l_ErrMsg = Ex.Message
                    CommonFunctions.CreateLogFile("Exception Occurred (Attempt " & attempt & "): " & l_ErrMsg & vbCrLf)
                    Thread.Sleep(1000)
                End Try
            Loop
        End If

        ' Item one is the filtered JSON array text, the unfiltered body, or empty; item two is the
        ' error text. Every path that passes the cookie check ends here.
        l_OCol.Add(l_RespJsonstr)
        l_OCol.Add(l_ErrMsg)
        p_OCol = l_OCol
        Return Success
    End Function

    ''' <summary>
    ''' Reads p_ICol(1) as the report ID for usage logging, p_ICol(2) as the issue date, p_ICol(3)
    ''' as the first-column ID and p_ICol(4) as the type text to match. p_OCol is replaced by the
    ''' file path followed by the error message; the path stays empty unless a download link was
    ''' clicked.
    ''' </summary>
    Public Function DownloadGSTNoticeOrderPDF(ByVal p_ICol As Object, ByRef p_OCol As Object) As Boolean
        Dim Success As Boolean = False
        Dim l_ErrMsg As String = "", l_FilePath As String = ""
        Dim l_OCollection As Collection, l_UsageData As UdtReportAPIUsage
        ' These conversions run before the Try, so a p_ICol(2) that cannot become a Date raises to
        ' the caller instead of being reported in p_OCol.
        Dim l_DtOfIssue As Date = p_ICol(2)
        Dim l_NoticeOrderID As String = p_ICol(3)
        Dim l_NoticeOrderType As String = p_ICol(4)

        CommonFunctions.FlushCol(l_OCollection)
        CommonFunctions.CreateLogFile("Call function DownloadGSTNoticeOrdersPDF Error: " & vbCrLf)

        Try
            'Navigate to the Notices and Order Page
            If Not NavigateToGSTNoticesOrdersPage(l_ErrMsg) Then Throw New Exception(l_ErrMsg)

            'Find and Download the Notice/Order on the Notice and Order Page
            If FindAndDownloadNoticeOrder(l_NoticeOrderType, l_NoticeOrderID, l_DtOfIssue, l_FilePath, l_ErrMsg) Then
                ' Usage is recorded only after a link was clicked, using the caller's report ID,
                ' format "Direct" and status "S".
                l_UsageData.ReportID = p_ICol(1)
                l_UsageData.ReportSubType = ""
                l_UsageData.ReportFormat = "Direct"
                l_UsageData.APIStatus = "S"
                l_UsageData.ErrMsg = l_ErrMsg
                CommonFunctions.CreateLogFile("Call function UpdateReportAPIUsageSumCounter : " & vbCrLf)
                CommonFunctions.UpdateReportAPIUsageSumCounter(l_UsageData)
                CommonFunctions.CreateLogFile("Call function UpdateReportAPIUsageSumCounter  process completedr: " & vbCrLf)
            Else
                Throw New Exception(l_ErrMsg)
            End If

        Catch Ex As Exception
            l_ErrMsg = Ex.Message
            CommonFunctions.CreateLogFile("DownloadGSTNoticeOrdersPDF Error: " & l_ErrMsg & vbCrLf)
        Finally
            ' Finally runs on both paths, so p_OCol always holds exactly two items, path first and
            ' message second.
            l_OCollection.Add(l_FilePath)
            l_OCollection.Add(l_ErrMsg)
            p_OCol = l_OCollection
        End Try

        ' Success depends on l_ErrMsg being empty. A download clears any row error logged
        ' before it, so a later row's download still returns True.
        If String.IsNullOrEmpty(l_ErrMsg) Then
            Success = True
        End If

        Return Success
    End Function

    ''' <summary>
    ''' Opens Services, then User Services, then View Notices and Orders. Each wait.Until retries
    ''' FindElement until the element appears or 10 s pass, because WebDriverWait ignores not-found
    ''' errors while it waits. Any failure returns False with the exception text in p_ErrMsg.
    ''' </summary>
    Private Function NavigateToGSTNoticesOrdersPage(ByRef p_ErrMsg As String) As Boolean
        p_ErrMsg = ""
        Try
            Dim wait As New WebDriverWait(GlobalConst.g_driver, TimeSpan.FromSeconds(10))
            Dim js As IJavaScriptExecutor = CType(GlobalConst.g_driver, IJavaScriptExecutor)

            CommonFunctions.CreateLogFile("Navigating to Services → User Services → View Notices..." & vbCrLf)

            ' Click Services
            Dim servicesMenu = wait.Until(Function(d) d.FindElement(By.XPath("//a[contains(text(),'Services')]")))
            js.ExecuteScript("arguments[0].scrollIntoView(true);", servicesMenu)
            ' A JavaScript click fires on the element even if it is covered or not interactable,
            ' where a native Selenium click would throw.
            js.ExecuteScript("arguments[0].click();", servicesMenu)
            Thread.Sleep(2000)

            ' Click "User Services"
            Dim userServices = wait.Until(Function(d) d.FindElement(By.XPath("//a[contains(@href,'quicklinks/userservices') and not(contains(@class,'ng-hide'))]")))
            js.ExecuteScript("arguments[0].click();", userServices)
            Thread.Sleep(1000)

            ' Click "View Notices and Orders"
            Dim viewNotices = wait.Until(Function(d) d.FindElement(By.XPath("//a[contains(text(),'View Notices and Orders')]")))
            js.ExecuteScript("arguments[0].scrollIntoView(true);", viewNotices)
            js.ExecuteScript("arguments[0].click();", viewNotices)

            ' Returns as soon as the last click is sent, without waiting for the list to load; the
            ' row-read retries in FindAndDownloadNoticeOrder give it up to about 3 s more.
            Return True
        Catch ex As Exception
            p_ErrMsg = ex.Message
            CommonFunctions.CreateLogFile("Navigation Error: " & ex.Message & vbCrLf)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Walks the result pages looking for a row that meets three tests: the first cell equals
    ''' p_NoticeOrderId, the second equals p_NoticeOrderType (both ignoring case), and the Date of
    ''' Issuance cell parses to p_DtOfIssue. The first matching row with a qualifying link is
    ''' clicked, and True is returned with the newest downloaded file path. The search stops with a
    ''' File Not found message when a page has no rows, there is no next link, or the next link is
    ''' disabled.
    ''' </summary>
    Private Function FindAndDownloadNoticeOrder(ByVal p_NoticeOrderType As String, ByVal p_NoticeOrderId As String, ByVal p_DtOfIssue As Date, ByRef p_FilePath As String, ByRef p_ErrMsg As String) As Boolean
        Dim wait As New WebDriverWait(GlobalConst.g_driver, TimeSpan.FromSeconds(10))
        Dim js As IJavaScriptExecutor = CType(GlobalConst.g_driver, IJavaScriptExecutor)
        Dim pageNumber As Integer = 1
        ' A link qualifies when its data-ng-click text contains either keyword.
        Dim KeywordsToClick() As String = {"getGSTR3A", "dwnldSuppDoc"}

        Try
            While True
                ' Get rows in the table
                Dim rows As ReadOnlyCollection(Of IWebElement) = Nothing
                ' Up to three reads 1 s apart, so a table that is still loading gets about 3 s
                ' before the page counts as empty.
                For attempt As Integer = 1 To 3
                    ' The selector matches rows of any table body on the page; the five-column
                    ' check below passes over rows with fewer cells.
                    rows = GlobalConst.g_driver.FindElements(By.CssSelector("tbody tr"))
                    If rows.Count > 0 Then Exit For
                    Thread.Sleep(1000)
                Next

                If rows Is Nothing OrElse rows.Count = 0 Then
                    CommonFunctions.CreateLogFile("No records found " & pageNumber & vbCrLf)
                    Exit While
                End If

                For Each row As IWebElement In rows
                    Try

                        ' Get columns from the row
                        Dim columns As ReadOnlyCollection(Of IWebElement) = row.FindElements(By.TagName("td"))

                        If columns.Count >= 5 Then
                            ' Extract cell values
                            Dim srNo As String = columns(0).Text.Trim()
                            Dim NoticeOrderType As String = columns(1).Text.Trim()
                            ' The date cell is located by its data-title-text attribute rather
                            ' than by column index.
                            Dim DtOfIssue As String = row.FindElement(By.XPath(".//td[@data-title-text='Date of Issuance']")).Text.Trim()

                            ' Try parsing the date
                            Dim parsedDate As Date
                            ' All four tests must hold. parsedDate is midnight, so p_DtOfIssue
                            ' must carry no time of day: a value of 10:30 on the same day never
                            ' matches.
                            If Date.TryParseExact(DtOfIssue, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsedDate) AndAlso
                            srNo.Equals(p_NoticeOrderId, StringComparison.OrdinalIgnoreCase) AndAlso
                            parsedDate = p_DtOfIssue AndAlso
                            NoticeOrderType.Equals(p_NoticeOrderType, StringComparison.OrdinalIgnoreCase) Then

                                CommonFunctions.CreateLogFile("Notice/Order match found on page number " & pageNumber & vbCrLf)

                                ' Find and click download link
                                Dim links = row.FindElements(By.TagName("a"))
                                ' Links are tried in page order, and within each link the keywords
                                ' in array order. The first hit is clicked and the method returns,
                                ' so one call downloads at most one file.
                                For Each btn In links
                                    Dim dataNgClick = btn.GetAttribute("data-ng-click")
                                    If Not String.IsNullOrEmpty(dataNgClick) Then
                                        For Each keyword In KeywordsToClick
                                            If dataNgClick.Contains(keyword) Then
                                                Thread.Sleep(1500)
                                                ' Scroll to the button to ensure it's visible and clickable
                                                js.ExecuteScript("arguments[0].scrollIntoView(true);", btn)
                                                ' The lambda ignores its driver argument and tests
                                                ' the captured btn. A stale-element error is not
                                                ' ignored by this wait, so it goes to the row catch.
                                                wait.Until(Function(d) btn.Enabled AndAlso btn.Displayed)
                                                btn.Click()
                                                ' Wait for the download to complete
                                                Thread.Sleep(3000)
                                                ' The path is taken from
                                                ' CommonFunctions.GetLatestDownloadedFilePath, not
                                                ' from the click itself; the fixed 3 s pause above
                                                ' is the only wait between them.
                                                p_FilePath = CommonFunctions.GetLatestDownloadedFilePath
                                                CommonFunctions.CreateLogFile("File Downloaded: " & p_FilePath & vbCrLf)
                                                p_ErrMsg = ""
                                                Return True
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        End If
                    Catch ex As Exception
                        ' A failing row stores its message and the scan moves to the next row. A
                        ' later match clears the message; if nothing matches, the File Not found
                        ' text overwrites it.
                        p_ErrMsg = ex.Message
                        CommonFunctions.CreateLogFile("Row processing error: " & ex.Message & vbCrLf)
                    End Try
                Next

                ' Try clicking "next page"
                Try
                    ' A missing next link ends the scan through the NoSuchElementException catch.
                    ' A link whose parent li class contains "disabled" marks the last page.
                    Dim nextPageLink = GlobalConst.g_driver.FindElement(By.XPath("//a[@class='page-link' and @ng-switch-when='next']"))
                    Dim parentLi = nextPageLink.FindElement(By.XPath("./parent::li"))

                    Dim isDisabled = parentLi.GetAttribute("class").ToLower().Contains("disabled")
                    If isDisabled Then Exit While

                    js.ExecuteScript("arguments[0].scrollIntoView(true);", nextPageLink)
                    js.ExecuteScript("arguments[0].click();", nextPageLink)

                    ' pageNumber only feeds the log lines; the 2 s sleep gives the next page time
                    ' to render before its rows are read.
                    pageNumber += 1
                    Thread.Sleep(2000)
                Catch ex As NoSuchElementException
                    CommonFunctions.CreateLogFile("No more pages." & vbCrLf)
                    Exit While
                End Try
            End While

            ' Reached only after every page was scanned without a click. Only the type is trimmed:
            ' type " Order " and ID "12" give "File Not found: Order ID 12, Date ...".
            p_ErrMsg = "File Not found: " & Trim(p_NoticeOrderType) & " ID " & p_NoticeOrderId & ", Date " & p_DtOfIssue.ToString("dd/MM/yyyy")
            CommonFunctions.CreateLogFile(p_ErrMsg & vbCrLf)

        Catch ex As Exception
            p_ErrMsg = ex.Message
            CommonFunctions.CreateLogFile("Fatal error occurred during " & p_NoticeOrderType & " search or download: " & ex.Message & vbCrLf)
            CommonFunctions.CreateLogFile("Result: File not downloaded due to the above error." & vbCrLf)
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Looks up the bank-list URL from p_ICol(2) then p_ICol(1), copies the cookie dictionary into
    ''' a container scoped to that URL's host, and sends a GET. Returns True only when the GET got
    ''' status 200. Results are appended to the caller's p_OCol, JSON text first and message second,
    ''' so p_OCol must already be a collection.
    ''' </summary>
    Public Function GetBankList4Challan(ByVal p_Cookiesdict As Object, ByVal p_ICol As Object, ByRef p_OCol As Object) As Boolean
        Dim l_CookieContainer As New CookieContainer(), l_url As String = "", l_Cookies As Object
        Dim l_RespJsonstr As String = "", l_ErrMsg As String = ""
        Dim l_KeyCookie As Object
        Dim l_APIReportUsage As New UdtReportAPIUsage
        Dim l_InputCol As Collection

        CommonFunctions.FlushCol(l_InputCol)
        l_InputCol.Add(p_ICol(2))
        l_InputCol.Add(p_ICol(1))

        GetBankList4Challan = False

        CommonFunctions.GetAutomationAPIURLFromGWS(l_url, GlobalConst.g_AppValidateDetJSONStr, l_InputCol, l_ErrMsg, "")
        CommonFunctions.CreateLogFile("API Challan bank list URL is called from GWS" & vbCrLf)

        If l_url <> "" Then
            CommonFunctions.CreateLogFile("Got Challan bank list URL from GWS" & vbCrLf)
            Dim l_Uri = New Uri(l_url)

            ' Cookies are copied only when a dictionary is given.
            If p_Cookiesdict IsNot Nothing Then
                l_Cookies = p_Cookiesdict.Keys
                For Each l_KeyCookie In l_Cookies
                    ' Setting Domain to the API host makes GetCookieHeader in FetchBankList return
                    ' these cookies for that URL, giving a header such as "a=1; b=2". A cookie the
                    ' container rejects throws here, outside any Try, and reaches the caller.
                    l_CookieContainer.Add(New System.Net.Cookie(l_KeyCookie.ToString, p_Cookiesdict.Item(l_KeyCookie).ToString) With {.Domain = l_Uri.Host})
                Next
            End If
            CommonFunctions.CreateLogFile("Calling Challan bank list API" & vbCrLf)

            ' The ErrMsg on the usage entry is whatever the fetch left in l_ErrMsg.
            If FetchBankList(l_CookieContainer, l_url, l_RespJsonstr, l_ErrMsg) Then
                GetBankList4Challan = True
                l_APIReportUsage.ReportID = CONFIG_GST_AUTO_CHALLAN_BANK_LIST
                l_APIReportUsage.ReportSubType = ""
                l_APIReportUsage.ReportFormat = "Direct"
                l_APIReportUsage.APIStatus = "S"
                l_APIReportUsage.ErrMsg = l_ErrMsg
                CommonFunctions.UpdateReportAPIUsageSumCounter(l_APIReportUsage)
            End If
            CommonFunctions.CreateLogFile("Called Challan bank list API" & vbCrLf)
        End If

        p_OCol.Add(l_RespJsonstr)
        p_OCol.Add(l_ErrMsg)
    End Function

    ''' <summary>
    ''' Sends a GET with a cookie header built from the container and reads the whole body as text.
    ''' GetResponse throws for 4xx and 5xx replies, which go to HandleWebException. A reply that is
    ''' not 200 but does not throw, such as 204, returns False with p_ErrMsg unchanged.
    ''' </summary>
    Private Function FetchBankList(ByVal p_cookies As CookieContainer, ByVal p_url As String, ByRef p_RespJsonstr As String, ByRef p_ErrMsg As String) As Boolean
        Dim l_webresponse As HttpWebResponse, l_HTTPstatusCode As Integer
        Dim l_webrequest As HttpWebRequest, l_Rstream As IO.Stream, l_reader As IO.StreamReader
        FetchBankList = False
        Try
            ' This sets TLS 1.2 for the whole process through ServicePointManager, so it also
            ' governs later HttpWebRequest calls made anywhere.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            'Send request to the API
            l_webrequest = HttpWebRequest.Create(p_url)
            l_webrequest.ContentLength = 0
            l_webrequest.Method = "GET"
            l_webrequest.ContentType = "application/json"
            ' Timeout is in milliseconds, so 15000 allows 15 s to get the response.
            l_webrequest.Timeout = 15000
            l_webrequest.UserAgent = "Mozilla/5.0"
            l_webrequest.Referer = "https://services.gst.gov.in"
            ' The header is built by hand instead of assigning the container to the request, so
            ' Set-Cookie values in the reply are not stored back into p_cookies.
            l_webrequest.Headers("Cookie") = p_cookies.GetCookieHeader(New Uri(p_url))
            l_webresponse = CType(l_webrequest.GetResponse, HttpWebResponse)

            If l_webresponse.StatusCode = HttpStatusCode.OK Then
                l_Rstream = l_webresponse.GetResponseStream
                l_reader = New IO.StreamReader(l_Rstream)
                p_RespJsonstr = l_reader.ReadToEnd
                FetchBankList = True
                l_reader.Close()
                l_reader.Dispose()
                l_Rstream.Close()
                l_Rstream.Dispose()
            End If

        Catch webEx As WebException
            CommonFunctions.HandleWebException(l_HTTPstatusCode, webEx, p_ErrMsg)
        Catch Ex As Exception
            p_ErrMsg = Ex.Message
        Finally
            ' Closing the response here releases it whether or not reading succeeded.
            If l_webresponse IsNot Nothing Then l_webresponse.Close()
            l_webresponse = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow as GetBankList4Challan against the remit bank list URL, with usage recorded under
    ''' the remit list constant. Inputs are p_ICol(2) then p_ICol(1), and output is appended to an
    ''' existing p_OCol.
    ''' </summary>
    Public Function GetRemitBankList4Challan(ByVal p_Cookiesdict As Object, ByVal p_ICol As Object, ByRef p_OCol As Object) As Boolean
        Dim l_CookieContainer As New CookieContainer(), l_url As String = "", l_Cookies As Object
        Dim l_RespJsonstr As String = "", l_ErrMsg As String = ""
        Dim l_KeyCookie As Object
        Dim l_APIReportUsage As New UdtReportAPIUsage
        Dim l_InputCol As Collection

        CommonFunctions.FlushCol(l_InputCol)
        l_InputCol.Add(p_ICol(2))
        l_InputCol.Add(p_ICol(1))

        GetRemitBankList4Challan = False

        CommonFunctions.GetAutomationAPIURLFromGWS(l_url, GlobalConst.g_AppValidateDetJSONStr, l_InputCol, l_ErrMsg, "")
        CommonFunctions.CreateLogFile("API Challan Remit bank list URL is called from GWS" & vbCrLf)

        If l_url <> "" Then
            CommonFunctions.CreateLogFile("Got Challan Remit bank list URL from GWS" & vbCrLf)
            Dim l_Uri = New Uri(l_url)

            If p_Cookiesdict IsNot Nothing Then
                l_Cookies = p_Cookiesdict.Keys
                For Each l_KeyCookie In l_Cookies
                    l_CookieContainer.Add(New System.Net.Cookie(l_KeyCookie.ToString, p_Cookiesdict.Item(l_KeyCookie).ToString) With {.Domain = l_Uri.Host})
                Next
            End If
            CommonFunctions.CreateLogFile("Calling Challan Remit bank list API" & vbCrLf)

            If FetchRemitBankList(l_CookieContainer, l_url, l_RespJsonstr, l_ErrMsg) Then
                GetRemitBankList4Challan = True
                l_APIReportUsage.ReportID = CONFIG_GST_AUTO_CHALLAN_REMITBANK_LIST
                l_APIReportUsage.ReportSubType = ""
                l_APIReportUsage.ReportFormat = "Direct"
                l_APIReportUsage.APIStatus = "S"
                l_APIReportUsage.ErrMsg = l_ErrMsg
                CommonFunctions.UpdateReportAPIUsageSumCounter(l_APIReportUsage)
            End If
            CommonFunctions.CreateLogFile("Called Challan Remit bank list API" & vbCrLf)
        End If

        p_OCol.Add(l_RespJsonstr)
        p_OCol.Add(l_ErrMsg)
    End Function

    ''' <summary>
    ''' Issues the same request as FetchBankList: a GET with a 15 s timeout and a hand-built cookie
    ''' header. True only on status 200.
    ''' </summary>
    Private Function FetchRemitBankList(ByVal p_cookies As CookieContainer, ByVal p_url As String, ByRef p_RespJsonstr As String, ByRef p_ErrMsg As String) As Boolean
        Dim l_webresponse As HttpWebResponse, l_HTTPstatusCode As Integer
        Dim l_webrequest As HttpWebRequest, l_Rstream As IO.Stream, l_reader As IO.StreamReader
        FetchRemitBankList = False
        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            'Send request to the API
            l_webrequest = HttpWebRequest.Create(p_url)
            l_webrequest.ContentLength = 0
            l_webrequest.Method = "GET"
            l_webrequest.ContentType = "application/json"
            l_webrequest.Timeout = 15000
            l_webrequest.UserAgent = "Mozilla/5.0"
            l_webrequest.Referer = "https://services.gst.gov.in"
            l_webrequest.Headers("Cookie") = p_cookies.GetCookieHeader(New Uri(p_url))
            l_webresponse = CType(l_webrequest.GetResponse, HttpWebResponse)

            If l_webresponse.StatusCode = HttpStatusCode.OK Then
                l_Rstream = l_webresponse.GetResponseStream
                l_reader = New IO.StreamReader(l_Rstream)
                p_RespJsonstr = l_reader.ReadToEnd
                FetchRemitBankList = True
                l_reader.Close()
                l_reader.Dispose()
                l_Rstream.Close()
                l_Rstream.Dispose()
            End If

        Catch webEx As WebException
            CommonFunctions.HandleWebException(l_HTTPstatusCode, webEx, p_ErrMsg)
        Catch Ex As Exception
            p_ErrMsg = Ex.Message
        Finally
            l_webresponse = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Passes p_ICol(2), p_ICol(1) and p_ICol(3) to the URL lookup. It then hands the same
    ''' three-item collection to CreateChallanOnGstPortal, which posts item 3 as the body, so
    ''' p_ICol(3) is both a lookup input and the JSON payload. Output is appended to the caller's
    ''' p_OCol: response text, then message.
    ''' </summary>
    Public Function CreateChallan(ByVal p_Cookiesdict As Object, ByVal p_ICol As Object, ByRef p_OCol As Object) As Boolean
        Dim l_CookieContainer As New CookieContainer(), l_url As String = "", l_Cookies As Object
        Dim l_RespJsonstr As String = "", l_ErrMsg As String = ""
        Dim l_KeyCookie As Object
        Dim l_APIReportUsage As New UdtReportAPIUsage
        Dim l_InputCol As Collection

        CommonFunctions.FlushCol(l_InputCol)
        l_InputCol.Add(p_ICol(2))
        l_InputCol.Add(p_ICol(1))
        l_InputCol.Add(p_ICol(3))

        CreateChallan = False

        CommonFunctions.GetAutomationAPIURLFromGWS(l_url, GlobalConst.g_AppValidateDetJSONStr, l_InputCol, l_ErrMsg, "")
        CommonFunctions.CreateLogFile("API Create Challan URL from GWS is called" & vbCrLf)

        If l_url <> "" Then
            CommonFunctions.CreateLogFile("Got Create Challan URL from GWS" & vbCrLf)
            Dim l_Uri = New Uri(l_url)

            If p_Cookiesdict IsNot Nothing Then
                l_Cookies = p_Cookiesdict.Keys
                For Each l_KeyCookie In l_Cookies
                    l_CookieContainer.Add(New System.Net.Cookie(l_KeyCookie.ToString, p_Cookiesdict.Item(l_KeyCookie).ToString) With {.Domain = l_Uri.Host})
                Next
            End If
            CommonFunctions.CreateLogFile("Calling Create Challan API" & vbCrLf)

            If CreateChallanOnGstPortal(l_CookieContainer, l_url, l_InputCol, l_RespJsonstr, l_ErrMsg) Then
                CreateChallan = True
                l_APIReportUsage.ReportID = CONFIG_GST_AUTO_CREATE_CHALLAN
                l_APIReportUsage.ReportSubType = ""
                l_APIReportUsage.ReportFormat = "Direct"
                l_APIReportUsage.APIStatus = "S"
                l_APIReportUsage.ErrMsg = l_ErrMsg
                CommonFunctions.UpdateReportAPIUsageSumCounter(l_APIReportUsage)
            End If
            CommonFunctions.CreateLogFile("Called Create Challan API" & vbCrLf)
        End If

        p_OCol.Add(l_RespJsonstr)
        p_OCol.Add(l_ErrMsg)
    End Function

    ''' <summary>
    ''' POSTs p_ICol(3) as UTF-8 JSON with the cookie header, and returns the response body when the
    ''' status is 200.
    ''' </summary>
    Private Function CreateChallanOnGstPortal(ByVal p_cookies As CookieContainer, ByVal p_url As String, ByVal p_ICol As Object, ByRef p_RespJsonstr As String, ByRef p_ErrMsg As String) As Boolean
        Dim l_webresponse As HttpWebResponse, l_httpStatusCode As Integer
        Dim l_webrequest As HttpWebRequest, l_Wstream As IO.Stream, l_Rstream As IO.Stream, l_reader As IO.StreamReader
        Dim l_PostData As Byte()
        CreateChallanOnGstPortal = False

        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            l_PostData = System.Text.Encoding.UTF8.GetBytes(p_ICol(3))

            'Send request to the API
            l_webrequest = HttpWebRequest.Create(p_url)
            ' ContentLength is the UTF-8 byte count, not the character count: {"a":"é"} is 9
            ' characters but 10 bytes.
            l_webrequest.ContentLength = l_PostData.Length
            l_webrequest.Method = "POST"
            l_webrequest.ContentType = "application/json"
            l_webrequest.Timeout = 15000
            l_webrequest.UserAgent = "Mozilla/5.0"
            l_webrequest.Referer = "https://services.gst.gov.in"
            l_webrequest.Headers("Cookie") = p_cookies.GetCookieHeader(New Uri(p_url))
            ' The body must be written in full and the stream closed before GetResponse;
            ' HttpWebRequest throws if fewer bytes than ContentLength were written.
            l_Wstream = l_webrequest.GetRequestStream()
            l_Wstream.Write(l_PostData, 0, l_PostData.Length)
            l_Wstream.Close()

            l_webresponse = CType(l_webrequest.GetResponse, HttpWebResponse)

            If l_webresponse.StatusCode = HttpStatusCode.OK Then
                l_Rstream = l_webresponse.GetResponseStream
                l_reader = New IO.StreamReader(l_Rstream)
                p_RespJsonstr = l_reader.ReadToEnd
                CreateChallanOnGstPortal = True
                l_reader.Close()
                l_reader.Dispose()
                l_Rstream.Close()
                l_Rstream.Dispose()
            End If
        Catch webEx As WebException
            CommonFunctions.HandleWebException(l_httpStatusCode, webEx, p_ErrMsg)
        Catch Ex As Exception
            p_ErrMsg = Ex.Message
        Finally
            l_webresponse = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads p_ICol(1) as the report ID and p_ICol(2) as the CPIN, opens Challan History through
    ''' the menus, searches for the CPIN and clicks Download. Results are appended to the caller's
    ''' p_OCol: file path, then message. The return value is set only to True, and it stays False
    ''' whenever l_ErrMsg is not empty.
    ''' </summary>
    Public Function DownloadChlnPDF(ByVal p_ICol As Object, ByRef p_OCol As Object) As Boolean
        Dim l_ErrMsg As String = "", l_FilePath As String = ""
        ' Converted before the Try, so a failure here raises to the caller rather than into
        ' p_OCol.
        Dim l_CPIN As String = p_ICol(2)
        Dim l_UsageData As UdtReportAPIUsage
        CommonFunctions.CreateLogFile("Calling function DownloadChlnPDF: " & vbCrLf)

        Try
            'Navigate to the Challan History Page
            If Not NavigateToChlnHistoryPage(l_ErrMsg) Then Throw New Exception(l_ErrMsg)
            CommonFunctions.CreateLogFile("Navigated to the Challan History Page: " & vbCrLf)

            'Find and Download Challan PDF
            If FindAndDownloadChlnPDF(l_CPIN, l_FilePath, l_ErrMsg) Then

                l_UsageData.ReportID = p_ICol(1)
                l_UsageData.ReportSubType = ""
                l_UsageData.ReportFormat = "Direct"
                l_UsageData.APIStatus = "S"
                l_UsageData.ErrMsg = l_ErrMsg

                CommonFunctions.CreateLogFile("Calling function UpdateReportAPIUsageSumCounter : " & vbCrLf)

                CommonFunctions.UpdateReportAPIUsageSumCounter(l_UsageData)

                CommonFunctions.CreateLogFile("Called function UpdateReportAPIUsageSumCounter  process completedr: " & vbCrLf)
            End If
        Catch Ex As Exception
            l_ErrMsg = Ex.Message
            CommonFunctions.CreateLogFile("Download Challan PDF Error: " & l_ErrMsg & vbCrLf)
        Finally
            p_OCol.Add(l_FilePath)
            p_OCol.Add(l_ErrMsg)
        End Try
        If String.IsNullOrEmpty(l_ErrMsg) Then
            DownloadChlnPDF = True
        End If
    End Function

    ''' <summary>
    ''' Uses native clicks with no explicit waits, so each FindElement gets only the driver's
    ''' implicit wait. The hover over Payments opens its submenu so Challan History is shown; a
    ''' native click on a hidden link throws, which returns False here.
    ''' </summary>
    Private Function NavigateToChlnHistoryPage(ByRef p_ErrMsg As String) As Boolean
        p_ErrMsg = ""
        Try
            CommonFunctions.CreateLogFile("Navigating to Services → Payments → Create Challan..." & vbCrLf)

            ' Click Services
            GlobalConst.g_driver.FindElement(By.XPath("//a[contains(@class, 'dropdown-toggle') and contains(text(), 'Services')]")).Click()
            CommonFunctions.CreateLogFile("Navigating to Services Link" & vbCrLf)
            Dim payments = GlobalConst.g_driver.FindElement(By.LinkText("Payments"))
            Dim actions As New Actions(GlobalConst.g_driver)
            actions.MoveToElement(payments).Perform()
            CommonFunctions.CreateLogFile("Navigating to Payments Link" & vbCrLf)
            GlobalConst.g_driver.FindElement(By.LinkText("Challan History")).Click()
            CommonFunctions.CreateLogFile("Navigating to Challan History Link" & vbCrLf)

            ' A fixed 1.3 s pause before returning; FindAndDownloadChlnPDF then waits up to 10 s
            ' for the cpin box.
            Thread.Sleep(1300)
            Return True

        Catch ex As Exception
            p_ErrMsg = ex.Message
            CommonFunctions.CreateLogFile("Navigation Error: " & ex.Message & vbCrLf)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Types the CPIN and Enter into the cpin box to search, then clicks the result link whose text
    ''' is exactly the CPIN. It scrolls to the bottom, clicks the first button containing
    ''' "Download", and reads the newest downloaded file path. Any failure returns False with the
    ''' exception text and is not logged here.
    ''' </summary>
    Private Function FindAndDownloadChlnPDF(ByVal p_Cpin As String, ByRef p_FilePath As String, ByRef p_ErrMsg As String) As Boolean
        Try
            Dim wait As New WebDriverWait(GlobalConst.g_driver, TimeSpan.FromSeconds(10))
            Dim js As IJavaScriptExecutor = CType(GlobalConst.g_driver, IJavaScriptExecutor)

            Dim Cpintxtbx = wait.Until(Function(d) d.FindElement(By.Id("cpin")))
            Cpintxtbx.SendKeys(p_Cpin)
            Cpintxtbx.SendKeys(Keys.Enter)

            CommonFunctions.CreateLogFile("Clicked on Cpin TextBox" & vbCrLf)
            Thread.Sleep(1300)
            ' Clearing matters because SendKeys appends: without it, the next search on the same
            ' page would type after this CPIN.
            GlobalConst.g_driver.FindElement(By.Id("cpin")).Clear()

            ' LinkText requires the whole link text to equal p_Cpin, so a CPIN passed with
            ' surrounding spaces is never found and the wait times out after 10 s.
            wait.Until(Function(d) d.FindElement(By.LinkText(p_Cpin))).Click()
            Thread.Sleep(2400)
            CommonFunctions.CreateLogFile("Clicked on CPin Value" & vbCrLf)
            ' Scroll down
            js.ExecuteScript("window.scrollTo(0, document.body.scrollHeight);")
            ' Click the Download button
            wait.Until(Function(d) d.FindElement(By.XPath("//button[contains(text(),'Download')]"))).Click()
            ' This 2.4 s pause is the only wait between the Download click and reading the newest
            ' file path.
            Thread.Sleep(2400)

            p_FilePath = CommonFunctions.GetLatestDownloadedFilePath
            CommonFunctions.CreateLogFile("File Downloaded: " & p_FilePath & vbCrLf)
            Return True

        Catch ex As Exception
            p_ErrMsg = ex.Message
            Return False
        End Try
    End Function

End Class
