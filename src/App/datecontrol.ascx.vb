' Lets a user choose a period either as a named range such as "Last Week" or as explicit start and
' end days picked from drop-downs, and returns the period's start and end as strings. On the first
' request the six day, month and year lists are filled, with the start set to the earliest entries
' and the end set to today. The radio list's value decides the source: its change handler enables
' only the matching controls, and ddlStartingDate and ddlEndingDate read the same value to choose
' between the named-range helpers and the drop-downs. The named ranges and the specific range
' return an exclusive end, the midnight after the last included day.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class DesktopModules_Spread_DateControl
    Inherits System.Web.UI.UserControl

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return Context.Profile
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return Context.ApplicationInstance
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Items are appended with Add, so filling on every postback would add another full set and
        ' reset the user's selections.
        If Not IsPostBack Then
            InitDdlDate()
        End If
    End Sub

    ''' <summary>
    ''' Each loop makes separate ListItem objects for the start and end lists, because Selected
    ''' belongs to the item object and a shared item would tie the two selections together.
    ''' </summary>
    Private Sub InitDdlDate()

        Dim x As Integer

        'Create string array of month name
        Dim month As String() = New String(11) {"Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec"}

        'Populate Date.
        For x = 1 To 31
            Dim d1 As New ListItem()
            Dim d2 As New ListItem()

            d1.Text = (x).ToString
            d1.Value = (x).ToString()

            d2.Text = (x).ToString
            d2.Value = (x).ToString()

            ddlStartDate.items.add(d1)
            ddlEndDate.Items.Add(d2)
        Next

        'Populate Month
        For x = 0 To 11
            Dim m1 As New ListItem()
            Dim m2 As New ListItem()

            m1.Text = month(x)
            m1.Value = (x + 1).ToString()

            m2.Text = month(x)
            m2.Value = (x + 1).ToString()

            ddlStartMonth.items.add(m1)
            ddlEndMonth.items.add(m2)
        Next

        'Populate Year
        For x = 2005 To System.DateTime.Today.AddYears(1).Year.ToString()
            Dim y1 As New ListItem()
            Dim y2 As New ListItem()

            y1.Text = (x).ToString
            y1.Value = (x).ToString()

            y2.Text = (x).ToString
            y2.Value = (x).ToString()

            ddlStartYear.items.add(y1)
            ddlEndYear.items.add(y2)
        Next

        ' The start defaults to the first item of each list, giving 1 Jan 2005.
        ddlStartDate.SelectedValue() = ddlStartDate.Items(0).Value
        ddlStartMonth.SelectedValue() = ddlStartMonth.Items(0).Value
        ddlStartYear.SelectedValue() = ddlStartYear.Items(0).Value

        ' The integers become strings such as "3", which match the values built above because the
        ' day and month values have no leading zero.
        ddlEndDate.SelectedValue() = System.DateTime.Now.Day
        ddlEndMonth.SelectedValue() = System.DateTime.Now.Month
        ddlEndYear.SelectedValue() = System.DateTime.Now.Year

    End Sub

    ''' <summary>
    ''' If neither radio option is selected, the start stays today's date. The specific range is
    ''' built as month/day/year text, so 7 March 2024 gives "3/7/2024".
    ''' </summary>
    Public Function ddlStartingDate() As String
        Dim StartDate As String = System.DateTime.Today
        If rblDateRange.SelectedValue = "DateRange" Then
            StartDate = strGetStartingRangeDate(ddlDateRange.SelectedValue)
        ElseIf rblDateRange.SelectedValue = "SpecificDateRange" Then
            StartDate = ddlStartMonth.SelectedValue() & "/" & ddlStartDate.SelectedValue() & "/" & ddlStartYear.SelectedValue.ToString
        End If
        Return StartDate
    End Function

    ''' <summary>
    ''' With no radio option selected this also returns today, so start and end are equal.
    ''' </summary>
    Public Function ddlEndingDate() As String
        Dim EndDate As String = System.DateTime.Today
        If rblDateRange.SelectedValue = "DateRange" Then
            EndDate = strGetEndRangeDate(ddlDateRange.SelectedValue)
        ElseIf rblDateRange.SelectedValue = "SpecificDateRange" Then
            ' Adding one to the chosen day makes the end exclusive, so the whole selected day is
            ' included; AddDays carries a month's last day into the next month.
            EndDate = New Date(ddlEndYear.SelectedValue, ddlEndMonth.SelectedValue, ddlEndDate.SelectedValue).AddDays(1).ToString()
        End If
        Return EndDate
    End Function

    ''' <summary>
    ''' Assigns the result to the function name, so the case that matches sets the returned text.
    ''' Unknown names get the same fixed date as "All".
    ''' </summary>
    Private Function strGetStartingRangeDate(ByVal strDate As String) As String
        'Returns starting date of selected range.

        'Retrieve number of days from a week since Sunday
        Dim intCurrentDayOfWeek As Integer

        Dim intDaysOfLastMonth As Integer
        Dim intDaysOfCurrentMonth As Integer

        'Reset DateFormat
        Select Case strDate
            Case "All"
                strGetStartingRangeDate = "1/1/2006 00:00:00"
            Case "Today"
                strGetStartingRangeDate = (System.DateTime.Today)
            Case "Yesterday"
                strGetStartingRangeDate = (System.DateTime.Today).AddDays(-1).ToString()
            Case "Last 7 Days"
                strGetStartingRangeDate = (System.DateTime.Today).AddDays(-7).ToString()
            Case "Last Week"
                ' DayOfWeek counts from Sunday as 0. Sunday gives (0+6) Mod 7 + 1 = 7 and Monday
                ' gives (1+6) Mod 7 + 1 = 1.
                intCurrentDayOfWeek = (CInt(System.DateTime.Today.DayOfWeek) + 6) Mod 7 + 1
                ' Counting Monday as 1 and Sunday as 7, Today minus that plus one is this week's
                ' Monday, and minus 7 more is last week's Monday. On a Wednesday (3) the offset is
                ' -3-7+1 = -9.
                strGetStartingRangeDate = (System.DateTime.Today).AddDays((-1 * intCurrentDayOfWeek) + -7 + 1).ToString
            Case "This Week"
                intCurrentDayOfWeek = (CInt(System.DateTime.Today.DayOfWeek) + 6) Mod 7 + 1
                ' On a Sunday (7) the offset is -6, back to this week's Monday.
                strGetStartingRangeDate = (System.DateTime.Today).AddDays((-1 * intCurrentDayOfWeek) + 1).ToString
            Case "Last Month"
                intDaysOfCurrentMonth = (System.DateTime.Today).Day
                ' Going back Day days lands on the previous month's last day, whose Day is that
                ' month's length. On 15 March 2024, -15 reaches 29 Feb, so the offset is -15-29+1
                ' = -43, which is 1 Feb.
                intDaysOfLastMonth = (System.DateTime.Today.AddDays(-intDaysOfCurrentMonth)).Day
                strGetStartingRangeDate = (System.DateTime.Today).AddDays(-intDaysOfCurrentMonth - intDaysOfLastMonth + 1).ToString()
            Case "This Month"
                intDaysOfCurrentMonth = (System.DateTime.Today).Day
                ' On the 15th the offset is -14, back to the 1st.
                strGetStartingRangeDate = (System.DateTime.Today).AddDays((-intDaysOfCurrentMonth) + 1).ToString()

            Case Else

                strGetStartingRangeDate = "1/1/2006 00:00:00"
        End Select

    End Function

    ''' <summary>
    ''' Returns the exclusive end of a named range, so each end is the midnight after the last day
    ''' the range covers.
    ''' </summary>
    Private Function strGetEndRangeDate(ByVal strDate As String) As String
        'Retrieve number of days from a week since Sunday
        Dim intCurrentDayOfWeek As Integer

        'Retrieve the day of current month
        Dim lCurrentDayOfMonth As Integer

        Dim intCurrentDaysOfMonth As Integer
        Dim intGetCurrentMonthDays As Integer

        'Reset DateFormat
        Select Case strDate
            Case "All"
                strGetEndRangeDate = (System.DateTime.Today).AddDays(+1).ToString()
            Case "Today"
                strGetEndRangeDate = (System.DateTime.Today).AddDays(+1).ToString()
            Case "Yesterday"
                ' Yesterday and Last 7 Days end at today's midnight, so today is left out.
                strGetEndRangeDate = (System.DateTime.Today)
            Case "Last 7 Days"
                strGetEndRangeDate = (System.DateTime.Today)
            Case "Last Week"
                intCurrentDayOfWeek = (CInt(System.DateTime.Today.DayOfWeek) + 6) Mod 7 + 1
                ' Last Week ends at this week's Monday, which is where This Week starts, so the
                ' two ranges meet with no gap or overlap.
                strGetEndRangeDate = (System.DateTime.Today).AddDays((-1 * intCurrentDayOfWeek) + 1).ToString
            Case "This Week"
                intCurrentDayOfWeek = (CInt(System.DateTime.Today.DayOfWeek) + 6) Mod 7 + 1
                ' On a Sunday (7) the offset is -7+7+1 = +1, which is next Monday.
                strGetEndRangeDate = (System.DateTime.Today.AddDays((-1 * intCurrentDayOfWeek) + 7 + 1)).ToString()
            Case "Last Month"
                lCurrentDayOfMonth = System.DateTime.Today.Day()
                ' This ends on the 1st of the current month, the same moment This Month starts.
                strGetEndRangeDate = (System.DateTime.Today).AddDays((-1 * lCurrentDayOfMonth) + 1).ToString()
            Case "This Month"
                intCurrentDaysOfMonth = System.DateTime.Today.Day
                intGetCurrentMonthDays = System.DateTime.DaysInMonth(System.DateTime.Now.Year, System.DateTime.Now.Month)
                ' On 15 April, a 30-day month, the offset is -15+30+1 = +16, giving 1 May.
                strGetEndRangeDate = (System.DateTime.Today).AddDays((-1 * intCurrentDaysOfMonth) + intGetCurrentMonthDays + 1).ToString()

            Case Else
                strGetEndRangeDate = (System.DateTime.Today).AddDays(+1).ToString()
        End Select

    End Function

    ''' <summary>
    ''' Disabled lists keep their values, but the two public functions read only the controls that
    ''' match the radio value.
    ''' </summary>
    Protected Sub rblDateRange_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rblDateRange.SelectedIndexChanged
        If rblDateRange.SelectedValue = "DateRange" Then
            ddlDateRange.Enabled = True
            ddlStartDate.Enabled = False
            ddlStartMonth.Enabled = False
            ddlStartYear.Enabled = False
            ddlEndDate.Enabled = False
            ddlEndMonth.Enabled = False
            ddlEndYear.Enabled = False
        elseif rblDateRange.SelectedValue = "SpecificDateRange" Then
            ddlDateRange.Enabled = False
            ddlStartDate.Enabled = True
            ddlStartMonth.Enabled = True
            ddlStartYear.Enabled = True
            ddlEndDate.Enabled = True
            ddlEndMonth.Enabled = True
            ddlEndYear.Enabled = True
        End If
    End Sub

End Class
