Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Spread.Manager
Imports System.Web.Security
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO


''' <summary>
''' Shows the template-choice step of a campaign wizard as a user control. It checks the signed-in
''' user, loads the campaign named by the campaign_id query value, and fills a category tree and a
''' list of templates for the selected category. Page_Load sets intUserID on every request,
''' postbacks included, because the tree and list handlers rely on it. The first request also builds
''' the step links and the tree. Picking a template saves its id and its starting content, read from
''' disk, to the campaign, then sends the user to the content step with the same query string.
''' </summary>
Public Class AddCampaign_Template
    Inherits System.Web.UI.UserControl

    Protected WithEvents lbReferer As System.Web.UI.WebControls.Label
    Protected WithEvents hlinkName As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlinkWhat As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlinkWho As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlinkWhen As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hiddenRow1 As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents hlinkHome As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lbCampaign As System.Web.UI.WebControls.Label
    Protected WithEvents hiddenRow2 As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents Tree As System.Web.UI.WebControls.TreeView
    Protected WithEvents DLTemplate As System.Web.UI.WebControls.DataList
    Protected WithEvents bPrevious As System.Web.UI.WebControls.Button
    Protected WithEvents bNext As System.Web.UI.WebControls.Button
    Protected WithEvents lbResult As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Status value that marks a template as active. It is used both in the list filter and on the
    ''' added Blank row, so that row passes the filter.
    ''' </summary>
    Const intActive As Integer = 1

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents IMG As System.Web.UI.HtmlControls.HtmlImage

