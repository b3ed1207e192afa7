Imports System
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration

Imports Spread.Web.SpreadSecurity

Partial Public Class EmailCampaignDetail
    Inherits Page

    ''' <summary>
    ''' Initializes a new instance of the <see cref="EmailCampaignDetail"/> class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Handles the Init event of the Page control.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Initializes the component.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
    End Sub

    ''' <summary>
    ''' Handles the Load event of the Page control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    ''' <remarks>This method redirects to the login page unless the current user is in the Admins role or in the role set in the configuration.</remarks>
    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The Spreader_role app setting must exist, since And evaluates both sides and reads it
        ' even for admins.
        If IsInRole("Admins") = False And IsInRole(ConfigurationManager.AppSettings("Spreader_role").ToString) = False Then
            FormsAuthentication.RedirectToLoginPage()
            ' RedirectToLoginPage does not end the response, so Response.End stops the page before
            ' the rest of the request runs for unauthorized users.
            Response.End()
        End If
    End Sub
End Class
