' Stand-in for the maker's gateway (GWS) and usage counter (BWS), plain HTTP.
' GWS: the licence check validateappdetv2 always refuses; GWSServices.ashx? answers the automation
' URL for the ReportId header from its own table (driver zips for 5014 / 5015); checklatestdllinfo,
' searchpan and savepandet. BWS: BWSServices.ashx? with header SC 24 records each usage it is sent.
Imports System.IO
Imports System.IO.Compression
Imports Newtonsoft.Json.Linq

''' <summary>
''' Each handler takes a parsed StandInRequest, reads its inputs from the request headers and
''' returns a StandInResponse. Success and Failure build the status/data.response and
''' status/errorMessage JSON that the library's GWS calls parse. Saved PANs and usages live only in
''' memory for the life of the process. They sit behind SyncLock because each connection is served
''' on its own thread.
''' </summary>
Public Module Gateway
    Public Const DLL_VERSION_ON_SERVER As String = "1.2.0.0"

    ''' <summary>Every usage the BWS stand-in was sent, oldest first.</summary>
    Public ReadOnly Usages As New List(Of JObject)
    Private ReadOnly m_PANs As New Dictionary(Of String, JObject)(StringComparer.OrdinalIgnoreCase)

    Public Function Success(response As JToken) As StandInResponse
        Return StandInResponse.Text(New JObject(New JProperty("status", "success"), New JProperty("data", New JObject(New JProperty("response", response)))).ToString())
    End Function

    Public Function Failure(message As String) As StandInResponse
        Return StandInResponse.Text(New JObject(New JProperty("status", "failure"), New JProperty("errorMessage", message)).ToString())
    End Function

    Public Function RefuseLicence(request As StandInRequest) As StandInResponse
        Return StandInResponse.Text("", "text/plain", 403, "Licence refused by the gateway stand-in")
    End Function

    Public Function AutomationUrl(request As StandInRequest) As StandInResponse
        Dim reportId = request.Header("ReportId")
        Dim version = request.Header("BrowserFullversion")
        Select Case reportId
            Case "5014", "5015"
                If version = "" Then Return Failure("BrowserFullversion is required for report " & reportId)
                Dim name = If(reportId = "5014", "chromedriver", "msedgedriver")
                Return Success(New JObject(New JProperty("url", request.Origin & "/drivers/" & name & "_" & version & ".zip")))
        End Select
        Dim url = Portal.ApiUrl(reportId, request)
        If url = "" Then Return Failure("No automation URL for report " & reportId)
        Return Success(New JObject(New JProperty("url", url)))
    End Function

    ''' <summary>A zip holding the driver stand-in under both names, with and without .exe.</summary>
    Public Function DriverZip(request As StandInRequest) As StandInResponse
        Dim name = If(request.Path.Contains("msedgedriver"), "msedgedriver", "chromedriver")
        Dim driver = File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Driver.exe"))
        Using zip As New MemoryStream()
            Using archive As New ZipArchive(zip, ZipArchiveMode.Create, True)
                For Each entryName In {name, name & ".exe"}
                    Using entry = archive.CreateEntry(entryName).Open()
                        entry.Write(driver, 0, driver.Length)
                    End Using
                Next
            End Using
            Return New StandInResponse With {.ContentType = "application/zip", .Body = zip.ToArray()}
        End Using
    End Function

    Public Function LatestDllInfo(request As StandInRequest) As StandInResponse
        Dim client As Version = Nothing
        If Not Version.TryParse(request.Header("DllVerOnClientMachine"), client) Then client = New Version(0, 0)
        Dim force = client < Version.Parse(DLL_VERSION_ON_SERVER)
        Return Success(New JObject(New JProperty("DllVerOnServer", DLL_VERSION_ON_SERVER),
                                   New JProperty("LatestDllUrl", request.Origin & "/downloads/WebServiceBase.dll"),
                                   New JProperty("ForceUpgrade", force.ToString()),
                                   New JProperty("ErrMsg", If(force, "Version " & DLL_VERSION_ON_SERVER & " of the helper DLL must be installed.", ""))))
    End Function

    Public Function SearchPAN(request As StandInRequest) As StandInResponse
        Dim found As JObject = Nothing
        SyncLock m_PANs
            If m_PANs.TryGetValue(request.Header("PAN"), found) Then Return Success(found)
        End SyncLock
        Return Failure("PAN " & request.Header("PAN") & " is not saved on the gateway")
    End Function

    Public Function SavePAN(request As StandInRequest) As StandInResponse
        If request.Header("PAN") = "" Then Return Failure("PAN is required")
        Dim record As New JObject()
        For Each field In {"Name", "PANStatus", "Status", "Msg"}
            record(field) = request.Header(field)
        Next
        SyncLock m_PANs
            m_PANs(request.Header("PAN")) = record
        End SyncLock
        Return Success(record)
    End Function

    Public Function RecordUsage(request As StandInRequest) As StandInResponse
        Dim answer = StandInResponse.Text("F", "text/plain")
        If request.Header("SC") <> "24" Then
            answer.AddHeader("ErrDesc", "Unknown service code " & request.Header("SC"))
            Return answer
        End If
        Dim usage As New JObject()
        For Each field In {"ReportId", "ReportSubType", "ReportFormat", "APIStatus", "ErrMessage", "GSTIN"}
            usage(field) = request.Header(field)
        Next
        For Each required In {"ReportId", "APIStatus"}
            If usage(required).ToString() = "" Then
                answer.AddHeader("ErrDesc", required & " is missing")
                Return answer
            End If
        Next
        SyncLock Usages
            Usages.Add(usage)
        End SyncLock
        Console.WriteLine("BWS usage: " & usage.ToString(Newtonsoft.Json.Formatting.None))
        Return StandInResponse.Text("T", "text/plain")
    End Function
End Module
