' The subscriber's details form after subscribing or confirming:
' SubscribeFormDetail.aspx?SubID=&re=&type=subscribe|pending&redirect=, then SuccessfulSubscribe.
Public Class SubscribeFormDetail
    Inherits System.Web.UI.Page

    Protected WithEvents tbFirstName As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbMiddleName As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbLastName As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbJobTitle As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbCompanyName As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbHomePhone As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbAddress1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbAddress2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbAddress3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbCity As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbState As System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlCountry As System.Web.UI.WebControls.DropDownList
    Protected WithEvents tbPostalCode As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbSubPostCode As System.Web.UI.WebControls.TextBox
    Protected WithEvents bSave As System.Web.UI.WebControls.Button
    Protected WithEvents hlSkip As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lbResult As System.Web.UI.WebControls.Label

    Private intSubscriberID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' This check runs on every request, postbacks included, and Page_Load runs before
        ' bSave_Click. The click handler therefore always sees a parsed SubID that names an
        ' existing subscriber.
        If Not Integer.TryParse(Request.QueryString("SubID"), intSubscriberID) _
            OrElse SubscriberM.dsGetSingleSubscriber(intSubscriberID).Tables(0).Rows.Count = 0 Then
            Response.Redirect("InvalidPage.aspx")
        End If
        ' The country list is bound only once. On postback view state restores its items and the
        ' selection that bSave_Click reads.
        If Not IsPostBack Then
            ddlCountry.DataSource = GeneralM.dsGetCountry()
            ddlCountry.DataTextField = "country"
            ddlCountry.DataValueField = "country_id"
            ddlCountry.DataBind()
            ' Skipping leads to the same SuccessfulSubscribe URL that a successful save redirects
            ' to, so both routes pass on identical parameters.
            hlSkip.NavigateUrl = strSuccessfulUrl()
        End If
    End Sub

    Protected Sub bSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bSave.Click
        ' Only a negative result counts as failure, and zero or more redirects onward. CInt on
        ' SelectedValue relies on country_id values being numeric.
        If SubscriberM.intUpdateSubscriberInfo(intSubscriberID, tbFirstName.Text.Trim, tbMiddleName.Text.Trim, tbLastName.Text.Trim, _
            tbJobTitle.Text.Trim, tbCompanyName.Text.Trim, tbHomePhone.Text.Trim, tbAddress1.Text.Trim, tbAddress2.Text.Trim, _
            tbAddress3.Text.Trim, tbCity.Text.Trim, tbState.Text.Trim, CInt(ddlCountry.SelectedValue), tbPostalCode.Text.Trim, _
            tbSubPostCode.Text.Trim) < 0 Then
            lbResult.Text = "Sorry, your details could not be saved."
        Else
            Response.Redirect(strSuccessfulUrl())
        End If
    End Sub

    ' SuccessfulSubscribe.aspx with this page's SubID, re, type and redirect
    Private Function strSuccessfulUrl() As String
        ' Each incoming value is URL-encoded again before it is passed on. For example, a re of "a
        ' b" is sent as a+b.
        Return "SuccessfulSubscribe.aspx?SubID=" & intSubscriberID & "&re=" & Server.UrlEncode(Request.QueryString("re")) & _
            "&type=" & Server.UrlEncode(Request.QueryString("type")) & "&redirect=" & Server.UrlEncode(Request.QueryString("redirect"))
    End Function

End Class
