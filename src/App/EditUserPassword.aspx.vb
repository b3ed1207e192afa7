Option Explicit On
Option Strict On

Imports System.Web.Security

Partial Class EditUserPassword
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Access requires Admins or the role named by the Spreader_role app setting; a missing
        ' setting throws here, because And evaluates both checks.
        If Not Spread.Web.SpreadSecurity.IsInRole("Admins") And Not Spread.Web.SpreadSecurity.IsInRole(Configuration.ConfigurationManager.AppSettings("Spreader_role").ToString) Then
            FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If
    End Sub

End Class
