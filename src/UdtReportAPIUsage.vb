''' <summary>
''' Carries one report's identifiers, API status and error details for
''' UpdateReportAPIUsageSumCounter.
''' </summary>
Public Structure UdtReportAPIUsage
    Public ReportID As Integer
    Public ReportSubType As String
    Public ReportFormat As String
    Public APIStatus As String
    Public ErrCode As String
    Public ErrMsg As String

End Structure
