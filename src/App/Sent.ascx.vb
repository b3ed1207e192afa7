Imports System.Web

Partial Class DesktopModules_Spread_CampaignTracking_Sent
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Rows whose status_id equals this value show a fixed label instead of the email and get no
    ''' detail link (see getText and getURL).
    ''' </summary>
    Private Const intPermanantlyDeleted As Integer = 7
    Private _intUserID As Integer

    ''' <summary>
    ''' Set on every load from the login name; LoadSubscriber compares it with the campaign's
    ''' user_id to enforce ownership.
    ''' </summary>
    Private Property intUserID() As Integer
        Get
            Return _intUserID
        End Get
        Set(ByVal Value As Integer)
            _intUserID = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs on every request, postbacks included, so the login check and user lookup always happen
    ''' before any grid handler rebinds.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objIdentity As System.Security.Principal.IIdentity = HttpContext.Current.User.Identity
        If objIdentity.Name Is Nothing Or objIdentity.Name = "" Then
            System.Web.Security.FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If
        intUserID = Spread.Manager.UserM.intGetUserID(objIdentity.Name)
        Try
            If Not IsPostBack Then
                Dim uriReferer As Uri = Request.UrlReferrer
                ' The referrer is kept as the back target only if it is http or https on this
                ' page's host; otherwise the campaign management page is used. It is HTML-encoded
                ' here and decoded again before redirecting.
                If Not uriReferer Is Nothing AndAlso (uriReferer.Scheme = Uri.UriSchemeHttp Or uriReferer.Scheme = Uri.UriSchemeHttps) AndAlso String.Equals(uriReferer.Host, Request.Url.Host, StringComparison.OrdinalIgnoreCase) Then
                    lbReferer.Text = HttpUtility.HtmlEncode(uriReferer.AbsoluteUri)
                Else
                    lbReferer.Text = "~/Management/Campaign/campaignMgt.aspx"
                End If
                ' The first bind starts at page 0, sorted by sending_status_time plus whatever
                ' direction lbSort holds.
                LoadSubscriber(0, "sending_status_time")
            End If
        Catch ex As Exception
            Response.Write("Error occurred, please refresh this page to retry or report to us at <a href=mailto:support@mail.example>support@mail.example</a>.<br>" + HttpUtility.HtmlEncode(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Rebinds the grid for the campaign in the campid query value. It redirects back if campid is
    ''' missing and to login if the campaign has no row or belongs to another user.
    ''' </summary>
    Private Sub LoadSubscriber(Optional ByVal intCurrentPage As Integer = 0, Optional ByVal strRowSorting As String = "")
        Dim intCampId As Integer = 0
        Dim dsDataSet As DataSet
        If Not String.IsNullOrEmpty(Request.QueryString("campid")) Then
            ' Implicit conversion from the query string, so a non-numeric campid throws here.
            intCampId = Request.QueryString("campid")
        Else
            Response.Redirect(HttpUtility.HtmlDecode(lbReferer.Text))
        End If
        dsDataSet = Spread.Manager.EmailCampaignM.dsGetCampaign(intCampId)
        If Not dsDataSet Is Nothing AndAlso dsDataSet.Tables.Count > 0 AndAlso dsDataSet.Tables(0).Rows.Count > 0 Then
            ' Ownership check: a campaign owned by a different user is treated like an
            ' unauthenticated request.
            If dsDataSet.Tables(0).Rows(0)("user_id") <> intUserID Then
                System.Web.Security.FormsAuthentication.RedirectToLoginPage()
                Response.End()
            End If
        Else
            System.Web.Security.FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If

        Dim dvSubscriber As New DataView
        With dvSubscriber
            .Table = Spread.Manager.TrackingM.dsGetSentTracking(intCampId).Tables(0)
            ' For example, strRowSorting "subscriber_email" with lbSort "desc" gives the sort
            ' "subscriber_email desc".
            If strRowSorting <> "" Then .Sort = strRowSorting + " " + lbSort.Text
        End With
        ' The page index is set before DataBind so the grid renders that page of the sorted view.
        gvSubscriber.PageIndex = intCurrentPage
        gvSubscriber.DataSource = dvSubscriber
        gvSubscriber.DataBind()
    End Sub


    Protected Sub gvSubscriber_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gvSubscriber.PageIndexChanging
        Dim intPage As Integer = 0
        ' An index outside this range falls back to page 0. The stored sort column in lbRow keeps
        ' the ordering across pages.
        If e.NewPageIndex >= 0 And e.NewPageIndex <= gvSubscriber.PageCount Then
            intPage = e.NewPageIndex
        End If
        LoadSubscriber(intPage, lbRow.Text)
    End Sub

    Protected Sub gvSubscriber_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gvSubscriber.Sorting
        ' The direction flips on every sort click, whatever the column. Any value other than
        ' "desc" becomes "desc".
        If lbSort.Text = "desc" Then
            lbSort.Text = "asc"
        Else
            lbSort.Text = "desc"
        End If
        LoadSubscriber(gvSubscriber.PageIndex, e.SortExpression)
        ' The column is saved after binding so that paging and page-size changes reuse it.
        lbRow.Text = e.SortExpression
    End Sub

    ''' <summary>
    ''' Called from the grid's data-bound markup, so Eval reads the row currently being bound.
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
        ' Deleted rows get an empty URL.
        If Eval("status_id") <> intPermanantlyDeleted Then
            strURL = "~/Management/Subscription/SubscriberDetail.aspx?sub_id=" & Eval("subscriber_id")
        End If
        Return strURL
    End Function

    Protected Sub ddlRecord_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlRecord.SelectedIndexChanged
        ' A new page size restarts at the first page with the current sort.
        gvSubscriber.PageSize = ddlRecord.SelectedValue
        LoadSubscriber(0, lbRow.Text)
    End Sub

    Protected Sub bPrevious_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bPrevious.Click
        ' Goes back to the target stored on the first load.
        Response.Redirect(HttpUtility.HtmlDecode(lbReferer.Text))
    End Sub

End Class
