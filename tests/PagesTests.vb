Imports Xunit

' The jobs on the portal's pages behind the menus and their downloads, begun behind the licence
' check (signed in as GetCaptcha and LoginToGSTPortal leave the browser).
<Collection("StandIn")>
Public Class PagesTests
    ''' <summary>
    ''' SignIn sets m_Busy through its ByRef parameter. The constructor may do this even though the
    ''' field is ReadOnly.
    ''' </summary>
    Private ReadOnly m_Busy As GarroNia.BusyLib
    Private ReadOnly m_Cookies As Object
    ''' <summary>
    ''' Each test's constructor resets this shared start time. It is set one second early so that a
    ''' PDF written right after sign-in still counts as new despite coarse file timestamps.
    ''' </summary>
    Private Shared s_Started As Date

    Public Sub New()
        ' Every test signs in afresh, and Run passes these session cookies to each job.
        m_Cookies = StandIn.SignIn(m_Busy)
        s_Started = Date.Now.AddSeconds(-1)
    End Sub

    ''' <summary>
    ''' Items are the report id followed by its arguments. oCol starts as an empty Collection, so
    ''' its Count is valid even when the job writes nothing.
    ''' </summary>
    Private Function Run(ParamArray items As Object()) As Tuple(Of Boolean, Object)
        Dim oCol As Object = New Collection()
        Dim ok = m_Busy.ProcessFunctions(m_Cookies, StandIn.ICol(items), oCol)
        Return Tuple.Create(ok, oCol)
    End Function

    ' The report succeeded, was counted, and its first item is a downloaded PDF holding these texts.
    Private Shared Sub AssertDownloaded(result As Tuple(Of Boolean, Object), reportId As Integer, ParamArray texts As String())
        ' On failure, item 2 holds the message. It is read only when there is more than one item,
        ' so a one-item result doesn't throw while the assertion text is being built.
        Assert.True(result.Item1, If(result.Item2.Count > 1, CStr(result.Item2(2)), ""))
        StandIn.AssertCounted(reportId)
        AssertPdf(CStr(result.Item2(1)), texts)
    End Sub

    ' A job with a document to download, or one that fails with this message.
    Private Shared Sub AssertDocumentOrMessage(result As Tuple(Of Boolean, Object), reportId As Integer, isDocument As Boolean, expected As String, period As String)
        ' Callers set isDocument when expected starts with the document's name. expected is then a
        ' text the PDF must contain; otherwise it must equal the message in item 2.
        If isDocument Then
            AssertDownloaded(result, reportId, expected, period)
        Else
            Assert.False(result.Item1)
            Assert.Equal(expected, result.Item2(2))
        End If
    End Sub

    Private Shared Sub AssertPdf(path As String, texts As String())
        ' Rejects a file left over from an earlier run that would otherwise pass the content
        ' checks.
        Assert.True(IO.File.GetLastWriteTime(path) >= s_Started, path & " was there before the job ran")
        ' ISO-8859-1 maps each byte to exactly one character. The binary PDF therefore reads
        ' without decoding errors, and its ASCII texts can be searched.
        Dim content = IO.File.ReadAllText(path, Text.Encoding.GetEncoding("ISO-8859-1"))
        Assert.StartsWith("%PDF", content)
        ' Every downloaded PDF must also contain the GSTIN 27AAAPZ9999K1ZX, which is appended to
        ' the caller's texts.
        For Each t In texts.Append("27AAAPZ9999K1ZX")
            Assert.Contains(t, content)
        Next
    End Sub

    <Fact>
    Public Sub RegistrationCertificateFromMyProfile()
        AssertDownloaded(Run(5001), 5001, "Registration Certificate")
    End Sub

    ' Page 3 holds an undated reminder, whose row fails before the order's row matches.
    <Fact>
    Public Sub NoticeOnALaterPageDownloadsAndAMissingOneIsReported()
        ' The order dated 18 Aug 2026 is found and downloaded. A notice ID the portal doesn't have
        ' fails with its ID and a dd/MM/yyyy date in item 2.
        AssertDownloaded(Run(5005, New Date(2026, 8, 18), "ZA2708260000077", "Order"), 5005, "ZA2708260000077")
        Dim missing = Run(5004, New Date(2026, 4, 2), "ZA2704269999999", "Notice")
        Assert.False(missing.Item1)
        Assert.Equal("File Not found: Notice ID ZA2704269999999, Date 02/04/2026", missing.Item2(2))
    End Sub

    <Fact>
    Public Sub ChallanMadeThroughTheAPIDownloadsFromChallanHistory()
        Dim made = Run(5010, StandIn.GwsUrl, "{""amount"":1200}")
        ' Report 5010 creates a challan and returns JSON. Its cpin is passed to 5012 and must
        ' appear in the downloaded PDF.
        Dim cpin = Newtonsoft.Json.Linq.JObject.Parse(CStr(made.Item2(1)))("cpin").ToString()
        AssertDownloaded(Run(5012, cpin), 5012, "Challan", cpin)
    End Sub

    <Theory>
    <InlineData("April", "GSTR-1 filed return")>
    <InlineData("May", "GSTR-1 summary")>
    <InlineData("June", "Return summary has not been generated. Please generate the summary to proceed with downloading the PDF.")>
    <InlineData("July", "Download cannot proceed since saved IFF records are found for the selected quarter. Please visit the GST portal to move or delete them in GSTR-1/IFF. ")>
    Public Sub GSTR1FiledOrSummaryPDFOrTheirMessages(month As String, expected As String)
        ' For year 2025 the period is "2025-26 April" and so on. Only April and May start with
        ' "GSTR-1", so they download, while June and July must give their messages.
        AssertDocumentOrMessage(Run(5007, month, 2025), 5007, expected.StartsWith("GSTR-1"), expected, "2025-26 " & month)
    End Sub

    <Fact>
    Public Sub GSTR1SummaryThroughTheOlderDashboardPath()
        Dim oCol As Object = Nothing
        ' Reaches the same summary through UploadCMP08Data, with Nothing as the first item. Here
        ' item 1 is an empty string and item 2 is the PDF path.
        Assert.True(New GarroNia.GSTFunctions3().UploadCMP08Data(m_Cookies, StandIn.ICol(Nothing, "May", 2025), oCol))
        Assert.Equal("", oCol(1))
        AssertPdf(CStr(oCol(2)), {"GSTR-1 summary", "2025-26 May"})
    End Sub

    <Theory>
    <InlineData("April", "GSTR-3B filed return", "")>
    <InlineData("May", "GSTR-3B draft", "")>
    <InlineData("June", "GSTR-3B draft", "Please go to the portal and file nil return. ")>
    Public Sub GSTR3BFiledElseDraft(month As String, document As String, message As String)
        Dim result = Run(5013, month, 2025)
        AssertDownloaded(result, 5013, document, "2025-26 " & month)
        ' June still downloads a draft, but item 2 also carries the nil-return message. April and
        ' May leave item 2 empty.
        Assert.Equal(message, result.Item2(2))
    End Sub

    <Theory>
    <InlineData(2024, "GSTR-4 summary")>
    <InlineData(2025, "GSTR4 Not filed!")>
    <InlineData(2023, "No Files Found for GSTR4,Please re-check your Taxpayer type")>
    <InlineData(2022, "Return not filed for current Financial Year 2022-23")>
    Public Sub GSTR4AnnualPDFOrWhyNot(year As Integer, expected As String)
        ' The period is year and year minus 1999, so 2024 gives "2024-25". Only 2024 expects a
        ' document; the other years expect their messages.
        AssertDocumentOrMessage(Run(5017, year), 5017, expected.StartsWith("GSTR-4"), expected, year & "-" & (year - 1999))
    End Sub

    <Fact>
    Public Sub FilingFrequencyTogglesBothWays()
        ' Reads the portal's data directly. The key is "Q" plus the active quarter, so an active
        ' quarter of 2 reads optin("Q2").
        Dim optin = StubServer.Portal.Data("users")(0)("optin")
        Dim quarter = "Q" & StubServer.PortalPages.ActiveQuarter()
        Dim before = optin(quarter).ToString()
        ' Two toggles starting from whichever value is stored give M, Q, M or Q, M, Q, so the data
        ' ends as it began for later tests.
        For Each expected In If(before = "M", {"Q", "M"}, {"M", "Q"})
            Assert.True(Run(5019).Item1)
            StandIn.AssertCounted(5019)
            Assert.Equal(expected, optin(quarter).ToString())
        Next
    End Sub

    <Theory>
    <InlineData(2024, "GSTR-9 annual return")>
    <InlineData(2025, "GSTR-9 draft")>
    <InlineData(2023, "No option selected for NIL return. Please go on the portal and select the option for the same")>
    Public Sub GSTR9FinalElseDraftOrTheNilMessage(year As Integer, expected As String)
        ' Uses the same period formula, so 2023 gives "2023-24". Only 2024 and 2025 expect a PDF.
        AssertDocumentOrMessage(Run(5020, year), 5020, expected.StartsWith("GSTR-9"), expected, year & "-" & (year - 1999))
    End Sub
End Class
