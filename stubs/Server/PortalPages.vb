' The GST portal stand-in's pages behind the menus: My Profile, notices and orders, Challan
' History, the returns dashboard with GSTR-1 and GSTR-3B, Annual Return (GSTR-4, GSTR-9) and
' Opt-in for Quarterly Return, and the PDFs they download, made from the data file.
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' Portal.Handle passes requests here with a signed-in user. Each page chooses its buttons from
''' ReturnState, which finds the data file's return record by form, year and, when given, month.
''' Download turns the doc and period query values into a one-page Helvetica PDF built by Pdf. Pdf
''' takes its cross-reference offsets from string lengths, and these equal byte offsets because the
''' text is encoded as ISO-8859-1 at one byte per character. The opt-in POST changes the user's
''' optin object in memory. The OptIn page reads that object to check the saved radio buttons.
''' </summary>
Public Module PortalPages
    Private Const NOTICES_PER_PAGE As Integer = 3
    Private ReadOnly MONTHS As String() = {"April", "May", "June", "July", "August", "September", "October", "November", "December", "January", "February", "March"}
    Private ReadOnly QUARTERS As String() = {"Quarter 1 (Apr - Jun)", "Quarter 2 (Jul - Sep)", "Quarter 3 (Oct - Dec)", "Quarter 4 (Jan - Mar)"}

    ''' <summary>The portal's header menu: the profile dropdown first, then Services.</summary>
    Public Function Menu(user As JObject) As String
        Return "<nav><ul class=""menu"">" &
            "<li><a href=""#"" class=""dropdown-toggle"" onclick=""return tog(this)"">" & Portal.Html(user("username")) & "</a>" &
            "<ul class=""dropdown-menu""><li><a href=""https://services.gst.gov.in/services/auth/profile"">My Profile</a></li></ul></li>" &
            "<li><a href=""#"" class=""dropdown-toggle"" onclick=""return tog(this)"">Services</a><ul class=""dropdown-menu"">" &
            "<li class=""sub""><a href=""#"" onclick=""return tog(this)"">Returns</a><ul>" &
            "<li><a href=""//return.gst.gov.in/returns/auth/dashboard"">Returns Dashboard</a></li>" &
            "<li><a href=""https://return.gst.gov.in/returns/auth/annualreturn"">Annual Return</a></li>" &
            "<li><a href=""https://return.gst.gov.in/returns/auth/optin"">Opt-in for Quarterly Return</a></li></ul></li>" &
            "<li class=""sub""><a href=""#"" onclick=""return tog(this)"">Payments</a><ul>" &
            "<li><a href=""https://services.gst.gov.in/services/auth/challanhistory"">Challan History</a></li></ul></li>" &
            "<li class=""sub""><a href=""#quicklinks/userservices"" onclick=""return tog(this)"">User Services</a><ul>" &
            "<li><a href=""https://services.gst.gov.in/services/auth/notices"">View Notices and Orders</a></li></ul></li>" &
            "</ul></li></ul></nav>"
    End Function

    Public Function Handle(request As StandInRequest, user As JObject) As StandInResponse
        Dim q = Portal.Query(request)
        Select Case request.Method & " " & request.Path
            Case "GET /services/auth/profile"
                Return Portal.Page("My Profile", user, "<h2>My Profile</h2><p>" & Portal.Html(user("gstin")) & "</p><a href=""/download?doc=regcert"">Registration Certificate</a>")
            Case "GET /services/auth/notices" : Return Notices(user, q)
            Case "GET /services/auth/challanhistory" : Return ChallanHistory(user, q)
            Case "GET /services/auth/challan" : Return Challan(user, q)
            Case "GET /returns/auth/dashboard" : Return Dashboard(user, q)
            Case "GET /returns/auth/gstr1" : Return GSTR1(user, q)
            Case "GET /returns/auth/gstr1/summary"
                Dim link = "location.href='/download?doc=gstr1summary&period=" & Uri.EscapeDataString(q("fin") & " " & q("mon")) & "'"
                Return Portal.Page("GSTR-1 summary", user, "<h2>GSTR-1 summary</h2><button type=""button"" data-ng-click=""genratepdfNew()"" onclick=""" & link & """><span>DOWNLOAD SUMMARY (PDF)</span></button> " &
                                   "<button type=""button"" onclick=""" & link & """>DOWNLOAD (PDF)</button>")
            Case "GET /returns/auth/annualreturn" : Return AnnualReturn(user, q)
            Case "GET /returns/auth/gstr9" : Return GSTR9(user, q)
            Case "GET /returns/auth/gstr9/details"
                Dim final = ReturnState(user, "GSTR9", q("fy")) = "filed"
                Return Portal.Page("GSTR-9", user, "<h2>GSTR-9</h2>" & DownloadButton(If(final, "gstr9", "gstr9draft"), q("fy"), If(final, "<span>Download GSTR-9 details (PDF)</span>", "<span>Preview Draft GSTR-9 (PDF)</span>")))
            Case "GET /returns/auth/optin" : Return OptIn(user)
            Case "POST /returns/auth/api/optin"
                Dim fields = Portal.Form(request.Body)
                SyncLock user
                    user("optin")(fields("quarter")) = fields("frequency")
                End SyncLock
                Return Portal.Json(user("optin"))
            Case "GET /download" : Return Download(user, q)
        End Select
        Return StandInResponse.Text("Not found", "text/plain", 404, "Not Found")
    End Function

    ''' <summary>The state of a return in the data file ("notfiled" when it has none), by form, financial year and month.</summary>
    Private Function ReturnState(user As JObject, form As String, fy As String, Optional month As String = Nothing) As String
        Dim found = Portal.Data("returns").FirstOrDefault(Function(r) r("form").ToString() = form AndAlso r("fy").ToString() = fy AndAlso (month Is Nothing OrElse r.Value(Of String)("month") = month))
        Return If(found Is Nothing, If(form = "GSTR4", "", "notfiled"), found("state").ToString())
    End Function

    Private Function DownloadButton(doc As String, period As String, label As String, Optional attributes As String = "") As String
        Return "<button type=""button""" & attributes & " onclick=""location.href='/download?doc=" & doc & "&period=" & Uri.EscapeDataString(period) & "'"">" & label & "</button>"
    End Function

    Private Function Selector(name As String, options As IEnumerable(Of String), selected As String) As String
        Return "<select name=""" & name & """>" & String.Concat(options.Select(Function(o) "<option" & If(o = selected, " selected", "") & ">" & Portal.Html(o) & "</option>")) & "</select>"
    End Function

    Private Function Value(q As Dictionary(Of String, String), key As String) As String
        Dim found As String = Nothing
        Return If(q.TryGetValue(key, found), found, Nothing)
    End Function

    Private Function Notices(user As JObject, q As Dictionary(Of String, String)) As StandInResponse
        Dim all = Portal.Data("notices").ToList()
        Dim page = Math.Max(1, If(Value(q, "page") Is Nothing, 1, CInt(q("page"))))
        Dim last = Math.Max(1, CInt(Math.Ceiling(all.Count / NOTICES_PER_PAGE)))
        Dim s As New StringBuilder("<h2>View Notices and Orders</h2><table><thead><tr><th>ID</th><th>Type</th><th>Description</th><th>Date of Issuance</th><th>Issued By</th><th></th></tr></thead><tbody>")
        For Each n In all.Skip((page - 1) * NOTICES_PER_PAGE).Take(NOTICES_PER_PAGE)
            s.Append("<tr><td>" & Portal.Html(n("id")) & "</td><td>" & Portal.Html(n("type")) & "</td><td>" & Portal.Html(n("description")) & "</td>" &
                     "<td" & If(n("dtOfIssue") Is Nothing, "", " data-title-text=""Date of Issuance""") & ">" & Portal.Html(n("dtOfIssue")) & "</td><td>" & Portal.Html(n("issuedBy")) & "</td>" &
                     "<td><a href=""/download?doc=notice&amp;period=" & Portal.Html(n("id")) & """ data-ng-click=""dwnldSuppDoc(notice)"">Download</a></td></tr>")
        Next
        s.Append("</tbody></table><ul class=""pagination""><li class=""page-item" & If(page >= last, " disabled", "") & """>" &
                 "<a class=""page-link"" ng-switch-when=""next"" href=""" & If(page >= last, "#", "?page=" & (page + 1)) & """>Next</a></li></ul>")
        Return Portal.Page("Notices and Orders", user, s.ToString())
    End Function

    Private Function ChallanHistory(user As JObject, q As Dictionary(Of String, String)) As StandInResponse
        Dim s As New StringBuilder("<h2>Challan History</h2><form method=""get""><label for=""cpin"">CPIN</label><input id=""cpin"" name=""cpin"" type=""text""><button type=""submit"">SEARCH</button></form>")
        Dim cpin = Value(q, "cpin")
        If cpin IsNot Nothing Then
            Dim found = Portal.Data("challans").Where(Function(c) c("cpin").ToString() = cpin AndAlso c("gstin").ToString() = user("gstin").ToString()).ToList()
            If found.Count = 0 Then s.Append("<p>No record found.</p>")
            For Each c In found
                s.Append("<table><tr><td><a href=""/services/auth/challan?cpin=" & Portal.Html(c("cpin")) & """>" & Portal.Html(c("cpin")) & "</a></td><td>" & Portal.Html(c("crtDt")) & "</td><td>" & Portal.Html(c("amount")) & "</td></tr></table>")
            Next
        End If
        Return Portal.Page("Challan History", user, s.ToString())
    End Function

    Private Function Challan(user As JObject, q As Dictionary(Of String, String)) As StandInResponse
        Dim c = Portal.Data("challans").FirstOrDefault(Function(x) x("cpin").ToString() = q("cpin") AndAlso x("gstin").ToString() = user("gstin").ToString())
        If c Is Nothing Then Return StandInResponse.Text("Not found", "text/plain", 404, "Not Found")
        Return Portal.Page("Challan", user, "<h2>Challan " & Portal.Html(c("cpin")) & "</h2><p>Amount " & Portal.Html(c("amount")) & ", created " & Portal.Html(c("crtDt")) & "</p>" &
                           DownloadButton("challan", c("cpin").ToString(), "Download"))
    End Function

    Private Function Dashboard(user As JObject, q As Dictionary(Of String, String)) As StandInResponse
        Dim fin = Value(q, "fin"), mon = Value(q, "mon")
        Dim s As New StringBuilder("<h2>File Returns</h2><form method=""get"">" & Selector("fin", {"2024-25", "2025-26", "2026-27"}, fin))
        If user.Value(Of Boolean?)("qrmp").GetValueOrDefault() Then s.Append(Selector("quarter", QUARTERS, Value(q, "quarter")))
        s.Append(Selector("mon", MONTHS, mon) & "<button type=""submit"" class=""btn srchbtn"">Search</button></form>")
        If mon IsNot Nothing Then
            Dim period = fin & " " & mon
            Dim gstr1 = ReturnState(user, "GSTR1", fin, mon)
            If gstr1 = "iff" Then
                s.Append("<a href=""#"" onclick=""document.getElementById('iff').className='modal';return false;""><div class=""hd""><p>GSTR1</p></div></a>" &
                         "<div id=""iff"" class=""modal hide""><div class=""modal-body""><p>You have saved records in IFF for the selected quarter. Move or delete them first.</p></div></div>")
            Else
                s.Append("<a href=""/returns/auth/gstr1?fin=" & Uri.EscapeDataString(fin) & "&amp;mon=" & Uri.EscapeDataString(mon) & """><div class=""hd""><p>GSTR1</p></div></a>")
            End If
            s.Append("<div><a href=""#"" onclick=""document.getElementById('m3b').className='modal';return false;""><div class=""hd""><p>GSTR-3B</p></div></a>")
            Dim gstr3b = ReturnState(user, "GSTR3B", fin, mon)
            If gstr3b = "filed" Then
                s.Append(DownloadButton("gstr3b", period, "DOWNLOAD", " data-ng-click=""downloadGSTR3Bpdf()"""))
            Else
                s.Append("<button type=""button"" data-ng-click=""offlinepath()"">PREPARE OFFLINE</button>")
            End If
            Dim draft3b = DownloadButton("gstr3bdraft", period, "DOWNLOAD DRAFT (PDF)", " data-ng-click=""downloadPrePdf()""")
            If gstr3b = "nil" Then
                s.Append("</div><div id=""m3b"" class=""modal hide""><span>Do you want to file Nil return?</span> " & draft3b & "</div>")
            Else
                s.Append("</div><div id=""m3b"" class=""modal hide""><p>Prepare GSTR-3B online or offline.</p><button type=""button"" class=""btn btn-default"" " &
                         "onclick=""document.getElementById('m3b').className='modal hide';document.getElementById('draft3b').className='';"">CLOSE</button></div>" &
                         "<div id=""draft3b"" class=""hide"">" & draft3b & "</div>")
            End If
        End If
        Return Portal.Page("Returns Dashboard", user, s.ToString())
    End Function

    Private Function GSTR1(user As JObject, q As Dictionary(Of String, String)) As StandInResponse
        Dim period = q("fin") & " " & q("mon")
        Dim button As String
        Select Case ReturnState(user, "GSTR1", q("fin"), q("mon"))
            Case "filed" : button = DownloadButton("gstr1", period, "<span>DOWNLOAD FILED (PDF)</span>")
            Case "summary" : button = "<button type=""button"" onclick=""location.href='/returns/auth/gstr1/summary?fin=" & Uri.EscapeDataString(q("fin")) & "&mon=" & Uri.EscapeDataString(q("mon")) & "'""><span>VIEW SUMMARY</span></button>"
            Case "generate" : button = "<button type=""button""><span>GENERATE SUMMARY</span></button>"
            Case Else : button = "<button type=""button"" disabled><span>GENERATE SUMMARY</span></button>"
        End Select
        Return Portal.Page("GSTR-1", user, "<h2>GSTR-1 for " & Portal.Html(period) & "</h2>" & button)
    End Function

    Private Function AnnualReturn(user As JObject, q As Dictionary(Of String, String)) As StandInResponse
        Dim fy = Value(q, "finyr")
        Dim s As New StringBuilder("<h2>Annual Return</h2><form method=""get"">" & Selector("finyr", {"2023-24", "2024-25", "2025-26"}, fy) &
                                   "<button type=""submit"" class=""btn srchbtn"">Search</button></form>")
        If fy IsNot Nothing Then
            If Portal.Data("returns").Any(Function(r) r("form").ToString() = "GSTR9" AndAlso r("fy").ToString() = fy) Then
                s.Append("<a href=""/returns/auth/gstr9?fy=" & Uri.EscapeDataString(fy) & """><div class=""hd""><p>Annual Return</p></div></a>")
            End If
            Select Case ReturnState(user, "GSTR4", fy)
                Case "filed"
                    s.Append("<button type=""button"" onclick=""document.getElementById('gstr4').className='';"">DOWNLOAD GSTR-4</button><div id=""gstr4"" class=""hide"">" &
                             DownloadButton("gstr4summary", fy, "Download GSTR-4 Summary (PDF)", " data-ng-click=""downloadGstr4Xpdf()""") & "</div>")
                Case "notfiled"
                    s.Append("<button type=""button"" data-ng-click=""navigateToGstr4()"">UPLOAD</button>")
            End Select
        End If
        Return Portal.Page("Annual Return", user, s.ToString())
    End Function

    Private Function GSTR9(user As JObject, q As Dictionary(Of String, String)) As StandInResponse
        Dim found = Portal.Data("returns").FirstOrDefault(Function(r) r("form").ToString() = "GSTR9" AndAlso r("fy").ToString() = q("fy"))
        Dim nil = If(found Is Nothing, Nothing, found.Value(Of String)("nil"))
        Return Portal.Page("GSTR-9", user, "<h2>GSTR-9</h2><form method=""get"" action=""/returns/auth/gstr9/details""><input type=""hidden"" name=""fy"" value=""" & Portal.Html(q("fy")) & """>" &
            "<p>Do you want to file Nil return?</p><input type=""radio"" id=""nilyes"" name=""nil"" value=""Y""" & If(nil = "Y", " checked", "") & "><label for=""nilyes"">Yes</label>" &
            "<input type=""radio"" id=""nilno"" name=""nil"" value=""N""" & If(nil = "N", " checked", "") & "><label for=""nilno"">No</label>" &
            "<button type=""submit"" class=""btn btn-primary"">NEXT</button></form>")
    End Function

    ''' <summary>The quarter the current date falls in, in the April-to-March financial year: 1 to 4.</summary>
    Public Function ActiveQuarter() As Integer
        Return ((Date.Today.Month + 8) Mod 12) \ 3 + 1
    End Function

    Private Function OptIn(user As JObject) As StandInResponse
        Dim fyStart = If(Date.Today.Month >= 4, Date.Today.Year, Date.Today.Year - 1)
        Dim s As New StringBuilder("<h2>Opt-in for Quarterly Return</h2>" & Selector("fin", {fyStart & "-" & ((fyStart + 1) Mod 100).ToString("D2")}, Nothing) &
                                   "<button type=""button"" data-ng-click=""profileTable(fin.finYr)"" onclick=""document.getElementById('quarters').className='';"">SEARCH</button>" &
                                   "<table id=""quarters"" class=""hide""><tbody>")
        For i = 1 To 4
            Dim name = "Q" & i, active = (i = ActiveQuarter()), frequency = user("optin")(name).ToString()
            Dim radio = Function(v As String, label As String) "<input type=""radio"" name=""" & name & """ value=""" & v & """" & If(frequency = v, " checked", "") & If(active, "", " disabled") & ">" & label
            s.Append("<tr ng-repeat-start=""obj in quarterDetails"" class=""" & If(active, "green", "grey") & """><td>" & QUARTERS(i - 1) & "</td><td>" & radio("M", "Monthly") & radio("Q", "Quarterly") & "</td><td>" &
                     If(active, "<button type=""button"" class=""btn btn-primary"" onclick=""document.getElementById('confirm').className='modal';"">SAVE</button>", "") & "</td></tr>")
        Next
        s.Append("</tbody></table><div id=""confirm"" class=""modal hide""><p>Do you want to change the filing preference?</p>" &
                 "<a href=""#"" ng-click=""dialogConfirm()"" onclick=""return saveFrequency()"">YES</a></div>" &
                 "<div id=""done"" class=""modal hide""><p>Your filing preference has been saved.</p><button type=""button"" class=""btn btn-primary"" data-dismiss=""modal"" onclick=""document.getElementById('done').className='modal hide';"">OK</button></div>" &
                 "<script>function saveFrequency(){var r=document.querySelector('tr.green input[type=radio]:checked');var x=new XMLHttpRequest();" &
                 "x.open('POST','/returns/auth/api/optin',false);x.setRequestHeader('Content-Type','application/x-www-form-urlencoded');x.send('quarter='+r.name+'&frequency='+r.value);" &
                 "document.getElementById('confirm').className='modal hide';document.getElementById('done').className='modal';return false;}</script>")
        Return Portal.Page("Opt-in for Quarterly Return", user, s.ToString())
    End Function

    Private ReadOnly TITLES As New Dictionary(Of String, String) From {
        {"regcert", "Registration Certificate"}, {"notice", "Notice / Order"}, {"challan", "Challan"},
        {"gstr1", "GSTR-1 filed return"}, {"gstr1summary", "GSTR-1 summary"}, {"gstr3b", "GSTR-3B filed return"}, {"gstr3bdraft", "GSTR-3B draft"},
        {"gstr4summary", "GSTR-4 summary"}, {"gstr9", "GSTR-9 annual return"}, {"gstr9draft", "GSTR-9 draft"}}

    ''' <summary>A small PDF named after the document, the taxpayer's GSTIN and the period, holding them as text.</summary>
    Private Function Download(user As JObject, q As Dictionary(Of String, String)) As StandInResponse
        Dim doc = q("doc"), period = If(Value(q, "period"), "")
        If Not TITLES.ContainsKey(doc) Then Return StandInResponse.Text("Not found", "text/plain", 404, "Not Found")
        Dim gstin = user("gstin").ToString()
        Dim taxpayer = Portal.Data("taxpayers").FirstOrDefault(Function(t) t("gstin").ToString() = gstin)
        Dim lines As New List(Of String) From {TITLES(doc), "GSTIN: " & gstin, "Legal name: " & taxpayer?("lgnm")?.ToString(), If(period = "", "", "Period / reference: " & period)}
        Dim response As New StandInResponse With {.ContentType = "application/pdf", .Body = Pdf(lines)}
        Dim fileName = doc & "_" & gstin & If(period = "", "", "_" & period.Replace(" ", "_").Replace("/", "-")) & ".pdf"
        response.AddHeader("Content-Disposition", "attachment; filename=""" & fileName & """")
        Return response
    End Function

    Public Function Pdf(lines As IEnumerable(Of String)) As Byte()
        Dim text As New StringBuilder("BT /F1 14 Tf 50 780 Td 20 TL")
        For Each line In lines
            text.Append(" (" & line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") Tj T*")
        Next
        text.Append(" ET")
        Dim objects = {"<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                       "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
                       "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>",
                       "<< /Length " & text.Length & " >>" & vbLf & "stream" & vbLf & text.ToString() & vbLf & "endstream"}
        Dim pdfText As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i = 0 To objects.Length - 1
            offsets.Add(pdfText.Length)
            pdfText.Append((i + 1) & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref = pdfText.Length
        pdfText.Append("xref" & vbLf & "0 " & (objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each offset In offsets
            pdfText.Append(offset.ToString("D10") & " 00000 n " & vbLf)
        Next
        pdfText.Append("trailer" & vbLf & "<< /Size " & (objects.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Return Encoding.GetEncoding("ISO-8859-1").GetBytes(pdfText.ToString())
    End Function
End Module
