Imports System.Web
Imports System.Web.Security
Imports System.Data

Partial Class DesktopModules_Spread_CampaignTracking_URLSub
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Status_id value that getText and getURL treat as a permanently deleted subscriber.
    ''' </summary>
    Const intPermanantlyDeleted As Integer = 7

    ''' <summary>
    ''' Sends a request with an empty identity name to the login page. On the first load it stores
    ''' the return target in lbReferer and shows page 0 sorted by sending_status_time.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objUser As System.Security.Principal.IIdentity = HttpContext.Current.User.Identity
        If objUser.Name Is Nothing Or objUser.Name = "" Then
            FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If
        Try
            If Not IsPostBack Then
                ' With no HTTP_REFERER, the campaign management page becomes the return target,
                ' used later by bPrevious and by LoadSubscriber when lid is absent.
                lbReferer.Text = IIf(Not Request.ServerVariables("HTTP_REFERER") Is Nothing, Request.ServerVariables("HTTP_REFERER"), "~/Management/Campaign/campaignMgt.aspx")
                LoadSubscriber(0, "sending_status_time")
            End If
        Catch ex As Exception
            Response.Write("Error occurred, please refresh this page to retry or report to us at <a href=mailto:support@campaignsupport.example>support@campaignsupport.example</a>.<br>" & Server.HtmlEncode(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' The "lid" query value selects the link. Without it the request goes back to lbReferer. Rows
    ''' from the first table are filtered to the signed-in user's id, and the sort joins the
    ''' expression with lbSort, e.g. "sending_status_time desc".
    ''' </summary>
    Private Sub LoadSubscriber(Optional ByVal intCurrentPage As Integer = 0, Optional ByVal strRowSorting As String = "")
        Dim intURLID As Integer = 0
        If Not String.IsNullOrEmpty(Request.QueryString("lid")) Then
            intURLID = CInt(Request.QueryString("lid"))
        Else
            Response.Redirect(lbReferer.Text)
        End If
        Dim objDV As New DataView
        With objDV
            .Table = Spread.Manager.TrackingM.dsGetURLSubTracking(intURLID).Tables(0)
            ' Only the signed-in user's own subscribers are listed.
            .RowFilter = "user_id = " & Spread.Manager.UserM.intGetUserID(HttpContext.Current.User.Identity.Name)
            If strRowSorting <> "" Then
                .Sort = strRowSorting & " " & lbSort.Text
            End If
        End With
        ' The page index is set before DataBind so the grid shows that page of the filtered view.
        Me.gvSubscriber.PageIndex = intCurrentPage
        Me.gvSubscriber.DataSource = objDV
        Me.gvSubscriber.DataBind()
    End Sub

    Protected Sub gvSubscriber_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gvSubscriber.PageIndexChanging
        Dim intPageIndex As Integer = 0

        ' An index from 0 through PageCount is kept; any other value falls back to page 0.
        If (e.NewPageIndex >= 0 And e.NewPageIndex <= Me.gvSubscriber.PageCount) Then
            intPageIndex = e.NewPageIndex
        End If

        ' lbRow holds the last sort expression, so paging keeps the current order.
        LoadSubscriber(intPageIndex, Me.lbRow.Text)
    End Sub

    Protected Sub gvSubscriber_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gvSubscriber.Sorting
        ' Each sort click flips the direction; any value other than "desc", including empty,
        ' becomes "desc".
        If Me.lbSort.Text = "desc" Then
            Me.lbSort.Text = "asc"
        Else
            Me.lbSort.Text = "desc"
        End If
        LoadSubscriber(Me.gvSubscriber.PageIndex, e.SortExpression)
        ' Stored after loading so later paging and page-size changes reuse this column.
        Me.lbRow.Text = e.SortExpression
    End Sub

    ''' <summary>
    ''' Grid binding helper that shows a fixed label instead of the email for status 7.
    ''' </summary>
    Protected Function getText() As String
        Dim strText As String = ""

        If Eval("status_id") = intPermanantlyDeleted Then
            strText = "Permanantly Deleted"
        Else
            strText = Eval("subscriber_email")
        End If

        Return strText
    End Function

    Protected Function getURL() As String
        Dim strURL As String = ""

        ' Deleted subscribers get an empty URL; all others link to their detail page by
        ' subscriber_id.
        If Eval("status_id") <> intPermanantlyDeleted Then
            strURL = "~/Management/Subscription/SubscriberDetail.aspx?sub_id=" & Eval("subscriber_id")
        End If

        Return strURL
    End Function

    Protected Sub ddlRecord_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlRecord.SelectedIndexChanged
        Me.gvSubscriber.PageSize = CInt(Me.ddlRecord.SelectedValue)
        ' Returns to page 0 after the page size changes, keeping the current sort column.
        LoadSubscriber(0, Me.lbRow.Text)
    End Sub

    Protected Sub bPrevious_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bPrevious.Click
        Response.Redirect(lbReferer.Text)
    End Sub
End Class
