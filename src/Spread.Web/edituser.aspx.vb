Imports System.Web.UI.WebControls
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports Common
Imports System.Web
Imports System.Web.SessionState
Imports System.Configuration
Imports System.Net.Mail

Public Class EditUser
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents UserOptionBanner1 As System.Web.UI.UserControl
    Protected WithEvents EditUser_Login1 As System.Web.UI.UserControl

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return CType(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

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

    ''' <summary>
    ''' Only Admins or members of the role named by the Spreader_role app setting may stay. That
    ''' setting must exist: And evaluates both checks, so a missing key makes ToString throw even
    ''' for Admins.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here
        If (Not (SpreadSecurity.IsInRole("Admins")) And Not (SpreadSecurity.IsInRole(ConfigurationManager.AppSettings("Spreader_role").ToString))) Then
            ' Everyone else goes to the login page configured for forms authentication.
            System.Web.Security.FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If
    End Sub

End Class
