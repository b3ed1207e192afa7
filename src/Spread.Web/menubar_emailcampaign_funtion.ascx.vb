' Lists the signed-in user's email campaigns in a pageable, sortable DataGrid and lets the user
' filter them by status or by creation date range, pause, resume or delete checked rows, and open
' one for renaming. Every request resolves the user id in Page_Load. The first request also binds
' the default list, fills the date dropdowns and, for users with no sent or sending campaign,
' shows a tips table with three step markers. Labels carry state between postbacks: lbLastAction
' picks which search reruns, lbRow holds the sort column and lbSort the direction. Status actions,
' sorting, paging and page-size changes all go through LoadFilteredDataGrid, which repeats the
' last search with the new page and sort.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Security.FormsAuthentication
Imports Spread.Manager

Public Class MenuBar_EmailCampaign_Funtion
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Holds the sort direction that is appended to the sort column; dgEmailCampaign_SortCommand
    ''' flips it between "desc" and "asc", and while it is empty the DataView sorts ascending.
    ''' </summary>
    Protected WithEvents lbSort As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Names the search that last filled the grid; LoadFilteredDataGrid reruns the date search only
    ''' when it reads "SearchEmailCampaignByDate", and runs the status search otherwise, including
    ''' while it is still empty.
    ''' </summary>
    Protected WithEvents lbLastAction As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Holds the column of the last sort click; the action, paging and page-size handlers pass it
    ''' back so a reload keeps that order, and an empty value means no sort is applied.
    ''' </summary>
    Protected WithEvents lbRow As System.Web.UI.WebControls.Label
    Protected WithEvents lblStepVerify As System.Web.UI.WebControls.Label
    Protected WithEvents HyperLink4 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblStepSubscription As System.Web.UI.WebControls.Label
    Protected WithEvents hlinkSubscription As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblStepCampaign As System.Web.UI.WebControls.Label
    Protected WithEvents HyperLink5 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblStepSend As System.Web.UI.WebControls.Label
    Protected WithEvents lblStepGrow As System.Web.UI.WebControls.Label
    Protected WithEvents HyperLink2 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents Image1 As System.Web.UI.WebControls.Image
    Protected WithEvents HyperLink1 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents table_tips As System.Web.UI.HtmlControls.HtmlTable
    ''' <summary>
    ''' Its selected value must match one of the captions in the Select Case of
    ''' SearchEmailCampaignByStatus for a filter to be chosen.
    ''' </summary>
    Protected WithEvents ddlViewCampaign As System.Web.UI.WebControls.DropDownList
    Protected WithEvents rblDateRange As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents ddlDateRange As System.Web.UI.WebControls.DropDownList
    Protected WithEvents bPause As System.Web.UI.WebControls.Button
    Protected WithEvents bResume As System.Web.UI.WebControls.Button
    Protected WithEvents bDelete As System.Web.UI.WebControls.Button
    Protected WithEvents bRename As System.Web.UI.WebControls.Button
    Protected WithEvents lbError As System.Web.UI.WebControls.Label
    Protected WithEvents ddlStartDate As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlStartMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlStartYear As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlEndDate As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlEndMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlEndYear As System.Web.UI.WebControls.DropDownList
    Protected WithEvents bSearchByDateRange As System.Web.UI.WebControls.Button
    Protected WithEvents lbDate As System.Web.UI.WebControls.Label
    Protected WithEvents lbResult As System.Web.UI.WebControls.Label
    Protected WithEvents HyperLink3 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents UserAccount1 As Spread.Web.UserAccount
    ''' <summary>
    ''' Cells 1 and 4 of each row are read as the campaign id and the status text by
    ''' UpdateCheckedCampaigns and intSelectedCampaignID, and each row is looked up for an
    ''' HtmlInputCheckBox with id dgCheckbox.
    ''' </summary>
    Protected WithEvents dgEmailCampaign As System.Web.UI.WebControls.DataGrid
    Protected WithEvents bPause2 As System.Web.UI.WebControls.Button
    Protected WithEvents bResume2 As System.Web.UI.WebControls.Button
    Protected WithEvents bDelete2 As System.Web.UI.WebControls.Button
    Protected WithEvents bRename2 As System.Web.UI.WebControls.Button
    Protected WithEvents lbError2 As System.Web.UI.WebControls.Label
    Protected WithEvents Table2 As System.Web.UI.HtmlControls.HtmlTable
    ''' <summary>
    ''' Its value becomes the grid's page size, so each item value must parse as an integer.
    ''' </summary>
    Protected WithEvents ddlRecord As System.Web.UI.WebControls.DropDownList

#Region " WebApplication "


    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return Context.Profile
        End Get
    End Property


    ''' <summary>
    ''' Exposes the request's HttpApplication as the site's global_asax type, converting it
    ''' implicitly.
    ''' </summary>
    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return Context.ApplicationInstance
        End Get
    End Property

#End Region


#Region " Upgrade Support "
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
#End Region

    Protected WithEvents rbSearchSpecificDateRange As System.Web.UI.WebControls.RadioButton
    Protected WithEvents ddlSpecificDateRange As System.Web.UI.WebControls.DropDownList

    Protected WithEvents rbSearchDateRange As System.Web.UI.WebControls.RadioButton
    Protected WithEvents rbDateRange As System.Web.UI.WebControls.RadioButton
    Protected WithEvents rbSpecificDateRange As System.Web.UI.WebControls.RadioButton
#Region " Code Declaration "

    ''' <summary>
    ''' These are the status_id values stored for campaigns. They are used in RowFilter strings
    ''' and passed to intUpdateCampaignStatus. isNew compares against intSent and intSending.
    ''' </summary>
    Private intAllExceptDeleted As Integer = -2
    Private intError As Integer = -1
    Private intDeleted As Integer = 0
    Private intSent As Integer = 1
    Private intDraft As Integer = 2
    Private intPause As Integer = 3
    Private intSending As Integer = 4
    Private intWaiting As Integer = 5

#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

#Region " Page_Load "
    ''' <summary>
    ''' Set by Page_Load on every request, before any postback event handler runs, so every search
    ''' and update below reads the current user's id; it is not kept between requests.
    ''' </summary>
    Private Property intUserID() As Integer
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'load here every page, do the action

        Dim user As System.Security.Principal.IIdentity = HttpContext.Current.User.Identity
        ' An anonymous or unnamed identity is sent to the forms login page, and Response.End stops
        ' the request so nothing below runs without a user name.
        If user.Name Is Nothing Or user.Name = "" Then
            RedirectToLoginPage()
            Response.End()
        End If

        intUserID = Manager.UserM.intGetUserID(user.Name)


        ' Messages are cleared on each request so an error shows only in the response that
        ' produced it.
        lbError.Text = ""
        lbDate.Text = ""


        ' Setup runs once; later postbacks keep the grid, the dropdown items and the onclick
        ' attributes through view state.
        If Not IsPostBack Then
            ' The tips table appears only while the user has no sent or sending campaign.
            table_tips.Visible = isNew()

            EmbedJavascript()
            DisplayEmailCampaign()
            InitDdlDate()
            ' The summary label starts with the view dropdown's value; later handlers replace it
            ' with the selected item's text or with the date range.
            lbResult.Text = ddlViewCampaign.SelectedValue
            If isNew() Then
                ' Each step is finished when the first table returned for it has at least one
                ' row. isStepFinished is reset to False before the next step so one result cannot
                ' carry over.
                Dim isStepFinished As Boolean = False
                Dim tmpDs As DataSet
                tmpDs = Manager.UserM.dsGetUserEmail(intUserID)
                ' A Nothing result or one with no tables leaves the step unfinished.
                If Not tmpDs Is Nothing AndAlso tmpDs.Tables.Count > 0 Then
                    isStepFinished = (tmpDs.Tables(0).Rows.Count > 0)

                End If
                ApplyStepStyle(lblStepVerify, isStepFinished)


                isStepFinished = False

                'Email Campaign
                tmpDs = Manager.EmailCampaignM.dsGetSingleUserCampaign(intUserID)

                ' Any campaign row, whatever its status, marks the campaign step finished.
                If Not tmpDs Is Nothing AndAlso tmpDs.Tables.Count > 0 Then
                    isStepFinished = (tmpDs.Tables(0).Rows.Count > 0)
                End If

                ApplyStepStyle(lblStepCampaign, isStepFinished)

                isStepFinished = False


                ' Category
                tmpDs = Manager.CategoryM.dsGetCategory(intUserID)
                If Not tmpDs Is Nothing AndAlso tmpDs.Tables.Count > 0 Then
                    isStepFinished = (tmpDs.Tables(0).Rows.Count > 0)
                End If
                ApplyStepStyle(lblStepSubscription, isStepFinished)

                isStepFinished = False




            End If

        End If
        ' Both item captions are blanked on every request, so the radio list shows no text of its
        ' own; rblDateRange_SelectedIndexChanged still tells the items apart by their values.
        rblDateRange.Items(0).Text = ""
        rblDateRange.Items(1).Text = ""
    End Sub

    ''' <summary>
    ''' Returns True unless some campaign of the user has status sent or sending, and an empty table
    ''' also gives True. Example: rows with draft, pause and waiting give True, while one sent row
    ''' makes the loop return False at that row.
    ''' </summary>
    Private Function isNew() As Boolean
        Dim tmpDs As DataSet = Manager.EmailCampaignM.dsGetSingleUserCampaign(intUserID)

        If tmpDs.Tables.Count > 0 Then
            Dim dt As DataTable = tmpDs.Tables(0)
            If dt.Rows.Count > 0 Then
                For i As Integer = 0 To dt.Rows.Count - 1

                    If dt.Rows(i).Item("status_id") = intSent Or dt.Rows(i).Item("status_id") = intSending Then
                        Return False
                    End If
                Next

            End If
        End If
        Return True

    End Function
    ''' <summary>
    ''' The confirm result is returned from onclick, so choosing Cancel stops the browser from
    ''' posting back and the delete handler never runs.
    ''' </summary>
    Private Sub EmbedJavascript()
        bDelete.Attributes.Add("onclick", "return confirm('Are you sure to delete the Email Campaign(s)?');")
        bDelete2.Attributes.Add("onclick", "return confirm('Are you sure to delete the Email Campaign(s)?');")

    End Sub

    ''' <summary>
    ''' Default listing for the first request: every campaign except deleted ones, newest creation
    ''' date first, with the pager hidden when everything fits on one page.
    ''' </summary>
    Private Sub DisplayEmailCampaign()
        'Get Email Campaign based on logon user
        Dim dvShowCategory As New DataView
        With dvShowCategory
            .Table = Manager.EmailCampaignM.dsGetSingleUserCampaign(intUserID).Tables(0)
            .RowFilter = "status_id <> " & intDeleted.ToString
            .Sort = "cdate_created desc"
        End With

        'DataBind 
        dgEmailCampaign.DataSource = dvShowCategory
        dgEmailCampaign.DataBind()
        Paging()
    End Sub

    ''' <summary>
    ''' Reads PageCount, so it must run after DataBind; the pager shows only when the data needs two
    ''' or more pages.
    ''' </summary>
    Private Sub Paging()
        'no datarecord then no pager
        'create common function
        If dgEmailCampaign.PageCount <= 1 Then
            dgEmailCampaign.PagerStyle.Visible = False
        Else
            dgEmailCampaign.PagerStyle.Visible = True
        End If
    End Sub
