' Shows and changes one per-user setting, double opt-in, through two radio buttons. On every load
' the control looks up the signed-in user's ID from the identity name. On the first request only,
' it reads the stored option and checks the matching button. Checking either button on a postback
' saves the new value and shows a confirmation split across two labels.
Imports System
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Security
Imports System.Security.Principal
Imports System.Web.HttpContext
Imports Spread.Manager

Public Class DesktopModules_Spread_Double_opt_in
    Inherits System.Web.UI.UserControl

    Protected WithEvents rbOn As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents rbOff As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents lbset As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbOption As Global.System.Web.UI.WebControls.Label

    Dim _intUserID As Integer

    ''' <summary>
    ''' Option key passed to UserM; intOn and intOff are the values stored under it.
    ''' </summary>
    Const intDoubleOpt = 1
    Const intOn = 1
    Const intOff = 0

    Private Property intUserID() As Integer
        Get
            Return _intUserID
        End Get

        Set(ByVal Value As Integer)
            _intUserID = Value
        End Set
    End Property
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objIdent As IIdentity

        objIdent = Current.User.Identity
        ' An empty identity name means nobody is signed in, so the user is sent to the login page.
        If (objIdent.Name Is Nothing) Or (objIdent.Name = "") Then
            FormsAuthentication.RedirectToLoginPage()
        End If

        intUserID = UserM.intGetUserID(objIdent.Name)
        Dim intOption As Integer

        ' Loading only on the first request keeps the stored value from overwriting a selection
        ' posted back by the user.
        If IsPostBack = False Then
            intOption = UserM.intGetOption(intUserID, intDoubleOpt)
            lbset.Text = ""
            lbOption.Text = ""

            ' A stored value other than 0 or 1 leaves both buttons unchecked.
            If intOption = intOn Then
                rbOn.Checked = True
                rbOff.Checked = False
            ElseIf intOption = intOff Then
                rbOn.Checked = False
                rbOff.Checked = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Runs on postback after Page_Load, so intUserID is already set.
    ''' </summary>
    Protected Sub rbOn_CheckedChanged(sender As Object, e As EventArgs) Handles rbOn.CheckedChanged
        UserM.UpdateOption(intUserID, intDoubleOpt, intOn)
        lbset.Text = "Double Opt-in has been successfully turned "
        lbOption.Text = "ON."
    End Sub

    Protected Sub rbOff_CheckedChanged(sender As Object, e As EventArgs) Handles rbOff.CheckedChanged
        UserM.UpdateOption(intUserID, intDoubleOpt, intOff)
        lbset.Text = "Double Opt-in has been successfully turned "
        lbOption.Text = "OFF."
    End Sub

End Class
