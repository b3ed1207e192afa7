' Admin-only control that lists templates in a paged, sortable grid. The grid is filtered by the
' category picked in a tree, by active or deleted status and, under the Private node, by user.
' Every handler ends in LoadExistTemplate, which rebuilds a DataView from TemplateM and rebinds
' the grid. The sort column and direction live in the labels lbRow and lbSort, so they survive
' postbacks. Bulk status changes read the checked boxes in the grid before the grid is reloaded.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Security
Imports System.Data.SqlClient
Imports Spread.Manager
Imports Spread.Web

Public Class admin_Spread_TemplateSettings
    Inherits System.Web.UI.UserControl

    Protected WithEvents Tree As System.Web.UI.WebControls.TreeView
    Protected WithEvents ddlFilter As System.Web.UI.WebControls.DropDownList
    Protected WithEvents LBPrivate As System.Web.UI.WebControls.Label
    Protected WithEvents allUsers As System.Web.UI.WebControls.DropDownList
    Protected WithEvents bActive As System.Web.UI.WebControls.Button
    Protected WithEvents bDelete As System.Web.UI.WebControls.Button
    Protected WithEvents lbSort As System.Web.UI.WebControls.Label
    Protected WithEvents lbRow As System.Web.UI.WebControls.Label
    Protected WithEvents gvTemplate As System.Web.UI.WebControls.GridView
    Protected WithEvents ddlRecord As System.Web.UI.WebControls.DropDownList

    ''' <summary>
    ''' Status ids written by UpdateTemplateStatus; the active view shows every row whose status is
    ''' not intDeleted.
    ''' </summary>
    Const intActive As Integer = 1
    Const intDeleted As Integer = 0

    ''' <summary>
    ''' Returns True as soon as table 0 holds any row, so one or more matches count as existing.
    ''' </summary>
    Private Function isTemplateExist(ByVal strTemplateName As String) As Boolean
        Dim ds As DataSet = TemplateM.dsGetSingleTemplate(strTemplateName)
        Dim dt As DataTable = ds.Tables(0)

        For Each dr As DataRow In dt.Rows
            Return True
        Next
        Return False
    End Function

    Protected Sub bActive_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bActive.Click
        UpdateTemplateStatus(intActive)
        ' Reloads at page 0 with the stored sort column so the grid shows the new statuses.
        LoadExistTemplate(0, lbRow.Text)
    End Sub

    Protected Sub bDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bDelete.Click
        UpdateTemplateStatus(intDeleted)
        LoadExistTemplate(0, lbRow.Text)
    End Sub

    Private Sub UpdateTemplateStatus(ByVal intStatusID As Integer)
        Dim gr As GridViewRow
        Dim chk As HtmlInputCheckBox

        Try
            For Each gr In gvTemplate.Rows
                ' Takes the second control of the first cell as the checkbox; CType throws if
                ' another control type sits there.
                chk = CType(gr.Cells(0).Controls(1), HtmlInputCheckBox)

                If chk IsNot Nothing And chk.Checked Then
                    ' The checkbox Value carries the template id, converted with CInt.
                    TemplateM.intUpdateTemplateStatus(CInt(chk.Value), intStatusID)
                End If
            Next
        Finally
            gr = Nothing
        End Try
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If System.Web.HttpContext.Current.User.IsInRole("Admins") = False Then
            ' Response.End stops the request so the grid is never loaded for non-admins.
            FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If

        If Not IsPostBack Then
            ' Runs before loadTree, so Tree.SelectedNode must already exist from the tree as first
            ' built.
            LoadExistTemplate()
            bDelete.Attributes.Add("onclick", "return confirm('Are you sure to delete the Template(s)?');")
            loadUserList()
            loadTree()
            Tree.ExpandAll()
        End If
    End Sub

    Private Sub loadTree()
        Dim strName As String = ""
        Dim intParentID As Integer
        Dim intID As Integer
        Dim strParentPath As String = ""
        Dim header As TreeNode

        ' Each category is attached under the node found by its parentPath value path (for example
        ' "0/3" means node 3 under root 0), so parents must precede children in row order.
        For Each dr As DataRow In TemplateCategoryM.dsGetAllChildren(0).Tables(0).Rows
            intParentID = CInt(dr("parent_id"))
            intID = CInt(dr("tempcat_id"))
            strName = dr("category_name").ToString
            strParentPath = dr("parentPath").ToString

            Dim node As New TreeNode
            node.Text = strName
            node.Value = CStr(intID)
            Tree.FindNode(strParentPath).ChildNodes.Add(node)
        Next

        'add private template into tree
        header = New TreeNode
        ' -1 marks the Private pseudo-category that LoadExistTemplate and Tree_SelectedNodeChanged
        ' test for.
        header.Value = CStr(-1)
        header.Expanded = True
        header.Text = "Private"
        Tree.FindNode(CStr(0)).ChildNodes.Add(header)
    End Sub

    Protected Sub gvTemplate_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gvTemplate.PageIndexChanging
        Dim intCurrentPage As Integer = 0

        ' An index outside the range falls back to page 0.
        If e.NewPageIndex >= 0 And e.NewPageIndex <= gvTemplate.PageCount Then
            intCurrentPage = e.NewPageIndex
        End If

        LoadExistTemplate(intCurrentPage, lbRow.Text)
    End Sub

    Protected Sub gvTemplate_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gvTemplate.Sorting
        ' Flips the direction; a value other than asc or desc is left unchanged.
        If lbSort.Text = "asc" Then
            lbSort.Text = "desc"
        ElseIf lbSort.Text = "desc" Then
            lbSort.Text = "asc"
        End If

        LoadExistTemplate(gvTemplate.PageIndex, e.SortExpression)
        ' The column is stored only after loading, so later reloads reuse it.
        lbRow.Text = e.SortExpression
    End Sub

    Private Sub LoadExistTemplate(Optional ByVal intCurrentPage As Integer = 0, Optional ByVal strRowSorting As String = "")
        Dim dv As New DataView
        Dim strFilter As String = ""

        ' Under Private with one user chosen, rows must have category_id equal to the negated user
        ' id, e.g. user 7 gives " and category_id = -7".
        If CDbl(Tree.SelectedNode.Value) = -1 And allUsers.SelectedValue <> "All" Then
            strFilter = " and category_id = " & CStr(CInt(allUsers.SelectedValue) * -1)
        End If

        ' If the filter is neither active nor deleted, the view gets no table and the grid binds
        ' empty.
        If ddlFilter.SelectedValue = "active" Then
            With dv
                .Table = TemplateM.dsGetTemplate(CInt(Tree.SelectedNode.Value)).Tables(0)
                .RowFilter = "status_id <> " & intDeleted.ToString & strFilter

                If strRowSorting <> "" Then
                    ' Produces a sort such as "column desc" from the stored direction.
                    .Sort = strRowSorting & " " & lbSort.Text
                End If
            End With
        ElseIf ddlFilter.SelectedValue = "deleted" Then
            With dv
                .Table = TemplateM.dsGetTemplate(CInt(Tree.SelectedNode.Value)).Tables(0)
                .RowFilter = "status_id = " & intDeleted.ToString & strFilter

                If strRowSorting <> "" Then
                    .Sort = strRowSorting & " " & lbSort.Text
                End If
            End With
        End If

        gvTemplate.PageIndex = intCurrentPage
        gvTemplate.DataSource = dv
        gvTemplate.DataBind()
    End Sub

    Private Sub loadUserList()
        Dim objRoles As New RolesDB()
        allUsers.DataSource = objRoles.GetUsers()
        allUsers.DataBind()
        ' Inserted after binding, so "All" is first and disables the user filter.
        allUsers.Items.Insert(0, "All")
    End Sub

    Protected Sub ddlFilter_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlFilter.SelectedIndexChanged, allUsers.SelectedIndexChanged
        ' Both dropdowns reload at page 0 with no sort column.
        LoadExistTemplate()
    End Sub

    Protected Sub ddlRecord_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlRecord.SelectedIndexChanged
        ' The page size comes straight from the dropdown value; the grid then restarts at page 0.
        gvTemplate.PageSize = CInt(ddlRecord.SelectedValue)
        LoadExistTemplate(0, lbRow.Text)
    End Sub

    Private Function GetImagePath(ByVal strPath As Object) As String
        ' strPath is appended directly to the mapped folder, with no separator added.
        Return Server.MapPath("~/" & System.Configuration.ConfigurationManager.AppSettings("Template")) & strPath
    End Function

    Protected Sub Tree_SelectedNodeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Tree.SelectedNodeChanged
        ' Mono raises this when code or markup selects a node; only a user's click (a postback) counts.
        If Not IsPostBack Then Exit Sub
        ' Only the Private node shows the user dropdown that feeds its filter.
        If CDbl(Tree.SelectedValue) = -1 Then
            LBPrivate.Visible = True
            allUsers.Visible = True
        Else
            LBPrivate.Visible = False
            allUsers.Visible = False
        End If

        LoadExistTemplate()
    End Sub
End Class
