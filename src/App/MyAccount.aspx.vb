' Lets only members of the Admins role, or of the role named by the Spreader_role app setting, use
' this page; anyone else is sent to the forms login page during Load.
Imports System.Web.UI

Public Class MyAccount
    Inherits System.Web.UI.Page

    Protected WithEvents UserOptionBanner1 As DesktopModules_Spread_UserOptionBanner
    Protected WithEvents UserAccount1 As Spread.Web.UserAccount

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        'To allow user access to this page

        If Not HttpContext.Current.User.IsInRole("Admins") And Not HttpContext.Current.User.IsInRole(Configuration.ConfigurationManager.AppSettings("Spreader_role").ToString()) Then


            System.Web.Security.FormsAuthentication.RedirectToLoginPage()
            ' Ends the response so the page does not go on to render for an unauthorized user.
            Response.End()

        End If

    End Sub

End Class
