Imports Spread.Manager
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.Security
Imports System.Text.RegularExpressions

Partial Class DesktopModules_Spread_ViewCampaign
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Set in Page_Load from the signed-in name before any loader or click handler reads it; every
    ''' ownership check and lookup in this page compares against it.
    ''' </summary>
    Private Property intUserID() As Integer

    ''' <summary>
    ''' Reads the query string on every access. A missing or empty campaign_id sends the user to the
    ''' login page and ends the response, and a non-numeric value makes CInt throw.
    ''' </summary>
    Private ReadOnly Property intCampaignID() As Integer
        Get
            If String.IsNullOrEmpty(Request.QueryString("campaign_id")) Then
                FormsAuthentication.RedirectToLoginPage()
                Response.End()
            Else
                Return CInt(Request.QueryString("campaign_id"))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Loads run only on the first request. Any exception, including the ownership failures thrown
    ''' by loadCampaign, is caught and its HTML-encoded message is written to the response.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim _identity As System.Security.Principal.IIdentity
        Dim copyMatch As Match
        Try
            _identity = HttpContext.Current.User.Identity
            If String.IsNullOrEmpty(_identity.Name) Then FormsAuthentication.RedirectToLoginPage() : Response.End()

            'populate user id
            intUserID = UserM.intGetUserID(_identity.Name)

            If Not IsPostBack Then
                loadCampaign()
                loadReport()
                loadSubscription()
                loadHyperLink()
            End If

            Dim copyNumber As String
            Dim copyNumberStart As Integer
            '_______find out a possible campaign name (first load only: Copy reads the typed name)
            If Not IsPostBack Then
            ' Proposes the next copy name. For "Spring (2)" the group is "2" at index 8, so
            ' Substring(0, 7) keeps "Spring " and the result is "Spring (3)". A name with no
            ' trailing number, such as "Spring", becomes "Spring (1)".
            copyMatch = Regex.Match(TBCampaign.Text, "^.*\((?<copies>\d+)\)$", RegexOptions.IgnoreCase)
            If (copyMatch.Success) Then
                copyNumber = copyMatch.Groups("copies").Value
                copyNumberStart = copyMatch.Groups("copies").Index
                TCampaignName.Text = TBCampaign.Text.Substring(0, copyNumberStart - 1) + "(" + CStr(CDbl(copyNumber) + 1) + ")"
            Else
                TCampaignName.Text = TBCampaign.Text + " (1)"
            End If
            End If

            ' An unset width defaults to 120 pixels before the length test below.
            If TCampaignName.Width.IsEmpty Then TCampaignName.Width = New Unit(120)

            ' Widens the box only when about 8 pixels per character would overflow it. A
            ' 20-character name gives 160 > 120, so the width becomes 140 pixels.
            If (TCampaignName.Text.Length * 8 > TCampaignName.Width.Value) Then
                TCampaignName.Width = New Unit(TCampaignName.Text.Length * 7, UnitType.Pixel)
            End If

        Catch ex As Exception
            Response.Write(Server.HtmlEncode(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Throws when no row comes back or the row's user_id differs from the signed-in user. The page
    ''' then shows only the caught message.
    ''' </summary>
    Private Sub loadCampaign()
        Dim dt As DataTable = EmailCampaignM.dsGetCampaign(intCampaignID).Tables(0)
        If dt.Rows.Count > 0 Then
            Dim row As DataRow = dt.Rows(0)
            If intUserID <> row("user_id") Then Throw New Exception

            TBCampaign.Text = row("campaign_name")
            Lhtml.Text = row("campaign_content")
            lbSubject.Text = row("campaign_subject")
            ' Shows the sender name in bold followed by the address in angle brackets, which are
            ' written as HTML entities.
            lbEmail.Text = String.Format("<strong>{0}</strong> &lt;{1}&gt;", row("campaign_from"), row("campaign_email"))
        Else
            Throw New Exception
        End If
    End Sub

    Private Sub loadReport()
        Dim dv As New DataView()
        ' Fetches all tracking rows for the user, and the row filter then keeps only this
        ' campaign.
        dv.Table = TrackingM.dsGetCampaign(intUserID).Tables(0)
        dv.RowFilter = "campaign_id = " & intCampaignID

        gvReport.DataSource = dv
        gvReport.DataBind()
    End Sub

    Private Sub loadSubscription()
        Dim dv As New DataView(EmailCampaignM.dsGetCategory(intCampaignID).Tables(0))
        ' Keeps only category rows whose status id is 1.
        dv.RowFilter = "CC_status_id = " & 1

        gvSubscription.DataSource = dv
        gvSubscription.DataBind()
    End Sub

    Protected Sub create_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles create.Click
        Dim strCampaignName As String
        Dim intCopyCampaignID As Integer
        strCampaignName = TCampaignName.Text.Trim()
        If Not String.IsNullOrEmpty(strCampaignName) Then
            ' Ownership is checked again here because loadCampaign runs only on the first load,
            ' not on this postback.
            If Not isCampaignOwner() Then
                LBmsg.Text = "Error Occured, please try again."
                LBmsg.Visible = True
            ElseIf isCampaignExist(strCampaignName) Then
                LBmsg.Text = "* This name has already been used."
                LBmsg.Visible = True
            Else
                ' A result of -1 means the copy failed. Any other value is the new campaign's id,
                ' which is passed to the content page.
                intCopyCampaignID = EmailCampaignM.intCopyCampaign(strCampaignName, intCampaignID)
                If intCopyCampaignID <> -1 Then
                    Response.Redirect("~/Management/Campaign/AddCampaignContent.aspx?campaign_id=" + CStr(intCopyCampaignID))
                Else
                    LBmsg.Text = "Error Occured, please try again."
                    LBmsg.Visible = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False when there is no row or user_id is DBNull, so a missing owner never matches.
    ''' </summary>
    Private Function isCampaignOwner() As Boolean
        Dim dt As DataTable = EmailCampaignM.dsGetCampaign(intCampaignID).Tables(0)
        If dt.Rows.Count = 0 Then Return False
        Dim row As DataRow = dt.Rows(0)
        If IsDBNull(row("user_id")) Then Return False
        Return intUserID = CInt(row("user_id"))
    End Function

    Private Function isCampaignExist(ByVal strCampaignName As String) As Boolean
        ' Any row with this name for the same user counts as a clash.
        Dim ds As DataSet = EmailCampaignM.dsGetCampaign(strCampaignName, intUserID)


        Dim dt As DataTable = ds.Tables(0)
        If dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub loadHyperLink()
        HLback.NavigateUrl = "~/Management/Campaign/CampaignMgt.aspx"
    End Sub

End Class
