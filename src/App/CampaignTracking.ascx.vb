' Shows the signed-in user's campaign tracking records in a paged, sortable grid. Page_Load
' resolves the user ID from the login name, and each grid handler then rebuilds the grid through
' LoadTracking, which refetches that user's data. The sort column and direction live in the lbRow
' and lbSort controls, so they carry across postbacks and paging keeps the current order.
Imports System.Web
Imports System.Web.UI
Imports System.Security.Principal

Imports Spread

Imports System.Web.UI.WebControls

Partial Public Class DesktopModules_Spread_CampaignTracking
    Inherits System.Web.UI.UserControl

    Dim intDeleted As Integer = 0 'Deleted campagin
    Dim intSent As Integer = 1 'sent campagin
    Dim intDraft As Integer = 2 'not sent campagin
    Dim intPause As Integer = 3 'pause campaign
    Dim intSending As Integer = 4 'sending
    Dim intWaiting As Integer = 5 'waiting

    Dim _intUserID As Integer

#Region " Web Form Designer Generated Code "

    Private Property intUserID() As Integer
        Get
            Return _intUserID
        End Get
        Set(ByVal value As Integer)
            _intUserID = value
        End Set
    End Property


    ''' <summary>
    ''' Runs on every request, so intUserID is set before any grid event handler calls LoadTracking.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim userIdentity As IIdentity = HttpContext.Current.User.Identity

        If userIdentity.Name Is Nothing Or userIdentity.Name = "" Then
            System.Web.Security.FormsAuthentication.RedirectToLoginPage()
        End If

        intUserID = Spread.Manager.UserM.intGetUserID(userIdentity.Name)

        If Not (IsPostBack) Then
            LoadTracking(0, "sent_date")
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Fetches the campaigns for intUserID and sorts the view by the column plus lbSort's
    ''' direction, then binds the requested page; an empty column leaves the table's own order. For
    ''' example, "sent_date" with lbSort "desc" sorts by "sent_date desc".
    ''' </summary>
    Private Sub LoadTracking(Optional ByVal intCurrentPage As Integer = 0, Optional ByVal strRowSorting As String = "")



        Dim dvTrackings As New DataView

        With dvTrackings
            .Table = Manager.TrackingM.dsGetCampaign(intUserID).Tables(0)

            If strRowSorting <> "" Then
                .Sort = strRowSorting & " " & lbSort.Text
            End If
        End With

        gvTracking.PageIndex = intCurrentPage
        gvTracking.DataSource = dvTrackings
        gvTracking.DataBind()

        Paging()

    End Sub

    Private Sub Paging()
        ' The pager is hidden when all rows fit on one page.
        If gvTracking.PageCount <= 1 Then
            gvTracking.PagerSettings.Visible = False
        Else
            gvTracking.PagerSettings.Visible = True
        End If
    End Sub

    Protected Sub gvTracking_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gvTracking.PageIndexChanging

        Dim intCurrentPage As Integer = 0
        ' An index outside 0 to PageCount falls back to the first page.
        If (e.NewPageIndex >= 0 And e.NewPageIndex <= gvTracking.PageCount) Then
            intCurrentPage = e.NewPageIndex
        End If

        LoadTracking(intCurrentPage, lbRow.Text)
    End Sub

    Protected Sub gvTracking_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gvTracking.Sorting

        ' Each sort click flips the direction, so repeated clicks alternate between descending and
        ' ascending.
        If lbSort.Text = "desc" Then
            lbSort.Text = "asc"
        Else
            lbSort.Text = "desc"
        End If

        LoadTracking(gvTracking.PageIndex, e.SortExpression)
        lbRow.Text = e.SortExpression
    End Sub

    Protected Sub ddlRecord_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlRecord.SelectedIndexChanged
        ' Changing the page size returns to the first page but keeps the current sort column.
        gvTracking.PageSize = CInt(ddlRecord.SelectedValue)
        LoadTracking(0, lbRow.Text)
    End Sub
End Class
