' Points four report links at pages for the campaign named by the query-string campid, and
' redirects the browser to the URL held in a clicked LinkButton's CommandArgument.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class DesktopModules_Spread_RawReportNav
    Inherits System.Web.UI.UserControl

    ' The tabs lead to the reports of the page's campaign (campid); SpamReports and Unsubscribed
    ' have no page.
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The campid value is URL-encoded, so characters such as & or = cannot break the shared
        ' query string.
        Dim strCampID As String = "?campid=" & Server.UrlEncode(Request.QueryString("campid"))
        Opens.NavigateUrl = "~/DesktopModules/Spread/CampaignOpenDetail.aspx" & strCampID
        Sent.NavigateUrl = "~/Campaign/Report/CampaignRawDetail.aspx" & strCampID
        Clicks.NavigateUrl = "~/DesktopModules/Spread/CampaignTrackingDetail.aspx" & strCampID
        Bounces.NavigateUrl = "~/DesktopModules/Spread/CampaignTrackingBounce.aspx" & strCampID
    End Sub

    Public Sub Redirect(ByVal sender As Object, ByVal e As System.EventArgs)
        ' This is an exact type match, so a control derived from LinkButton is ignored.
        If sender.GetType().Equals(GetType(Web.UI.WebControls.LinkButton)) Then
            Dim navigateURL As String = CType(sender, Web.UI.WebControls.LinkButton).CommandArgument

            Response.Redirect(navigateURL)
        End If

    End Sub

End Class
