Imports System.Data
Imports System.Security.Principal
Imports System.Web.Security
Imports System.Web.HttpContext
Imports System.Net.Mail
Imports System.Configuration.ConfigurationManager

Imports Spread.Manager

Partial Public Class AddCampaign_When
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Implements the final scheduling step of a campaign wizard as a user control. On the first
    ''' load it checks the signed-in user, points the wizard links at the campaign from the query
    ''' string, and restores the campaign's recurrence and status into the form. It also fills the
    ''' date dropdowns. On Send, the account status and campaign ownership are checked, then
    ''' SendCampaign validates the chosen time, subscriptions and content before marking the
    ''' campaign Waiting with its schedule and repeat interval and mailing a copy. The handlers
    ''' share intUserID, which Page_Load sets on every request, and TBdays, which always carries the
    ''' repeat interval in days that SendCampaign and ccEmail read (-1 when sending once).
    ''' </summary>
    Private Const intError As Integer = -1 ' Error'
    Private Const intDeleted As Integer = 0 ' deleted'
    Private Const intSent As Integer = 1 ' sent'
    Private Const intDraft As Integer = 2 ' Draft'
    Private Const intPause As Integer = 3 ' Pause'
    Private Const intSending As Integer = 4 ' sending'
    Private Const intWaiting As Integer = 5 ' waiting'

    ''' <summary>
    ''' Account status codes matched against UserM status_id in LoadUser and bSend_Click. They reuse
    ''' numbers from the campaign codes above, so intActive equals intSent and intTrial equals
    ''' intSending, and isSubscriptionExist also compares CC_status_id with intActive.
    ''' </summary>
    Private Const intActive As Integer = 1  'Active'
    Private Const intTrial As Integer = 4  'Trial'
    Private Const intExpired As Integer = 2  'Expired'
    Private Const intHold As Integer = 6  'Hold'

    ''' <summary>
    ''' Set by Page_Load before any button or list handler runs, since control events fire after
    ''' Load. Ownership checks and status lookups depend on this.
    ''' </summary>
    Private _intUserID As Integer

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Property intUserID() As Integer
        Get
            Return _intUserID
        End Get

        Set(ByVal Value As Integer)
            _intUserID = Value
        End Set
    End Property

    ''' <summary>
    ''' Messages and the go-back link are cleared on every request. Form values are filled only on
    ''' the first GET, and later postbacks rely on view state to keep them.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim identity As IIdentity = Current.User.Identity
            ' An empty user name sends the request to the forms login page, and Response.End stops
            ' it there so no campaign data is read.
            If identity.Name Is Nothing Or identity.Name = "" Then
                FormsAuthentication.RedirectToLoginPage()
                Response.End()
            End If

            intUserID = UserM.intGetUserID(identity.Name) 'get userid from username
            lbResult.Text = ""
            lbDateError.Text = ""
            hlGoBack.Visible = False

            ' The custom-days box starts hidden; LoadCampaign shows it again when the stored
            ' interval is not in the list.
            If Not IsPostBack Then
                TBdays.Visible = False
                LBDays.Visible = False

                LoadUser()

                ' Without campaign_id the user goes back to the management page. A non-numeric id
                ' makes CInt throw, which is reported by the Catch below.
                If Not String.IsNullOrEmpty(Request.QueryString("campaign_id")) = True Then
                    Dim intCampaignID As Integer = CInt(Request.QueryString("campaign_id"))

                    'nav url
                    hlinkName.NavigateUrl = "~/Management/Campaign/AddCampaign.aspx?campaign_id=" & intCampaignID
                    hlinkTemplate.NavigateUrl = "~/Management/Campaign/AddCampaignTemplate.aspx?campaign_id=" & intCampaignID
                    hlinkWhat.NavigateUrl = "~/Management/Campaign/AddCampaignContent.aspx?campaign_id=" & intCampaignID
                    hlinkWho.NavigateUrl = "~/Management/Campaign/EditCampaignWho.aspx?campaign_id=" & intCampaignID
                    hlinkWhat2.NavigateUrl = "~/Management/Campaign/AddCampaignContent.aspx?campaign_id=" & intCampaignID
                    hlinkWho2.NavigateUrl = "~/Management/Campaign/EditCampaignWho.aspx?campaign_id=" & intCampaignID
                    hlinkHome.NavigateUrl = "~/Management/Campaign/CampaignMgt.aspx"

                    ' Keeps the page to return to in a label so it survives postbacks through view
                    ' state. When the browser sends no referrer, it falls back to the who-step
                    ' link.
                    lbReferer.Text = IIf(Not Request.ServerVariables("HTTP_REFERER") Is Nothing, Request.ServerVariables("HTTP_REFERER"), hlinkWho.NavigateUrl)
                    ' LoadCampaign also redirects non-owners to login before any campaign detail
                    ' is shown.
                    LoadCampaign(intCampaignID)
                    InitDdlDate()
                Else
                    Response.Redirect("~/Management/Campaign/CampaignMgt.aspx")
                End If
            End If
        Catch ex As Exception
            ' Any failure during load writes a notice at the top of the response, with the
            ' exception text HTML-encoded.
            Response.Write("Error occurred, please refresh this page to retry or report to us at <a href=mailto:support@mailhost.example>support@mailhost.example</a>.<br>" & Server.HtmlEncode(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Takes the status of the last row returned for the user. Zero rows leave 0, so no trial note
    ''' appears; only 4 (trial) shows the warning.
    ''' </summary>
    Private Sub LoadUser()
        Dim ds As DataSet = UserM.dsGetUser(intUserID)
        Dim dt As DataTable = ds.Tables(0)
        Dim intStatusID As Integer = 0, dr As DataRow

        For Each dr In dt.Rows
            intStatusID = dr("status_id")
        Next
        If intStatusID = 4 Then 'Tial
            lbWarning.Text = "<p><b>Note: Reasonable Spread Trial Version</b> allow you to send the top <font color='red'>100</font> subscribers among subscriptions." _
                & "To spread to more subscribers, please activate for Reasonable Spread.</p>"
            lbWarning.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Copies each campaign row into the form, redirecting to login if the row's user_id is not the
    ''' current user. A regular_interval of "-1" means send once. Any other value is a day count
    ''' that is selected in ddlRegularInterval when it is one of its items, otherwise the Catch
    ''' switches the list to "n" and shows the raw number in TBdays, e.g. a stored "10" not in the
    ''' list gives "n" and TBdays "10".
    ''' </summary>
    Private Sub LoadCampaign(ByVal intCampaignID As Integer)
        Dim ds As DataSet = EmailCampaignM.dsGetCampaign(intCampaignID)
        Dim dt As DataTable = ds.Tables(0)
        Dim dr As DataRow, intStatusID As Integer = 0
        Dim dSchedule As DateTime = Date.Now
        For Each dr In dt.Rows
            If intUserID <> dr("user_id") Then FormsAuthentication.RedirectToLoginPage() : Response.End()

            lbCampaign.Text = dr("campaign_name").ToString
            Select Case dr("regular_interval").ToString
                Case Is = "-1"
                    RBOnce.Checked = True
                    RBPreplan.Checked = False
                Case Else
                    Try
                        RBOnce.Checked = False
                        RBPreplan.Checked = True
                        ddlRegularInterval.SelectedValue = dr("regular_interval").ToString
                        ' Setting SelectedValue to a value the list lacks can throw, or leave a
                        ' different selection; both cases end in the Catch.
                        If ddlRegularInterval.SelectedValue <> dr("regular_interval").ToString Then
                            Throw New Exception
                        End If
                        ' Send reads the days from TBdays.
                        TBdays.Text = ddlRegularInterval.SelectedValue
                    Catch ex As Exception
                        ddlRegularInterval.SelectedValue = "n"
                        TBdays.Visible = True
                        TBdays.Text = dr("regular_interval").ToString
                        LBDays.Visible = True
                        RangeValidator1.Visible = True
                        RequiredFieldValidator1.Visible = True
                    End Try
            End Select

            ' Status and schedule come from the last row. Only waiting, sending, paused and
            ' deleted write a message; any other status leaves lbSchedule as it was.
            intStatusID = dr("status_id")
            dSchedule = dr("schedule")
        Next
        If intStatusID = intWaiting Then
            lbSchedule.Text = "The campaign will be sent on " & dSchedule.ToString
        ElseIf intStatusID = intSending Then
            lbSchedule.Text = "The campaign is being send now."
        ElseIf intStatusID = intPause Then
            lbSchedule.Text = "The campaign has been paused."
        ElseIf intStatusID = intDeleted Then
            lbSchedule.Text = "The campaign has been deleted."
        End If
    End Sub

    ''' <summary>
    ''' Reading Items(0) throws when ddlDay is empty, and that exception is what triggers filling
    ''' all five lists, so a populated ddlDay leaves them untouched. Days run 1 to 31 for every
    ''' month, years from the current one through ten years ahead (11 entries), and hours and
    ''' minutes as two-digit text.
    ''' </summary>
    Private Sub InitDdlDate()
        Try
            Dim i As String = ddlDay.Items(0).Value 'if there is a value << wull throw exeption and init

        Catch ex As Exception
            Dim strMonth() As String = {"Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec"}
            Dim i As Integer = 0

            For i = 1 To 31
                ddlDay.Items.Add(i)
            Next
            ' The day number becomes text such as "7", matching the item text added from the
            ' integer.
            ddlDay.SelectedValue = Date.Now.Day
            For i = 0 To 11
                ddlMonth.Items.Insert(i, strMonth(i))
            Next
            ' Item index 0 to 11 stands for months 1 to 12; dCustomizeDate adds 1 to SelectedIndex
            ' to get the month back.
            ddlMonth.SelectedIndex = Date.Now.Month - 1
            For i = Date.Now.Year To Date.Now.AddYears(10).Year
                ddlYear.Items.Add(i)
            Next

            For i = 0 To 23
                If i < 10 Then
                    ddlHour.Items.Add("0" & i)
                Else
                    ddlHour.Items.Add(i)
                End If
            Next
            For i = 0 To 59
                If i < 10 Then
                    ddlMin.Items.Add("0" & i)
                Else
                    ddlMin.Items.Add(i)
                End If
            Next
        End Try
    End Sub

    ''' <summary>
    ''' The day, month, year, hour and minute pickers are shown only for "Customize...", the one
    ''' choice dSchedule reads them for.
    ''' </summary>
    Private Sub ddlWhen_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlWhen.SelectedIndexChanged
        lbDateError.Text = ""
        If ddlWhen.SelectedValue = "Customize..." Then
            ddlDay.Visible = True
            ddlMonth.Visible = True
            ddlYear.Visible = True
            lbTime.Visible = True
            ddlHour.Visible = True
            ddlMin.Visible = True
        Else
            ddlDay.Visible = False
            ddlMonth.Visible = False
            ddlYear.Visible = False
            lbTime.Visible = False
            ddlHour.Visible = False
            ddlMin.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Maps the ddlWhen item value to a time relative to now, so each Case must match the item
    ''' value exactly. An unknown value falls back to now. AddMonths keeps the date valid: "After 1
    ''' month" from 31 January gives the last day of February.
    ''' </summary>
    Private Function dSchedule() As DateTime
        Select Case ddlWhen.SelectedValue
            Case "Now"
                Return DateTime.Now
            Case "After an hour"
                Return DateTime.Now.AddHours(1)
            Case "After 3 hours"
                Return DateTime.Now.AddHours(3)
            Case "After 6 hours"
                Return DateTime.Now.AddHours(6)
            Case "Tomorrow"
                Return DateTime.Now.AddDays(1)
            Case "The day after tomorrow"
                Return DateTime.Now.AddDays(2)
            Case "After 1 week"
                Return DateTime.Now.AddDays(7)
            Case "After 2 weeks"
                Return DateTime.Now.AddDays(14)
            Case "After 1 month"
                Return DateTime.Now.AddMonths(1)
            Case "After 3 months"
                Return DateTime.Now.AddMonths(3)
            Case "After 6 months"
                Return DateTime.Now.AddMonths(6)
            Case "After 1 year"
                Return DateTime.Now.AddYears(1)
            Case "Customize..."
                Return dCustomizeDate()
            Case Else
                Return DateTime.Now
        End Select
    End Function

    ''' <summary>
    ''' Builds the chosen time from the five lists. Hour text such as "09" converts to 9. Because
    ''' every month offers day 31, a choice like 31 February makes the DateTime constructor throw,
    ''' which SendCampaign reports as "Select a correct date".
    ''' </summary>
    Private Function dCustomizeDate() As DateTime
        Dim iDay As Integer = ddlDay.SelectedValue, strDate As String, iMonth As Integer = ddlMonth.SelectedIndex + 1, iYear As Integer = ddlYear.SelectedValue
        Dim iHour As Integer, iMinute As Integer

        iHour = ddlHour.SelectedValue
        iMinute = ddlMin.SelectedValue
        Dim dt As New DateTime(iYear, iMonth, iDay, iHour, iMinute, 0)

        strDate = iMonth.ToString & "/" & iDay.ToString & "/" & iYear.ToString & " " & iHour.ToString & ":" & iMinute.ToString & ":00"
        Return dt
    End Function

    ''' <summary>
    ''' Uses the last row's status. Sent (1) or sending (4) count as established, and SendCampaign
    ''' then leaves the campaign's status and schedule unchanged.
    ''' </summary>
    Private Function isCampaignEstablished(ByVal intCampaignID) As Boolean
        Dim ds As DataSet = EmailCampaignM.dsGetCampaign(intCampaignID)
        Dim dt As DataTable = ds.Tables(0)
        Dim dr As DataRow, intStatusID As Integer = 0
        For Each dr In dt.Rows
            intStatusID = dr("status_id")
        Next
        If intStatusID = intSent Or intStatusID = intSending Then   'check if campaign status is sent or sending
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Removes the campaign's category-subscriber links through EmailCampaignM.
    ''' </summary>
    Private Sub ResetCampaign(ByVal intCampaignID As Integer)
        EmailCampaignM.intDeleteCampaignCategorySubscriber(intCampaignID)   'delete all subscriptions campaignCategory
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order: repeat days, scheduled time, the past-time check, active
    ''' subscriptions, required content, already sent. Each earlier failure stops the later steps,
    ''' and subscription or content failures set the campaign back to Draft. intDays stays -1 for a
    ''' one-off send and otherwise comes from TBdays.
    ''' </summary>
    Private Sub SendCampaign(ByVal intCampaignID As Integer)
        Try
            Dim dt As DateTime = DateTime.Now, intDays As Integer = -1
            ' A non-numeric TBdays fails this conversion and lands in the Catch below.
            If RBPreplan.Checked = True Then intDays = TBdays.Text

            dt = dSchedule() 'check selected date

            ' "Now" is read a moment before this check, and a custom date has whole minutes.
            If dt < Date.Now.AddMinutes(-1) Then
                ' For example, a custom 10:00 picked at 10:00:40 passes against the bound
                ' 09:59:40, while 09:59 would be rejected.
                lbDateError.Text = "<br>* You cannot create a campaign with date earlier than now."
            Else
                If isSubscriptionExist(intCampaignID) Then 'check if the subscription is exist
                    If isCampaignValid(intCampaignID) = True Then   'email, from, subject content is not null
                        If isCampaignEstablished(intCampaignID) = True Then
                            'Else , just do nothing
                        Else
                            ' Status is written before the schedule, and ccEmail re-reads the
                            ' campaign afterwards so the copy shows the new schedule.
                            EmailCampaignM.intUpdateCampaignStatus(intCampaignID, intWaiting)  'update email_campaign status
                            EmailCampaignM.intUpdateCampaignSchedule(intCampaignID, dt, intDays)

                            lbResult.Text = "The campaign is ready to send."
                            ccEmail(intCampaignID) 'cc email
                        End If

                        ' The go-back link appears both when the campaign is queued and when it
                        ' was already sent or sending.
                        visibleHyperLink()  'back to campaign screen
                    Else    'campaign is not valid, display the error msg to alert user
                        EmailCampaignM.intUpdateCampaignStatus(intCampaignID, intDraft)
                        lbResult.Text = "Please edit <a href='" & Page.ResolveUrl("~/Management/Campaign/") & "AddCampaignContent.aspx?campaign_id=" & intCampaignID.ToString & "'>Campagin</a> before spreading the campaign. The campaign is saved as Draft"
                    End If
                Else    'subscription is not exist, update status as draft, display eror to alert user
                    EmailCampaignM.intUpdateCampaignStatus(intCampaignID, intDraft)
                    lbResult.Text = "Please add <a href='" & Page.ResolveUrl("~/Management/Campaign/") & "EditCampaignWho.aspx?campaign_id=" & intCampaignID.ToString & "'>Subscriptions</a> before spreading the campaign. The campaign is saved as Draft."
                End If
            End If
        Catch ex As Exception 'provide def datetime.now
            ' Any exception in the block, including data-layer calls, is shown as a date error
            ' with the encoded exception text.
            lbDateError.Text = "<br>* Select a correct date."
            Response.Write(Server.HtmlEncode(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Returns False as soon as any row has an empty email, from, subject or content. Null fields
    ''' convert to empty text through ToString. A campaign with no rows returns True.
    ''' </summary>
    Private Function isCampaignValid(ByVal intCampaignID As Integer) As Boolean
        Dim ds As DataSet = EmailCampaignM.dsGetCampaign(intCampaignID)
        Dim dt As DataTable = ds.Tables(0)
        Dim dr As DataRow

        For Each dr In dt.Rows
            If dr("campaign_email").ToString = Nothing Or dr("campaign_email").ToString = "" Then
                Return False    'return if email is null
            ElseIf dr("campaign_from").ToString = Nothing Or dr("campaign_from").ToString = "" Then
                Return False    'return if from is null
            ElseIf dr("campaign_subject").ToString = Nothing Or dr("campaign_subject").ToString = "" Then
                Return False    'return if subject is null
            ElseIf dr("campaign_content").ToString = Nothing Or dr("campaign_content").ToString = "" Then
                Return False    'return if content is null
            End If
        Next
        Return True
    End Function

#Region "Click Event: Previous/Save As Draft/Send "
    ''' <summary>
    ''' Returns to the page recorded on first load in lbReferer.
    ''' </summary>
    Protected Sub bPrevious_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bPrevious.Click
        Response.Redirect(lbReferer.Text)
    End Sub

    ''' <summary>
    ''' Ownership is checked again because campaign_id is read from the query string on each
    ''' postback. Status becomes Draft whatever it was before; the stored schedule and interval are
    ''' not changed.
    ''' </summary>
    Protected Sub bSaveAsDraft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSaveAsDraft.Click
        hlGoBack.Visible = False
        Dim dt As DateTime = DateTime.Now

        Dim intCampaignID As Integer = CInt(Request.QueryString("campaign_id"))
        If Not isCampaignOwner(intCampaignID) Then
            FormsAuthentication.RedirectToLoginPage()
            Return
        End If

        EmailCampaignM.intUpdateCampaignStatus(intCampaignID, intDraft)
        LoadCampaign(intCampaignID) 'reload campaign schedule data
        lbResult.Text = "The campaign has been saved as draft."
        visibleHyperLink()
    End Sub

    Protected Sub bSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSend.Click
        ' Validators hidden by the interval handlers do not check TBdays, so validation only
        ' applies to custom preplanned days.
        If Page.IsValid Then
            hlGoBack.Visible = False
            ' Trial or active accounts send; expired or hold accounts go to the payment page with
            ' UserID in session. Status 0 shows the deleted message, and any other status does
            ' nothing. With no user row, intGetUserStatusID gives 2, which leads to payment.
            Select Case intGetUserStatusID(intUserID)
                Case intTrial, intActive
                    Dim intCampaignID As Integer
                    intCampaignID = CInt(Request.QueryString("campaign_id"))
                    If Not isCampaignOwner(intCampaignID) Then
                        FormsAuthentication.RedirectToLoginPage()
                        Return
                    End If

                    SendCampaign(intCampaignID) 'send campaign
                    ' Reloading refreshes lbSchedule to show the new waiting time or status.
                    LoadCampaign(intCampaignID)
                Case intExpired, intHold
                    Session("UserID") = intUserID.ToString
                    Response.Redirect("~/DesktopModules/Spread/SpreadPayment.aspx")
                Case intDeleted
                    lbResult.Text = "Your account has been deleted. Please contact admin in order to active the account again."
            End Select
        End If
    End Sub

    Protected Sub visibleHyperLink()
        hlGoBack.NavigateUrl = "~/Management/Campaign/CampaignMgt.aspx"
        hlGoBack.Visible = True
    End Sub

    ''' <summary>
    ''' False if any returned row belongs to another user; no rows gives True.
    ''' </summary>
    Private Function isCampaignOwner(ByVal intCampaignID As Integer) As Boolean
        Dim dt As DataTable = EmailCampaignM.dsGetCampaign(intCampaignID).Tables(0)
        Dim dr As DataRow
        For Each dr In dt.Rows
            If intUserID <> dr("user_id") Then Return False
        Next
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Defaults to 2 (expired) when the user has no row; otherwise it uses the last row's status.
    ''' </summary>
    Private Function intGetUserStatusID(ByVal intUserID) As Integer
        Dim ds As DataSet = UserM.dsGetUser(intUserID)
        Dim dt As DataTable = ds.Tables(0)
        Dim dr As DataRow, intStatusID As Integer = 2   '2: Expired
        For Each dr In dt.Rows
            intStatusID = dr("status_id")
        Next
        Return intStatusID
    End Function

    ''' <summary>
    ''' Gives the last row's total_subscriber value, or 0 when there are no rows.
    ''' </summary>
    Private Function intTotalSubscriber(ByVal intUserID As Integer)
        Dim ds As DataSet = SubscriberM.dsGetTotalSubscriber(intUserID)
        Dim dt As DataTable = ds.Tables(0)
        Dim dr As DataRow, intSubscriber As Integer = 0
        For Each dr In dt.Rows
            intSubscriber = dr("total_subscriber")
        Next
        Return intSubscriber
    End Function

    ''' <summary>
    ''' True when at least one of the campaign's category rows has CC_status_id 1 (the active code);
    ''' otherwise False.
    ''' </summary>
    Private Function isSubscriptionExist(ByVal intCampaignID As Integer)
        Dim ds As DataSet = EmailCampaignM.dsGetCategory(intCampaignID)
        Dim dt As DataTable = ds.Tables(0)
        Dim dr As DataRow
        For Each dr In dt.Rows
            If dr("CC_status_id") = intActive Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' For "n" the box is cleared for typing, and the validators apply only when preplanned sending
    ''' is chosen. For a listed interval TBdays mirrors the selected value, because SendCampaign and
    ''' ccEmail read the days from TBdays and not from the list.
    ''' </summary>
    Protected Sub ddlRegularInterval_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlRegularInterval.SelectedIndexChanged
        If ddlRegularInterval.SelectedValue = "n" Then
            TBdays.Text = ""
            TBdays.Visible = True
            LBDays.Visible = True
            If RBPreplan.Checked Then
                RangeValidator1.Visible = True
                RequiredFieldValidator1.Visible = True
            Else
                RangeValidator1.Visible = False
                RequiredFieldValidator1.Visible = False
            End If
        Else
            RangeValidator1.Visible = False
            RequiredFieldValidator1.Visible = False
            TBdays.Text = ddlRegularInterval.SelectedValue
            TBdays.Visible = False
            LBDays.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Builds an HTML summary from the last campaign row: id, name, user, schedule, interval and
    ''' content. It sends this through EmailM using the campaign's from and email fields and the
    ''' "cc" app setting. Nothing is sent when that setting is empty.
    ''' </summary>
    Private Sub ccEmail(ByVal intCampaignID)
        Dim ds As dataset = EmailCampaignM.dsGetCampaign(intCampaignID), intDay As Integer = -1
        Dim dt As datatable, dr As DataRow
        Dim strHTML As String = "", strCampaignEmail As String = "", strCampaignContent As String = ""
        Dim strCampaignHTML As String = "", strSchedule As String = "", strRegularInterval As String = ""
        Dim strCampaignText As String = "", strSendVia As String = ""
        Dim strCampaignName As String = "", strEmail As String = "", strFrom As String = ""

        dt = ds.Tables(0)

        If RBPreplan.Checked = True Then intDay = TBdays.Text

        For Each dr In dt.Rows
            strHTML = "<p>Campaign(ID: " & dr("campaign_id") & "):" & dr("campaign_name").ToString & "<br>"
            strSendVia = "User ID: " & dr("user_id").ToString & "<br>"
            strCampaignName = "<CC from Spread>" & dr("campaign_subject").ToString
            strEmail = dr("campaign_email").ToString
            strFrom = dr("campaign_from").ToString
            strSchedule = "Schedule at " & dr("schedule").ToString & "<br>"
            strRegularInterval = "Campaign is sent "
            If intDay = -1 Then
                strRegularInterval = strRegularInterval & "for once only.</p>"
            Else
                ' The wording uses the visible label of the selected interval item, so with "n" it
                ' is that item's label rather than the number typed in TBdays.
                strRegularInterval = strRegularInterval & ddlRegularInterval.SelectedItem.Text & " after subscriber subscribe.</p>"
            End If
            strCampaignEmail = strHTML & strSendVia & strSchedule & strRegularInterval & dr("campaign_content").ToString
        Next
        If Not String.IsNullOrEmpty(AppSettings("cc")) Then
            EmailM.intSendEmail(strFrom, strEmail, AppSettings("cc"), strCampaignName, strCampaignEmail)
        End If
    End Sub

    ''' <summary>
    ''' Handles both radio buttons. Sending once hides the day validators. Preplanned sending shows
    ''' them only for a custom "n" interval and otherwise copies the listed value into TBdays.
    ''' </summary>
    Protected Sub RBOnce_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RBOnce.CheckedChanged, RBPreplan.CheckedChanged
        If RBOnce.Checked Then
            RequiredFieldValidator1.Visible = False
            RangeValidator1.Visible = False
        Else
            If ddlRegularInterval.SelectedValue = "n" Then
                RequiredFieldValidator1.Visible = True
                RangeValidator1.Visible = True
            Else
                TBdays.Text = ddlRegularInterval.SelectedValue
                RequiredFieldValidator1.Visible = False
                RangeValidator1.Visible = False
            End If
        End If
    End Sub
End Class
