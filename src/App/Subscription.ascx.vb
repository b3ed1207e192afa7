' Shows the signed-in user's subscriptions (category rows) in a paged, sortable DataGrid, filtered
' by the status chosen in a dropdown, and lets the user change the status of checked rows or open
' one for editing. Page_Load resolves the user ID on every request, and Page_PreRender binds the
' grid on the first request only. On postbacks the button, sort, paging and dropdown handlers
' change data through Manager.CategoryM and then rebind through LoadFilteredDataGrid. The sort
' column and direction are kept across postbacks in the lbRow and lbSort labels.
Imports System.Security.Principal
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Spread

Partial Public Class Subscription
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Status codes passed to CategoryM and built into the DataView RowFilter expressions, so they
    ''' must match the status_id values stored for each category.
    ''' </summary>
    Private Const intDeleted = 0
    Private Const intActive = 1
    Private Const intInvisible = 5
    ''' <summary>
    ''' Filled again by Page_Load on every request, because a new control instance is created per
    ''' request.
    ''' </summary>
    Private _intUserID As Integer

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Property intUserID() As Integer
        Get
            Return _intUserID
        End Get
        Set(ByVal value As Integer)
            _intUserID = value
        End Set
    End Property

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim identity As IIdentity = HttpContext.Current.User.Identity
        If identity.Name Is Nothing Or identity.Name = "" Then
            System.Web.Security.FormsAuthentication.RedirectToLoginPage()
            ' Ends the request after the login redirect so the user lookup and binding below never
            ' run without a signed-in name.
            Response.End()
        End If
        ' Looked up on postbacks too, because every rebind in the handlers loads categories for
        ' this ID.
        intUserID = Manager.UserM.intGetUserID(identity.Name)
        If Not IsPostBack Then
            ' Set only on the first request, so lbResult keeps showing the initial dropdown value
            ' after later filter changes.
            lbResult.Text = ddlSubscription.SelectedValue
            EmbedJavascript()
        End If
        ' Cleared on each request so an earlier "select 1 subscription" message disappears on the
        ' next action.
        lbError.Text = ""
    End Sub

    Private Sub EmbedJavascript()
        ' A client-side confirm that returns false cancels the postback, so the delete handler
        ' never runs.
        bDeleteSubscription.Attributes.Add("onclick", "return confirm('Are you sure to delete subscription(s)?');")
        bInvisible.Attributes.Add("onclick", "return confirm('Are you sure to make subscription(s) invisible to subscribers?');")
    End Sub

    ''' <summary>
    ''' Must run after DataBind, because PageCount depends on the bound row count and the current
    ''' PageSize.
    ''' </summary>
    Private Sub Paging()
        ' **** show or hide paging. if there is no more than one page then hide
        ' the pager else show paging
        If dgSubscription.PageCount <= 1 Then
            dgSubscription.PagerStyle.Visible = False
        Else
            dgSubscription.PagerStyle.Visible = True
        End If
    End Sub

    Private Sub bActiveSubscription_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bActiveSubscription.Click
        UpdateSubscription(intActive)
        LoadFilteredDataGrid(0, lbRow.Text)
    End Sub

    Private Sub bDeleteSubscription_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDeleteSubscription.Click
        UpdateSubscription(intDeleted)
        LoadFilteredDataGrid(0, lbRow.Text)
    End Sub

    ''' <summary>
    ''' The counter i follows the same row as item, and column 1 of each row holds the category ID
    ''' as text. Only rows on the current page are in Items, so checked rows on other pages are
    ''' never updated.
    ''' </summary>
    Private Sub UpdateSubscription(ByVal intStatusID As Integer)
        Dim item As DataGridItem
        Dim i As Integer = 0
        Dim intCategoryID As Integer = 0

        For Each item In dgSubscription.Items
            Dim cb As System.Web.UI.HtmlControls.HtmlInputCheckBox = CType(item.FindControl("dgSubscriptionCheckbox"), HtmlControls.HtmlInputCheckBox)
            If Not cb Is Nothing And cb.Checked = True Then
                intCategoryID = CType(dgSubscription.Items(i).Cells(1).Text, Integer)
                Manager.CategoryM.intUpdateCategoryStatus(intCategoryID, intStatusID)
            End If
            i = i + 1
        Next
    End Sub

    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        If Not IsPostBack Then
            ' On postbacks the grid is not rebound here; the event handlers rebind it when needed.
            LoadFilteredDataGrid()
        End If
        ' The lower table is shown only when the current page holds 20 or more rows.
        If dgSubscription.Items.Count >= 20 Then
            TABLE2.Visible = True
        Else
            TABLE2.Visible = False
        End If
    End Sub

    Private Sub ddlSubscription_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlSubscription.SelectedIndexChanged
        ' Uses the default "category_id" sort instead of lbRow, but still applies the direction in
        ' lbSort, and it returns to page 0.
        LoadFilteredDataGrid()
    End Sub

    ''' <summary>
    ''' Reloads the user's whole category table on every call, then filters it by the dropdown text.
    ''' The sort is the column plus lbSort, for example "title desc". An empty lbSort gives
    ''' "category_id ", which the DataView sorts ascending.
    ''' </summary>
    Private Sub LoadFilteredDataGrid(Optional ByVal intCurrentPage As Integer = 0, Optional ByVal strRowSorting As String = "category_id")
        Dim dvSubscriptionSource As New DataView

        If ddlSubscription.SelectedValue = "View All Subscriptions" Then
            With dvSubscriptionSource
                .Table = Manager.CategoryM.dsGetCategory(intUserID).Tables(0)
                If strRowSorting <> "" Then
                    .Sort = strRowSorting & " " & lbSort.Text
                End If
            End With
        ElseIf ddlSubscription.SelectedValue = "View All But Deleted Subscriptions" Then
            With dvSubscriptionSource
                .Table = Manager.CategoryM.dsGetCategory(intUserID).Tables(0)
                ' Gives "status_id <> 0", which keeps active and invisible rows and drops deleted
                ' ones.
                .RowFilter = "status_id <> " & intDeleted.ToString
                If strRowSorting <> "" Then
                    .Sort = strRowSorting & " " & lbSort.Text
                End If
            End With
        ElseIf ddlSubscription.SelectedValue = "View Active Subscriptions" Then
            With dvSubscriptionSource
                .Table = Manager.CategoryM.dsGetCategory(intUserID).Tables(0)
                .RowFilter = "status_id = " & intActive.ToString
                If strRowSorting <> "" Then
                    .Sort = strRowSorting & " " & lbSort.Text
                End If
            End With
        ElseIf ddlSubscription.SelectedValue = "View Invisible Subscriptions" Then
            With dvSubscriptionSource
                .Table = Manager.CategoryM.dsGetCategory(intUserID).Tables(0)
                .RowFilter = "status_id = " & intInvisible.ToString
                If strRowSorting <> "" Then
                    .Sort = strRowSorting & " " & lbSort.Text
                End If
            End With
        ElseIf ddlSubscription.SelectedValue = "View Deleted Subscriptions" Then
            With dvSubscriptionSource
                .Table = Manager.CategoryM.dsGetCategory(intUserID).Tables(0)
                .RowFilter = "status_id = " & intDeleted.ToString
                If strRowSorting <> "" Then
                    .Sort = strRowSorting & " " & lbSort.Text
                End If
            End With
        End If
        ' The page index must be set before DataBind, or the grid renders the page from its
        ' previous index.
        dgSubscription.CurrentPageIndex = intCurrentPage
        dgSubscription.DataSource = dvSubscriptionSource
        dgSubscription.DataBind()
        Paging()
    End Sub

    Private Sub dgSubscription_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgSubscription.SortCommand
        ' Flips the direction on each click, whichever column is clicked. Empty or "asc" becomes
        ' "desc", so the first click on any column sorts descending.
        If lbSort.Text = "desc" Then
            lbSort.Text = "asc"
        Else
            lbSort.Text = "desc"
        End If
        LoadFilteredDataGrid(dgSubscription.CurrentPageIndex, e.SortExpression)
        ' Stored after the reload so that later paging, page-size and status actions keep sorting
        ' by this column.
        lbRow.Text = e.SortExpression
    End Sub

    Private Sub dgSubscription_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgSubscription.PageIndexChanged
        Dim intCurrentPage = 0
        ' An index outside the checked range falls back to the first page.
        If e.NewPageIndex >= 0 And e.NewPageIndex <= dgSubscription.PageCount Then
            intCurrentPage = e.NewPageIndex
        End If
        LoadFilteredDataGrid(intCurrentPage, lbRow.Text)
    End Sub

    Private Sub ddlRecord_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlRecord.SelectedIndexChanged
        ' Jumps back to page 0, because the old page index may be past the last page at the new
        ' size.
        dgSubscription.PageSize = CType(ddlRecord.SelectedValue, Integer)
        LoadFilteredDataGrid(0, lbRow.Text)
    End Sub

    Protected Sub bInvisible_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bInvisible.Click
        UpdateSubscription(intInvisible)
        LoadFilteredDataGrid(0, lbRow.Text)
    End Sub

    ''' <summary>
    ''' Opens the edit page in "ed" mode only when exactly one row on the current page is checked.
    ''' </summary>
    Protected Sub bRename_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bRename.Click
        Dim intSubscriptionID = intSelectedSubscriptionID()
        If intSubscriptionID > 0 Then
            Response.Redirect("~/Management/Subscription/AddSubscription.aspx?category_id=" & intSubscriptionID.ToString & "&mode=ed")
        Else
            lbError.Text = "* Select 1 subscription only."
        End If
    End Sub

    ''' <summary>
    ''' Returns the ID of the single checked row, or 0 when none is checked. It returns -1 as soon
    ''' as a second checked row is found, so IDs 7 and 9 checked gives -1. Callers treat both 0 and
    ''' -1 as an error through their "&gt; 0" test.
    ''' </summary>
    Private Function intSelectedSubscriptionID() As Integer
        Dim item As DataGridItem
        Dim i As Integer = 0
        Dim intCategoryID As Integer = 0
        Dim boolMoreThanOne As Boolean = False

        For Each item In dgSubscription.Items
            Dim cb As System.Web.UI.HtmlControls.HtmlInputCheckBox = CType(item.FindControl("dgSubscriptionCheckbox"), HtmlControls.HtmlInputCheckBox)
            If Not cb Is Nothing And cb.Checked = True Then
                intCategoryID = CType(dgSubscription.Items(i).Cells(1).Text, Integer)
                If boolMoreThanOne = True Then
                    Return -1
                Else
                    boolMoreThanOne = True
                End If
            End If
            i = i + 1
        Next
        Return intCategoryID
    End Function

    ''' <summary>
    ''' Same as the top Active button, for the lower button row shown when a page has 20 or more
    ''' rows.
    ''' </summary>
    Protected Sub bActive2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bActive2.Click
        UpdateSubscription(intActive)
        LoadFilteredDataGrid(0, lbRow.Text)
    End Sub

    Protected Sub bInvisible2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bInvisible2.Click
        UpdateSubscription(intInvisible)
        LoadFilteredDataGrid(0, lbRow.Text)
    End Sub

    Protected Sub bDelete2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bDelete2.Click
        UpdateSubscription(intDeleted)
        LoadFilteredDataGrid(0, lbRow.Text)
    End Sub

    ''' <summary>
    ''' Same as bRename_Click, except that it writes the error to lbError2 so the message appears
    ''' next to the lower buttons.
    ''' </summary>
    Protected Sub bRename2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bRename2.Click
        Dim intSubscriptionID = intSelectedSubscriptionID()
        If intSubscriptionID > 0 Then
            Response.Redirect("~/Management/Subscription/AddSubscription.aspx?category_id=" & intSubscriptionID.ToString & "&mode=ed")
        Else
            lbError2.Text = "* Select 1 subscription only."
        End If
    End Sub

End Class