#End Region

    Private _intUserID As Integer
    ''' <summary>
    ''' Backed by a plain field, so it holds a value only for the current request; Page_Load sets it
    ''' each time.
    ''' </summary>
    Private Property intUserID() As Integer
        Get
            Return Me._intUserID
        End Get
        Set(ByVal Value As Integer)
            Me._intUserID = Value
        End Set
    End Property
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Try
            'check permission
            Dim ident As System.Security.Principal.IIdentity = HttpContext.Current.User.Identity
            ' An unauthenticated request has an empty name; Response.End stops the page so nothing
            ' below runs for it.
            If ident.Name Is Nothing Or ident.Name = "" Then
                FormsAuthentication.RedirectToLoginPage()
                Response.End()
            End If
            intUserID = UserM.intGetUserID(ident.Name)

            ' Cleared on each request so a message shows only once.
            lbResult.Text = ""

            If IsPostBack = False Then

                If Not String.IsNullOrEmpty(Request.QueryString("campaign_id")) Then
                    ' CInt throws on a non-numeric value, and the Catch below turns that into the
                    ' written error.
                    Dim intCampaignID As Integer = CInt(Request.QueryString("campaign_id"))
                    'Load Campaign
                    LoadCampaign(intCampaignID)
                    hlinkName.NavigateUrl = "~/Management/Campaign/AddCampaign.aspx?" & "campaign_id=" & intCampaignID
                    ' The content step gets the whole query string, so any extra values pass
                    ' through to it.
                    hlinkWhat.NavigateUrl = "~/Management/Campaign/AddCampaignContent.aspx?" & Request.QueryString.ToString
                    hlinkWho.NavigateUrl = "~/Management/Campaign/EditCampaignWho.aspx?campaign_id=" & intCampaignID
                    hlinkWhen.NavigateUrl = "~/Management/Campaign/AddCampaignWhen.aspx?campaign_id=" & intCampaignID
                    hlinkHome.NavigateUrl = "~/Management/Campaign/CampaignMgt.aspx"
                    ' Kept in a label so the address survives postbacks for bPrevious; when the
                    ' browser sent no referrer, the name step link is used instead.
                    lbReferer.Text = IIf(Request.ServerVariables("HTTP_REFERER") Is Nothing, hlinkName.NavigateUrl, Request.ServerVariables("HTTP_REFERER"))
                Else
                    'campaign_id is null
                    Response.Redirect("~/Management/Campaign/CampaignMgt.aspx")
                End If
                InitTemplate()
                loadTree()
                Tree.ExpandAll()
            End If
        Catch ex As Exception
            Response.Write("Error occurred, please refresh this page to retry or report to us at <a href=mailto:support@contact.example>support@contact.example</a>." + "<br>" + Server.HtmlEncode(ex.Message))
        End Try
    End Sub
    ''' <summary>
    ''' Builds the category tree under the node whose value path is "0". Each row names its parent
    ''' by value path, so rows must arrive with parents before children, or FindNode finds nothing
    ''' and Add fails. For example, a row with parentPath "0/3" goes under category 3 beneath the
    ''' root.
    ''' </summary>
    Private Sub loadTree()

        Dim strName As String = ""
        Dim intParentID As Integer
        Dim intCategoryID As Integer
        Dim strParentPath As String = ""
        Dim row As DataRow

        Dim node As TreeNode
        For Each row In TemplateCategoryM.dsGetAllChildren(0).Tables(0).Rows
            intParentID = CInt(row("parent_id"))
            intCategoryID = CInt(row("tempcat_id"))
            strName = row("category_name").ToString
            strParentPath = row("parentPath").ToString
            node = New TreeNode
            node.Text = strName
            node.Value = intCategoryID
            Tree.FindNode(strParentPath).ChildNodes.Add(node)
        Next

        ' Adds a Private node with value -1; InitTemplate treats that value as the user's own
        ' templates.
        Dim nodePrivate As New TreeNode
        nodePrivate.Value = -1
        nodePrivate.Expanded = True
        nodePrivate.Text = "Private"
        Tree.FindNode(CStr(0)).ChildNodes.Add(nodePrivate)

    End Sub
    ''' <summary>
    ''' Loads the campaign's name and saved content. A campaign owned by another user sends the
    ''' request to the login page and ends it.
    ''' </summary>
    Private Sub LoadCampaign(ByVal intCampaignID As Integer)
        Dim ds As DataSet = EmailCampaignM.dsGetCampaign(intCampaignID)
        Dim dt As DataTable = ds.Tables(0)
        Dim row As DataRow

        Dim intTemplateID As Integer = 0

        ' Makes sure the key exists even when the stored content is null.
        If ViewState("campaign_content") Is Nothing Then
            ViewState.Add("campaign_content", "")
        End If

        For Each row In dt.Rows
            If Not intUserID = row("user_id") Then
                FormsAuthentication.RedirectToLoginPage()
                Response.End()
            End If
            lbCampaign.Text = row("campaign_name").ToString
            intTemplateID = CInt(row("template_id"))
            If Not row("campaign_content") Is DBNull.Value Then
                ViewState("campaign_content") = row("campaign_content")
            End If
        Next

        Dim strTemplateName As String = "None"
        If Not intTemplateID = 0 Then
            Dim dstemplate As DataSet = TemplateM.dsGetSingleTemplate(intTemplateID)
            Dim dttemplate As DataTable = dstemplate.Tables(0)
            Dim rowTemplate As DataRow
            For Each rowTemplate In dttemplate.Rows
                strTemplateName = rowTemplate("template_name").ToString
            Next
        End If
    End Sub
    Private Sub bPrevious_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bPrevious.Click
        Response.Redirect(lbReferer.Text)
    End Sub
    Private Sub bNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bNext.Click
        ' Moves on without changing the template, carrying the query string over.
        Response.Redirect("~/Management/Campaign/AddCampaignContent.aspx?" & Request.QueryString.ToString)
    End Sub
    ''' <summary>
    ''' Looks up the template's file name and reads it from a folder named by the template id. For
    ''' example, with the Template setting "Templates/", id 7 and file "a.htm", the path is
    ''' ~/Templates/7/a.htm. With no template row the name stays empty and the path names the
    ''' folder; File.Exists is False for a folder, so the result is "".
    ''' </summary>
    Private Function strGetTemplateContent(ByVal intTemplateID As Integer) As String

        Dim ds As DataSet = TemplateM.dsGetSingleTemplate(intTemplateID)
        Dim dt As DataTable = ds.Tables(0)
        Dim row As DataRow
        Dim strTemplateFilename As String = ""
        For Each row In dt.Rows
            strTemplateFilename = row("template_content_url").ToString
        Next

        Return strGetFileContent(Server.MapPath("~/" & ConfigurationManager.AppSettings("Template").ToString & intTemplateID & "/" & strTemplateFilename))

    End Function
    ''' <summary>
    ''' Returns "" when the file is absent rather than failing.
    ''' </summary>
    Private Function strGetFileContent(ByVal strPhysicalPath As String) As String

        Dim strContent As String = ""

        If File.Exists(strPhysicalPath) Then
            Dim sr As New StreamReader(strPhysicalPath)
            strContent = sr.ReadToEnd()
            sr.Close()
        End If

        Return strContent

    End Function
    ''' <summary>
    ''' Binds the list to the active templates of the selected category, plus a Blank row with id 0.
    ''' </summary>
    Private Sub InitTemplate()

        Dim dv As DataView
        Dim strPrivate As String = ""

        ' For the Private node the filter also takes category_id equal to the negated user id; for
        ' user 42 that is category_id = -42.
        If CDbl(Tree.SelectedNode.Value) = -1 Then
            strPrivate = " and category_id = " & intUserID * -1 & " or template_id = 0"
        End If

        dv = New DataView
        With dv
            .Table = TemplateM.dsGetTemplate(CInt(Tree.SelectedNode.Value)).Tables(0)
            .RowFilter = "status_id = " & intActive.ToString & strPrivate
            Dim dr As DataRow

            ' The Blank row is added to the view's table after the filter is set; its status is
            ' active, so the filter keeps it.
            dr = .Table.NewRow
            dr.Item("template_id") = 0
            dr.Item("template_name") = "Blank"
            dr.Item("Status_id") = intActive.ToString

            .Table.Rows.Add(dr)

        End With
        DLTemplate.DataSource = dv
        DLTemplate.DataBind()

    End Sub

    Protected Sub Tree_SelectedNodeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Tree.SelectedNodeChanged
        ' Mono raises this when code or markup selects a node; only a user's click (a postback) counts.
        If Not IsPostBack Then Exit Sub

        InitTemplate()

    End Sub

    ''' <summary>
    ''' Handles the Add button of a list item; its CommandArgument is the template id, which is 0
    ''' for Blank.
    ''' </summary>
    Protected Sub DLTemplate_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataListCommandEventArgs) Handles DLTemplate.ItemCommand

        If e.CommandName = "Add" Then

            Dim intTemplateID As Integer = CInt(e.CommandArgument)
            Dim intCampaignID As Integer = CInt(Request.QueryString("campaign_id"))

            Dim rowCampaign As DataRow
            ' Ownership is checked again here because this postback path does not go through
            ' LoadCampaign. Return leaves before the campaign is updated.
            For Each rowCampaign In EmailCampaignM.dsGetCampaign(intCampaignID).Tables(0).Rows
                If Not intUserID = rowCampaign("user_id") Then
                    FormsAuthentication.RedirectToLoginPage()
                    Return
                End If
            Next

            ' The template id is stored first, and the content is written next.
            EmailCampaignM.intUpdateCampaignTemplate(intCampaignID, intTemplateID, Now)


            Dim dtOption As DataTable = UserM.dtGetOption(intUserID)
            Dim strLanguage As String = ""
            ' A user who never saved an option has no option row.
            If dtOption.Rows.Count > 0 Then strLanguage = dtOption.Rows(0)("language").ToString

            ' Blank clears the content; any other template copies its file text in, together with
            ' the user's language.
            If intTemplateID = 0 Then
                EmailCampaignM.intUpdateCampaignContent(intCampaignID, 0, "", "", Now, strLanguage)
            Else
                EmailCampaignM.intUpdateCampaignContent(intCampaignID, 0, "", strGetTemplateContent(intTemplateID), Now, strLanguage)
            End If

            Response.Redirect("~/Management/Campaign/AddCampaignContent.aspx?" & Request.QueryString.ToString & "&con=new")

        End If
    End Sub
End Class
