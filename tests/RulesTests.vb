Imports Xunit

' The rules the jobs rest on: dates, numbers, the gateway's URL and the unknown report id.
<Collection("StandIn")>
Public Class RulesTests

    <Fact>
    Public Sub UnknownReportIdReturnsFalse()
        ' No server is started here, because an id outside the known reports, such as 4999,
        ' returns False.
        Dim busy As New GarroNia.BusyLib()
        Dim iCol As New Collection From {4999}
        Dim oCol As Object = Nothing
        Assert.False(busy.ProcessFunctions(Nothing, iCol, oCol))
    End Sub

    <Fact>
    Public Sub DatesFollowTheUniversalFormAndTheCentury()
        Assert.Equal("5 Mar 2026", GarroNia.GetDate2strUniversal(New Date(2026, 3, 5)))
        ' Convert2Date picks the century from the two-digit year: 26 gives 2026 and 85 gives 1985.
        Assert.Equal(New Date(2026, 3, 5), GarroNia.Convert2Date(5, 3, 26))
        Assert.Equal(New Date(1985, 3, 5), GarroNia.Convert2Date(5, 3, 85))
        ' Text that can't be parsed as a date falls back to 1 Jan 1900.
        Assert.Equal(New Date(1900, 1, 1), GarroNia.GetUniversalDateStr2Date("not a date"))
    End Sub

    <Fact>
    Public Sub TextThatIsNoNumberCountsAsZero()
        Assert.Equal(0, GarroNia.Text2Int("abc"))
        Assert.Equal(42, GarroNia.Text2Int("42"))
    End Sub

    <Fact>
    Public Sub GatewayUrlNamesTheFunctionInDebugMode()
        StandIn.Start()
        ' Once the server is running, a function name replaces "/GWSServices.ashx?" in lower case,
        ' so "SearchPAN" ends in "/searchpan". With no name, the plain gateway URL comes back.
        Assert.Equal(StandIn.GwsUrl.Replace("/GWSServices.ashx?", "/searchpan"), GarroNia.GetWebServiceURLForGWS("SearchPAN"))
        Assert.Equal(StandIn.GwsUrl, GarroNia.GetWebServiceURLForGWS())
    End Sub
End Class
