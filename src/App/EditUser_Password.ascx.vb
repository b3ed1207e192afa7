Imports Spread.Manager
Imports Spread.Web

''' <summary>
''' Changes the signed-in user's password after checking the old one (EditUserPassword.aspx).
''' </summary>
Public Class EditUser_Password
    Inherits System.Web.UI.UserControl

    Protected WithEvents tbOldPassword As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbNewPassword As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbConfirmPassword As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents bSave As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lbResult As Global.System.Web.UI.WebControls.Label

    ''' <summary>
    ''' The checks run in order: the old password must log in, then the new entry must be non-empty
    ''' and typed twice alike, then the update must report more than 0.
    ''' </summary>
    Private Sub bSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bSave.Click
        ' The login name is the e-mail.
        Dim strEmail As String = Context.User.Identity.Name
        ' The old password is encrypted the same way as the stored one before the Login check. An
        ' empty string back means the login failed.
        If New UsersDB().Login(strEmail, SpreadSecurity.Encrypt(tbOldPassword.Text)) = "" Then
            lbResult.Text = "The old password is wrong."
        ElseIf tbNewPassword.Text = "" Or tbNewPassword.Text <> tbConfirmPassword.Text Then
            lbResult.Text = "Please type the same new password twice."
        ElseIf UserM.intUpdatePassword(UserM.intGetUserID(strEmail), SpreadSecurity.Encrypt(tbNewPassword.Text)) > 0 Then
            lbResult.Text = "Your password was changed."
        Else
            lbResult.Text = "The password could not be changed."
        End If
    End Sub

End Class
