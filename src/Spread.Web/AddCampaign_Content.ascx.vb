Imports System.Web.Security
Imports Spread.Manager

''' <summary>
''' Step 3 of a campaign: sender e-mail (a verified one), from name, subject, content and
''' signature (typed, or one of the user's saved signatures). It keeps the Session values
''' CampaignContent, CampaignEmail and CampaignSignature that the preview page reads.
''' </summary>
Partial Public Class AddCampaign_Content
    Inherits System.Web.UI.UserControl

    Protected WithEvents lbReferer As Label
    Protected WithEvents hlinkName As HyperLink
    Protected WithEvents hlinkTemplate As HyperLink
    Protected WithEvents hlinkWho As HyperLink
    Protected WithEvents hlinkWhen As HyperLink
    Protected WithEvents hlinkHome As HyperLink
    Protected WithEvents lbCampaign As Label
    Protected WithEvents ddlEmail As DropDownList
    Protected WithEvents tbFrom As TextBox
    Protected WithEvents tbSubject As TextBox
    Protected WithEvents tbContent As TextBox
    Protected WithEvents ddlSignature As DropDownList
    Protected WithEvents tbSignature As TextBox
    Protected WithEvents tbSignatureName As TextBox
    Protected WithEvents bSaveSignature As Button
    Protected WithEvents hlinkPreview As HyperLink
    Protected WithEvents lbResult As Label
    Protected WithEvents bPrevious As Button
    Protected WithEvents bSave As Button
    Protected WithEvents bNext As Button

    ''' <summary>
    ''' Both IDs are set here on every request, before any click handler runs, so the handlers work
    ''' on the user and campaign that Page_Load checked.
    ''' </summary>
    Private intUserID As Integer
    Private intCampaignID As Integer

    ''' <summary>
    ''' Every request, postback or not, resolves the signed-in user, requires campaign_id and loads
    ''' that campaign; a missing row or another user's campaign sends the browser to the login page.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim identity As System.Security.Principal.IIdentity = HttpContext.Current.User.Identity
        If identity.Name Is Nothing Or identity.Name = "" Then
            FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If
        intUserID = UserM.intGetUserID(identity.Name)
        If String.IsNullOrEmpty(Request.QueryString("campaign_id")) Then
            Response.Redirect("~/Management/Campaign/CampaignMgt.aspx")
        End If
        ' CInt throws when campaign_id is not a number.
        intCampaignID = CInt(Request.QueryString("campaign_id"))
        Dim dt As DataTable = EmailCampaignM.dsGetCampaign(intCampaignID).Tables(0)
        If dt.Rows.Count = 0 OrElse CInt(dt.Rows(0)("user_id")) <> intUserID Then
            FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If
        ' Cleared on each request so a message shows only after the handler that set it.
        lbResult.Text = ""

        ' Fields are filled from the stored row only on the first GET; on postbacks they keep what
        ' the user posted.
        If Not IsPostBack Then
            Dim dr As DataRow = dt.Rows(0)
            lbCampaign.Text = dr("campaign_name").ToString
            hlinkName.NavigateUrl = "~/Management/Campaign/AddCampaign.aspx?campaign_id=" & intCampaignID
            hlinkTemplate.NavigateUrl = "~/Management/Campaign/AddCampaignTemplate.aspx?campaign_id=" & intCampaignID
            hlinkWho.NavigateUrl = "~/Management/Campaign/EditCampaignWho.aspx?campaign_id=" & intCampaignID
            hlinkWhen.NavigateUrl = "~/Management/Campaign/AddCampaignWhen.aspx?campaign_id=" & intCampaignID
            hlinkHome.NavigateUrl = "~/Management/Campaign/CampaignMgt.aspx"
            hlinkPreview.NavigateUrl = "~/AddCampaign/PreviewCampaign.aspx"
            ' Previous returns to the template step, kept in this label across postbacks.
            lbReferer.Text = hlinkTemplate.NavigateUrl

            ddlEmail.DataSource = UserM.dsGetUserEmail(intUserID).Tables(0)
            ddlEmail.DataTextField = "user_email"
            ddlEmail.DataValueField = "user_email"
            ddlEmail.DataBind()
            ' The stored sender is preselected only if it is still among the user's e-mails;
            ' otherwise the first item stays selected, and with an empty list SelectedValue is
            ' empty, which boolSave rejects.
            If ddlEmail.Items.FindByValue(dr("campaign_email").ToString) IsNot Nothing Then ddlEmail.SelectedValue = dr("campaign_email").ToString
            LoadSignatures()

            tbFrom.Text = dr("campaign_from").ToString
            tbSubject.Text = dr("campaign_subject").ToString
            tbContent.Text = dr("campaign_content").ToString
            tbSignature.Text = dr("campaign_signature").ToString
            ' Fills the Session right away so the preview link shows the stored content before any
            ' save.
            KeepForPreview()
        End If
    End Sub

    ''' <summary>
    ''' Names serve as both text and value; the placeholder at index 0 has an empty value, which
    ''' ddlSignature_SelectedIndexChanged ignores.
    ''' </summary>
    Private Sub LoadSignatures()
        ddlSignature.DataSource = UserM.dsGetUserSignature(intUserID).Tables(0)
        ddlSignature.DataTextField = "user_signature_name"
        ddlSignature.DataValueField = "user_signature_name"
        ddlSignature.DataBind()
        ddlSignature.Items.Insert(0, New ListItem("(saved signatures)", ""))
    End Sub

    ''' <summary>
    ''' Copies the form to the Session keys the preview page reads; called after the first load,
    ''' each successful save and each pick of a saved signature, so unsaved typing does not reach
    ''' the preview.
    ''' </summary>
    Private Sub KeepForPreview()
        Session("CampaignContent") = tbContent.Text
        Session("CampaignEmail") = ddlEmail.SelectedValue
        Session("CampaignSignature") = tbSignature.Text
    End Sub

    ''' <summary>
    ''' Shared by Save and Next: returns False with a message when no sender is chosen; otherwise it
    ''' rereads the campaign so format, coding, greeting and language are written back unchanged
    ''' while sender, from, subject, content and signature are replaced and the time is set to Now.
    ''' </summary>
    Private Function boolSave() As Boolean
        If ddlEmail.SelectedValue = "" Then
            lbResult.Text = "* Please verify an e-mail address first: a campaign is sent from a verified address."
            Return False
        End If
        ' Rows(0) is present because Page_Load checked the row earlier in this request.
        Dim dr As DataRow = EmailCampaignM.dsGetCampaign(intCampaignID).Tables(0).Rows(0)
        EmailCampaignM.intUpdateCampaignContent(intCampaignID, ddlEmail.SelectedValue, tbFrom.Text.Trim, tbSubject.Text.Trim, CInt(dr("text_format")), dr("text_coding").ToString, dr("campaign_greet").ToString, tbContent.Text, tbSignature.Text, Now, dr("language").ToString)
        KeepForPreview()
        Return True
    End Function

    Private Sub ddlSignature_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlSignature.SelectedIndexChanged
        If ddlSignature.SelectedValue = "" Then Exit Sub
        ' The saved text, element 0 of the returned array, replaces whatever was typed in the
        ' signature box.
        tbSignature.Text = UserM.strGetUserSignatureInfo(intUserID, ddlSignature.SelectedValue)(0)
        KeepForPreview()
    End Sub

    ''' <summary>
    ''' Stores the current signature text under the trimmed name together with the current sender; a
    ''' result of 0 or less is reported as a duplicate name, and on success the list is rebound and
    ''' the new entry selected by its name, which is also its value.
    ''' </summary>
    Private Sub bSaveSignature_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bSaveSignature.Click
        If tbSignatureName.Text.Trim = "" Then
            lbResult.Text = "* Please name the signature."
        ElseIf UserM.intAddUserSignature(intUserID, tbSignatureName.Text.Trim, tbSignature.Text, ddlEmail.SelectedValue) <= 0 Then
            lbResult.Text = "* A signature with this name exists already."
        Else
            LoadSignatures()
            ddlSignature.SelectedValue = tbSignatureName.Text.Trim
            lbResult.Text = "The signature is saved."
        End If
    End Sub

    Private Sub bSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bSave.Click
        If boolSave() Then lbResult.Text = "The content is saved."
    End Sub

    Private Sub bNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bNext.Click
        ' Moves on to the EditCampaignWho step only when the save went through; otherwise the
        ' message stays on this page.
        If boolSave() Then Response.Redirect(hlinkWho.NavigateUrl)
    End Sub

    Private Sub bPrevious_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bPrevious.Click
        Response.Redirect(lbReferer.Text)
    End Sub

End Class
