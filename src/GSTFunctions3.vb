' Automates a tax portal session open in the shared browser driver g_driver, and calls two JSON
' endpoints whose base URLs come from GetAutomationAPIURLFromGWS. Most browser methods follow the
' same path: open the Services menu, reach Returns or Annual Return, pick a financial year
' (labelled by GetFinancialYear), a quarter and a month, search, open a return tile, click
' whichever download button the page offers, and take the path from GetLatestDownloadedFilePath.
' Results go back through a ByRef Collection prepared with FlushCol, usually a file path or
' response text plus an error message. Each success is counted through
' UpdateReportAPIUsageSumCounter. Every method drives the one browser and several send it back to
' the home page after success, so calls must run one at a time.
Imports System.Collections.ObjectModel
Imports System.Net
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Edge
Imports OpenQA.Selenium.Interactions
Imports OpenQA.Selenium.Support.UI
Imports System.Text.RegularExpressions

Public Class GSTFunctions3
    Dim m_ValidateAppDtls As Boolean
    ''' <summary>
    ''' Computed once, when the class is first used, by joining the shared driver directory with a
    ''' per-browser subfolder and executable name; the Edge path below follows the same layout.
    ''' </summary>
    Private Shared ReadOnly m_ChromeDriverExePath As String = System.IO.Path.Combine(GlobalConst.g_DriverDirectory, "chrome\chromedriver.exe")
    Private Shared ReadOnly m_EdgeDriverExePath As String = System.IO.Path.Combine(GlobalConst.g_DriverDirectory, "edge\msedgedriver.exe")

    ''' <summary>
    ''' Opens the profile dropdown, follows My Profile and clicks the Registration Certificate link,
    ''' then hands back the newest downloaded file's path as the only item of p_OCol. p_OCol is
    ''' assigned only on the success path; after an exception the error is logged, p_OCol keeps
    ''' whatever the caller passed in, and False is returned.
    ''' </summary>
    Public Function DownloadRegCertificate(ByVal p_dict As Object, ByRef p_OCol As Object) As Boolean
        Dim l_OCol As Collection
        Dim l_pdfFilePath As String
        Dim l_ErrMsg As String
        Dim l_ErrCode As String = ""
        Dim l_ReportAPIUsage As UdtReportAPIUsage

        ' Casting the shared driver to IJavaScriptExecutor lets later clicks and scrolls run as
        ' page script, which does not need the element to be in view or uncovered the way a native
        ' Click does.
        Dim l_js As IJavaScriptExecutor = g_driver

        ' The Add calls further down rely on FlushCol leaving l_OCol as a usable collection; every
        ' method here starts its output collection this way.
        Call FlushCol(l_OCol)
        Try
            l_ErrMsg = ""
            Call CreateLogFile("called function" & vbCrLf)
            ' Polls until the first dropdown-toggle element is both displayed and enabled.
            ' Returning Nothing keeps the wait polling, and after 10 seconds Until throws
            ' WebDriverTimeoutException, which ends in the Catch below.
            Dim dropdown As IWebElement = New WebDriverWait(g_driver, TimeSpan.FromSeconds(10)).Until(Function(driver)
                                                                                                           Dim elements = driver.FindElements(By.ClassName("dropdown-toggle"))
                                                                                                           If elements.Count > 0 AndAlso elements(0).Displayed AndAlso elements(0).Enabled Then
                                                                                                               Return elements(0)
                                                                                                           End If
                                                                                                           Return Nothing
                                                                                                       End Function)

            dropdown.Click()
            Call CreateLogFile("dropped down called " & vbCrLf)
            ' WebDriverWait ignores the not-found exception that FindElement throws while the link
            ' is absent, so this polls for up to 10 seconds until a displayed My Profile link
            ' exists.
            Dim profileLink As IWebElement = New WebDriverWait(g_driver, TimeSpan.FromSeconds(10)).Until(Function(d)
                                                                                                             Dim link = d.FindElement(By.LinkText("My Profile"))
                                                                                                             If link.Displayed Then
                                                                                                                 Return link
                                                                                                             End If
                                                                                                             Return Nothing
                                                                                                         End Function)
            l_js.ExecuteScript("arguments[0].click();", profileLink)
            Call CreateLogFile("on profile page" & vbCrLf)
            ' A fixed pause is the only wait before the certificate link lookup, which is a single
            ' FindElement and throws if the profile page has not rendered by then.
            System.Threading.Thread.Sleep(1500)

            Dim eleCertificate As IWebElement = g_driver.FindElement(By.XPath("//a[contains(text(),'Registration Certificate')]"))
            ' Scroll first, then click by script, with pauses in between; the 2-second pause after
            ' the click is all the time the download gets before the newest file is looked up.
            l_js.ExecuteScript("arguments[0].scrollIntoView(true);", eleCertificate)
            System.Threading.Thread.Sleep(1500)
            l_js.ExecuteScript("arguments[0].click();", eleCertificate)
            System.Threading.Thread.Sleep(2000)
            Call CreateLogFile("downloaded certificate" & vbCrLf)

            ' The path comes from GetLatestDownloadedFilePath and not from the click itself, so
            ' the pause above is the only link between the click and the file reported.
            l_pdfFilePath = GetLatestDownloadedFilePath()
            l_OCol.Add(l_pdfFilePath)
            p_OCol = l_OCol
            ' Instrumentation record for a success: this action's report id, format Direct, status
            ' S, and the still-empty error code and message. It is sent only on this path.
            l_ReportAPIUsage.ReportID = CONFIG_GST_AUTO_DOWNLOAD_REG_CERTIFICATE 'For instrumentation
            l_ReportAPIUsage.ReportSubType = ""
            l_ReportAPIUsage.ReportFormat = "Direct"
            l_ReportAPIUsage.APIStatus = "S"
            l_ReportAPIUsage.ErrCode = l_ErrCode
            l_ReportAPIUsage.ErrMsg = l_ErrMsg
            Call UpdateReportAPIUsageSumCounter(l_ReportAPIUsage)
            Return True
        Catch ex As Exception
            l_ErrMsg = ex.Message
            Call CreateLogFile("downloaded certificate error  " & l_ErrMsg & vbCrLf)

        End Try
        ' Reached only after the Catch, because the success path returns inside Try.
        Return False
    End Function

    ''' <summary>
    ''' Reads the return month from item 2 of p_ICol and the starting year from item 3. It opens the
    ''' Returns Dashboard, selects the financial year, the quarter (when that dropdown exists) and
    ''' the month, then searches. It opens the GSTR-1/IFF tile and downloads either the filed PDF
    ''' directly or the summary PDF. Through Finally, p_OCol always receives two items, the file
    ''' path (empty when nothing was downloaded) and then the error message. This also happens on
    ''' the early Return False paths and after exceptions.
    ''' </summary>
    Public Function DownloadGSTR1PDF(ByVal p_dict As Object, ByVal p_ICol As Object, ByRef p_OCol As Object) As Boolean
        Dim l_pdfFilePath As String
        Dim l_OCol As Collection
        Dim l_ErrMsg As String
        Dim l_PdfExported As Boolean
        ' Home page the browser is sent back to after a successful download, so a following call
        ' starts from the top menu.
        Dim l_gstnURL As String = "https://www.gst.gov.in/"
        Dim l_ErrCode As String = ""
        Dim l_ReportAPIUsage As UdtReportAPIUsage
        Dim l_js As IJavaScriptExecutor = g_driver
        Dim l_QuarterName As String = ""
        Dim l_Month As String = ""

        Call FlushCol(l_OCol)
        Try
            l_ErrMsg = ""
            l_pdfFilePath = ""
            ' Month name as the caller gives it. It must parse in GetFinancialYear, map to a
            ' quarter below, and match the month dropdown's option text exactly.
            l_Month = p_ICol(2)
            Call CreateLogFile("called function" & vbCrLf)

            ' Menu items are located by class and visible text. Each click is followed by a fixed
            ' pause because the next FindElement does not wait.
            Dim servicesLink As IWebElement = g_driver.FindElement(By.XPath("//a[contains(@class, 'dropdown-toggle') and contains(text(), 'Services')]"))
            servicesLink.Click()
            Call CreateLogFile("Navigated to services section" & vbCrLf)
            System.Threading.Thread.Sleep(2000)
            Dim returnsLink As IWebElement = g_driver.FindElement(By.XPath("//a[contains(text(), 'Returns')]"))
            returnsLink.Click()

            System.Threading.Thread.Sleep(3000)
            Call CreateLogFile("Navigated to Returns section" & vbCrLf)
            ' The not-found exception from FindElement is ignored by WebDriverWait, so this polls
            ' for up to 10 seconds until a link matching both the dashboard target and its label
            ' appears; it is then clicked by script.
            Dim eleReturnDashboard As IWebElement = New WebDriverWait(g_driver, TimeSpan.FromSeconds(10)).Until(Function(d)
                                                                                                                    Return d.FindElement(By.XPath("//a[@href='//return.gst.gov.in/returns/auth/dashboard' and contains(text(),'Returns Dashboard')]"))
                                                                                                                End Function)
            l_js.ExecuteScript("arguments[0].click();", eleReturnDashboard)
            Call CreateLogFile("Navigated to returns dashboard" & vbCrLf)
            System.Threading.Thread.Sleep(3000)

            ' Waits up to 15 seconds for a displayed select named fin. A hidden or missing one
            ' keeps the wait polling, and the timeout is thrown into the outer Catch.
            Dim finSelectEle As IWebElement = New WebDriverWait(g_driver, TimeSpan.FromSeconds(15)).Until(Function(d)
                                                                                                              Dim elements = d.FindElements(By.Name("fin"))
                                                                                                              If elements.Count > 0 AndAlso elements(0).Displayed Then
                                                                                                                  Return elements(0)
                                                                                                              End If
                                                                                                              Return Nothing
                                                                                                          End Function)
            Dim finYearSelect As New SelectElement(finSelectEle)
            ' GetFinancialYear turns item 3 into a label such as 2024-25. For a month that parses
            ' under neither of its formats it throws FormatException, which reaches the outer
            ' Catch before the quarter mapping below runs.
            Dim FinYear As String = GetFinancialYear(p_ICol(3), l_Month)
            finYearSelect.SelectByText(FinYear)
            System.Threading.Thread.Sleep(2000)
            Call CreateLogFile("Selected Financial Year in Returns section" & vbCrLf)

            ''---below code handles if the user wants quarterly filing-
            Select Case l_Month.ToLower()
                ' Maps the lowercased month to the portal's quarter label. Only full month names
                ' reach a quarter: Apr passes GetFinancialYear through the short-name format but
                ' falls to Case Else here, and the thrown message is returned in p_OCol.
                Case "april", "may", "june"
                    l_QuarterName = "Quarter 1 (Apr - Jun)"
                Case "july", "august", "september"
                    l_QuarterName = "Quarter 2 (Jul - Sep)"
                Case "october", "november", "december"
                    l_QuarterName = "Quarter 3 (Oct - Dec)"
                Case "january", "february", "march"
                    l_QuarterName = "Quarter 4 (Jan - Mar)"
                Case Else
                    Throw New Exception("Invalid month: No month selected ")
            End Select

            Dim quarterDropdowns As ReadOnlyCollection(Of IWebElement) = g_driver.FindElements(By.Name("quarter"))
            ' The quarter dropdown is optional here: with no element named quarter the month is
            ' picked directly. When the dropdown is present it must hold the exact quarter label,
            ' or SelectByText throws.
            If quarterDropdowns.Count > 0 Then
                Dim quarterDropdownEle As IWebElement = quarterDropdowns(0)
                Dim quarterSelect As New SelectElement(quarterDropdownEle)
                quarterSelect.SelectByText(l_QuarterName)
                ' The 3-second pause lets the month list settle after a quarter change before the
                ' month select is read.
                System.Threading.Thread.Sleep(3000)
                Call CreateLogFile("Quarter dropdown selected: " & l_QuarterName & vbCrLf)
            Else
                Call CreateLogFile("Quarter dropdown not found.proceeding to month" & vbCrLf)
            End If
            ''------------------------quaterly filing handling ends here-------------------------------------

            Dim monthEle As IWebElement = g_driver.FindElement(By.Name("mon"))
            ' SelectByText needs an exact, case-sensitive match. So april maps to Quarter 1 above,
            ' because the mapping lowercases it, but would fail here if the option reads April.
            Dim monthSelect As New SelectElement(monthEle)
            monthSelect.SelectByText(l_Month)
            System.Threading.Thread.Sleep(2000)


            ' Search runs only after all three selections, and the pause after it is the only
            ' delay before the tile wait starts.
            Dim searchBtn As IWebElement = g_driver.FindElement(By.ClassName("srchbtn"))
            searchBtn.Click()
            Call CreateLogFile("Clicked the Search button " & vbCrLf)

            System.Threading.Thread.Sleep(1500)
            ' Returning Nothing keeps the wait polling for up to 15 seconds; its timeout leaves
            ' eleGSTR1Box Nothing, for the message below. The first hd tile with a matching
            ' paragraph wins.
            Dim eleGSTR1Box As IWebElement = Nothing
            Try
                ' Any of three paragraph labels is accepted, so the same lookup finds the GSTR-1
                ' tile or the IFF tile. The element returned is the nearest a ancestor of the
                ' matching hd div, and that link is what gets clicked.
                eleGSTR1Box = New WebDriverWait(g_driver, TimeSpan.FromSeconds(15)).Until(Function(d)
                                                                                                              Dim hdDivs = d.FindElements(By.ClassName("hd"))
                                                                                                              For Each hdDiv In hdDivs
                                                                                                                  Dim pElements = hdDiv.FindElements(By.TagName("p"))
                                                                                                                  For Each pEle In pElements
                                                                                                                      If pEle.Text.Trim().Equals("GSTR-1", StringComparison.OrdinalIgnoreCase) Or
                                                                                                                          pEle.Text.Trim().Equals("Invoice Furnishing Facility", StringComparison.OrdinalIgnoreCase) Or
                                                                                                                          pEle.Text.Trim().Equals("GSTR1", StringComparison.OrdinalIgnoreCase) Then
                                                                                                                          Dim anchor = hdDiv.FindElement(By.XPath("./ancestor::a[1]"))
                                                                                                                          Return anchor
                                                                                                                      End If
                                                                                                                  Next
                                                                                                              Next
                                                                                                              Return Nothing
                                                                                                          End Function)
            Catch ex As WebDriverTimeoutException
            End Try

            ' l_ErrMsg set here reaches the caller through Finally, together with an empty path,
            ' even though the function returns at once.
            If eleGSTR1Box Is Nothing Then
                Call CreateLogFile("Could not find the clickable GSTR1 box." & vbCrLf)
                l_ErrMsg = "Please Select Return Period according to the filing type (Monthly/Quarterly/IFF)."
                Return False
            End If

            System.Threading.Thread.Sleep(2000)
            ' The tile is clicked by script after a pause; the IFF popup check follows
            ' immediately, with no further wait.
            l_js.ExecuteScript("arguments[0].click();", eleGSTR1Box)
            Call CreateLogFile("Clicked on GSTR1 box successfully." & vbCrLf)

            'to handle if IFF saved exists then stop the request to download pdf
            If HandleIFFWarningPopup(l_ErrMsg) = False Then
                ' HandleIFFWarningPopup has already put the reason into l_ErrMsg, and Finally
                ' hands it back.
                Return False
            End If
            System.Threading.Thread.Sleep(2000)

            ' The XPath matches any button whose text contains one of four action labels, and the
            ' first displayed one is used; the branches below decide what it means. If none is
            ' displayed within 10 seconds, the timeout goes to the outer Catch.
            Dim eleBtn As IWebElement = New WebDriverWait(g_driver, TimeSpan.FromSeconds(10)).Until(Function(d)
                                                                                                        Dim buttons = d.FindElements(By.XPath("//button[.//text()[contains(.,'VIEW SUMMARY') or contains(.,'DOWNLOAD FILED') or contains(.,'GENERATE SUMMARY') or contains(.,'PROCEED TO FILE/SUMMARY')]]"))
                                                                                                        For Each btn In buttons
                                                                                                            If btn.Displayed Then
                                                                                                                Return btn
                                                                                                            End If
                                                                                                        Next
                                                                                                        Return Nothing
                                                                                                    End Function)

            l_js.ExecuteScript("arguments[0].scrollIntoView(true);", eleBtn)
            System.Threading.Thread.Sleep(2000)
            ' Labels are collected from the button's non-empty span texts. List.Contains on that
            ' list needs a whole-span match, while the next two branches test the button's full
            ' text by substring.
            Dim listOfSpans = eleBtn.FindElements(By.TagName("span"))
            Dim textValues = listOfSpans.Select(Function(s) s.Text.Trim()).Where(Function(t) Not String.IsNullOrEmpty(t)).ToList()

            ' VIEW SUMMARY or PROCEED TO FILE/SUMMARY opens the summary page, where the download
            ' button is found below. DOWNLOAD FILED (PDF) downloads at once and sets
            ' l_PdfExported, so that summary step is skipped.
            If textValues.Contains("VIEW SUMMARY") OrElse textValues.Contains("PROCEED TO FILE/SUMMARY") Then
                eleBtn.Click()
                System.Threading.Thread.Sleep(1500)
                Call CreateLogFile("Clicked summary button: " & vbCrLf)

            ElseIf eleBtn.Text.Contains("DOWNLOAD FILED (PDF)") Then
                eleBtn.Click()
                System.Threading.Thread.Sleep(1500)
                Call CreateLogFile("downloaded pdf " & vbCrLf)
                l_PdfExported = True

            ElseIf eleBtn.Text.Trim().ToUpper().Contains("GENERATE SUMMARY") Then
                ' A GENERATE SUMMARY button ends the run either way: when enabled it yields the
                ' not-generated message, when disabled the not-filed message.
                If eleBtn.Enabled Then
                    Call CreateLogFile("Summary button found, but label didn't match: " & vbCrLf)
                    l_ErrMsg = "Return summary has not been generated. Please generate the summary to proceed with downloading the PDF."
                Else
                    l_ErrMsg = "PDF cannot be generated since the return is not filed. "
                End If

                Return False
            End If

            ' This runs after the summary click. It also runs when the matched button fits none of
            ' the three branches, for example a label containing DOWNLOAD FILED without (PDF).
            If l_PdfExported = False Then
                ' Until with a Boolean condition waits for True; the result is only a gate, and
                ' the button is fetched again by the same XPath. A 10-second timeout throws into
                ' the outer Catch.
                Dim l_downloadBtnFound As Boolean = New WebDriverWait(g_driver, TimeSpan.FromSeconds(10)).Until(Function(d)
                                                                                                                    Return d.FindElements(By.XPath("//button[@data-ng-click='genratepdfNew()']")).Count > 0
                                                                                                                End Function)

                Dim downloadSummaryBtn As IWebElement = g_driver.FindElement(By.XPath("//button[@data-ng-click='genratepdfNew()']"))
                Dim childSpans = downloadSummaryBtn.FindElements(By.TagName("span"))
                Dim btnTextList = childSpans.Select(Function(s) s.Text.Trim()).Where(Function(t) Not String.IsNullOrEmpty(t)).ToList()
                ' Here the span texts are tested by substring, so DOWNLOAD SUMMARY or DOWNLOAD
                ' (PDF) anywhere in a span is enough. Otherwise False is returned, with the
                ' message still empty.
                If btnTextList.Any(Function(t) t.Contains("DOWNLOAD SUMMARY") OrElse t.Contains("DOWNLOAD (PDF)")) Then
                    l_js.ExecuteScript("arguments[0].scrollIntoView(true);", downloadSummaryBtn)
                    System.Threading.Thread.Sleep(1000)
                    downloadSummaryBtn.Click()
                    System.Threading.Thread.Sleep(2000)
                    Call CreateLogFile("Clicked the DOWNLOAD button: " & vbCrLf)
                Else
                    Call CreateLogFile("Download button found but no matching visible text. " & vbCrLf)
                    Return False
                End If
            End If

            ' Once the path is taken, the browser goes back to the home page so a following call
            ' can start from the Services menu.
            l_pdfFilePath = GetLatestDownloadedFilePath()
            'go back to GST main page
            g_driver.Navigate().GoToUrl(l_gstnURL)
            l_ReportAPIUsage.ReportID = CONFIG_GST_AUTO_DOWNLOAD_GSTR1_PDF 'For instrumentation
            l_ReportAPIUsage.ReportSubType = ""
            l_ReportAPIUsage.ReportFormat = "Direct"
            l_ReportAPIUsage.APIStatus = "S"
            l_ReportAPIUsage.ErrCode = l_ErrCode
            l_ReportAPIUsage.ErrMsg = l_ErrMsg
            Call UpdateReportAPIUsageSumCounter(l_ReportAPIUsage)

            Return True

        Catch ex As Exception
            ' Any Selenium or lookup failure ends here, and the exception text becomes the second
            ' item of p_OCol.
            l_ErrMsg = ex.Message
            Call CreateLogFile("Navigation Error: " & ex.Message & vbCrLf)
            Return False
        Finally
            ' Finally runs for every exit from Try, so the caller always gets the path first and
            ' the message second.
            l_OCol.Add(l_pdfFilePath)
            l_OCol.Add(l_ErrMsg)
            p_OCol = l_OCol
        End Try
    End Function

    ''' <summary>
    ''' Builds the financial-year label from the start year: 2024 gives 2024, a dash and the last
    ''' two digits of 2025, that is 2024-25. The month is only validated: it is parsed first as a
    ''' short name and, if that fails, as a full name, and a FormatException from the second parse
    ''' goes to the caller. The parsed date is thrown away, so the month never moves the year;
    ''' January with 2025 also gives 2025-26.
    ''' </summary>
    Private Function GetFinancialYear(userYear As Integer, userMonth As String) As String
        Try
            Dim dateObj As Date = Date.ParseExact(userMonth & " 01, " & userYear.ToString(), "MMM dd, yyyy", System.Globalization.CultureInfo.InvariantCulture)
        Catch
            Dim dateObj As Date = Date.ParseExact(userMonth & " 01, " & userYear.ToString(), "MMMM dd, yyyy", System.Globalization.CultureInfo.InvariantCulture)
        End Try
        Dim startYear = userYear
        ' Substring(2) drops the first two characters of the next year's text, so a four-digit
        ' year is expected; 2099 gives 2100 and then 00.
        Dim endYear = (userYear + 1).ToString().Substring(2)  ' Get the last two digits of the end year

        Return $"{startYear}-{endYear}"
    End Function

    ''' <summary>
    ''' Returns True when the saved-IFF warning text is absent, meaning the caller may go on.
    ''' Returns False after filling p_ErrMsg when the warning is there. It checks once with
    ''' FindElements, with no wait.
    ''' </summary>
    Private Function HandleIFFWarningPopup(ByRef p_ErrMsg As String) As Boolean
        ' hasWarning ends True only when no warning was found, and that value is what gets
        ' returned.
        Dim hasWarning As Boolean = False

        Dim popupWarning = g_driver.FindElements(By.XPath("//div[@class='modal-body']//p[contains(text(),'You have saved records in IFF for the selected quarter')]"))

        If popupWarning.Count > 0 Then
            Call CreateLogFile("IFF Warning popup appeared." & vbCrLf)
            p_ErrMsg = "Download cannot proceed since saved IFF records are found for the selected quarter. Please visit the GST portal to move or delete them in GSTR-1/IFF. "
            Return hasWarning
        Else
            hasWarning = True
            Call CreateLogFile("No IFF warning popup detected." & vbCrLf)
        End If

        Return hasWarning
    End Function

    ''' <summary>
    ''' Follows the same Returns Dashboard path as DownloadGSTR1PDF, but with plain FindElement
    ''' lookups and a quarter dropdown that must exist. It opens the GSTR1 tile and the summary
    ''' page, then clicks a summary or PDF download button. p_OCol receives the error message first
    ''' and the file path second, the reverse order of the download methods here. No instrumentation
    ''' record is sent.
    ''' </summary>
    Public Function UploadCMP08Data(ByVal p_dict As Object, ByVal p_ICol As Object, ByRef p_OCol As Object) As Boolean
        Dim l_pdfFilePath As String
        Dim l_OCol As Collection
        Dim l_ErrMsg As String
        Dim l_js As IJavaScriptExecutor = g_driver
        Dim l_QuarterName As String = ""
        Dim l_Month As String = ""

        Call FlushCol(l_OCol)
        Try
            l_ErrMsg = ""
            l_pdfFilePath = ""
            l_Month = p_ICol(2)
            Call CreateLogFile("Called UploadCMP08Data function" & vbCrLf)

            Dim servicesLink As IWebElement = g_driver.FindElement(By.XPath("//a[contains(@class, 'dropdown-toggle') and contains(text(), 'Services')]"))
            servicesLink.Click()
            Call CreateLogFile("Navigated to services section" & vbCrLf)
            System.Threading.Thread.Sleep(1500)
            Dim returnsLink As IWebElement = g_driver.FindElement(By.XPath("//a[contains(text(), 'Returns')]"))
            returnsLink.Click()

            System.Threading.Thread.Sleep(3000)
            Call CreateLogFile("Navigated to Returns section" & vbCrLf)

            ' The dashboard link is found by exact link text and clicked with no wait; only the
            ' 1-second pause below separates it from the financial-year lookup.
            g_driver.FindElement(By.LinkText("Returns Dashboard")).Click()

            Call CreateLogFile("Navigated to returns dashboard" & vbCrLf)
            System.Threading.Thread.Sleep(1000)
            Dim FinYear As String = GetFinancialYear(p_ICol(3), l_Month)
            Dim finYearSelect = New SelectElement(g_driver.FindElement(By.Name("fin")))
            finYearSelect.SelectByText(FinYear)
            System.Threading.Thread.Sleep(2000)
            Call CreateLogFile("Navigated to Returns section" & vbCrLf)

            Select Case l_Month.ToLower()
                Case "april", "may", "june"
                    l_QuarterName = "Quarter 1 (Apr - Jun)"
                Case "july", "august", "september"
                    l_QuarterName = "Quarter 2 (Jul - Sep)"
                Case "october", "november", "december"
                    l_QuarterName = "Quarter 3 (Oct - Dec)"
                Case "january", "february", "march"
                    l_QuarterName = "Quarter 4 (Jan - Mar)"
                Case Else
                    Throw New Exception("Invalid month: No month selected ")
            End Select

            ' A page without an element named quarter throws here into the Catch, and that message
            ' is returned first in p_OCol.
            Dim quarterSelect As New SelectElement(g_driver.FindElement(By.Name("quarter")))
            quarterSelect.SelectByText(l_QuarterName)
            System.Threading.Thread.Sleep(2000)

            Dim monthEle As IWebElement = g_driver.FindElement(By.Name("mon"))
            Dim monthSelect As New SelectElement(monthEle)
            monthSelect.SelectByText(l_Month)
            System.Threading.Thread.Sleep(2000)

            Dim searchBtn As IWebElement = g_driver.FindElement(By.ClassName("srchbtn"))
            searchBtn.Click()
            ' The tile must contain a p whose text is exactly GSTR1; the wait ignores not-found
            ' errors for up to 10 seconds.
            Dim eleGSTR1 As IWebElement = New WebDriverWait(g_driver, TimeSpan.FromSeconds(10)).Until(Function(d)
                                                                                                           Return d.FindElement(By.XPath("//a[.//p[text()='GSTR1']]"))
                                                                                                       End Function)

            l_js.ExecuteScript("arguments[0].scrollIntoView(true);", eleGSTR1)
            System.Threading.Thread.Sleep(2000)
            l_js.ExecuteScript("arguments[0].click();", eleGSTR1)

            Dim eleViewSummaryBtn As IWebElement = Nothing
            ' Each button is probed with FindElements first, so a missing one leaves Nothing and
            ' raises no exception. VIEW SUMMARY is preferred over PROCEED TO FILE/SUMMARY, and
            ' with neither present False comes back with an empty message.
            If g_driver.FindElements(By.XPath("//button[.//span[text()='VIEW SUMMARY']]")).Count > 0 Then
                eleViewSummaryBtn = g_driver.FindElement(By.XPath("//button[.//span[text()='VIEW SUMMARY']]"))
            ElseIf g_driver.FindElements(By.XPath("//button[.//span[contains(text(),'PROCEED TO FILE/SUMMARY')]]")).Count > 0 Then
                eleViewSummaryBtn = g_driver.FindElement(By.XPath("//button[.//span[contains(text(),'PROCEED TO FILE/SUMMARY')]]"))
            End If

            If eleViewSummaryBtn IsNot Nothing Then
                l_js.ExecuteScript("arguments[0].scrollIntoView(true);", eleViewSummaryBtn)
                System.Threading.Thread.Sleep(1000)
                eleViewSummaryBtn.Click()
                Call CreateLogFile("Clicked summary button successfully.")
            Else
                Call CreateLogFile("No summary or generate button found.")
                Return False
            End If

            System.Threading.Thread.Sleep(2000)
            Dim eleDownloadSummaryBtn As IWebElement = Nothing
            ' Download buttons are matched on the button's own text nodes, with DOWNLOAD SUMMARY
            ' preferred over DOWNLOAD (PDF); the pause after the click comes before the path
            ' lookup.
            If g_driver.FindElements(By.XPath("//button[contains(text(),'DOWNLOAD SUMMARY')]")).Count > 0 Then
                eleDownloadSummaryBtn = g_driver.FindElement(By.XPath("//button[contains(text(),'DOWNLOAD SUMMARY')]"))
            ElseIf g_driver.FindElements(By.XPath("//button[contains(text(),'DOWNLOAD (PDF)')]")).Count > 0 Then
                eleDownloadSummaryBtn = g_driver.FindElement(By.XPath("//button[contains(text(),'DOWNLOAD (PDF)')]"))
            End If

            If eleDownloadSummaryBtn IsNot Nothing Then
                l_js.ExecuteScript("arguments[0].scrollIntoView(true);", eleDownloadSummaryBtn)
                System.Threading.Thread.Sleep(1000)
                eleDownloadSummaryBtn.Click()
                Call CreateLogFile("Clicked the DOWNLOAD PDF button.")
                System.Threading.Thread.Sleep(2000)
            Else
                Call CreateLogFile("Download button not found.")
                Return False
            End If

            ' Success returns True with an empty message and the newest download's path.
            l_pdfFilePath = GetLatestDownloadedFilePath()
            Return True

        Catch ex As Exception
            l_ErrMsg = ex.Message
            Call CreateLogFile("Navigation Error: " & ex.Message & vbCrLf)
            Return False
        Finally
            l_OCol.Add(l_ErrMsg)
            l_OCol.Add(l_pdfFilePath)
            p_OCol = l_OCol

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Uses the same navigation and period selection as DownloadGSTR1PDF, then finds the GSTR-3B
    ''' tile. When the results page offers an online download button, that PDF is downloaded;
    ''' otherwise the tile is opened and the draft PDF is downloaded. p_OCol gets the path and then
    ''' the message through Finally. Any WebDriverTimeoutException in the Try, including the later
    ''' button waits, is reported as the return not being available for the period.
    ''' </summary>
    Public Function DownloadGSTR3BPDF(ByVal p_dict As Object, ByVal p_ICol As Object, ByRef p_OCol As Object) As Boolean
        Dim l_pdfFilePath As String
        Dim l_OCol As Collection
        Dim l_ErrMsg As String
        Dim l_gstnURL As String = "https://www.gst.gov.in/"
        Dim l_ErrCode As String = ""
        Dim l_ReportAPIUsage As UdtReportAPIUsage
        Dim l_js As IJavaScriptExecutor = g_driver
        Dim l_QuarterName As String = ""
        Dim l_Month As String = ""

        Call FlushCol(l_OCol)
        Try
            l_ErrMsg = ""
            l_pdfFilePath = ""
            ' Item 2 of p_ICol is the month and item 3 the starting year, the same layout as
            ' DownloadGSTR1PDF.
            l_Month = p_ICol(2)
            Call CreateLogFile("called function" & vbCrLf)

            Dim servicesLink As IWebElement = g_driver.FindElement(By.XPath("//a[contains(@class, 'dropdown-toggle') and contains(text(), 'Services')]"))
            servicesLink.Click()
            Call CreateLogFile("Navigated to services section" & vbCrLf)
            System.Threading.Thread.Sleep(2000)
            Dim returnsLink As IWebElement = g_driver.FindElement(By.XPath("//a[contains(text(), 'Returns')]"))
            returnsLink.Click()

            System.Threading.Thread.Sleep(3000)
            Call CreateLogFile("Navigated to Returns section" & vbCrLf)
            Dim eleReturnDashboard As IWebElement = New WebDriverWait(g_driver, TimeSpan.FromSeconds(10)).Until(Function(d)
                                                                                                                    Return d.FindElement(By.XPath("//a[@href='//return.gst.gov.in/returns/auth/dashboard' and contains(text(),'Returns Dashboard')]"))
                                                                                                                End Function)
            l_js.ExecuteScript("arguments[0].click();", eleReturnDashboard)
            Call CreateLogFile("Navigated to returns dashboard" & vbCrLf)
            System.Threading.Thread.Sleep(3000)

            ' Waits up to 15 seconds for a displayed fin select; polling goes on while it is
            ' hidden.
            Dim finSelectEle As IWebElement = New WebDriverWait(g_driver, TimeSpan.FromSeconds(15)).Until(Function(d)
                                                                                                              Dim elements = d.FindElements(By.Name("fin"))
                                                                                                              If elements.Count > 0 AndAlso elements(0).Displayed Then
                                                                                                                  Return elements(0)
                                                                                                              End If
                                                                                                              Return Nothing
                                                                                                          End Function)

            Dim finYearSelect As New SelectElement(finSelectEle)
            Dim FinYear As String = GetFinancialYear(p_ICol(3), l_Month)
            finYearSelect.SelectByText(FinYear)
            System.Threading.Thread.Sleep(2000)
            Call CreateLogFile("Selected Financial Year in Returns section" & vbCrLf)

            ''---below code handles if the user wants quarterly filing-
            Select Case l_Month.ToLower()
                Case "april", "may", "june"
                    l_QuarterName = "Quarter 1 (Apr - Jun)"
                Case "july", "august", "september"
                    l_QuarterName = "Quarter 2 (Jul - Sep)"
                Case "october", "november", "december"
                    l_QuarterName = "Quarter 3 (Oct - Dec)"
                Case "january", "february", "march"
                    l_QuarterName = "Quarter 4 (Jan - Mar)"
                Case Else
                    Throw New Exception("Invalid month: No month selected ")
            End Select

            'Skip quarter selection if dropdown is not present
            Dim quarterDropdowns As ReadOnlyCollection(Of IWebElement) = g_driver.FindElements(By.Name("quarter"))
            If quarterDropdowns.Count > 0 Then
                Dim quarterDropdownEle As IWebElement = quarterDropdowns(0)
                Dim quarterSelect As New SelectElement(quarterDropdownEle)
                quarterSelect.SelectByText(l_QuarterName)
                System.Threading.Thread.Sleep(3000)
                Call CreateLogFile("Quarter dropdown selected: " & l_QuarterName & vbCrLf)
            Else
                Call CreateLogFile("Quarter dropdown not found.proceeding to month" & vbCrLf)
            End If
            ''------------------------quaterly filing handling ends here-------------------------------------

            Dim monthEle As IWebElement = g_driver.FindElement(By.Name("mon"))
            Dim monthSelect As New SelectElement(monthEle)
            monthSelect.SelectByText(l_Month)
            System.Threading.Thread.Sleep(2000)

            ' Search runs with no pause afterwards, because the tile wait below polls on its own.
            Dim searchBtn As IWebElement = g_driver.FindElement(By.ClassName("srchbtn"))
            searchBtn.Click()
            Call CreateLogFile("Clicked the Search button " & vbCrLf)

            ' Until returns only a non-null value, so when no tile is labelled GSTR-3B within 15
            ' seconds it throws WebDriverTimeoutException. The timeout Catch below then supplies
            ' the not-available message.
            Dim eleGSTR3BBox As IWebElement = New WebDriverWait(g_driver, TimeSpan.FromSeconds(15)).Until(Function(d)
                                                                                                          Dim hdDivs = d.FindElements(By.ClassName("hd"))
                                                                                                          For Each hdDiv In hdDivs
                                                                                                              Dim pElements = hdDiv.FindElements(By.TagName("p"))
                                                                                                              For Each pEle In pElements
                                                                                                                  If pEle.Text.Trim().Equals("GSTR-3B", StringComparison.OrdinalIgnoreCase) Then
                                                                                                                      Dim anchor = hdDiv.FindElement(By.XPath("./ancestor::a[1]"))
                                                                                                                      Return anchor
                                                                                                                  End If
                                                                                                              Next
                                                                                                          Next
                                                                                                          Return Nothing
                                                                                                      End Function)

            If eleGSTR3BBox Is Nothing Then
                Call CreateLogFile("GSTR-3B return not found on the page." & vbCrLf)
                l_ErrMsg = "GSTR3B return not available for the given period!"
                Return False
            End If

            ' The tile is only scrolled into view here. It is clicked later, and only in the
            ' offline branch; the online download button is looked for on the current page.
            l_js.ExecuteScript("arguments[0].scrollIntoView(true);", eleGSTR3BBox)
            System.Threading.Thread.Sleep(2000)
            Call CreateLogFile("scrolled to GSTR3B box" & vbCrLf)

            Dim eleList As ReadOnlyCollection(Of IWebElement) = Nothing
            Dim eleListOffline As ReadOnlyCollection(Of IWebElement) = Nothing

            Dim l_btnWait As New WebDriverWait(g_driver, TimeSpan.FromSeconds(10))
            ' Each poll refreshes both lists, so after Until returns they hold the last poll's
            ' results. The wait ends once either kind of button exists and times out after 10
            ' seconds.
            l_btnWait.Until(Function(d)
                                eleList = d.FindElements(By.XPath("//button[contains(@data-ng-click, 'downloadGSTR3Bpdf')]"))
                                eleListOffline = d.FindElements(By.XPath("//button[contains(@data-ng-click, 'offlinepath')]"))
                                Return eleList.Count > 0 OrElse eleListOffline.Count > 0
                            End Function)

            ' Online button exists - preferred
            If eleList.Count > 0 Then
                ' An online download button takes priority, and its PDF downloads with no tile
                ' click.
                l_js.ExecuteScript("arguments[0].scrollIntoView(true);", eleList(0))
                System.Threading.Thread.Sleep(500)
                eleList(0).Click()
                System.Threading.Thread.Sleep(1500)
                Call CreateLogFile("clicked download button" & vbCrLf)
                'Offline button exists - fallback to Draft GSTR3B
            ElseIf eleListOffline.Count > 0 Then
                ' With only the offline button present, the tile is clicked by script to open it;
                ' a CLOSE button or a nil-return prompt may then appear.
                l_js.ExecuteScript("arguments[0].click();", eleGSTR3BBox)
                Call CreateLogFile("clicked GSTR3B box" & vbCrLf)
                System.Threading.Thread.Sleep(1000)

                ' FirstOrDefault gives Nothing instead of throwing when no CLOSE button is
                ' present.
                Dim eleClosebtn As IWebElement = g_driver.FindElements(By.XPath("//button[contains(@class,'btn-default') and normalize-space()='CLOSE']")).FirstOrDefault()

                If eleClosebtn IsNot Nothing Then
                    System.Threading.Thread.Sleep(1000)
                    l_js.ExecuteScript("arguments[0].click();", eleClosebtn)
                    Call CreateLogFile("closed popup" & vbCrLf)

                ElseIf g_driver.FindElements(By.XPath("//span[contains(text(), 'Do you want to file Nil return?')]")).Count > 0 Then
                    ' The nil-return message is kept, but the run still waits for the draft
                    ' button. If that wait times out, the timeout Catch replaces this message with
                    ' the not-available one.
                    l_ErrMsg = "Please go to the portal and file nil return. "
                    Call CreateLogFile("Nil return span is visible. " & vbCrLf)
                Else
                    Call CreateLogFile("Neither CLOSE button nor Nil return prompt found." & vbCrLf)
                End If

                ' Waits up to 10 seconds for the first draft download button; returning Nothing
                ' keeps it polling.
                Dim eleDraftBtn As IWebElement = New WebDriverWait(g_driver, TimeSpan.FromSeconds(10)).Until(Function(d)
                                                                                                                  Dim draftBtns = d.FindElements(By.XPath("//button[contains(@data-ng-click, 'downloadPrePdf')]"))
                                                                                                                  If draftBtns.Count > 0 Then
                                                                                                                      Return draftBtns(0)
                                                                                                                  End If
                                                                                                                  Return Nothing
                                                                                                              End Function)

                l_js.ExecuteScript("arguments[0].scrollIntoView(true);", eleDraftBtn)
                System.Threading.Thread.Sleep(1500)
                eleDraftBtn.Click()
                System.Threading.Thread.Sleep(1500)
                Call CreateLogFile("clicked download button for draft GSTR3B PDF" & vbCrLf)

            End If

            ' Both branches reach this point. The path is taken, the browser goes home and the
            ' success record is sent. l_ErrMsg may still hold the nil-return text, which then goes
            ' out in the record and in p_OCol.
            l_pdfFilePath = GetLatestDownloadedFilePath()
            g_driver.Navigate().GoToUrl(l_gstnURL)
            l_ReportAPIUsage.ReportID = CONFIG_GST_AUTO_DOWNLOAD_GSTR3B_PDF 'For instrumentation
            l_ReportAPIUsage.ReportSubType = ""
            l_ReportAPIUsage.ReportFormat = "Direct"
            l_ReportAPIUsage.APIStatus = "S"
            l_ReportAPIUsage.ErrCode = l_ErrCode
            l_ReportAPIUsage.ErrMsg = l_ErrMsg
            Call UpdateReportAPIUsageSumCounter(l_ReportAPIUsage)

            Return True

        Catch ex As WebDriverTimeoutException
            ' Catches the timeout from any wait in the Try (dashboard, year select, tile, buttons
            ' or draft button), so all of them produce the same not-available message.
            Call CreateLogFile("GSTR-3B return not found on the page." & vbCrLf)
            l_ErrMsg = "GSTR3B return not available for the given period!"
            Return False
        Catch ex As Exception
            l_ErrMsg = ex.Message
            Call CreateLogFile("Navigation Error: " & ex.Message & vbCrLf)
            Return False
        Finally
            l_OCol.Add(l_pdfFilePath)
            l_OCol.Add(l_ErrMsg)
            p_OCol = l_OCol

        End Try
    End Function

    ''' <summary>
    ''' Builds the turnover API URL with GetAutomationAPIURLFromGWS, passing items 2 and 1 of p_ICol
    ''' in that order, then appends the PAN (item 3) and the financial year (item 4). The caller's
    ''' cookies are copied into a container scoped to the URL's host, and the JSON is fetched
    ''' through CallPANTurnoverAPI. On success p_OCol holds only the response text; on every other
    ''' path Finally leaves it holding one empty string.
    ''' </summary>
    Public Function GetPANTurnoverDetails(ByVal p_Cookiesdict As Object, ByVal p_ICol As Object, ByRef p_OCol As Object) As Boolean
        Dim l_Cookies As New CookieContainer
        Dim l_AppURL As String
        Dim l_APIParamCol As Collection
        Dim l_RespJsonstr As String = ""
        Dim l_ErrorMsg As String = ""
        Dim l_OCol As Collection
        Dim l_ReportAPIUsage As New UdtReportAPIUsage
        Dim l_FY As String

        Call FlushCol(l_APIParamCol)
        Call FlushCol(l_OCol)
        Try
            l_APIParamCol.Add(p_ICol(2))
            l_APIParamCol.Add(p_ICol(1))
            Dim l_pan As String
            l_pan = p_ICol(3)
            l_FY = p_ICol(4)
            ' The lookup writes the base URL into l_AppURL, and any error text into l_ErrorMsg.
            Call GetAutomationAPIURLFromGWS(l_AppURL, g_AppValidateDetJSONStr, l_APIParamCol, l_ErrorMsg, "")

            Call CreateLogFile("API PAN turnover URL from GWS is called" & vbCrLf)

            ' The PAN is joined with no separator, so the base URL has to end where the PAN value
            ' starts. A base ending in pan= gives pan=, the PAN, then &fy= and the year.
            l_AppURL = l_AppURL & l_pan & "&fy=" & l_FY

            Call CreateLogFile("appended URL with credentials" & vbCrLf)

            If l_AppURL <> "" Then
                Call CreateLogFile("Got PAN turnover URL from GWS" & vbCrLf)
                Dim l_uri As New Uri(l_AppURL)
                ' p_Cookiesdict is late-bound, so any object with Keys and Item works. Each cookie
                ' gets the API host as its domain.
                If p_Cookiesdict IsNot Nothing Then
                    Dim keys = p_Cookiesdict.Keys
                    For Each key In keys
                        l_Cookies.Add(New System.Net.Cookie(key.ToString(), p_Cookiesdict.Item(key).ToString()) With {.Domain = l_uri.Host})
                    Next
                End If
                Call CreateLogFile("Calling PAN turnover API" & vbCrLf)
                ' On success only the response text is returned, and the usage record is sent
                ' before returning. On failure the error text stays in l_ErrorMsg and is only
                ' written to the log by Finally.
                If CallPANTurnoverAPI(l_Cookies, l_AppURL, l_RespJsonstr, l_ErrorMsg) Then
                    l_OCol.Add(l_RespJsonstr)
                    p_OCol = l_OCol
                    l_ReportAPIUsage.ReportID = CONFIG_GST_AUTO_AGGREGATE_TURNOVER 'For instrumentation
                    l_ReportAPIUsage.ReportSubType = ""
                    l_ReportAPIUsage.ReportFormat = "Direct"
                    l_ReportAPIUsage.APIStatus = "S"
                    l_ReportAPIUsage.ErrMsg = l_ErrorMsg
                    Call UpdateReportAPIUsageSumCounter(l_ReportAPIUsage)
                    Return True
                Else
                    Call CreateLogFile("Called PAN turnover API" & vbCrLf)
                End If
            End If
        Catch ex As Exception
            l_ErrorMsg = ex.Message
            Call CreateLogFile("Error: " & ex.Message & vbCrLf)
            Return False
        Finally
            ' The collection is empty here on every path except success. p_OCol is pointed at it
            ' before the empty string is added; Collection is a reference type, so the caller
            ' still sees that item. The Return False in Catch and the one after the block both
            ' pass through here.
            If l_OCol.Count = 0 Then
                Call CreateLogFile("PAN turnover API returned false " & l_ErrorMsg & vbCrLf)
                p_OCol = l_OCol
                l_OCol.Add("")
            End If
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Runs the GET inside the browser page as a JavaScript fetch, so the request carries the
    ''' browser's own session. Returns True with the body in p_RespJsonstr. Returns False with
    ''' p_ErrMsg set when fetch rejects or Selenium throws, for example when the 30-second script
    ''' timeout passes.
    ''' </summary>
    Private Function CallPANTurnoverAPI(ByVal p_cookies As CookieContainer, ByVal p_url As String, ByRef p_RespJsonstr As String, ByRef p_ErrMsg As String) As Boolean
        Try
            CallPANTurnoverAPI = False
            Call CreateLogFile("Browser URL: " & g_driver.Url & vbCrLf)
            ' GetLeftPart(Authority) is the scheme and host. The check below is a plain prefix
            ' comparison of the current URL against it, and the dashboard path on that host is
            ' loaded when they differ. credentials: same-origin sends the browser's cookies only
            ' when the fetch is same-origin.
            Dim l_uri As New Uri(p_url)
            ' Navigate to base domain before fetch (needed for CORS)
            If Not g_driver.Url.StartsWith(l_uri.GetLeftPart(UriPartial.Authority)) Then
                g_driver.Navigate().GoToUrl(l_uri.GetLeftPart(UriPartial.Authority) & "/services/auth/dashboard")
                System.Threading.Thread.Sleep(3000)
                Call CreateLogFile("Navigated to dashboard. Browser URL: " & g_driver.Url & vbCrLf)
            End If

            ' Extract AuthToken from cookies to send as 'At' header
            Dim l_authToken As String = ""
            ' The AuthToken cookie is read from the browser; when it is missing, the At header is
            ' sent as an empty string.
            Dim l_authCookie = g_driver.Manage().Cookies.GetCookieNamed("AuthToken")
            If l_authCookie IsNot Nothing Then
                l_authToken = l_authCookie.Value
            End If

            ' Use JS fetch with GST headers (At + Accept), plus credentials:same-origin for cookies
            Dim l_script As String = "var callback = arguments[arguments.length - 1];" &
                "fetch(arguments[0], {" &
                "  method: 'GET'," &
                "  headers: {" &
                "    'Accept': 'application/json, text/plain, */*'," &
                "    'At': arguments[1]" &
                "  }," &
                "  credentials: 'same-origin'" &
                "}).then(function(r) { return r.text(); })" &
                ".then(function(t) { callback(t); })" &
                ".catch(function(e) { callback('FETCH_ERROR:' + e.message); });"
            ' ExecuteAsyncScript passes the callback as the last argument, after the URL and the
            ' token. The 30-second script timeout is set on the shared driver and stays in force
            ' for later calls.
            g_driver.Manage().Timeouts().AsynchronousJavaScript = TimeSpan.FromSeconds(30)
            Dim l_jsExecutor As IJavaScriptExecutor = g_driver
            Dim l_result As Object = l_jsExecutor.ExecuteAsyncScript(l_script, p_url, l_authToken)
            If l_result IsNot Nothing Then
                ' When the script yields Nothing, p_RespJsonstr keeps the value the caller passed
                ' in, which GetPANTurnoverDetails sets to an empty string.
                p_RespJsonstr = l_result.ToString()
            End If

            ' fetch resolves for any HTTP status, so an error page's body comes back like a
            ' response; only a rejected fetch produces the FETCH_ERROR prefix.
            If p_RespJsonstr.StartsWith("FETCH_ERROR:") Then
                p_ErrMsg = p_RespJsonstr
                p_RespJsonstr = ""
                Return False
            End If
            CallPANTurnoverAPI = True

        Catch ex As Exception
            p_ErrMsg = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Opens Annual Return through a hover over Returns, selects the financial year that starts in
    ''' item 2 of p_ICol, and searches. It then clicks DOWNLOAD GSTR-4, followed by the summary PDF
    ''' button. p_OCol gets the path and then the message through Finally. True is returned once the
    ''' results page has been handled, even when the summary button is missing or not clickable; the
    ''' path is then empty.
    ''' </summary>
    Public Function DownloadGSTR4AnnualPDF(ByVal p_ICol As Object, ByRef p_OCol As Object) As Boolean
        Dim l_pdfFilePath As String
        Dim l_OCol As Collection
        Dim l_ErrMsg As String
        Dim l_gstnURL As String = "https://www.gst.gov.in/"
        Dim l_ErrCode As String = ""
        Dim l_ReportAPIUsage As UdtReportAPIUsage
        Dim l_js As IJavaScriptExecutor = g_driver
        Dim l_actions As New Actions(g_driver)

        Call FlushCol(l_OCol)
        Try
            l_ErrMsg = ""
            l_pdfFilePath = ""
            Call CreateLogFile("called function" & vbCrLf)
            'Click on Services
            Dim servicesLink As IWebElement = g_driver.FindElement(By.XPath("//a[contains(@class, 'dropdown-toggle') and contains(text(), 'Services')]"))
            servicesLink.Click()
            Call CreateLogFile("Navigated to services section" & vbCrLf)
            System.Threading.Thread.Sleep(1000)

            'Hover over Returns
            Dim returnsLink As IWebElement = g_driver.FindElement(By.XPath("//a[normalize-space()='Returns']"))
            Call CreateLogFile("Navigated to returns section" & vbCrLf)

            ' Hovering with Actions opens the Returns submenu, so the Annual Return link below can
            ' be clicked normally.
            l_actions.MoveToElement(returnsLink).Perform()
            System.Threading.Thread.Sleep(1000)

            'Click on Annual Returns
            g_driver.FindElement(By.XPath("//a[normalize-space()='Annual Return']")).Click()
            Call CreateLogFile("clicked annual returns" & vbCrLf)
            System.Threading.Thread.Sleep(2500)

            'Select Financial Year
            Dim eleFinYear As IWebElement = g_driver.FindElement(By.Name("finyr"))
            Dim finYearDropdown As SelectElement = New SelectElement(eleFinYear)
            ' Passing April gives a label starting at item 2, so 2023 gives 2023-24.
            Dim l_FinYear As String = GetFinancialYear(p_ICol(2), "April")
            System.Threading.Thread.Sleep(1000)

            ' Option texts are compared after trimming, so a year the list lacks yields the
            ' not-filed message instead of a SelectByText exception.
            Dim allFinYears = finYearDropdown.Options.Select(Function(o) o.Text.Trim()).ToList()

            If allFinYears.Contains(l_FinYear) Then
                finYearDropdown.SelectByText(l_FinYear)
                Call CreateLogFile("Financial Year selected: " & l_FinYear & vbCrLf)
            Else
                l_ErrMsg = "Return not filed for current Financial Year " & l_FinYear
                Call CreateLogFile(l_ErrMsg & vbCrLf)
                Return False
            End If
            Call CreateLogFile("Selected Financial Year in Annual Returns section" & vbCrLf)

            'Locate and click Search Button
            Dim eleSearchBtn As IWebElement = New WebDriverWait(g_driver, TimeSpan.FromSeconds(10)).Until(Function(d)
                                                                                                              Return d.FindElement(By.XPath("//button[contains(@class,'srchbtn') and normalize-space(text())='Search']"))
                                                                                                          End Function)
            ' The search button is scrolled into view and clicked in one script call once the wait
            ' finds it.
            l_js.ExecuteScript("arguments[0].scrollIntoView(true); arguments[0].click();", eleSearchBtn)
            Call CreateLogFile("clicked search button" & vbCrLf)
            System.Threading.Thread.Sleep(2000)

            ' A DOWNLOAD GSTR-4 button that is present but hidden or disabled is only logged, and
            ' the run still looks for the summary button.
            Dim eleDownloadBtn As ReadOnlyCollection(Of IWebElement) = g_driver.FindElements(By.XPath("//button[contains(text(),'DOWNLOAD GSTR-4')]"))
            Dim eleSummaryBtns As ReadOnlyCollection(Of IWebElement)
            If eleDownloadBtn.Count > 0 Then
                Dim eleBtn = eleDownloadBtn(0)
                If eleBtn.Displayed AndAlso eleBtn.Enabled Then
                    l_js.ExecuteScript("arguments[0].scrollIntoView(true);arguments[0].click();", eleBtn)
                    Call CreateLogFile("Clicked DOWNLOAD GSTR-4 button." & vbCrLf)
                Else
                    Call CreateLogFile("DOWNLOAD GSTR-4 button found but not clickable." & vbCrLf)
                End If
            Else
                Dim labelUploadList As ReadOnlyCollection(Of IWebElement) = g_driver.FindElements(By.XPath("//button[contains(@data-ng-click,'navigateToGstr4')]"))

                ' With no download button, a displayed and enabled navigate button whose text
                ' contains UPLOAD means the return is not filed. If such a button exists but fails
                ' that test, the run falls through to the summary lookup.
                If labelUploadList.Count > 0 Then
                    Dim uploadBtn As IWebElement = labelUploadList(0)
                    Dim uploadText As String = uploadBtn.Text.Trim().ToUpper()
                    If uploadBtn.Displayed AndAlso uploadBtn.Enabled AndAlso uploadText.Contains("UPLOAD") Then
                        Call CreateLogFile("Only UPLOAD/other button found, no DOWNLOAD available." & vbCrLf)
                        l_ErrMsg = "GSTR4 Not filed!"
                        Return False
                    End If
                Else
                    Call CreateLogFile("No DOWNLOAD GSTR-4 button found." & vbCrLf)
                    l_ErrMsg = "No Files Found for GSTR4,Please re-check your Taxpayer type"
                    Return False
                End If
            End If

            System.Threading.Thread.Sleep(2000)
            ' The summary PDF button is looked up once, after a fixed pause; the path is taken and
            ' the success record sent only when it was clicked.
            eleSummaryBtns = g_driver.FindElements(By.XPath("//button[contains(@data-ng-click,'downloadGstr4Xpdf')]"))
            If eleSummaryBtns.Count > 0 Then
                Dim eleSummaryBtn = eleSummaryBtns(0)
                If eleSummaryBtn.Displayed AndAlso eleSummaryBtn.Enabled Then
                    l_js.ExecuteScript("arguments[0].click();", eleSummaryBtn)
                    Call CreateLogFile("Clicked 'Download GSTR-4 Summary (PDF)' button." & vbCrLf)
                    System.Threading.Thread.Sleep(2000)
                    l_pdfFilePath = GetLatestDownloadedFilePath()
                    g_driver.Navigate().GoToUrl(l_gstnURL)
                    l_ReportAPIUsage.ReportID = CONFIG_GST_AUTO_DOWNLOAD_GSTR4_ANNUAL_PDF 'For instrumentation
                    l_ReportAPIUsage.ReportSubType = ""
                    l_ReportAPIUsage.ReportFormat = "Direct"
                    l_ReportAPIUsage.APIStatus = "S"
                    l_ReportAPIUsage.ErrCode = l_ErrCode
                    l_ReportAPIUsage.ErrMsg = l_ErrMsg
                    Call UpdateReportAPIUsageSumCounter(l_ReportAPIUsage)
                Else
                    Call CreateLogFile("'Download GSTR-4 Summary (PDF)' button found but not clickable." & vbCrLf)
                End If
            Else
                Call CreateLogFile("'Download GSTR-4 Summary (PDF)' button not found." & vbCrLf)
            End If

            System.Threading.Thread.Sleep(2000)
            ' This home page load runs on every path that reaches it, so after a summary click the
            ' browser is sent home twice.
            g_driver.Navigate().GoToUrl(l_gstnURL)
            Return True


        Catch ex As Exception
            l_ErrMsg = ex.Message
            Call CreateLogFile("Navigation Error: " & ex.Message & vbCrLf)
            Return False
        Finally
            l_OCol.Add(l_pdfFilePath)
            l_OCol.Add(l_ErrMsg)
            p_OCol = l_OCol
        End Try
    End Function

    ''' <summary>
    ''' Builds the filing-details URL from GetAutomationAPIURLFromGWS plus fy (item 4) and gstin
    ''' (item 3), then fetches it with an HTTP GET through CallGSTFilingAPI using the caller's
    ''' cookies. p_OCol always gets the response text, which is Nothing when the call failed, and
    ''' then the error message. The result is True only when CallGSTFilingAPI succeeded; every other
    ''' path leaves the default False.
    ''' </summary>
    Public Function GetGSTFilingDetails(ByVal p_Cookiesdict As Object, ByVal p_ICol As Object, ByRef p_OCol As Object) As Boolean
        Dim l_Cookies As New CookieContainer
        Dim l_AppURL As String
        Dim l_APIParamCol As Collection
        Dim l_RespJsonstr As String
        Dim l_ErrorMsg As String = ""
        Dim l_OCol As Collection
        Dim l_ReportAPIUsage As New UdtReportAPIUsage
        Dim l_ErrCode As String = ""
        Dim l_statusCode As Integer
        Dim l_GSTIN, l_FinYr As String

        Call FlushCol(l_APIParamCol)
        Call FlushCol(l_OCol)
        Try
            l_APIParamCol.Add(p_ICol(2))
            l_APIParamCol.Add(p_ICol(1))
            l_GSTIN = p_ICol(3)
            l_FinYr = p_ICol(4)

            Call GetAutomationAPIURLFromGWS(l_AppURL, g_AppValidateDetJSONStr, l_APIParamCol, l_ErrorMsg, "")

            Call CreateLogFile("API Get gst filing details URL from GWS is called" & vbCrLf)

            ' fy= is appended with no leading separator, so the base URL must already end with ?
            ' or &. A base ending in ? becomes ?fy=, the year, &gstin= and the GSTIN.
            l_AppURL = l_AppURL & "fy=" & l_FinYr & "&gstin=" & l_GSTIN
            Call CreateLogFile("appended URL with credentials" & vbCrLf)

            If l_AppURL <> "" Then

                Call CreateLogFile("Got  URL from GWS" & vbCrLf)
                Dim l_uri As New Uri(l_AppURL)
                If p_Cookiesdict IsNot Nothing Then
                    Dim keys = p_Cookiesdict.Keys
                    For Each key In keys
                        ' Cookies are scoped to the API host, because GetCookieHeader in
                        ' CallGSTFilingAPI returns only the cookies that match the request URL.
                        l_Cookies.Add(New System.Net.Cookie(key.ToString(), p_Cookiesdict.Item(key).ToString()) With {.Domain = l_uri.Host})
                    Next
                End If

                Call CreateLogFile("Calling filing details API" & vbCrLf)
                ' On failure l_RespJsonstr stays unassigned and l_ErrorMsg carries what
                ' CallGSTFilingAPI reported.
                If CallGSTFilingAPI(l_Cookies, l_AppURL, l_RespJsonstr, l_ErrorMsg) Then

                    GetGSTFilingDetails = True
                    Call CreateLogFile("API successfully called. Response generated " & vbCrLf)
                    l_ReportAPIUsage.ReportID = CONFIG_GST_AUTO_VIEW_FILING_DETAILS 'For instrumentation
                    l_ReportAPIUsage.ReportSubType = ""
                    l_ReportAPIUsage.ReportFormat = "Direct"
                    l_ReportAPIUsage.APIStatus = "S"
                    l_ReportAPIUsage.ErrCode = l_ErrCode
                    l_ReportAPIUsage.ErrMsg = l_ErrorMsg
                    Call UpdateReportAPIUsageSumCounter(l_ReportAPIUsage)
                End If
            End If
        Catch we As WebException
            Call HandleWebException(l_statusCode, we, l_ErrorMsg)
        Catch ex As Exception
            l_ErrorMsg = ex.Message
        Finally
            l_OCol.Add(l_RespJsonstr)
            l_OCol.Add(l_ErrorMsg)
            p_OCol = l_OCol
        End Try
    End Function

    ''' <summary>
    ''' Sends a GET with a cookie header built from p_cookies, a 15-second timeout, a browser-like
    ''' user agent and a fixed referer, and reads the whole body into p_RespJsonstr when the status
    ''' is 200. Error statuses make GetResponse throw a WebException, which is passed to
    ''' HandleWebException along with p_ErrMsg. A success status other than 200 returns False with
    ''' no message.
    ''' </summary>
    Private Function CallGSTFilingAPI(ByVal p_cookies As CookieContainer, ByVal p_url As String, ByRef p_RespJsonstr As String, ByRef p_ErrMsg As String) As Boolean
        Dim responseObject As HttpWebResponse
        Dim requestObject As HttpWebRequest
        Dim responseStream As IO.Stream
        Dim ioStreamOutString As IO.StreamReader
        Dim l_httpStatus As Integer
        CallGSTFilingAPI = False
        Call CreateLogFile("Called GST Filing API" & vbCrLf)
        Try
            ' ServicePointManager is process-wide, so this also applies to every other
            ' HttpWebRequest in the process, and it replaces any protocol set earlier.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            requestObject = CType(WebRequest.Create(p_url), HttpWebRequest)
            requestObject.ContentLength = 0
            requestObject.Method = "GET"
            requestObject.ContentType = "application/json"
            requestObject.Timeout = 15000
            requestObject.UserAgent = "Mozilla/5.0"
            requestObject.Referer = "https://services.gst.gov.in"
            ' GetCookieHeader returns only the cookies whose domain and path match this URL.
            requestObject.Headers("Cookie") = p_cookies.GetCookieHeader(New Uri(p_url))

            responseObject = CType(requestObject.GetResponse(), HttpWebResponse)
            If responseObject.StatusCode = Net.HttpStatusCode.OK Then
                Call CreateLogFile("response status ok for GST Filing API" & vbCrLf)
                responseStream = responseObject.GetResponseStream
                ioStreamOutString = New IO.StreamReader(responseStream)
                ' The body is read whole as a string; the reader and stream are closed only on
                ' this path.
                p_RespJsonstr = ioStreamOutString.ReadToEnd
                CallGSTFilingAPI = True
                ioStreamOutString.Close()
                ioStreamOutString.Dispose()
                responseStream.Close()
                responseStream.Dispose()
            End If
        Catch ex As WebException
            Call HandleWebException(l_httpStatus, ex, p_ErrMsg)
        Catch ex As Exception
            p_ErrMsg = ex.Message
        Finally
            responseObject = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens the quarterly opt-in page, loads the quarter table, and flips the frequency of the
    ''' first row whose class contains green: monthly becomes quarterly and quarterly becomes
    ''' monthly. It then saves that row, confirms the dialog, dismisses the result modal and returns
    ''' True. With no such row the browser returns to the home page and False is returned.
    ''' </summary>
    Public Function ChangeFilingFrequency(ByVal p_ICol As Object) As Boolean
        Dim l_OCol As Collection
        Dim l_ErrMsg As String
        Dim l_gstnURL As String = "https://www.gst.gov.in/"
        Dim l_ErrCode As String = ""
        Dim l_ReportAPIUsage As UdtReportAPIUsage
        Dim l_js As IJavaScriptExecutor = g_driver

        Call FlushCol(l_OCol)
        Try
            l_ErrMsg = ""
            Call CreateLogFile("called function" & vbCrLf)
            Dim servicesLink As IWebElement = g_driver.FindElement(By.XPath("//a[contains(@class, 'dropdown-toggle') and contains(text(), 'Services')]"))
            servicesLink.Click()
            Call CreateLogFile("Navigated to services section" & vbCrLf)
            System.Threading.Thread.Sleep(2000)
            Dim returnsLink As IWebElement = g_driver.FindElement(By.XPath("//a[contains(text(), 'Returns')]"))
            returnsLink.Click()
            System.Threading.Thread.Sleep(2000)
            Call CreateLogFile("Navigated to Returns section" & vbCrLf)
            g_driver.FindElement(By.LinkText("Opt-in for Quarterly Return")).Click()
            System.Threading.Thread.Sleep(2000)
            ' The search button is matched by its Angular click handler, and the table is read
            ' after a fixed 1-second pause.
            g_driver.FindElement(By.XPath("//button[@data-ng-click='profileTable(fin.finYr)']")).Click()
            Call CreateLogFile("clicked search button" & vbCrLf)
            System.Threading.Thread.Sleep(1000)
            Dim quarterRows As ReadOnlyCollection(Of IWebElement) = g_driver.FindElements(By.CssSelector("tr[ng-repeat-start='obj in quarterDetails']"))

            For Each row As IWebElement In quarterRows
                ' The class is matched by substring, so any class containing green counts. The
                ' radio group's name is logged to identify the row.
                If row.GetAttribute("class").Contains("green") Then
                    ' This row contains the active radio button set
                    Dim radioGroupName As String = row.FindElement(By.CssSelector("input[type='radio']")).GetAttribute("name")
                    Call CreateLogFile("Active quarter is: " & radioGroupName)
                    Dim monthlyRadio As IWebElement = row.FindElement(By.CssSelector("input[type='radio'][value='M']"))
                    Dim quarterlyRadio As IWebElement = row.FindElement(By.CssSelector("input[type='radio'][value='Q']"))
                    ' When neither radio is selected, nothing is clicked and the row is saved
                    ' unchanged.
                    If monthlyRadio.Selected Then
                        Call CreateLogFile("Currently Monthly → switching to Quarterly")
                        quarterlyRadio.Click()
                        Call CreateLogFile("clicked radio button " & vbCrLf)
                    ElseIf quarterlyRadio.Selected Then
                        Call CreateLogFile("Currently Quarterly → switching to Monthly")
                        monthlyRadio.Click()
                        Call CreateLogFile("clicked radio button " & vbCrLf)
                    End If
                    row.FindElement(By.CssSelector("button.btn.btn-primary")).Click()
                    Call CreateLogFile("Saved changes for " & radioGroupName)
                    ' The confirm link and the modal's OK button are clicked right after Save with
                    ' no pause or wait, so both must already be in the page; a missing one throws
                    ' into the Catch.
                    g_driver.FindElement(By.XPath("//a[@ng-click='dialogConfirm()']")).Click()
                    Call CreateLogFile("clicked ok button " & vbCrLf)
                    Dim okBtn As IWebElement = g_driver.FindElement(By.CssSelector("button.btn.btn-primary[data-dismiss='modal']"))
                    l_js.ExecuteScript("arguments[0].click();", okBtn)
                    Call CreateLogFile("clicked changed frequency successfully " & vbCrLf)
                    l_ReportAPIUsage.ReportID = CONFIG_GST_AUTO_CHANGE_FILING_FREQUENCY 'For instrumentation
                    l_ReportAPIUsage.ReportSubType = ""
                    l_ReportAPIUsage.ReportFormat = "Direct"
                    l_ReportAPIUsage.APIStatus = "S"
                    l_ReportAPIUsage.ErrCode = l_ErrCode
                    l_ReportAPIUsage.ErrMsg = l_ErrMsg
                    Call UpdateReportAPIUsageSumCounter(l_ReportAPIUsage)
                    Return True
                End If
            Next
            g_driver.Navigate().GoToUrl(l_gstnURL)
        Catch ex As Exception
            l_ErrMsg = ex.Message
            Call CreateLogFile("Navigation Error: " & ex.Message & vbCrLf)
            Return False
        Finally
            ' Finally only writes a log line; Return True, the Catch's Return False and the
            ' fall-through all pass through it.
            Call CreateLogFile("function exited")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Follows the same Annual Return path as DownloadGSTR4AnnualPDF, opens the Annual Return tile,
    ''' and requires one nil-return radio to be selected before moving on. It downloads the final
    ''' GSTR-9 PDF or, failing that, the draft preview. True and the success record follow whenever
    ''' that point is reached, even when neither button was clickable; the path in p_OCol is then
    ''' empty.
    ''' </summary>
    Public Function DownloadGSTR9PDF(ByVal p_ICol As Object, ByRef p_OCol As Object) As Boolean
        Dim l_pdfFilePath As String
        Dim l_OCol As Collection
        Dim l_ErrMsg As String
        Dim l_gstnURL As String = "https://www.gst.gov.in/"
        Dim l_ErrCode As String = ""
        Dim l_ReportAPIUsage As UdtReportAPIUsage
        Dim l_js As IJavaScriptExecutor = g_driver
        Dim l_actions As New Actions(g_driver)

        Call FlushCol(l_OCol)
        Try
            l_ErrMsg = ""
            l_pdfFilePath = ""
            Call CreateLogFile("called function" & vbCrLf)
            'Click on Services
            Dim servicesLink As IWebElement = g_driver.FindElement(By.XPath("//a[contains(@class, 'dropdown-toggle') and contains(text(), 'Services')]"))
            servicesLink.Click()
            Call CreateLogFile("Navigated to services section" & vbCrLf)
            System.Threading.Thread.Sleep(1000)

            'Hover over Returns
            Dim returnsLink As IWebElement = g_driver.FindElement(By.XPath("//a[normalize-space()='Returns']"))
            Call CreateLogFile("Navigated to returns section" & vbCrLf)

            l_actions.MoveToElement(returnsLink).Perform()
            System.Threading.Thread.Sleep(1000)

            'Click on Annual Returns
            g_driver.FindElement(By.XPath("//a[normalize-space()='Annual Return']")).Click()
            Call CreateLogFile("clicked annual returns" & vbCrLf)
            System.Threading.Thread.Sleep(2500)

            'Select Financial Year
            Dim eleFinYear As IWebElement = g_driver.FindElement(By.Name("finyr"))
            Dim finYearDropdown As SelectElement = New SelectElement(eleFinYear)
            ' April again makes item 2 the start year, so 2023 gives 2023-24.
            Dim l_FinYear As String = GetFinancialYear(p_ICol(2), "April")
            System.Threading.Thread.Sleep(2500)
            Dim allFinYears = finYearDropdown.Options.Select(Function(o) o.Text.Trim()).ToList()
            If allFinYears.Contains(l_FinYear) Then
                finYearDropdown.SelectByText(l_FinYear)
                Call CreateLogFile("selected FY" & vbCrLf)
                System.Threading.Thread.Sleep(2500)
                Call CreateLogFile("Financial Year selected: " & l_FinYear & vbCrLf)
            Else
                l_ErrMsg = "Return not filed for current Financial Year " & l_FinYear
                Call CreateLogFile(l_ErrMsg & vbCrLf)
                Return False
            End If
            Call CreateLogFile("Selected Financial Year in Annual Returns section" & vbCrLf)

            'Locate and click Search Button
            Dim eleSearchBtn As IWebElement = New WebDriverWait(g_driver, TimeSpan.FromSeconds(10)).Until(Function(d)
                                                                                                              Return d.FindElement(By.XPath("//button[contains(@class,'srchbtn') and normalize-space(text())='Search']"))
                                                                                                          End Function)
            System.Threading.Thread.Sleep(2500)
            ' The search button is scrolled to and clicked in one script call, after a pause
            ' following the wait.
            l_js.ExecuteScript("arguments[0].scrollIntoView(true); arguments[0].click();", eleSearchBtn)
            Call CreateLogFile("clicked search button" & vbCrLf)
            System.Threading.Thread.Sleep(2000)

            'Wait for possible "Annual Return" clickable element
            Dim annualReturnWait As New WebDriverWait(g_driver, TimeSpan.FromSeconds(10))
            Dim annualReturnBtn As IWebElement = Nothing
            ' Polls up to 20 times at 500 ms, about 10 seconds, for the tile. If it never appears
            ' this is only logged, and the run goes on to the radio lookups.
            For i As Integer = 1 To 20 ' up to ~10 seconds
                Dim candidates = g_driver.FindElements(By.XPath("//a[div[@class='hd']/p[normalize-space()='Annual Return']]"))
                If candidates.Count > 0 Then
                    annualReturnBtn = candidates(0)
                    Exit For
                End If
                System.Threading.Thread.Sleep(500) ' wait and retry
            Next
            If annualReturnBtn IsNot Nothing Then
                l_js.ExecuteScript("arguments[0].scrollIntoView(true); arguments[0].click();", annualReturnBtn)
                System.Threading.Thread.Sleep(1500)
                Call CreateLogFile("Clicked on 'Annual Return' successfully." & vbCrLf)
            Else
                Call CreateLogFile("'Annual Return' section not found on the page." & vbCrLf)
            End If

            'Check radio options (Yes / No)
            System.Threading.Thread.Sleep(1500)
            ' FindElement throws when either radio id is missing. With both present but neither
            ' selected, the nil question was not answered, and the run ends with a message for the
            ' user.
            Dim eleYesRadio As IWebElement = g_driver.FindElement(By.Id("nilyes"))
            Dim eleNoRadio As IWebElement = g_driver.FindElement(By.Id("nilno"))
            If eleYesRadio.Selected = False AndAlso eleNoRadio.Selected = False Then
                Call CreateLogFile("No option selected. Please select Yes or No." & vbCrLf)
                l_ErrMsg = "No option selected for NIL return. Please go on the portal and select the option for the same"
                Return False
            End If

            ' The first submit button on the page is taken as the Next button.
            Dim nilNextBtn As IWebElement = g_driver.FindElement(By.CssSelector("button[type='submit']"))
            nilNextBtn.Click()
            Call CreateLogFile("Clicked next button after option selection " & vbCrLf)
            System.Threading.Thread.Sleep(2000)

            'Click Download GSTR-9 PDF button if available
            Dim pdfButtons As IReadOnlyCollection(Of IWebElement) = g_driver.FindElements(By.XPath("//button[.//span[contains(text(),'Download GSTR-9 details')]]"))
            ' The final PDF button is preferred and must be displayed and enabled; otherwise the
            ' draft preview button is tried with the same test.
            If pdfButtons.Count > 0 AndAlso pdfButtons(0).Displayed AndAlso pdfButtons(0).Enabled Then
                System.Threading.Thread.Sleep(500)
                pdfButtons(0).Click()
                Call CreateLogFile("Clicked final pdf button " & vbCrLf)
                System.Threading.Thread.Sleep(1500)
                l_pdfFilePath = GetLatestDownloadedFilePath()
            Else
                'If final PDF button is NOT available, click "Preview Draft GSTR-9" button
                Dim draftPreviewBtn As IReadOnlyCollection(Of IWebElement) = g_driver.FindElements(By.XPath("//button[.//span[contains(text(),'Preview Draft GSTR-9')]]"))
                If draftPreviewBtn.Count > 0 AndAlso draftPreviewBtn(0).Displayed AndAlso draftPreviewBtn(0).Enabled Then
                    draftPreviewBtn(0).Click()
                    Call CreateLogFile("Clicked draft pdf button " & vbCrLf)
                    System.Threading.Thread.Sleep(1500)
                    l_pdfFilePath = GetLatestDownloadedFilePath()
                Else
                    Call CreateLogFile("Neither Final nor Draft PDF button is available." & vbCrLf)
                End If
            End If

            System.Threading.Thread.Sleep(1500)
            ' The record is sent whether or not a PDF was downloaded, because
            ' neither-button-available only writes to the log.
            l_ReportAPIUsage.ReportID = CONFIG_GST_AUTO_DOWNLOAD_GSTR9_PDF 'For instrumentation
            l_ReportAPIUsage.ReportSubType = ""
            l_ReportAPIUsage.ReportFormat = "Direct"
            l_ReportAPIUsage.APIStatus = "S"
            l_ReportAPIUsage.ErrCode = l_ErrCode
            l_ReportAPIUsage.ErrMsg = l_ErrMsg
            Call UpdateReportAPIUsageSumCounter(l_ReportAPIUsage)
            g_driver.Navigate().GoToUrl(l_gstnURL)
            Return True


        Catch ex As Exception
            l_ErrMsg = ex.Message
            Call CreateLogFile("Navigation Error: " & ex.Message & vbCrLf)
            Return False
        Finally
            ' Path then message are returned on every exit, and the log line marks that the
            ' function ended.
            l_OCol.Add(l_pdfFilePath)
            l_OCol.Add(l_ErrMsg)
            p_OCol = l_OCol
            Call CreateLogFile("function exited")
        End Try
    End Function
End Class
