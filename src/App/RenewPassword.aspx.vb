Imports System.Web.Security

''' <summary>
''' Serves a password-renewal link: each load and each submit decodes a user number from query value
''' "a" and a hex-encoded string from "b", and accepts the request only when that string equals the
''' user's stored email. Page_Load sends failed requests to the login page, and Button1_Click
''' repeats the same check before saving the encrypted new password.
''' </summary>
Public Class admin_RenewPassword
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents password1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents password2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents msg As System.Web.UI.WebControls.Label
    Protected WithEvents HyperLink1 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not verification() Then
            FormsAuthentication.RedirectToLoginPage()
            Exit Sub
        End If
        msg.Text = ""
    End Sub

    Private Function verification() As Boolean
        Try
            ' Query value "a" is hex. A four-digit value with its top bit set comes back negative
            ' and is lifted into 0–65535, then divided by 7 with rounding, so "15" gives 21 and
            ' user 3.
            Dim intUserID As Integer = Val("&h" & Request.QueryString("a"))
            If intUserID < 0 Then intUserID = intUserID + 65536
            intUserID = intUserID / 7
            Dim hash() As Char = Request.QueryString("b").Trim.ToCharArray()
            ' Each decoded character needs two hex digits, so an odd length fails.
            If (hash.Length Mod 2) <> 0 Then
                Return False
            End If

            Dim strHash As String = ""
            Dim tmp As Object = 0
            For x As Object = 0 To hash.Length - 2 Step 2
                ' Offsets alternate by pair: pairs starting at 0, 4, 8… lose 9 and the others gain
                ' 9, so "6A58" gives 97, 97, i.e. "aa".
                If (x Mod 4) = 0 Then
                    tmp = Val("&h" & hash(x) & hash(x + 1)) - 9
                    strHash = strHash & Chr(tmp)
                Else
                    tmp = Val("&h" & hash(x) & hash(x + 1)) + 9
                    strHash = strHash & Chr(tmp)
                End If
            Next

            Dim strEmail As String = ""
            Dim dt As DataTable = Spread.Manager.UserM.dsGetUser(intUserID).Tables(0)
            ' Zero rows or several rows both fail the check.
            If dt.Rows.Count = 1 Then
                strEmail = CType(dt.Rows(0).Item("Email"), String)
            Else
                Return False
            End If

            If strHash = strEmail Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' The check runs again on postback, and the user number is then derived exactly as in
        ' verification.
        If Not verification() Then Exit Sub
        Dim intUserID As Integer = Val("&h" & Request.QueryString("a"))
        If intUserID < 0 Then intUserID = intUserID + 65536
        intUserID = intUserID / 7
        Spread.Manager.UserM.intUpdatePassword(intUserID, Spread.Web.SpreadSecurity.Encrypt(password1.Text))
        msg.Text = "Password renewal successful! You can now use your new password to login."
    End Sub

End Class