#End Region

    'View Date Range
    Private Sub SearchEmailCampaignByDate(Optional ByVal intCurrentPage As Integer = 0, Optional ByVal strRowSorting As String = "cdate_created")
        ' Builds a half-open range from start up to but not including end, either from the preset
        ' dropdown or from the day, month and year dropdowns. It then keeps campaigns whose
        ' cdate_created falls in that range, sorts by strRowSorting plus lbSort and binds page
        ' intCurrentPage. With neither radio item selected, start and end both stay today, and the
        ' range error is shown.
        Try
            lbDate.Text = ""


            Dim searchStartSDT As Date = Date.Today
            Dim searchEndSDT As Date = Date.Today

            If rblDateRange.Items(0).Selected Then
                searchStartSDT = dGetStartingDate(ddlDateRange.SelectedValue)
                searchEndSDT = dGetEndDate(ddlDateRange.SelectedValue)
            ElseIf rblDateRange.Items(1).Selected Then

                ' Month items are inserted in calendar order, so index 0 (Jan) maps to month 1.
                Dim tmpStartMonth As Integer = ddlStartMonth.SelectedIndex + 1
                Dim tmpEndMonth As Integer = ddlEndMonth.SelectedIndex + 1
                ' A day that does not exist in the chosen month, such as 31 in a 30-day month,
                ' makes the Date constructor throw, and the Catch turns that into the invalid
                ' range message.
                searchStartSDT = New Date(CInt(ddlStartYear.SelectedValue), tmpStartMonth, CInt(ddlStartDate.SelectedValue))
                ' The end day is included: the search ends before the next day.
                searchEndSDT = New Date(CInt(ddlEndYear.SelectedValue), tmpEndMonth, CInt(ddlEndDate.SelectedValue)).AddDays(1)
            End If


            ' The end is exclusive, so a range holds at least one day when the start is before it.
            If searchStartSDT < searchEndSDT Then
                ' The label steps the exclusive end back one day: picking day 5 through day 9
                ' stores an end of day 10 and displays day 9.
                lbResult.Text = "From " & searchStartSDT.ToString("dd/MM/yyyy") & " to " & searchEndSDT.AddDays(-1).ToString("dd/MM/yyyy")
                Dim dvShowCategory As New DataView
                With dvShowCategory
                    .Table = Manager.EmailCampaignM.dsGetSingleUserCampaign(intUserID).Tables(0)
                    ' Only the creation date limits the rows here; deleted campaigns are not
                    ' filtered out.
                    .RowFilter = "cdate_created >= '" & searchStartSDT.ToString & "' and cdate_created < '" & searchEndSDT.ToString & "'"
                    If strRowSorting <> "" Then
                        ' strRowSorting is empty when a reload has no stored sort column, and the
                        ' new DataView then keeps the table's own row order.
                        .Sort = strRowSorting & " " & lbSort.Text
                    End If
                End With

                ' The page index is set before DataBind so the grid renders the requested page.
                dgEmailCampaign.CurrentPageIndex = intCurrentPage
                'DataBind 
                dgEmailCampaign.DataSource = dvShowCategory

                dgEmailCampaign.DataBind()
                Paging()
            Else
                lbDate.Text = "<br>The starting date should not larger than the end date."

            End If
        Catch ex As Exception
            ' Any exception, such as a non-numeric dropdown value or an impossible date, ends here
            ' and leaves the grid as it was.
            lbDate.Text = "<br>Please input a valid date range."
        End Try
    End Sub

    ''' <summary>
    ''' Maps a preset caption to the inclusive start of its range; dGetEndDate gives the matching
    ''' exclusive end, and unknown captions start where "All" does.
    ''' </summary>
    Private Function dGetStartingDate(ByVal strDate As String) As Date
        Select Case strDate
            Case "All"
                'return the 1st date in the program
                Return CDate("1/1/2005 00:00:00")
            Case "Today"
                Return Date.Today

            Case "Yesterday"
                Return Date.Today.AddDays(-1)

            Case "Last 7 Days"
                ' The range runs from seven days ago up to but not including today, because
                ' dGetEndDate returns today for this caption; "Last 30 Days" works the same way.
                Return Date.Today.AddDays(-7)

            Case "Last 30 Days"
                Return Date.Today.AddDays(-30)

            Case "Last Week"
                'not include this week, 
                'last week mean 7 days ago + week day
                Dim intWeekDay As Integer = (Date.Today.DayOfWeek + 6) Mod 7 + 1
                ' Weeks start on Monday: intWeekDay counts Monday as 1 and Sunday as 7. On a
                ' Wednesday the 10th (weekday 3) the result is the 1st, the Monday of the previous
                ' week, because -3 - 7 + 1 = -9 days.
                Return Date.Today.AddDays(-1 * intWeekDay - 7 + 1)
            Case "This Week"
                Dim intWeekDay As Integer = (Date.Today.DayOfWeek + 6) Mod 7 + 1 ' Monday 1 ... Sunday 7
                ' On a Wednesday the 10th this gives Monday the 8th, and dGetEndDate returns the
                ' 15th, so the range covers Monday through Sunday.
                Return Date.Today.AddDays(-1 * intWeekDay + 1)

            Case "Last Month"
                ' Starts on the first of the previous month; in January, AddMonths(-1) also moves
                ' the year back.
                Return New Date(Now.AddMonths(-1).Year, Now.AddMonths(-1).Month, 1)

            Case "This Month"
                Return New Date(Now.Year, Now.Month, 1)

            Case Else
                Return CDate("1/1/2005 00:00:00")

        End Select
    End Function


    ''' <summary>
    ''' Returns the exclusive end for the same caption passed to dGetStartingDate, so a row matches
    ''' when its creation time is before this value.
    ''' </summary>
    Private Function dGetEndDate(ByVal strDate As String) As Date
        Select Case strDate
            Case "All", "Today"
                ' Midnight at the start of tomorrow, so campaigns created at any time today fall
                ' inside the range.
                Return Date.Today.AddDays(1)

            Case "Yesterday", "Last 7 Days", "Last 30 Days"
                ' "Yesterday" therefore covers exactly one day, and the rolling ranges stop before
                ' today.
                Return Date.Today

            Case "Last Week"
                Dim intWeekDay As Integer = (Date.Today.DayOfWeek + 6) Mod 7 + 1 ' Monday 1 ... Sunday 7
                ' Monday of the current week; on Wednesday the 10th that is the 8th, so "Last
                ' Week" spans the 1st through the 7th.
                Return Date.Today.AddDays(-1 * intWeekDay + 1)
            Case "This Week"
                Dim intWeekDay As Integer = (Date.Today.DayOfWeek + 6) Mod 7 + 1 ' Monday 1 ... Sunday 7
                Return Date.Today.AddDays(-1 * intWeekDay + 7 + 1)

            Case "Last Month"
                ' "Last Month" ends at the first of the current month, and "This Month" ends at
                ' the first of the next month.
                Return New Date(Now.Year, Now.Month, 1)

            Case "This Month"
                Return New Date(Now.AddMonths(1).Year, Now.AddMonths(1).Month, 1)
            Case Else
                'all the last day also included
                Return Date.Today.AddDays(1)

        End Select

    End Function


    ''' <summary>
    ''' Handles both the preset dropdown change and the search button, then records the date search
    ''' so later paging, sorting and status actions repeat it.
    ''' </summary>
    Private Sub bSearchByDateRange_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlDateRange.SelectedIndexChanged, bSearchByDateRange.Click
        SearchEmailCampaignByDate()
        lbLastAction.Text = "SearchEmailCampaignByDate"

    End Sub
    'View Date Range


    Private Sub InitDdlDate()
        ' Fills the day, month and year dropdowns on first load; every month is offered days 1 to
        ' 31, and years run from 2005 through next year, the same earliest year the presets use.
        Dim i As Integer
        Dim strMonth() As String = New String() {"Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec"}
        For i = 1 To 31
            ddlStartDate.Items.Add(i.ToString)
            ddlEndDate.Items.Add(i.ToString)
        Next

        For i = 0 To 11
            ddlStartMonth.Items.Insert(i, strMonth(i))
            ddlEndMonth.Items.Insert(i, strMonth(i))
        Next

        For i = 2005 To Date.Today.AddYears(1).Year
            ddlStartYear.Items.Add(i.ToString)
            ddlEndYear.Items.Add(i.ToString)
        Next

    End Sub

    ''' <summary>
    ''' Reruns the status search with the creation-date column and the stored direction, shows the
    ''' selected item's text in the summary and marks the status search as the last action.
    ''' </summary>
    Private Sub ddlViewCampaign_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlViewCampaign.SelectedIndexChanged

        SearchEmailCampaignByStatus()
        lbResult.Text = ddlViewCampaign.SelectedItem.ToString
        lbLastAction.Text = "SearchEmailCampaignByStatus"
    End Sub

    ''' <summary>
    ''' Picks a RowFilter from the view caption: no filter for all, status_id not 0 for all but
    ''' deleted, or a single status_id. When no caption matches, the DataView is bound without a
    ''' table.
    ''' </summary>
    Private Sub SearchEmailCampaignByStatus(Optional ByVal intCurrentPage As Integer = 0, Optional ByVal strRowSorting As String = "cdate_created")
        Dim dvShowCategory As New DataView
        Dim strView As String = ddlViewCampaign.SelectedValue
        Select Case strView
            Case "View All Campaigns"
                With dvShowCategory
                    .Table = Manager.EmailCampaignM.dsGetSingleUserCampaign(intUserID).Tables(0)

                    If strRowSorting <> "" Then
                        .Sort = strRowSorting & " " & lbSort.Text
                    End If
                End With

            Case "View All But Deleted Campaigns"
                With dvShowCategory
                    .Table = Manager.EmailCampaignM.dsGetSingleUserCampaign(intUserID).Tables(0)
                    .RowFilter = "status_id <> " & intDeleted.ToString
                    If strRowSorting <> "" Then
                        .Sort = strRowSorting & " " & lbSort.Text
                    End If
                End With

            Case "View Sending Campaigns"
                With dvShowCategory
                    .Table = Manager.EmailCampaignM.dsGetSingleUserCampaign(intUserID).Tables(0)
                    .RowFilter = "status_id = " & intSending.ToString
                    If strRowSorting <> "" Then
                        .Sort = strRowSorting & " " & lbSort.Text
                    End If
                End With


            Case "View Waiting Campaigns"
                With dvShowCategory
                    .Table = Manager.EmailCampaignM.dsGetSingleUserCampaign(intUserID).Tables(0)
                    .RowFilter = "status_id = " & intWaiting.ToString
                    If strRowSorting <> "" Then
                        .Sort = strRowSorting & " " & lbSort.Text
                    End If
                End With

            Case "View Sent Campaigns"
                With dvShowCategory
                    .Table = Manager.EmailCampaignM.dsGetSingleUserCampaign(intUserID).Tables(0)
                    .RowFilter = "status_id = " & intSent.ToString
                    If strRowSorting <> "" Then
                        .Sort = strRowSorting & " " & lbSort.Text
                    End If
                End With


            Case "View Drafted Campaigns"
                With dvShowCategory
                    .Table = Manager.EmailCampaignM.dsGetSingleUserCampaign(intUserID).Tables(0)
                    .RowFilter = "status_id = " & intDraft.ToString
                    If strRowSorting <> "" Then
                        .Sort = strRowSorting & " " & lbSort.Text
                    End If
                End With
            Case "View Paused Campaigns"
                With dvShowCategory
                    .Table = Manager.EmailCampaignM.dsGetSingleUserCampaign(intUserID).Tables(0)
                    .RowFilter = "status_id = " & intPause.ToString
                    If strRowSorting <> "" Then
                        .Sort = strRowSorting & " " & lbSort.Text
                    End If
                End With
        End Select

        dgEmailCampaign.CurrentPageIndex = intCurrentPage
        'DataBind 
        dgEmailCampaign.DataSource = dvShowCategory
        dgEmailCampaign.DataBind()
        Paging()
    End Sub

    ''' <summary>
    ''' Walks only the rows on the current grid page. For each checked row it reads the id from cell
    ''' 1 and the displayed status text from cell 4, then applies the transition the table below
    ''' allows. Rows whose status does not allow the action are skipped without a message, and
    ''' callers reload the grid afterwards.
    ''' </summary>
    Private Sub UpdateCheckedCampaigns(ByVal strAction As String)
        Dim intRowCounting As Integer = 0
        Dim intCampaignID As Integer = 0
        Dim dgRow As DataGridItem
        Dim cbTmp As HtmlInputCheckBox
        Dim strCurrentStatus As String
        For Each dgRow In dgEmailCampaign.Items
            cbTmp = dgRow.FindControl("dgCheckbox")
            If Not cbTmp Is Nothing And cbTmp.Checked Then
                ' intRowCounting advances once per loop pass, so it indexes the same row as dgRow.
                intCampaignID = dgEmailCampaign.Items(intRowCounting).Cells(1).Text
                strCurrentStatus = dgEmailCampaign.Items(intRowCounting).Cells(4).Text
                Select Case strAction
                    Case "Pause"
                        '%%       Status  Pause     Resume    Delete     Rename
                        '%% Draft          no         no        yes        yes    No send button
                        '%% Deleted        no         no        no         no
                        '%% Sent           no         no        yes        no     No send button
                        '%% Sending        yes        no        yes        no
                        '%% Waiting        yes        no        yes        no
                        '%% Pause          no         yes       yes        no
                        'Pause only -- Waiting or sending to pause
                        If strCurrentStatus = "Waiting" Or strCurrentStatus = "Sending" Then
                            Manager.EmailCampaignM.intUpdateCampaignStatus(intCampaignID, intPause)
                        End If

                    Case "Resume"
                        'Resume only -- Pause to resume
                        If strCurrentStatus = "Pause" Then
                            ' Resuming puts the campaign back to waiting, not to sending.
                            Manager.EmailCampaignM.intUpdateCampaignStatus(intCampaignID, intWaiting)
                        End If

                    ' Sets status 0 whatever the current status is, so the row drops out of every
                    ' status view except "View All Campaigns", though the date search still shows
                    ' it.
                    Case "Delete" 'delete any status
                        Manager.EmailCampaignM.intUpdateCampaignStatus(intCampaignID, intDeleted)

                End Select

            End If
            intRowCounting += 1

        Next

    End Sub

    ''' <summary>
    ''' Applies the action, then reloads the last search at page 0 with the stored sort column so
    ''' the new statuses show.
    ''' </summary>
    Private Sub bPause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bPause.Click
        UpdateCheckedCampaigns("Pause")
        LoadFilteredDataGrid(0, lbRow.Text)
    End Sub

    Private Sub bResume_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bResume.Click
        UpdateCheckedCampaigns("Resume")
        LoadFilteredDataGrid(0, lbRow.Text)
    End Sub

    Private Sub bDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDelete.Click
        UpdateCheckedCampaigns("Delete")
        LoadFilteredDataGrid(0, lbRow.Text)
    End Sub

    ''' <summary>
    ''' Every click flips the direction, whichever column was clicked, and the reload stays on the
    ''' current page; starting from an empty direction, the first click gives desc.
    ''' </summary>
    Private Sub dgEmailCampaign_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgEmailCampaign.SortCommand
        lbRow.Text = e.SortExpression
        If lbSort.Text = "desc" Then
            lbSort.Text = "asc"
        Else
            lbSort.Text = "desc"
        End If

        LoadFilteredDataGrid(dgEmailCampaign.CurrentPageIndex, e.SortExpression)
        lbRow.Text = e.SortExpression
    End Sub

    Private Sub dgEmailCampaign_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgEmailCampaign.PageIndexChanged
        Dim intCurPageIdx As Integer = 0

        ' Accepts a NewPageIndex from 0 up to PageCount; any other value falls back to the first
        ' page.
        If e.NewPageIndex >= 0 And e.NewPageIndex <= dgEmailCampaign.PageCount Then
            intCurPageIdx = e.NewPageIndex
        End If


        LoadFilteredDataGrid(intCurPageIdx, lbRow.Text)

    End Sub

    ''' <summary>
    ''' Replays the search named by lbLastAction with the given page and sort column; an empty sort
    ''' column leaves the view unsorted.
    ''' </summary>
    Private Sub LoadFilteredDataGrid(Optional ByVal intCurrentPage As Integer = 0, Optional ByVal strRowSorting As String = "")
        If lbLastAction.Text = "SearchEmailCampaignByDate" Then
            SearchEmailCampaignByDate(intCurrentPage, strRowSorting)
        Else
            SearchEmailCampaignByStatus(intCurrentPage, strRowSorting)
        End If
        Paging()
    End Sub

    Private Sub ddlRecord_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlRecord.SelectedIndexChanged
        'must follow the order
        dgEmailCampaign.PageSize = CInt(ddlRecord.SelectedValue)

        ' The page size is set before rebinding so PageCount and the pager reflect it, and the
        ' grid goes back to page 0 because the old page index may no longer exist.
        LoadFilteredDataGrid(0, lbRow.Text)

    End Sub


    ''' <summary>
    ''' The preset choice enables only the preset dropdown and searches at once; the specific choice
    ''' enables the day, month and year dropdowns and the search button, then waits for a click.
    ''' </summary>
    Protected Sub rblDateRange_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rblDateRange.SelectedIndexChanged
        Dim strValue As String = rblDateRange.SelectedValue
        If strValue = "DateRange" Then
            ddlDateRange.Enabled = True
            ddlStartDate.Enabled = False
            ddlStartMonth.Enabled = False
            ddlStartYear.Enabled = False
            ddlEndDate.Enabled = False
            ddlEndMonth.Enabled = False
            ddlEndYear.Enabled = False
            bSearchByDateRange.Enabled = False

            SearchEmailCampaignByDate()
            lbLastAction.Text = "SearchEmailCampaignByDate"
        ElseIf rblDateRange.SelectedValue = "SpecificDateRange" Then
            ddlDateRange.Enabled = False
            ddlStartDate.Enabled = True
            ddlStartMonth.Enabled = True
            ddlStartYear.Enabled = True
            ddlEndDate.Enabled = True
            ddlEndMonth.Enabled = True
            ddlEndYear.Enabled = True
            bSearchByDateRange.Enabled = True
        End If

    End Sub


    ''' <summary>
    ''' The lower button set repeats the upper handlers: update the checked rows, then reload at
    ''' page 0.
    ''' </summary>
    Protected Sub bPause2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bPause2.Click
        UpdateCheckedCampaigns("Pause")
        LoadFilteredDataGrid(0, lbRow.Text)
    End Sub

    Protected Sub bResume2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bResume2.Click
        UpdateCheckedCampaigns("Resume")
        LoadFilteredDataGrid(0, lbRow.Text)
    End Sub

    Protected Sub bDelete2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDelete2.Click
        UpdateCheckedCampaigns("Delete")
        LoadFilteredDataGrid(0, lbRow.Text)
    End Sub

    Protected Sub bRename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bRename.Click
        ' A positive id opens the campaign editor with that id in the query string, -1 means more
        ' than one row was checked, and -2 marks a sent campaign.
        Dim intCampaignID As Integer = intSelectedCampaignID()

        If intCampaignID > 0 Then
            Response.Redirect("~/Management/Campaign/AddCampaign.aspx?campaign_id=" & intCampaignID.ToString)
        ElseIf intCampaignID = -1 Then
            lbError.Text = "* Select 1 campaign only."
        Else
            lbError.Text = "* Cannot rename sent campaign."
        End If
    End Sub

    ''' <summary>
    ''' Scans checked rows in grid order. A second checked row returns -1 before its status is read,
    ''' a sent first row returns -2 at once, and otherwise the id of the single checked row is
    ''' returned. Example: rows two and five checked with row two sent gives -2; with only row five
    ''' sent it gives -1.
    ''' </summary>
    Private Function intSelectedCampaignID() As Integer
        'return the camapign id
        'if csmp_st_id = sent, return error

        Dim intRowCounting As Integer = 0
        Dim intCampaignID As Integer = 0
        Dim dgRow As DataGridItem
        Dim cbTmp As HtmlInputCheckBox
        Dim strStatus As String = ""

        Dim blStatus As Boolean = False
        For Each dgRow In dgEmailCampaign.Items
            cbTmp = dgRow.FindControl("dgCheckbox")
            If Not cbTmp Is Nothing And cbTmp.Checked Then
                intCampaignID = dgEmailCampaign.Items(intRowCounting).Cells(1).Text
                strStatus = dgEmailCampaign.Items(intRowCounting).Cells(4).Text ' 4 is status
                If blStatus Then
                    Return -1
                End If
                If strStatus = "Sent" Then
                    Return -2
                End If
                blStatus = True

            End If

            intRowCounting += 1
        Next
        Return intCampaignID

    End Function

    ''' <summary>
    ''' Same as bRename_Click, but messages go to the lower error label.
    ''' </summary>
    Protected Sub bRename2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bRename2.Click
        Dim intCampaignID As Integer = intSelectedCampaignID()

        If intCampaignID > 0 Then
            Response.Redirect("~/Management/Campaign/AddCampaign.aspx?campaign_id=" & intCampaignID.ToString)
        ElseIf intCampaignID = -1 Then
            lbError2.Text = "* Select 1 campaign only."
        Else
            lbError2.Text = "* Cannot rename sent campaign."
        End If
    End Sub

    'If dgEmaCampaign count 20, paging at the bottom
    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' Counts only the items on the current page, so the lower table shows when a page holds 20
        ' or more rows.
        If dgEmailCampaign.Items.Count >= 20 Then
            Table2.Visible = True
        Else
            Table2.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Sets both the CSS class and a ballot-box glyph, so the step shows as checked or empty.
    ''' </summary>
    Private Sub ApplyStepStyle(ByVal label As Label, ByVal isFinished As Boolean)
        'Mark as finished if it has record in db
        'Otherwise mark it as not finished
        If isFinished Then
            label.CssClass = "stepFinished"
            label.Text = "☑"
        Else
            label.CssClass = "stepNotFinished"
            label.Text = "☐"
        End If

    End Sub
End Class
