Imports System.Web.Security
Imports Spread.Manager

''' <summary>
''' Step 1 of a campaign: its name and sender (one of the user's verified e-mails). Without
''' campaign_id it makes a new draft; with it, it renames the user's campaign.
''' </summary>
Partial Public Class AddCampaign_Create
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Status given to the campaign that intAddCampaign creates here; EmailM uses the same value
    ''' for its draft status.
    ''' </summary>
    Const intDraft As Integer = 2

    ''' <summary>
    ''' Target of the Previous button, set once on the first load from the HTTP referer or, without
    ''' one, the management page.
    ''' </summary>
    Protected WithEvents lbReferer As Label
    ''' <summary>
    ''' The campaign's stored name, filled by boolIsOwner; boolExist compares against it so keeping
    ''' the current name is not counted as a clash. For a new campaign it stays empty.
    ''' </summary>
    Protected WithEvents lbCurrentName As Label
    Protected WithEvents hlinkHome As HyperLink
    Protected WithEvents hlinkTemplate As HyperLink
    Protected WithEvents hlinkWhat As HyperLink
    Protected WithEvents hlinkWho As HyperLink
    Protected WithEvents hlinkWhen As HyperLink
    Protected WithEvents lbCampaign As Label
    Protected WithEvents tbCampaignName As TextBox
    Protected WithEvents RequiredFieldValidator1 As RequiredFieldValidator
    Protected WithEvents rowSender As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents ddlEmail As DropDownList
    Protected WithEvents lbExist As Label
    Protected WithEvents bPrevious As Button
    Protected WithEvents bNext As Button

    Private intUserID As Integer

    ''' <summary>
    ''' Without campaign_id the control prepares a new campaign; with it, it checks ownership and
    ''' sets up renaming. Both branches run only on the first load, so postbacks rely on view state.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim identity As System.Security.Principal.IIdentity = HttpContext.Current.User.Identity
        If identity.Name Is Nothing Or identity.Name = "" Then
            FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If
        intUserID = UserM.intGetUserID(identity.Name)

        If Not IsPostBack Then
            lbExist.Text = ""
            hlinkHome.NavigateUrl = "~/Management/Campaign/CampaignMgt.aspx"
            If String.IsNullOrEmpty(Request.QueryString("campaign_id")) Then
                lbCampaign.Text = "A New Campaign"
                ' The default name is the current time as day, short month name, year and 12-hour
                ' clock.
                tbCampaignName.Text = Now.ToString("dd MMM yyyy hh:mm tt")
                ' Links to later steps are hidden because no campaign ID exists yet.
                hlinkTemplate.Visible = False
                hlinkWhat.Visible = False
                hlinkWho.Visible = False
                hlinkWhen.Visible = False
                ddlEmail.DataSource = UserM.dsGetUserEmail(intUserID).Tables(0)
                ddlEmail.DataTextField = "user_email"
                ddlEmail.DataValueField = "user_email"
                ddlEmail.DataBind()
                ' With no verified address there is nothing to send from, so Next is disabled.
                If ddlEmail.Items.Count = 0 Then
                    lbExist.Text = "* Please verify an e-mail address first: a campaign is sent from a verified address."
                    bNext.Enabled = False
                End If
            Else
                Dim strID As String = Request.QueryString("campaign_id")
                If Not boolIsOwner(CInt(strID)) Then
                    FormsAuthentication.RedirectToLoginPage()
                    Response.End()
                End If
                ' Renaming keeps the stored sender, so the sender row is hidden.
                rowSender.Visible = False
                hlinkTemplate.NavigateUrl = "~/Management/Campaign/AddCampaignTemplate.aspx?campaign_id=" & strID
                hlinkWhat.NavigateUrl = "~/Management/Campaign/AddCampaignContent.aspx?campaign_id=" & strID
                hlinkWho.NavigateUrl = "~/Management/Campaign/EditCampaignWho.aspx?campaign_id=" & strID
                hlinkWhen.NavigateUrl = "~/Management/Campaign/AddCampaignWhen.aspx?campaign_id=" & strID
            End If
            lbReferer.Text = CStr(IIf(Request.ServerVariables("HTTP_REFERER") Is Nothing, hlinkHome.NavigateUrl, Request.ServerVariables("HTTP_REFERER")))
        End If
    End Sub

    ' Loads the name too; False when the campaign is another user's or missing.
    Private Function boolIsOwner(ByVal intCampaignID As Integer) As Boolean
        Dim dt As DataTable = EmailCampaignM.dsGetCampaign(intCampaignID).Tables(0)
        If dt.Rows.Count = 0 OrElse CInt(dt.Rows(0)("user_id")) <> intUserID Then Return False
        lbCampaign.Text = dt.Rows(0)("campaign_name").ToString
        lbCurrentName.Text = lbCampaign.Text
        ' Only the first load overwrites the textbox, so the call from bNext_Click on a postback
        ' keeps the name just typed.
        If Not IsPostBack Then tbCampaignName.Text = lbCampaign.Text
        Return True
    End Function

    ' Another of the user's campaigns (not deleted) has this name.
    Private Function boolExist(ByVal strName As String) As Boolean
        For Each dr As DataRow In EmailCampaignM.dsGetCampaign(strName, intUserID).Tables(0).Rows
            ' Any returned row whose name differs from lbCurrentName counts as a clash. Example:
            ' keeping the name A of campaign A, rows named A match and the result is False; for a
            ' new campaign lbCurrentName is empty, so any returned row gives True.
            If dr("campaign_name").ToString <> lbCurrentName.Text Then Return True
        Next
        Return False
    End Function

    Private Sub bNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bNext.Click
        ' Stops when any validator on the page, such as RequiredFieldValidator1, has failed.
        If Not Page.IsValid Then Exit Sub
        Dim strName As String = tbCampaignName.Text.Trim
        If boolExist(strName) Then
            lbExist.Text = "* This name has already been used."
            Exit Sub
        End If

        Dim intCampaignID As Integer
        If String.IsNullOrEmpty(Request.QueryString("campaign_id")) Then
            ' The chosen sender is checked again on the server at post time, not only by what the
            ' list offered.
            If Not UserM.isVerifiedEmail(intUserID, ddlEmail.SelectedValue) Then
                lbExist.Text = "* Please choose a verified e-mail address."
                Exit Sub
            End If
            ' The user's Name becomes the default from name.
            Dim strFrom As String = UserM.dsGetUser(intUserID).Tables(0).Rows(0)("Name").ToString
            ' Creates the draft with status intDraft, stamped Now twice, and returns its new ID
            ' for the redirect below.
            intCampaignID = EmailCampaignM.intAddCampaign(strName, ddlEmail.SelectedValue, strFrom, "", 1, "", "", "", "", Now, Now, intUserID, 0, 0, -1, intDraft)
        Else
            intCampaignID = CInt(Request.QueryString("campaign_id"))
            ' Ownership is checked again because the query string is read afresh on each postback.
            If Not boolIsOwner(intCampaignID) Then
                FormsAuthentication.RedirectToLoginPage()
                Exit Sub
            End If
            EmailCampaignM.intUpdateCampaignName(intCampaignID, strName, Now)
        End If
        ' Both paths continue to the template step with the campaign's ID.
        Response.Redirect("~/Management/Campaign/AddCampaignTemplate.aspx?campaign_id=" & intCampaignID)
    End Sub

    Private Sub bPrevious_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bPrevious.Click
        Response.Redirect(lbReferer.Text)
    End Sub

End Class
