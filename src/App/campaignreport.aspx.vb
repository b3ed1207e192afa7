Imports System.Web.SessionState
Imports System.Web
Imports System.Web.Security
Imports System.Configuration

Partial Public Class campaignReport
    Inherits System.Web.UI.Page
    Implements IRequiresSessionState

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only users in the Admins role or in the role named by the Spreader_role app setting may
        ' view the page; everyone else goes to the login page.
        If HttpContext.Current.User.IsInRole("Admins") = False And HttpContext.Current.User.IsInRole(ConfigurationManager.AppSettings("Spreader_role").ToString) = False Then
            FormsAuthentication.RedirectToLoginPage()
            ' Ends the response so the rest of the page does not run after the redirect.
            Response.End()
        End If
    End Sub

End Class
