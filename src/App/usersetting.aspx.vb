' Admits only users in the Admins role or in the role named by the Spreader_role app setting, and
' sends everyone else to the login page.
Partial Class MyAccount_UserSetting
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Check security
        If Not Spread.Web.SpreadSecurity.IsInRole("Admins") And Not Spread.Web.SpreadSecurity.IsInRole(System.Configuration.ConfigurationManager.AppSettings("Spreader_role").ToString()) Then
            System.Web.Security.FormsAuthentication.RedirectToLoginPage()
            ' Ends the response right after the redirect so the rest of the page never runs for
            ' unauthorized users.
            Response.End()
        End If

    End Sub
End Class
