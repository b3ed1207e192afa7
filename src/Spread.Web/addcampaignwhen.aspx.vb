Imports System.Web
Imports System.Web.Security

Public Class AddCampaignWhen
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    ''' <summary>
    ''' Spreader_role must exist in appSettings: And does not short-circuit, so the setting is read
    ''' even for Admins.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Checking for correct permissions
        If Not HttpContext.Current.User.IsInRole("Admins") And Not HttpContext.Current.User.IsInRole(System.Configuration.ConfigurationManager.AppSettings("Spreader_role").ToString) Then
            FormsAuthentication.RedirectToLoginPage()
            ' Ending here stops the page from rendering for users without either role.
            Response.End()
        End If
    End Sub
End Class
