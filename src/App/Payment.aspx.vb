Imports System.Web.Security

''' <summary>
''' Host page of payment.ascx: payment.ascx and SpreadPayment.aspx take the account from
''' Session("UserID"), which this page sets for the signed-in user.
''' </summary>
Public Class Payment
    Inherits System.Web.UI.Page

    Protected WithEvents UserOptionBanner1 As DesktopModules_Spread_UserOptionBanner
    Protected WithEvents Payment1 As DesktopModules_Spread_Payment

    ' Init runs before the control's Load, which reads the session.
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        If Context.User.Identity.Name = "" Then
            FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If
        Session("UserID") = Spread.Manager.UserM.intGetUserID(Context.User.Identity.Name).ToString
    End Sub

End Class
