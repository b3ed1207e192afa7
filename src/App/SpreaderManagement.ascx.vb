' Admin control that lists users from Manager.UserM.dsGetUser in a paged, sortable GridView and
' changes the status of the rows that are ticked. Each search filters a fresh DataView over the
' same table, either by status, by registration date range or by a name/email substring, and binds
' it to gvSpreader. Three labels carry state across postbacks: lbLastAction holds the last search
' kind, lbRow the sort column and lbSort the direction. LoadSpreader replays the last search after
' paging, sorting, page-size changes and status updates. Page_Load turns away anyone who is not in
' the Admins role or has an empty name.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Security.Principal
Imports System.Web.Security
Imports Spread

Public Class admin_Spread_SpreaderManagement
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Built up on every load by appending the AdminsOnline and then SpreadersOnline application
    ''' values, with no separator between them.
    ''' </summary>
    Public AllUsers As String = ""

    ''' <summary>
    ''' lbSort, lbRow and lbLastAction are used as state holders: sort direction ("asc"/"desc"),
    ''' sort column, and "ByStatus"/"ByDate"/"ByText".
    ''' </summary>
    Protected WithEvents lbSort As System.Web.UI.WebControls.Label
    Protected WithEvents lbRow As System.Web.UI.WebControls.Label
    Protected WithEvents lbLastAction As System.Web.UI.WebControls.Label

    Protected WithEvents ddlSpreader As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DateControl1 As DesktopModules_Spread_DateControl
    Protected WithEvents tbSpreader As System.Web.UI.WebControls.TextBox


    Protected WithEvents bSearch As System.Web.UI.WebControls.Button
    Protected WithEvents bSearchDate As System.Web.UI.WebControls.Button
    Protected WithEvents lbDate As System.Web.UI.WebControls.Label

    Protected WithEvents bActive As System.Web.UI.WebControls.Button
    Protected WithEvents bHold As System.Web.UI.WebControls.Button
    Protected WithEvents bTrial As System.Web.UI.WebControls.Button
    Protected WithEvents bExpire As System.Web.UI.WebControls.Button
    Protected WithEvents bDelete As System.Web.UI.WebControls.Button
    Protected WithEvents gvSpreader As System.Web.UI.WebControls.GridView
    Protected WithEvents bActive2 As System.Web.UI.WebControls.Button
    Protected WithEvents bHold2 As System.Web.UI.WebControls.Button
    Protected WithEvents bTrial2 As System.Web.UI.WebControls.Button
    Protected WithEvents bExpire2 As System.Web.UI.WebControls.Button
    Protected WithEvents bDelete2 As System.Web.UI.WebControls.Button
    Protected WithEvents TABLE2 As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents ddlRecord As System.Web.UI.WebControls.DropDownList

    ''' <summary>
    ''' Status codes compared against the status_id column in row filters and passed to
    ''' intUpdateUserStatus.
    ''' </summary>
    Private Const intDeleted As Integer = 0
    Private Const intActive As Integer = 1
    Private Const intExpired As Integer = 2
    Private Const intTrial As Integer = 4
    Private Const intHold As Integer = 6

    '####################################################
    'load page
    '####################################################
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Response.End stops the request after the redirect, so nothing below runs for a user who
        ' is not an admin.
        If Not HttpContext.Current.User.IsInRole("Admins") Then
            FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If

        Dim objIdentity As IIdentity
        objIdentity = HttpContext.Current.User.Identity
        If (objIdentity.Name Is Nothing Or objIdentity.Name = "") Then
            FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If

        ' Only the first load binds the default status view; on postbacks the grid is rebound by
        ' the event handlers.
        If Not Page.IsPostBack Then
            SearchSpreaderByStatus(0, "UserID")
        End If
        If Application("AdminsOnline") IsNot Nothing Then
            AllUsers += Application("AdminsOnline").ToString
        End If

        If Application("SpreadersOnline") IsNot Nothing Then
            AllUsers += Application("SpreadersOnline").ToString
        End If

    End Sub

    ''' <summary>
    ''' Reruns whichever search set lbLastAction most recently. An empty or unknown value falls back
    ''' to the status search, which also matches the initial load.
    ''' </summary>
    Private Sub LoadSpreader(Optional ByVal intCurrentPage As Integer = 0, Optional ByVal strRowSorting As String = "UserID")
        If lbLastAction.Text = "ByStatus" Then
            SearchSpreaderByStatus(intCurrentPage, strRowSorting)
        ElseIf lbLastAction.Text = "ByDate" Then
            SearchSpreaderByDate(intCurrentPage, strRowSorting)
        ElseIf lbLastAction.Text = "ByText" Then
            SearchSpreader(intCurrentPage, strRowSorting)
        Else
            SearchSpreaderByStatus(intCurrentPage, strRowSorting)
        End If
    End Sub

    Protected Sub bSearchDate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bSearchDate.Click

        ' The search runs before lbLastAction is set, but both happen in the same postback, so
        ' later paging replays the date search.
        SearchSpreaderByDate()
        lbLastAction.Text = "ByDate"
    End Sub

    Private Sub SearchSpreaderByStatus(Optional ByVal intCurrentPage As Integer = 0, Optional ByVal strRowSorting As String = "UserID")
        Dim dvUser As New DataView
        Dim strText As String = ddlSpreader.SelectedValue
        With dvUser
            .Table = Manager.UserM.dsGetUser.Tables(0)
            ' A dropdown value matching none of these cases leaves RowFilter empty, so every row
            ' is shown, deleted ones included.
            Select Case strText
                Case "View All But Deleted Spreaders"
                    .RowFilter = "status_id <> " & intDeleted.ToString
                Case "View Active Spreaders"
                    .RowFilter = "status_id = " & intActive.ToString
                Case "View Trial Spreaders"
                    .RowFilter = "status_id = " & intTrial.ToString
                Case "View Expired Spreaders"
                    .RowFilter = "status_id = " & intExpired.ToString
                Case "View Hold Spreaders"
                    .RowFilter = "status_id = " & intHold.ToString
                Case "View Deleted Spreaders"
                    .RowFilter = "status_id = " & intDeleted.ToString
            End Select
            ' When lbSort is still empty, "UserID " is a column name with no direction, and
            ' DataView sorts it ascending.
            If strRowSorting <> "" Then
                .Sort = strRowSorting & " " & lbSort.Text
            End If
        End With

        gvSpreader.PageIndex = intCurrentPage
        gvSpreader.DataSource = dvUser
        gvSpreader.DataBind()
    End Sub

    Private Sub SearchSpreaderByDate(Optional ByVal intCurrentPage As Integer = 0, Optional ByVal strRowSorting As String = "")
        Try
            Dim dtmStartingDate As Date = DateControl1.ddlStartingDate
            Dim dtmEndingDate As Date = DateControl1.ddlEndingDate
            ' A start date equal to the end date gives Compare = 0 and is accepted as a one-day
            ' range.
            If Date.Compare(dtmStartingDate, dtmEndingDate) <= 0 Then


                Dim dvUser As New DataView
                With dvUser
                    .Table = Manager.UserM.dsGetUser.Tables(0)
                    ' The dates are written into the filter as quoted strings using the current
                    ' culture's ToString. A filter that cannot be parsed throws an exception,
                    ' which the Catch turns into the validation message.
                    .RowFilter = "date_registered >= '" & dtmStartingDate.ToString & "' and date_registered <= '" & dtmEndingDate.ToString & "'"
                    If strRowSorting <> "" Then
                        .Sort = strRowSorting & " " & lbSort.Text
                    End If
                End With

                gvSpreader.PageIndex = intCurrentPage
                gvSpreader.DataSource = dvUser
                gvSpreader.DataBind()
            Else
                lbDate.Text = "The starting date should not larger than the end date."
            End If
        Catch ex As Exception
            lbDate.Text = "Please input a valid date range."
        End Try
    End Sub

    Protected Sub ddlSpreader_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlSpreader.SelectedIndexChanged
        SearchSpreaderByStatus()
        lbLastAction.Text = "ByStatus"
    End Sub

    Protected Sub gvSpreader_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gvSpreader.PageIndexChanging
        Dim intCurrentPage As Integer = 0
        If e.NewPageIndex >= 0 And e.NewPageIndex <= gvSpreader.PageCount Then
            intCurrentPage = e.NewPageIndex
        End If
        ' The column in lbRow is passed again so the new page keeps the current sort.
        LoadSpreader(intCurrentPage, lbRow.Text)
    End Sub

    Protected Sub gvSpreader_RowCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvSpreader.RowCreated
        Dim strBgColor As String = "this.style.backgroundColor='yellow'"
        Dim strOrigColor As String = "this.style.backgroundColor='@BackColor'"
        Dim strORowColor As String = ""
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes.Add("onmouseover", strBgColor)
            ' The replacement is an empty string, so mouse-out clears the inline background and
            ' the row falls back to its styled colour.
            e.Row.Attributes.Add("onmouseout", strOrigColor.Replace("@BackColor", strORowColor))
        End If
    End Sub

    Protected Sub gvSpreader_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gvSpreader.Sorting
        lbRow.Text = e.SortExpression
        ' The direction flips on every sort click, whatever the column. Starting from an empty
        ' label, the first click gives "desc" and the second gives "asc".
        If lbSort.Text = "desc" Then
            lbSort.Text = "asc"
        Else
            lbSort.Text = "desc"
        End If
        ' The current page index is kept, so sorting reorders the rows without jumping back to
        ' page one.
        LoadSpreader(gvSpreader.PageIndex, e.SortExpression)
        lbRow.Text = e.SortExpression
    End Sub

    ''' <summary>
    ''' Only the rows of the page currently bound are in gvSpreader.Rows, so ticks on other pages
    ''' are never seen.
    ''' </summary>
    Private Sub UpdateSpreader(ByVal intStatusID As Integer)
        Dim gvRow As GridViewRow
        Try
            For Each gvRow In gvSpreader.Rows
                ' The checkbox is taken as the second control of the first cell, and its Value is
                ' sent as the user key to intUpdateUserStatus.
                Dim cbCheck As HtmlInputCheckBox = gvRow.Cells(0).Controls(1)
                ' Each ticked row gets its own update call. An exception part-way leaves the
                ' earlier rows already updated and propagates through the Finally.
                If Not cbCheck Is Nothing And cbCheck.Checked Then
                    Manager.UserM.intUpdateUserStatus(cbCheck.Value, intStatusID)
                End If
            Next
        Finally
            gvRow = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' The top and bottom buttons share one handler. After the update, the grid is reloaded at page
    ''' 0 using the last search and sort column.
    ''' </summary>
    Protected Sub bActive_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bActive.Click, bActive2.Click
        UpdateSpreader(intActive)
        LoadSpreader(0, lbRow.Text)
    End Sub

    Protected Sub bHold_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bHold.Click, bHold2.Click
        UpdateSpreader(intHold)
        LoadSpreader(0, lbRow.Text)
    End Sub

    Protected Sub bDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bDelete.Click, bDelete2.Click
        UpdateSpreader(intDeleted)
        LoadSpreader(0, lbRow.Text)
    End Sub

    Private Sub SearchSpreader(Optional ByVal intCurrentPage As Integer = 0, Optional ByVal strRowSorting As String = "")
        Dim dvUser As New DataView
        Dim strText As String = tbSpreader.Text.Trim
        With dvUser
            .Table = Manager.UserM.dsGetUser.Tables(0)
            ' The same escaped text is matched against both Name and Email. An empty box gives
            ' "%%", which matches every row with a non-null Name or Email.
            .RowFilter = "Name like '%" & EscapeLikeValue(strText) & "%' or Email like '%" & EscapeLikeValue(strText) & "%'"
            If strRowSorting <> "" Then
                .Sort = strRowSorting & " " & lbSort.Text
            End If
        End With

        gvSpreader.PageIndex = intCurrentPage
        gvSpreader.DataSource = dvUser
        gvSpreader.DataBind()
    End Sub

    ''' <summary>
    ''' Makes user text literal inside a DataView LIKE pattern. Wildcard and bracket characters are
    ''' wrapped in brackets and single quotes are doubled, so "50%" becomes "50[%]" and "O'Brien"
    ''' becomes "O''Brien".
    ''' </summary>
    Private Function EscapeLikeValue(ByVal strValue As String) As String
        Dim sbValue As New System.Text.StringBuilder
        For Each chValue As Char In strValue
            Select Case chValue
                Case "["c, "]"c, "*"c, "%"c
                    sbValue.Append("[").Append(chValue).Append("]")
                Case "'"c
                    sbValue.Append("''")
                Case Else
                    sbValue.Append(chValue)
            End Select
        Next
        Return sbValue.ToString
    End Function

    Protected Sub bSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bSearch.Click
        SearchSpreader()
        lbLastAction.Text = "ByText"
    End Sub

    Protected Sub ddlRecord_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlRecord.SelectedIndexChanged
        ' SelectedValue is a string that is converted to a number for this comparison; for example
        ' "25" shows TABLE2 and "10" hides it.
        If ddlRecord.SelectedValue > 10 Then
            TABLE2.Visible = True
        Else
            TABLE2.Visible = False
        End If
        ' The page size is set before the reload, so the rebinding at page 0 uses the new size.
        gvSpreader.PageSize = ddlRecord.SelectedValue
        LoadSpreader(0, lbRow.Text)
    End Sub

    Protected Sub bExpire_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bExpire.Click, bExpire2.Click
        UpdateSpreader(intExpired)
        LoadSpreader(0, lbRow.Text)
    End Sub

    Protected Sub login(ByVal name As String)
        ' Issues a non-persistent forms authentication cookie for the given name, then sends the
        ' browser to the site root.
        FormsAuthentication.SetAuthCookie(name, False)

        Response.Redirect("~/")
    End Sub

    Protected Sub loginCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        ' Used as a command handler; the target name comes from the command argument of the
        ' control that raised it.
        login(e.CommandArgument)
    End Sub

    Protected Sub bTrial_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bTrial.Click, bTrial2.Click
        UpdateSpreader(intTrial)
        LoadSpreader(0, lbRow.Text)
    End Sub


End Class
