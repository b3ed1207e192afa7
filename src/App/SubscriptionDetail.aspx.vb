Imports System.Web.Security
Imports Spread.Manager

' ~/Management/Subscription/SubscriptionDetail.aspx?category_id=: the subscribers of one of the
' user's subscription lists, with links to upload subscribers, describe and rename the list.
Public Class Management_Subscription_SubscriptionDetail
    Inherits System.Web.UI.Page

    Protected WithEvents lbSubscription As Label
    Protected WithEvents lbCount As Label
    Protected WithEvents hlinkUpload As HyperLink
    Protected WithEvents hlinkDescription As HyperLink
    Protected WithEvents hlinkRename As HyperLink
    Protected WithEvents dgSubscriber As DataGrid
    Protected WithEvents bRemove As Button

    ''' <summary>
    ''' Status codes of a subscriber's link to the list: 0 takes the subscriber off and 1 is an
    ''' active member.
    ''' </summary>
    Private Const intDeleted As Integer = 0
    Private Const intActive As Integer = 1
    ''' <summary>
    ''' Parsed again in Page_Load on every request. Removal and paging run after Load, so they act
    ''' on the list that passed the owner check.
    ''' </summary>
    Private intCategoryID As Integer

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Val gives 0 for a missing or non-numeric value. A list ID with no row fails the owner
        ' check.
        intCategoryID = CInt(Val(Request.QueryString("category_id")))
        Dim dtCategory As DataTable = CategoryM.dsGetSingleCategory(intCategoryID).Tables(0)
        ' Only the owner of the list may see it.
        If Not User.Identity.IsAuthenticated OrElse dtCategory.Rows.Count = 0 OrElse CInt(dtCategory.Rows(0)("user_id")) <> UserM.intGetUserID(User.Identity.Name) Then
            FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If
        If Not IsPostBack Then
            lbSubscription.Text = dtCategory.Rows(0)("category_name").ToString()
            ' The list ID is carried in the query string to the upload, description and rename
            ' pages.
            hlinkUpload.NavigateUrl = "~/Management/Subscription/UploadSubscribers.aspx?category_id=" & intCategoryID
            hlinkDescription.NavigateUrl = "~/Management/Subscription/SubscriptionDescription.aspx?category_id=" & intCategoryID
            hlinkRename.NavigateUrl = "~/Management/Subscription/AddSubscription.aspx?category_id=" & intCategoryID
            LoadSubscriber(0)
        End If
    End Sub

    ' Binds the list's active members (the grid keys are subscriber ids).
    Private Sub LoadSubscriber(ByVal intPage As Integer)
        ' All members of the list are loaded, then filtered to active ones and sorted by e-mail in
        ' memory. The grid shows the requested page of that view.
        Dim dvSubscriber As New DataView(CategoryM.dsGetSubscriber(intCategoryID).Tables(0))
        dvSubscriber.RowFilter = "CS_status_id = " & intActive
        dvSubscriber.Sort = "subscriber_email"
        dgSubscriber.CurrentPageIndex = intPage
        dgSubscriber.DataSource = dvSubscriber
        dgSubscriber.DataBind()
        ' The count comes from a separate query, not from the rows of the filtered view.
        lbCount.Text = CategoryM.intGetSubscriberCount(intCategoryID).ToString()
    End Sub

    ' Takes the checked subscribers off the list.
    Private Sub bRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bRemove.Click
        ' Items holds only the rows on the current grid page. DataKeys at the same ItemIndex gives
        ' that row's subscriber ID.
        For Each item As DataGridItem In dgSubscriber.Items
            If CType(item.FindControl("cbSubscriber"), HtmlControls.HtmlInputCheckBox).Checked Then
                ' Removal sets the link status to 0 with the current time instead of deleting the
                ' row, so the active filter in LoadSubscriber hides it.
                CategoryM.intUpdateCategorySubscriberStatus(intCategoryID, CInt(dgSubscriber.DataKeys(item.ItemIndex)), Date.Now, intDeleted)
            End If
        Next
        ' Rebinds from page 0 so the grid shows the list after the removals.
        LoadSubscriber(0)
    End Sub

    Private Sub dgSubscriber_PageIndexChanged(ByVal source As Object, ByVal e As DataGridPageChangedEventArgs) Handles dgSubscriber.PageIndexChanged
        ' The DataGrid does not change pages by itself, so the view is bound again at the new page
        ' index.
        LoadSubscriber(e.NewPageIndex)
    End Sub
End Class
