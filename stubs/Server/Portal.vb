' Stand-in for the GST portal (a government web site that can't be had).
Public Module Portal
    ''' <summary>The portal URL the gateway hands out for a report id, or "" for none.</summary>
    Public Function ApiUrl(reportId As String, request As StandInRequest) As String
        Return ""
    End Function

    Public Function Handle(request As StandInRequest) As StandInResponse
        Return StandInResponse.Text("Not found", "text/plain", 404, "Not Found")
    End Function
End Module
