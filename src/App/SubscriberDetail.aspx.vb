Imports System.Web.Security
Imports Spread.Manager

' ~/Management/Subscription/SubscriberDetail.aspx?sub_id=: shows one of the user's subscribers
' and saves changes to the address and details.
Public Class Management_Subscription_SubscriberDetail
    Inherits System.Web.UI.Page

    Protected WithEvents lbStatus As Label
    Protected WithEvents tbEmail As TextBox
    Protected WithEvents tbFirstName As TextBox
    Protected WithEvents tbMiddleName As TextBox
    Protected WithEvents tbLastName As TextBox
    Protected WithEvents tbJobTitle As TextBox
    Protected WithEvents tbCompanyName As TextBox
    Protected WithEvents tbHomePhone As TextBox
    Protected WithEvents tbAddress1 As TextBox
    Protected WithEvents tbAddress2 As TextBox
    Protected WithEvents tbAddress3 As TextBox
    Protected WithEvents tbCity As TextBox
    Protected WithEvents tbState As TextBox
    Protected WithEvents ddlCountry As DropDownList
    Protected WithEvents tbPostalCode As TextBox
    Protected WithEvents tbSubPostCode As TextBox
    Protected WithEvents tbCustomField1 As TextBox
    Protected WithEvents tbCustomField2 As TextBox
    Protected WithEvents tbCustomField3 As TextBox
    Protected WithEvents bSave As Button
    Protected WithEvents lbResult As Label

    ''' <summary>
    ''' Both IDs are set in Page_Load on every request. bSave_Click runs after Load, so it works on
    ''' the subscriber that passed the owner check.
    ''' </summary>
    Private intUserID As Integer
    Private intSubscriberID As Integer

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Val reads leading digits, for example "12abc" gives 12, and gives 0 for a missing value.
        ' An ID with no row fails the owner check below.
        intSubscriberID = CInt(Val(Request.QueryString("sub_id")))
        Dim dtSubscriber As DataTable = SubscriberM.dsGetSingleSubscriber(intSubscriberID).Tables(0)
        ' An anonymous visitor leaves intUserID at 0, which the check below rejects.
        If User.Identity.IsAuthenticated Then intUserID = UserM.intGetUserID(User.Identity.Name)
        ' Only the owner of the subscriber may see it.
        If dtSubscriber.Rows.Count = 0 OrElse intUserID = 0 OrElse CInt(dtSubscriber.Rows(0)("user_id")) <> intUserID Then
            FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If
        ' Clears the result label on each request, so an earlier message is not shown again.
        lbResult.Text = ""
        ' The form is filled only on the first load. On a postback the boxes keep what was typed,
        ' and that is what bSave_Click saves.
        If Not IsPostBack Then
            ddlCountry.DataSource = GeneralM.dsGetCountry()
            ddlCountry.DataBind()
            ' The blank entry with value "0" is inserted after binding, so it stays first in the
            ' list.
            ddlCountry.Items.Insert(0, New ListItem("", "0"))
            With dtSubscriber.Rows(0)
                lbStatus.Text = .Item("status").ToString()
                tbEmail.Text = .Item("subscriber_email").ToString()
                tbFirstName.Text = .Item("first_name").ToString()
                tbMiddleName.Text = .Item("middle_name").ToString()
                tbLastName.Text = .Item("last_name").ToString()
                tbJobTitle.Text = .Item("job_title").ToString()
                tbCompanyName.Text = .Item("company_name").ToString()
                tbHomePhone.Text = .Item("home_phone").ToString()
                tbAddress1.Text = .Item("address1").ToString()
                tbAddress2.Text = .Item("address2").ToString()
                tbAddress3.Text = .Item("address3").ToString()
                tbCity.Text = .Item("city").ToString()
                tbState.Text = .Item("state").ToString()
                ddlCountry.SelectedValue = .Item("country_id").ToString()
                tbPostalCode.Text = .Item("postal_code").ToString()
                tbSubPostCode.Text = .Item("sub_post_code").ToString()
                tbCustomField1.Text = .Item("custom_field1").ToString()
                tbCustomField2.Text = .Item("custom_field2").ToString()
                tbCustomField3.Text = .Item("custom_field3").ToString()
            End With
        End If
    End Sub

    Private Sub bSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bSave.Click
        ' The trimmed address is both validated and saved.
        Dim strEmail As String = tbEmail.Text.Trim()
        If Not EmailM.IsValidEmail(strEmail) Then
            lbResult.Text = "* Please enter a valid e-mail address."
        ElseIf SubscriberM.isEmailExist(intSubscriberID, strEmail, intUserID) Then
            lbResult.Text = "* Another subscriber already has this e-mail address."
        ElseIf SubscriberM.intUpdateSubscriberEmail(intSubscriberID, strEmail) < 0 OrElse
            SubscriberM.intUpdateSubscriberInfo(intSubscriberID, tbFirstName.Text.Trim(), tbMiddleName.Text.Trim(), tbLastName.Text.Trim(),
                tbJobTitle.Text.Trim(), tbCompanyName.Text.Trim(), tbHomePhone.Text.Trim(), tbAddress1.Text.Trim(), tbAddress2.Text.Trim(),
                tbAddress3.Text.Trim(), tbCity.Text.Trim(), tbState.Text.Trim(), CInt(ddlCountry.SelectedValue), tbPostalCode.Text.Trim(),
                tbSubPostCode.Text.Trim(), tbCustomField1.Text.Trim(), tbCustomField2.Text.Trim(), tbCustomField3.Text.Trim()) < 0 Then
            ' OrElse skips the details update when the e-mail update fails. If the e-mail update
            ' succeeds and the details update fails, the new address stays saved. Only negative
            ' results count as failure, and 0 counts as saved.
            lbResult.Text = "* The subscriber could not be saved."
        Else
            lbResult.Text = "The subscriber is saved."
        End If
    End Sub
End Class
