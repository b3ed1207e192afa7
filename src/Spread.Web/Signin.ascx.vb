Imports System.Configuration
Imports Spread.Manager

''' <summary>
''' The home page's sign-in box: signs a user in by e-mail and password, mails a renew link for
''' a forgotten password, and signs up a new trial user, who gets a verification mail.
''' </summary>
Public Class Signin
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Status given to every sign-up; EmailM uses the same value for its trial status.
    ''' </summary>
    Const intTrial As Integer = 4

    Protected WithEvents email As TextBox
    Protected WithEvents password As TextBox
    Protected WithEvents RememberCheckbox As CheckBox
    Protected WithEvents SigninBtn As Button
    Protected WithEvents ForgotBtn As LinkButton
    Protected WithEvents SignupName As TextBox
    Protected WithEvents SignupEmail As TextBox
    Protected WithEvents SignupPassword As TextBox
    Protected WithEvents SignupBtn As Button
    Protected WithEvents Message As Label

    Private Sub SigninBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SigninBtn.Click
        Dim accountSystem As New UsersDB()
        ' The password is encrypted before the lookup, and an empty result means no matching
        ' account.
        If accountSystem.Login(email.Text.Trim, SpreadSecurity.Encrypt(password.Text)) = "" Then
            Message.Text = "Login failed: wrong e-mail or password."
            Exit Sub
        End If

        UserM.LoginUser(email.Text.Trim, RememberCheckbox.Checked)
        ' The payment pages take the account from the session.
        Session("UserID") = UserM.intGetUserID(email.Text.Trim).ToString

        ' The user comes online in the list of his role, keyed by IP as UserM.LogoutUser expects.
        Dim roles As String() = accountSystem.GetRoles(email.Text.Trim)
        Dim listName As String = ""
        ' Admins come first: a user in both roles is listed only as an admin, and a user in
        ' neither is listed nowhere. The spreader role name comes from configuration.
        If Array.IndexOf(roles, "Admins") >= 0 Then
            listName = "AdminsOnline"
        ElseIf Array.IndexOf(roles, ConfigurationManager.AppSettings("Spreader_role")) >= 0 Then
            listName = "SpreadersOnline"
        End If
        If listName <> "" Then
            ' The lists live in Application state shared by all requests, so the read-modify-write
            ' is locked; a list is created on first use.
            Application.Lock()
            Dim usersList As UsersStatus = CType(Application(listName), UsersStatus)
            If usersList Is Nothing Then usersList = New UsersStatus()
            ' Entries are keyed by the client's IP; if that IP is listed already, no second entry
            ' is added, even for another e-mail.
            If usersList.IndexOf(Request.UserHostAddress) < 0 Then
                usersList.Add(New UsersStatus.UserStatus(Request.UserHostAddress, email.Text.Trim))
            End If
            Application(listName) = usersList
            Application.UnLock()
        End If

        ' Reloading the same URL renders the page again on a fresh request after sign-in.
        Response.Redirect(Request.RawUrl)
    End Sub

    Private Sub ForgotBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ForgotBtn.Click
        ' Uses the sign-in e-mail box; the renew mail goes to the address stored on the account
        ' row.
        Dim dt As DataTable = UserM.dsGetUser(email.Text.Trim).Tables(0)
        If dt.Rows.Count = 0 Then
            Message.Text = "No account uses this e-mail."
            Exit Sub
        End If
        EmailM.passwordEmail(CInt(dt.Rows(0)("UserID")), dt.Rows(0)("Email").ToString, dt.Rows(0)("Name").ToString)
        ' The typed e-mail is HTML-encoded because it is echoed into the label.
        Message.Text = "A link to renew your password was sent to " & Server.HtmlEncode(email.Text.Trim) & "."
    End Sub

    Private Sub SignupBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SignupBtn.Click
        Dim strEmail As String = SignupEmail.Text.Trim
        ' Or evaluates all three checks; any failing one stops the sign-up.
        If Not EmailM.IsValidEmail(strEmail) Or SignupName.Text.Trim = "" Or SignupPassword.Text = "" Then
            Message.Text = "Please give your name, a valid e-mail and a password."
            Exit Sub
        End If

        Dim intUserID As Integer = CInt(New UsersDB().AddUser(SignupName.Text.Trim, strEmail, SpreadSecurity.Encrypt(SignupPassword.Text), intTrial, Date.Now))
        ' A result of 0 or less from AddUser is reported as an e-mail already in use.
        If intUserID <= 0 Then
            Message.Text = "This e-mail is already taken."
            Exit Sub
        End If

        ' A new user spreads: he joins the spreader role.
        Dim rolesSystem As New RolesDB()
        Dim reader As SqlClient.SqlDataReader = rolesSystem.GetRoles()
        Dim intRoleID As Integer = -1
        ' All roles are scanned for the configured spreader name; when none matches, intRoleID
        ' stays -1 and no role is added, but the verification mail still goes out.
        While reader.Read()
            If reader("RoleName").ToString = ConfigurationManager.AppSettings("Spreader_role") Then intRoleID = CInt(reader("RoleID"))
        End While
        reader.Close()
        If intRoleID >= 0 Then rolesSystem.AddUserRole(intRoleID, intUserID)

        EmailM.verifyEmail(intUserID, strEmail, SignupName.Text.Trim)
        Message.Text = "Welcome! A mail to verify your e-mail was sent to " & Server.HtmlEncode(strEmail) & "."
    End Sub

End Class
