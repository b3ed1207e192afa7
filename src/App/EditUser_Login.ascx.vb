Imports Spread.Manager
Imports Spread.Web

''' <summary>
''' The signed-in user's account details and e-mail (edituser.aspx): saves them through
''' UserM.intUpdateUser and mails a verification link for the e-mail on request.
''' </summary>
Public Class EditUser_Login
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' The text boxes from tbName through tbPostalCode, with ddlCountry, match the columns LoadUser
    ''' reads and the arguments bSave_Click passes to UserM.intUpdateUser.
    ''' </summary>
    Protected WithEvents tbName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbEmail As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lbVerified As Global.System.Web.UI.WebControls.Label
    Protected WithEvents tbFirstName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbMiddleName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbLastName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbJobTitle As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbCompany As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbPhone As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbFax As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbWebAddress As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbAddress1 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbAddress2 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbAddress3 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbCity As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbState As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbPostalCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlCountry As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents bSave As Global.System.Web.UI.WebControls.Button
    Protected WithEvents bVerify As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lbResult As Global.System.Web.UI.WebControls.Label

    ''' <summary>
    ''' This ID is set on every request from the signed-in login name, and LoadUser, bSave_Click and
    ''' bVerify_Click all act on it.
    ''' </summary>
    Private intUserID As Integer

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Load runs before button click events, so this line runs first on a postback and the
        ' handlers find the ID already set.
        intUserID = UserM.intGetUserID(Context.User.Identity.Name)
        If Not IsPostBack Then
            ddlCountry.DataSource = GeneralM.dsGetCountry()
            ddlCountry.DataTextField = "country"
            ddlCountry.DataValueField = "country_id"
            ddlCountry.DataBind()
            ' The blank entry with value "0" is inserted after DataBind, so it stays first. It
            ' stays selected when the user's country is not in the list, and bSave_Click then
            ' sends 0.
            ddlCountry.Items.Insert(0, New ListItem("", "0"))
            LoadUser()
        End If
    End Sub

    Private Sub LoadUser()
        ' The boxes are filled from each returned row, so with several rows the last one wins.
        ' With no rows the boxes stay empty.
        For Each dr As DataRow In UserM.dsGetUser(intUserID).Tables(0).Rows
            tbName.Text = dr("Name").ToString
            tbEmail.Text = dr("Email").ToString
            tbFirstName.Text = dr("first_name").ToString
            tbMiddleName.Text = dr("middle_name").ToString
            tbLastName.Text = dr("last_name").ToString
            tbJobTitle.Text = dr("job_title").ToString
            tbCompany.Text = dr("company_name").ToString
            tbPhone.Text = dr("telephone_no").ToString
            tbFax.Text = dr("fax").ToString
            tbWebAddress.Text = dr("web_address").ToString
            tbAddress1.Text = dr("address1").ToString
            tbAddress2.Text = dr("address2").ToString
            tbAddress3.Text = dr("address3").ToString
            tbCity.Text = dr("city").ToString
            tbState.Text = dr("international_state").ToString
            tbPostalCode.Text = dr("zip_postal_code").ToString
            ' The country is chosen only when its ID is in the list, because setting SelectedValue
            ' to an absent value would throw. A null or unknown country_id leaves the blank entry
            ' chosen.
            If ddlCountry.Items.FindByValue(dr("country_id").ToString) IsNot Nothing Then ddlCountry.SelectedValue = dr("country_id").ToString
        Next
        ' Runs after the loop, so it checks the address just loaded into tbEmail.
        lbVerified.Text = If(UserM.isVerifiedEmail(intUserID, tbEmail.Text), "verified", "not verified")
    End Sub

    Private Sub bSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bSave.Click
        Dim strEmail As String = tbEmail.Text.Trim
        ' Or evaluates both sides, so IsValidEmail runs even when the name is blank. Either
        ' failure stops before anything is written.
        If tbName.Text.Trim = "" Or Not EmailM.IsValidEmail(strEmail) Then
            lbResult.Text = "Please give your name and a valid e-mail."
            Exit Sub
        End If
        ' Only a result above 0 counts as saved. The e-mail and name are sent trimmed, while the
        ' other fields are sent as typed.
        If UserM.intUpdateUser(intUserID, tbFirstName.Text, tbLastName.Text, tbCompany.Text, tbPhone.Text, tbWebAddress.Text, tbAddress1.Text, tbAddress2.Text, tbAddress3.Text, tbCity.Text, tbState.Text, tbPostalCode.Text, CInt(ddlCountry.SelectedValue), tbFax.Text, tbJobTitle.Text, tbMiddleName.Text, strEmail, tbName.Text.Trim) > 0 Then
            ' The e-mail is the login name: a changed one needs a new sign-in cookie.
            If strEmail <> Context.User.Identity.Name Then SpreadSecurity.SignIn(strEmail, False)
            lbResult.Text = "Your details were saved."
            ' This is checked again against the new address, because a changed e-mail can have a
            ' different verified state.
            lbVerified.Text = If(UserM.isVerifiedEmail(intUserID, strEmail), "verified", "not verified")
        Else
            ' Zero and negative results both land here.
            lbResult.Text = "Your details could not be saved (is the e-mail used by another account?)."
        End If
    End Sub

    Private Sub bVerify_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bVerify.Click
        ' The address comes from the stored row, not from tbEmail, so an edited but unsaved
        ' address is not the one mailed.
        For Each dr As DataRow In UserM.dsGetUser(intUserID).Tables(0).Rows
            EmailM.verifyEmail(intUserID, dr("Email").ToString, dr("Name").ToString)
            ' HtmlEncode makes the address show as text in the label rather than as markup.
            lbResult.Text = "A mail to verify your e-mail was sent to " & Server.HtmlEncode(dr("Email").ToString) & "."
        Next
    End Sub

End Class
