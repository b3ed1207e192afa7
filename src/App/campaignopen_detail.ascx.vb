Imports System.Web.Security
Imports Spread.Manager

''' <summary>
''' The subscribers who opened the campaign in the "campid" query value, shown only to the user
''' who owns that campaign.
''' </summary>
Partial Public Class DesktopModules_Spread_CampaignOpen_Detail
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' lbSort holds the sort direction and lbRow the last sort column. Label text survives
    ''' postbacks, so both carry the sort across paging and page-size changes.
    ''' </summary>
    Protected WithEvents lbSort As System.Web.UI.WebControls.Label
    Protected WithEvents lbRow As System.Web.UI.WebControls.Label
    Protected WithEvents gvSubscriber As System.Web.UI.WebControls.GridView
    Protected WithEvents ddlRecord As System.Web.UI.WebControls.DropDownList

    ''' <summary>
    ''' Subscribers with this status_id are shown with fixed text and get no detail link.
    ''' </summary>
    Private Const intPermanantlyDeleted As Integer = 7

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' The first load sorts by sending_status_time, in whatever direction lbSort starts
            ' with.
            LoadSubscriber(0, "sending_status_time")
        End If
    End Sub

    Private Sub LoadSubscriber(Optional ByVal intCurrentPage As Integer = 0, Optional ByVal strRowSorting As String = "")
        Dim intCampaignID As Integer = 0
        ' A missing or non-numeric campid leaves 0, which finds no campaign and leads to the login
        ' page.
        Integer.TryParse(Request.QueryString("campid"), intCampaignID)

        ' Another user's campaign, no campaign or no sign-in: to the login page, nothing bound.
        Dim ds As DataSet = EmailCampaignM.dsGetCampaign(intCampaignID)
        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 _
            OrElse CInt(ds.Tables(0).Rows(0)("user_id")) <> UserM.intGetUserID(Context.User.Identity.Name) Then
            FormsAuthentication.RedirectToLoginPage()
            Exit Sub
        End If

        Dim dv As New DataView(TrackingM.dsGetOpenTracking(intCampaignID).Tables(0))
        ' With no column given, the view keeps the order the rows came in.
        If strRowSorting <> "" Then dv.Sort = strRowSorting & " " & lbSort.Text
        gvSubscriber.PageIndex = intCurrentPage
        gvSubscriber.DataSource = dv
        gvSubscriber.DataBind()
    End Sub

    Protected Sub gvSubscriber_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gvSubscriber.PageIndexChanging
        LoadSubscriber(e.NewPageIndex, lbRow.Text)
    End Sub

    Protected Sub gvSubscriber_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gvSubscriber.Sorting
        ' The direction flips on every sort click, even when the column changes: "desc" becomes
        ' "asc", and anything else becomes "desc". lbRow is updated after the bind, which receives
        ' the column as an argument.
        lbSort.Text = If(lbSort.Text = "desc", "asc", "desc")
        LoadSubscriber(gvSubscriber.PageIndex, e.SortExpression)
        lbRow.Text = e.SortExpression
    End Sub

    Protected Sub ddlRecord_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlRecord.SelectedIndexChanged
        ' A new page size sends the grid back to page 0 and keeps the current sort.
        gvSubscriber.PageSize = CInt(ddlRecord.SelectedValue)
        LoadSubscriber(0, lbRow.Text)
    End Sub

    Protected Function getText() As String
        ' Eval returns an Object, so the comparison with 7 is late-bound.
        If Eval("status_id") = intPermanantlyDeleted Then Return "Permanantly Deleted"
        Return Eval("subscriber_email")
    End Function

    Protected Function getURL() As String
        ' Deleted subscribers get an empty URL. Other subscribers get a SubscriberDetail link, and
        ' that page does its own owner check.
        If Eval("status_id") = intPermanantlyDeleted Then Return ""
        Return "~/Management/Subscription/SubscriberDetail.aspx?sub_id=" & Eval("subscriber_id")
    End Function

End Class
