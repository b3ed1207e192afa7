' Redirects each visit to the subscribe form on the configured subscription site, keeping the
' original query string.
Imports System.Web.UI

Partial Public Class DesktopModules_Spread_SubscribeForm
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The subscriptionSite setting must end with a slash, since it is joined straight to the
        ' page name.
        Response.Redirect("http://" & System.Configuration.ConfigurationManager.AppSettings("subscriptionSite") & "subscribeForm.aspx?" & Request.QueryString.ToString)
    End Sub
End Class
