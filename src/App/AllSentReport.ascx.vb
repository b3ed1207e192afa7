' A user control that lists sent-message report rows in a paged grid and lets the user narrow them
' by email and status. The filter button builds a filter expression from the two drop-downs,
' stores it in ViewState and applies it to SqlDataSource1. Page_Load reapplies the stored
' expression on every load, so the filter survives postbacks. Each filter drop-down gets a leading
' "Any" item with an empty value, which the filter builder treats as no condition.
Imports System
Imports System.Web
Imports System.Security.Principal
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Net.Mail

Public Class DesktopModules_Spread_Management_AllSentReport
    Inherits System.Web.UI.UserControl

    Protected WithEvents ddlfilterUser As System.Web.UI.WebControls.DropDownList
    Protected WithEvents SqlDataSource2 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents ddlfilterStatus As System.Web.UI.WebControls.DropDownList
    Protected WithEvents SqlDataSource3 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents btnFilter As System.Web.UI.WebControls.Button
    Protected WithEvents gvReport As System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource1 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents ddlRecord As System.Web.UI.WebControls.DropDownList

    Protected Sub ddlRecord_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlRecord.SelectedIndexChanged
        ' CInt turns the selected text into the page size, so "25" shows 25 rows per page.
        gvReport.PageSize = CInt(ddlRecord.SelectedValue)
        gvReport.DataBind()
    End Sub

    ''' <summary>
    ''' Maps a numeric status to its label, so 4 gives "Sending" and any value outside 0–5 gives
    ''' "Unknown".
    ''' </summary>
    Public Function GetStatusName(ByVal status_id As Integer) As String

        Select Case status_id
            Case 0
                Return "Deleted"
            Case 1
                Return "Sent"
            Case 2
                Return "Draft"
            Case 3
                Return "Pause"
            Case 4
                Return "Sending"
            Case 5
                Return "Waiting"
            Case Else
                Return "Unknown"
        End Select

    End Function

    Protected Sub btnFilter_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnFilter.Click

        Dim sqlString As String = ""

        ' An empty value, from the "Any" item, adds no email condition.
        If Not String.IsNullOrEmpty(ddlfilterUser.SelectedValue) Then
            sqlString = "email = '" & ddlfilterUser.SelectedValue.Replace("'", "''") & "'"
        End If

        If Not String.IsNullOrEmpty(ddlfilterStatus.SelectedValue) Then
            ' AND is added only when an email clause exists, so email "u" and status 1 give "email
            ' = 'u' AND status_id = '1'".
            If Not String.IsNullOrEmpty(sqlString) Then sqlString &= " AND "
            sqlString &= "status_id = '" & ddlfilterStatus.SelectedValue.Replace("'", "''") & "'"
        End If

        'build FilterExpressions
        ViewState("MasterSentFilter") = sqlString

        'fire datasource to apply FilterExpression and refresh GridView
        Me.SqlDataSource1.FilterExpression = CStr(ViewState("MasterSentFilter"))
        Me.SqlDataSource1.DataBind()

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' On first load the ViewState entry is Nothing, and CStr turns it into an empty string, so
        ' no filter applies.
        Me.SqlDataSource1.FilterExpression = CStr(ViewState("MasterSentFilter"))
        Me.SqlDataSource1.DataBind()
    End Sub

    Protected Sub ddlfilterStatus_DataBound(ByVal sender As Object, ByVal e As EventArgs) Handles ddlfilterStatus.DataBound
        ' The item is inserted after binding so the bound data does not replace it.
        ddlfilterStatus.Items.Insert(0, New ListItem("Any", ""))
        ddlfilterStatus.SelectedIndex = 0
    End Sub

    Protected Sub ddlfilterUser_DataBound(ByVal sender As Object, ByVal e As EventArgs) Handles ddlfilterUser.DataBound
        ddlfilterUser.Items.Insert(0, New ListItem("Any", ""))
        ddlfilterUser.SelectedIndex = 0
    End Sub
End Class
