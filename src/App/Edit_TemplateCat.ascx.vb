' An admin-only control for browsing and editing a hierarchy of template categories. On every
' request it takes the current category id from the query string into ViewState, then rebuilds the
' whole tree from a flat list of all categories. It also rebuilds a breadcrumb by walking parent
' ids upward. The grid of direct children is bound only on first load and rebound after each add
' or delete, so it follows the ViewState category.
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports Spread.Manager
Imports Spread.DAL

Public Class admin_Spread_Edit_TemplateCat
    Inherits System.Web.UI.UserControl

    Protected WithEvents Tree As Global.System.Web.UI.WebControls.TreeView
    Protected WithEvents netvigationBar As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents gvTempCat As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents TBadd As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents BNadd As Global.System.Web.UI.WebControls.Button
    Protected WithEvents HyperLink1 As Global.System.Web.UI.WebControls.HyperLink

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not (HttpContext.Current.User.IsInRole("Admins")) Then
            FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If

        ' ViewState starts at 0, the root, so a request without tempcat_id lists top-level
        ' categories.
        If ViewState("cat_id") Is Nothing Then
            ViewState.Add("cat_id", 0)
        End If

        If Not String.IsNullOrEmpty(Request.QueryString("tempcat_id")) Then
            ViewState("cat_id") = Request.QueryString("tempcat_id")
        End If

        Dim cat_id As Integer = ViewState("cat_id")

        'Load Table View and Tree View
        loadTree()
        Tree.ExpandAll()
        ' The breadcrumb links are added dynamically and are not restored on postback, so this
        ' runs on every request, not just the first.
        loadParent(cat_id)
        If Not IsPostBack Then

            loadtable()

        End If


    End Sub

    Private Sub loadTree()

        Tree.Nodes.Clear()

        Dim node As New TreeNode()
        node.Selected = True
        node.Value = 0
        node.Expanded = True
        node.Text = "Template Category"
        node.NavigateUrl = "~/Admin/EditTempCat.aspx"
        Tree.Nodes.Add(node)

        Dim current As Integer = ViewState("cat_id")
        Dim name As String = ""
        Dim path As String = ""
        Dim pid As Integer
        Dim cat_id As Integer
        ' Each row's parentPath is passed to FindNode, so it must match the value path of a node
        ' already added, which means parents must come before their children in this result.
        For Each Row As DataRow In Spread.Manager.TemplateCategoryM.dsGetAllChildren(0).Tables(0).Rows

            pid = Row("parent_id")
            cat_id = Row("tempcat_id")
            name = Row("category_name").ToString
            path = Row("parentPath").ToString
            Dim child As New TreeNode
            child.Text = name
            child.NavigateUrl = "~/Admin/EditTempCat.aspx?tempcat_id=" & cat_id

            child.Value = cat_id
            If cat_id = current Then
                child.Selected = True
            End If
            Tree.FindNode(path).ChildNodes.Add(child)

        Next

    End Sub

    ''' <summary>
    ''' Each call inserts its link and then a separator at index 0 before recursing on the parent.
    ''' For example, with 7 under 3 under root, the calls yield [&gt;, 7], then [&gt;, 3, &gt;, 7],
    ''' then [Template Category, &gt;, 3, &gt;, 7].
    ''' </summary>
    Private Sub loadParent(ByVal parent As Integer)
        Dim existParent As Boolean = False
        Dim name As String = ""
        Dim Pid As Integer
        Dim cat_id As Integer

        Dim separator As New Label

        separator.Text = " > "


        ' If several rows come back, only the last row's values are used.
        For Each Row As DataRow In Spread.Manager.TemplateCategoryM.dsGetCategory(parent).Tables(0).Rows
            existParent = True
            Pid = Row("parent_id")
            cat_id = Row("tempcat_id")
            name = Row("category_name").ToString

        Next

        If existParent Then
            Dim cat As New HyperLink
            cat.Text = name
            cat.NavigateUrl = "EditTempCat.aspx?tempcat_id=" & cat_id
            cat.Visible = True
            netvigationBar.Controls.AddAt(0, cat)

            netvigationBar.Controls.AddAt(0, separator)
            loadParent(Pid)
        Else
            'Default Parent 
            Dim Main As New HyperLink
            Main.Text = "Template Category"
            Main.NavigateUrl = "EditTempCat.aspx"
            netvigationBar.Controls.AddAt(0, Main)

        End If


    End Sub

    Private Sub loadtable()

        Dim cat_id As Integer = ViewState("cat_id")


        gvTempCat.DataSource = Spread.Manager.TemplateCategoryM.dsGetChildren(cat_id)


        gvTempCat.DataBind()


    End Sub

    Protected Sub BNadd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BNadd.Click
        ' Whitespace-only input is ignored, but the name is stored untrimmed.
        If TBadd.Text.Trim <> "" Then
            Dim cat_id As Integer = ViewState("cat_id")

            Spread.Manager.TemplateCategoryM.intAddCategory(TBadd.Text, cat_id)
            ' The tree was already built earlier in Page_Load, so a new or deleted category
            ' appears there only on the next request.
            loadtable()
        End If
    End Sub

    Protected Sub gvTempCat_RowCommand(ByVal sender As Object, ByVal e As GridViewCommandEventArgs) Handles gvTempCat.RowCommand
        If e.CommandName = "DeleteCat" Then
            ' CommandArgument is converted to Integer and used as the category id to delete.
            Dim intTempCat_id As Integer = e.CommandArgument
            Spread.Manager.TemplateCategoryM.intDeleteCategory(intTempCat_id)
            loadtable()
        End If
    End Sub
End Class
