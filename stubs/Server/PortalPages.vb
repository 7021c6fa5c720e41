' The GST portal stand-in's pages behind the menus.
Imports Newtonsoft.Json.Linq

Public Module PortalPages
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
        Return StandInResponse.Text("Not found", "text/plain", 404, "Not Found")
    End Function
End Module
