' Lets an administrator create or edit a template: its name, its category (a shared tree category
' or a private one tied to a user), its main source file, a preview image with a generated
' thumbnail, and up to ten extra files listed in a grid. Page_Load turns away non-admins. When
' TemplateID is in the query string, it then loads the record, the source text and the file list
' before building the category tree, so the stored category appears checked. The chosen category
' lives either in the tree's single checked leaf or in CBPrivate plus allUsers, and a negative
' category id marks a private template. Saving goes through TemplateM and TemplateFileM and writes
' into a folder named after the template id under the "Template" app setting; a new template
' redirects back with its id, so later requests run in edit mode.
Imports System.Configuration
Imports System.IO
Imports System.Web.Mail
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.Security
Imports System.Web
Imports Spread
Imports Spread.Manager

Partial Class admin_Spread_Edit_Template
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Passed to intAddTemplate as the active flag for every newly created template.
    ''' </summary>
    Private Const intActive As Integer = 1

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'Security Check
        If Not HttpContext.Current.User.IsInRole("Admins") Then
            ' Response.End stops the request here, so nothing below runs for a user outside the
            ' Admins role.
            FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If

        'If User is not Authenticated
        Dim ident As System.Security.Principal.IIdentity
        ident = HttpContext.Current.User.Identity
        ' A blank identity name is also treated as not logged in and sent to the login page.
        If ident.Name Is Nothing Or ident.Name = "" Then
            FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If

        ' Cleared on every request, so a result message shows only for the action that produced
        ' it.
        lbResult.Text = ""

        ' Category 0 is the tree's root value, so by default no leaf category starts checked.
        If ViewState("cat_id") Is Nothing Then
            ViewState.Add("cat_id", 0)
        End If

        If Not IsPostBack Then

            ' The browser confirm dialog returns false on Cancel, which stops the postback and so
            ' bDelete_Click never runs.
            bDelete.Attributes.Add("onclick", "return confirm('Are you sure to delete the file(s)?');")

            'Load Template
            If Not Request.QueryString("TemplateID") Is Nothing And Request.QueryString("TemplateID") <> "" Then
                If ViewState("templateID") Is Nothing Then
                    ViewState.Add("templateID", CType(Request.QueryString("TemplateID"), Integer))
                End If
                ' This must run before loadCategory, because it stores the template's category in
                ' ViewState("cat_id"), and loadCategory reads that value to check the matching
                ' node.
                LoadSpreadTemplate(CType(Request.QueryString("TemplateID"), Integer))
                LoadTemplateFile(CType(Request.QueryString("TemplateID"), Integer))

                ' Only new templates are subject to these two validators; edit mode turns them
                ' off.
                RequiredFieldValidator2.Enabled = False
                RequiredFieldValidator3.Enabled = False

            Else 'Insert

                ' Insert mode has no stored files or source text, so the delete button, the editor
                ' box and its label are hidden.
                bDelete.Visible = False
                tbTemplate.Visible = False
                lbSourceCode.Visible = False

            End If

            loadUserList()
            loadCategory()
            Tree.ExpandAll()
        End If

    End Sub

    Private Sub loadUserList()
        Dim membershipRoles As New Spread.Web.RolesDB
        ' The users bound here are the choices for a private template; the selected value becomes
        ' the negated category id.
        allUsers.DataSource = membershipRoles.GetUsers
        allUsers.DataBind()
    End Sub

    Private Sub loadCategory()

        Tree.Nodes.Clear()

        Dim newNode As New TreeNode
        With newNode
            .Selected = True
            ' The root's value is 0, which is the parent id passed to dsGetAllChildren below, so
            ' top-level rows find it by value path.
            .Value = 0
            .Expanded = True
            .Text = "Template Category"
            .SelectAction = TreeNodeSelectAction.None
        End With
        Tree.Nodes.Add(newNode)

        'set upper category
        Dim current_cat_id, parent_id As Integer
        Dim category_name As String = ""
        Dim parentPath As String = ""

        current_cat_id = CType(ViewState("cat_id"), Integer)

        ' Each row's parentPath must name a node already in the tree, so parents have to come
        ' before their children in this result; FindNode returns Nothing otherwise.
        For Each r As DataRow In TemplateCategoryM.dsGetAllChildren(0).Tables(0).Rows
            parent_id = CType(r("parent_id"), Integer)
            category_name = r("category_name").ToString
            parentPath = r("parentPath").ToString

            Dim newNode2 As New TreeNode
            With newNode2
                .Text = category_name
                .Value = r("tempcat_id")
            End With

            ' Any node that gains a child is made non-selectable, so only leaf categories raise
            ' SelectedNodeChanged and can be picked.
            Tree.FindNode(parentPath).SelectAction = TreeNodeSelectAction.None
            Tree.FindNode(parentPath).ChildNodes.Add(newNode2)

            ' Only the node matching the stored category shows a checkbox, and it is checked; this
            ' gives the single checked node that the save code requires.
            If CType(r("tempcat_id"), Integer) = current_cat_id Then

                With newNode2
                    .Checked = True
                    .Selected = True
                    .ShowCheckBox = True
                End With
            End If
        Next

        ' Private Template
        If current_cat_id < 0 Then
            ' A negative id is a private template for one user. For example, a cat_id of -5 checks
            ' CBPrivate and selects the user whose value is "5".
            CBPrivate.Checked = True
            allUsers.SelectedValue = CType(current_cat_id * -1, String)
        End If

    End Sub

    Protected Sub Tree_SelectedNodeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tree.SelectedNodeChanged
        ' Mono raises this when code or markup selects a node; only a user's click (a postback) counts.
        If Not IsPostBack Then Exit Sub

        ' Only leaves take the choice. Unchecking the previous node and hiding its box keeps
        ' Tree.CheckedNodes at one at most.
        If Tree.SelectedNode.ChildNodes.Count = 0 Then
            If Tree.CheckedNodes.Count > 0 Then
                Tree.CheckedNodes(0).ShowCheckBox = False
                Tree.CheckedNodes(0).Checked = False
            End If

            Tree.SelectedNode.ShowCheckBox = True
            Tree.SelectedNode.Checked = True
            ' Picking a tree category cancels the private choice; this is the only way CBPrivate
            ' gets unchecked, because CBPrivate_CheckedChanged re-checks it.
            CBPrivate.Checked = False
        End If
    End Sub

    Private Sub LoadTemplateFile(ByVal intTemplateID As Integer, Optional ByVal intCurrentPage As Integer = 0, Optional ByVal strRowSorting As String = "")
        Dim dv As New DataView
        With dv
            .Table = TemplateFileM.dsGetFile(intTemplateID).Tables(0)
            If Not strRowSorting = "" Then
                ' The direction comes from lbSort. For example, a column "file_name" with lbSort
                ' "asc" gives the sort "file_name asc".
                .Sort = strRowSorting & " " & lbSort.Text
            End If
            ' Setting the page index before binding makes the grid show that page of the sorted
            ' view.
            gvUpload.PageIndex = intCurrentPage
            gvUpload.DataSource = dv
            gvUpload.DataBind()
        End With
    End Sub
#Region "Spread Code"
    ' load frist template_source file
    Private Sub LoadSpreadTemplate(ByVal intTemplateID As Integer)
        Dim ds As DataSet = TemplateM.dsGetSingleTemplate(intTemplateID)
        Dim dt As DataTable = ds.Tables(0)

        'load file
        For Each r As DataRow In dt.Rows
            tbTemplateName.Text = r("template_name").ToString
            lbSource.Text = r("template_content_url").ToString
            lbPreview.Text = r("template_preview_url").ToString
            ViewState("cat_id") = CType(r("category_id"), Integer)
            ' The physical path is the app root, the "Template" setting, the template id, then the
            ' source file name. For example, a setting of "templates/", id 7 and "a.html" map
            ' "~/templates/7/a.html".
            tbTemplate.Text = strGetFileContent(Server.MapPath("~/" & ConfigurationManager.AppSettings("Template").ToString & intTemplateID & "/" & r("template_content_url").ToString))
        Next
    End Sub

    Private Function strGetFileContent(ByVal strPhysicalPath As String) As String
        ' Read text and build string
        Dim strReturn As String = ""

        ' A missing file gives an empty string, so the editor box opens empty instead of throwing.
        If (File.Exists(strPhysicalPath)) Then

            Dim r As New StreamReader(strPhysicalPath)
            strReturn = r.ReadToEnd
            r.Close()
        End If

        Return strReturn

    End Function

    Private Sub WriteFileContent(ByVal strPhysicalPath As String, ByVal strFileContent As String)
        ' Only an existing file is overwritten; a missing source file is not recreated from the
        ' editor text.
        If (File.Exists(strPhysicalPath)) Then

            Dim r As New StreamWriter(strPhysicalPath)
            r.Write(strFileContent)
            r.Close()
        End If

    End Sub

    Private Sub UploadFile(ByVal upload As FileUpload, ByVal intTemplateID As Integer)

        If Not upload.PostedFile.FileName Is Nothing And upload.PostedFile.FileName <> "" Then

            Dim sFolder As String = Server.MapPath("~/" & ConfigurationManager.AppSettings("Template") & CType(intTemplateID, String) & "/")

            If Not Directory.Exists(sFolder) Then
                Directory.CreateDirectory(sFolder)
            End If

            Dim strFileName As String = Path.GetFileName(upload.PostedFile.FileName.Trim)

            ' SaveAs overwrites a file of the same name in the template folder; the database row
            ' is added only if this template does not already list that name.
            upload.PostedFile.SaveAs(sFolder + strFileName)

            If (Not isFileExist(intTemplateID, strFileName)) Then
                TemplateFileM.intAddFile(intTemplateID, strFileName, DateTime.Now)
            End If

        End If

    End Sub

    Private Sub BatchUpload(ByVal intTemplateID As Integer)
        ' Each of the ten optional upload boxes is handled on its own; empty ones are skipped
        ' inside UploadFile.
        UploadFile(FileUpload1, intTemplateID)
        UploadFile(FileUpload2, intTemplateID)
        UploadFile(FileUpload3, intTemplateID)
        UploadFile(FileUpload4, intTemplateID)
        UploadFile(FileUpload5, intTemplateID)
        UploadFile(FileUpload6, intTemplateID)
        UploadFile(FileUpload7, intTemplateID)
        UploadFile(FileUpload8, intTemplateID)
        UploadFile(FileUpload9, intTemplateID)
        UploadFile(FileUpload10, intTemplateID)
    End Sub

    ' add template_source to DB and Server
    Private Sub SaveSpreadTemplate()
        Dim intTemplateID As Integer = 0

        If Not Request.QueryString("TemplateID") Is Nothing And Request.QueryString("TemplateID") <> "" Then
            ' The page's id reloads the page; SaveExistTemplate gives -1 after a rejected rename.
            intTemplateID = Request.QueryString("TemplateID")
            SaveExistTemplate(intTemplateID)
            LoadSpreadTemplate(intTemplateID)
            LoadTemplateFile(intTemplateID)
        Else
            intTemplateID = SaveNewTemplate()
            ' The redirect puts the new id in the query string, so the reloaded page runs in edit
            ' mode; if intAddTemplate returned 0 or less, no files were saved and that id is
            ' passed along as is.
            Response.Redirect("~/Admin/EditTemplate.aspx?TemplateID=" & CType(intTemplateID, String))
        End If

    End Sub

    Private Function SaveNewTemplate() As Integer
        Dim intCategoryID As Integer
        Dim strSourceName As String = Path.GetFileName(fileSource.PostedFile.FileName.Trim)
        Dim strPreviewName As String = Path.GetFileName(filePreview.PostedFile.FileName.Trim)

        ' bSave_Click has already checked that exactly one tree leaf is checked or that CBPrivate
        ' is on, so one of these branches sets the category.
        If Tree.CheckedNodes.Count = 1 Then
            intCategoryID = CType(Tree.CheckedNodes(0).Value, Integer)
        ElseIf CBPrivate.Checked Then
            intCategoryID = CType(allUsers.SelectedValue, Integer) * -1
        End If

        ' The file names are stored before upload; the files themselves are written only once a
        ' positive id exists to name their folder.
        Dim intTemplateID As Integer = TemplateM.intAddTemplate(tbTemplateName.Text.Trim, strSourceName, strPreviewName, DateTime.Now, intActive, intCategoryID)

        If intTemplateID > 0 Then
            UploadFile(fileSource, intTemplateID)
            UploadFile(filePreview, intTemplateID)
            saveThumbnail(intTemplateID, 200)
            BatchUpload(intTemplateID)
        End If
        Return intTemplateID
    End Function

    ''' <summary>
    ''' If the new name belongs to another template, nothing is changed and -1 is returned; keeping
    ''' the template's own name is allowed.
    ''' </summary>
    Private Function SaveExistTemplate(ByVal intTemplateID As Integer) As Integer
        Dim ds As DataSet = TemplateM.dsGetSingleTemplate(intTemplateID)
        Dim dt As DataTable = ds.Tables(0)
        Dim strOldTemplateName As String = ""

        For Each r As DataRow In dt.Rows
            strOldTemplateName = r("template_name").ToString
        Next

        'only when TemplateName NOT exist, can user save it.
        If Not isTemplateExist(tbTemplateName.Text.Trim) Or strOldTemplateName = tbTemplateName.Text.Trim Then

            'Save TemplateName & Date Update to DB
            TemplateM.intUpdateTemplateName(intTemplateID, tbTemplateName.Text.Trim, DateTime.Now)

            'user select new source 
            If Not fileSource.PostedFile.FileName Is Nothing And fileSource.PostedFile.FileName <> "" Then
                'update database
                TemplateM.intUpdateTemplateSource(intTemplateID, Path.GetFileName(fileSource.PostedFile.FileName.Trim), DateTime.Now)
                'delete old file
                DeleteFile(lbSource.Text)
                'upload new file
                UploadFile(fileSource, intTemplateID)
            Else
                ' With no new source uploaded, the editor text is written back into the current
                ' source file, whose name lbSource holds from LoadSpreadTemplate.
                Dim sFolder As String = Server.MapPath("~/" & ConfigurationManager.AppSettings("Template") & CType(intTemplateID, String) & "/")
                WriteFileContent(sFolder + lbSource.Text, tbTemplate.Text)

            End If

            'user select new preview
            If Not filePreview.PostedFile.FileName Is Nothing And filePreview.PostedFile.FileName <> "" Then
                'update database
                TemplateM.intUpdateTemplatePreview(intTemplateID, Path.GetFileName(filePreview.PostedFile.FileName.Trim), DateTime.Now)
                'delete old file
                DeleteFile(lbPreview.Text)
                'upload new file
                UploadFile(filePreview, intTemplateID)
                'save new thumbnail
                saveThumbnail(intTemplateID, 200)
            End If

            'Save Category to DB
            Dim intCategoryID As Integer
            ' The category is recomputed from the current tree or private selection and saved even
            ' when it did not change.
            If Tree.CheckedNodes.Count = 1 Then
                intCategoryID = CType(Tree.CheckedNodes(0).Value, Integer)
            ElseIf CBPrivate.Checked Then
                intCategoryID = CType(allUsers.SelectedValue, Integer) * -1
            End If

            TemplateM.intUpdateTemplateCategory(intTemplateID, intCategoryID, DateTime.Now)
            BatchUpload(intTemplateID)
            lbResult.Text = "The template is updated successfully."
            Return intTemplateID
        Else
            lbResult.Text = "Template Name already exists."
            Return -1
        End If


    End Function

    Private Sub saveThumbnail(ByVal intTemplateID As Integer, ByVal thumbnailsize As Integer)
        If Not filePreview.PostedFile.FileName Is Nothing And filePreview.PostedFile.FileName <> "" Then

            Dim sFolder As String = Server.MapPath("~/" & ConfigurationManager.AppSettings("Template") & CType(intTemplateID, String) & "/")

            If Not Directory.Exists(sFolder) Then
                Directory.CreateDirectory(sFolder)
            End If

            Dim strFileName As String = Path.GetFileName(filePreview.PostedFile.FileName.Trim)

            ' The old thumbnail is removed first, so a failed resize does not leave a stale one in
            ' place.
            If File.Exists(sFolder & "Thumbnail.jpg") Then
                File.Delete(sFolder & "Thumbnail.jpg")
            End If

            Dim img As System.Drawing.Image = System.Drawing.Image.FromFile(sFolder & strFileName)
            ' This keeps a reference to the original image, which the file holds open; img is
            ' reassigned to the thumbnail below.
            Dim preview As System.Drawing.Image = img

            With img
                If .Height > .Width Then
                    ' The longer side becomes thumbnailsize. For example, an 400x800 image with
                    ' size 200 has ratio 0.5 and gives a 100x200 thumbnail.
                    Dim ratio As Double = CDbl(.Width) / CDbl(.Height)
                    img = img.GetThumbnailImage(CInt(thumbnailsize * ratio), thumbnailsize, Nothing, System.IntPtr.Zero)
                Else
                    Dim ratio As Double = CDbl(.Height) / CDbl(.Width)
                    ' For example, an 800x600 image with size 200 has ratio 0.75 and gives a
                    ' 200x150 thumbnail; a square image takes this branch and gives 200x200.
                    img = img.GetThumbnailImage(thumbnailsize, CInt(thumbnailsize * ratio), Nothing, System.IntPtr.Zero)
                End If
            End With
            ' Both images are released, so the preview file can be deleted or uploaded again.
            preview.Dispose()
            img.Save(sFolder & "thumbnail.jpg")
            img.Dispose()
        End If
    End Sub

    Private Function isTemplateExist(ByVal strName As String) As Boolean

        Dim ds As DataSet = TemplateM.dsGetSingleTemplate(strName)
        Dim dt As DataTable = ds.Tables(0)

        'load file
        For Each r As DataRow In dt.Rows
            ' Any row returned for the name counts as a match.
            Return True
        Next

        Return False
    End Function

    Private Function isFileExist(ByVal intTemplateID As Integer, ByVal strFileName As String) As Boolean
        Dim ds As DataSet = TemplateFileM.dsGetSingleFile(strFileName)
        Dim dt As DataTable = ds.Tables(0)
        'load file
        For Each r As DataRow In dt.Rows
            ' The lookup is by file name only and can return rows for other templates, so only a
            ' row for this template counts.
            If intTemplateID = CType(r("template_id"), Integer) Then
                Return True
            End If
        Next

        Return False
    End Function
#End Region
    Protected Sub bSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bSave.Click


        If Page.IsValid Then
            ' Exactly one checked leaf or the private checkbox is required before anything is
            ' saved.
            If ((Tree.CheckedNodes.Count = 1) Or CBPrivate.Checked) Then
                SaveSpreadTemplate()
            Else
                lbResult.Text = "Please select ONE category."
            End If
        End If

    End Sub


    Protected Sub gvUpload_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gvUpload.PageIndexChanging
        Dim currentPage As Integer = 0
        ' An index outside this range falls back to the first page.
        If e.NewPageIndex >= 0 And e.NewPageIndex <= gvUpload.PageCount Then
            currentPage = e.NewPageIndex
        End If

        ' lbRow keeps the last sort column, so paging keeps the current ordering.
        LoadTemplateFile(CType(Request.QueryString("TemplateID"), Integer), currentPage, lbRow.Text)
    End Sub

    Protected Sub gvUpload_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gvUpload.Sorting
        ' The direction flips on every sort click, whichever column is clicked; any other lbSort
        ' value is left unchanged.
        If lbSort.Text = "asc" Then
            lbSort.Text = "desc"
        ElseIf lbSort.Text = "desc" Then
            lbSort.Text = "asc"
        End If

        LoadTemplateFile(CType(Request.QueryString("TemplateID"), Integer), gvUpload.PageIndex, e.SortExpression)
        ' Stored after loading, so later paging and deletes reuse this column.
        lbRow.Text = e.SortExpression
    End Sub

    Protected Sub bDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bDelete.Click
        DeleteTemplateFile()
        LoadTemplateFile(CType(Request.QueryString("TemplateID"), Integer), 0, lbRow.Text)
    End Sub

    Private Sub DeleteFile(ByVal intFileID As Integer)

        ' The file name must be read from the database before intDeleteFile removes the row, which
        ' is why DeleteTemplateFile calls this first.
        Dim ds As DataSet = TemplateFileM.dsGetSingleFile(intFileID)
        Dim dt As DataTable = ds.Tables(0)

        'load file
        Dim strFileName As String = ""

        For Each r As DataRow In dt.Rows
            strFileName = r("file_name").ToString
        Next

        DeleteFile(strFileName)
    End Sub

    Private Sub DeleteFile(ByVal fileName As String)

        ' The folder always comes from the query string's TemplateID, so both overloads act only
        ' on the template being edited.
        fileName = Server.MapPath("~/" & ConfigurationManager.AppSettings("Template").ToString & Request.QueryString("TemplateID").ToString & "/") & fileName

        If (File.Exists(fileName)) Then
            File.Delete(fileName)
        End If
    End Sub

    Private Sub DeleteTemplateFile()
        For Each r As GridViewRow In gvUpload.Rows
            ' The checkbox in the first cell holds the file id as its value.
            Dim checkBox As HtmlInputCheckBox = CType(r.Cells(0).Controls(1), HtmlInputCheckBox)
            If Not checkBox Is Nothing And checkBox.Checked Then

                DeleteFile(CType(checkBox.Value, Integer))
                TemplateFileM.intDeleteFile(CType(checkBox.Value, Integer))

            End If

        Next
    End Sub

    Protected Sub CBPrivate_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBPrivate.CheckedChanged
        If CBPrivate.Checked Then
            If Tree.CheckedNodes.Count > 0 Then
                Tree.CheckedNodes(0).ShowCheckBox = False
                Tree.CheckedNodes(0).Checked = False
            End If
        Else
            ' Unchecking is undone, so CBPrivate stays checked until a tree leaf is selected.
            CBPrivate.Checked = True
        End If
    End Sub
End Class
