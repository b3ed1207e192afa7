Imports System.IO
Imports System.Security.Principal
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Security
Imports System.Configuration
Imports Spread.Manager

Partial Public Class SubscribePage
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' lbSort and lbRow act as state kept across postbacks: lbSort holds the current sort direction
    ''' ("asc" or "desc") and lbRow holds the last sort expression, and both are read back by the
    ''' paging and sorting handlers.
    ''' </summary>
    Protected WithEvents lbSort As System.Web.UI.WebControls.Label
    Protected WithEvents lbRow As System.Web.UI.WebControls.Label
    Protected WithEvents rblSubscription As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents dgSubscription As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lbError As System.Web.UI.WebControls.Label
    Protected WithEvents tbReturnAddress As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkboxAutoRedirect As System.Web.UI.WebControls.CheckBox
    Protected WithEvents RegularExpressionValidator1 As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents bCreate As System.Web.UI.WebControls.Button
    Protected WithEvents lbStatus As System.Web.UI.WebControls.Label
    Protected WithEvents tbHtmlContent As System.Web.UI.WebControls.TextBox

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Only categories whose status_id equals one of these two values appear in the grid;
    ''' LoadSubscription and LoadFilteredDataGrid both build the same row filter from them.
    ''' </summary>
    Private Const intActive As Integer = 1 'active
    Private Const intInvisible As Integer = 5 'group contacts
    Private Const strALL As String = "ALL"
    Private Const strSpecific As String = "Specific" 'special subscription

    ''' <summary>
    ''' Backing store for intUserID, which is set on every request in Page_Load and then read by the
    ''' grid loads, the folder lookup and the HTML generator.
    ''' </summary>
    Private _intUserID
    Private Property intUserID() As Integer
        Get
            Return _intUserID
        End Get
        Set(ByVal Value As Integer)
            _intUserID = Value
        End Set
    End Property

    ''' <summary>
    ''' The user id is resolved on every request, postbacks included, so the click and grid handlers
    ''' that run after Load always see the current user.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Ident As IIdentity
        Ident = HttpContext.Current.User.Identity 'get user name
        ' A missing or empty identity name sends the visitor to the forms-authentication login
        ' page.
        If Ident.Name Is Nothing Or Ident.Name = "" Then
            FormsAuthentication.RedirectToLoginPage()
        End If
        intUserID = UserM.intGetUserID(Ident.Name) 'get user id
        ' Only on the first request is the grid bound and the output box hidden; on postbacks the
        ' grid is rebound only by the paging and sorting handlers.
        If Not Page.IsPostBack Then
            LoadSubscription()
            lbStatus.Text = ""
            tbHtmlContent.Visible = False
        End If
    End Sub

    Private Sub LoadSubscription()
        Dim objCategories As DataView = New DataView
        With objCategories
            .Table = CategoryM.dsGetCategory(intUserID).Tables(0)
            ' With the constants 1 and 5 the filter reads "status_id = 1 or status_id = 5".
            .RowFilter = "status_id = " & intActive.ToString() & " or status_id = " & intInvisible.ToString()
        End With
        dgSubscription.DataSource = objCategories 'bind datagrid using dataView
        dgSubscription.DataBind()
    End Sub

    ''' <summary>
    ''' Rebinds the grid at the given page with an optional sort; for example, strRowSorting "name"
    ''' with lbSort "desc" gives Sort "name desc", while an empty strRowSorting keeps the table's
    ''' own order.
    ''' </summary>
    Private Sub LoadFilteredDataGrid(Optional ByVal intCurrentPage As Integer = 0, Optional ByVal strRowSorting As String = "")
        Dim objCategories As DataView = New DataView
        With objCategories
            .Table = CategoryM.dsGetCategory(intUserID).Tables(0)
            .RowFilter = "status_id = " & intActive.ToString() & " or status_id = " & intInvisible.ToString()
            If strRowSorting <> "" Then
                .Sort = strRowSorting & " " & lbSort.Text
            End If
        End With
        ' The page index is set before DataBind so that the bind renders the requested page.
        dgSubscription.CurrentPageIndex = intCurrentPage
        dgSubscription.DataSource = objCategories 'bind datagrid using dataView
        dgSubscription.DataBind()
        ' Runs after DataBind because PageCount reflects the newly bound data only then.
        Paging()
    End Sub

    Private Sub Paging()
        ' The pager is hidden when all rows fit on one page.
        If dgSubscription.PageCount <= 1 Then
            dgSubscription.PagerStyle.Visible = False
        Else
            dgSubscription.PagerStyle.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Returns the whole text of the file, or an empty string when the file does not exist, so a
    ''' missing template yields empty generated HTML.
    ''' </summary>
    Private Function strGetFileContent(ByVal strPhysicalPath As String) As String
        Dim strHTMLCode As String = ""
        If File.Exists(strPhysicalPath) Then
            Dim objStreamReader As StreamReader = New StreamReader(strPhysicalPath)
            strHTMLCode = objStreamReader.ReadToEnd()
            objStreamReader.Close()
        End If
        Return strHTMLCode
    End Function

    ''' <summary>
    ''' Builds the application's physical path, then the SpreaderFiles setting, then the user id and
    ''' a trailing backslash; the attachment and image subfolders are created only when the user
    ''' folder itself is missing.
    ''' </summary>
    Private Function getSpreaderFilesPath() As String
        Dim UserDirectory As String
        UserDirectory = Request.ServerVariables("APPL_PHYSICAL_PATH") + ConfigurationManager.AppSettings("SpreaderFiles").ToString() + _
            CStr(intUserID) + "\"
        If Not Directory.Exists(UserDirectory) Then
            Directory.CreateDirectory(UserDirectory)
            Directory.CreateDirectory(UserDirectory & "attachment")
            Directory.CreateDirectory(UserDirectory & "image")
        End If
        Return UserDirectory
    End Function

    ''' <summary>
    ''' Fills the bracketed tokens in the template with values from configuration, the form controls
    ''' and the user record; String.Replace changes every occurrence, and tokens absent from the
    ''' template are simply skipped.
    ''' </summary>
    Private Function GenerateSubscribePageHTML(ByVal intSubscriptionID As Integer) As String
        Dim strPath, strSubscriptionSite, strHTMLTemplate, strJavascriptLocation, strLogoWebSite, strSignUpAdvance As String
        strPath = Server.MapPath("~/" & ConfigurationManager.AppSettings("SpreadSubscribeTemplate"))
        strHTMLTemplate = strGetFileContent(strPath) 'read the template content
        ' The subscriptionSite setting is joined directly to the page name, so any separating
        ' slash must be part of the setting.
        strSubscriptionSite = "http://" + ConfigurationManager.AppSettings("subscriptionSite").ToString() + "SubscribeForm.aspx"
        strJavascriptLocation = "http://" + ConfigurationManager.AppSettings("subscriptionSite").ToString() + ConfigurationManager.AppSettings("SpreadJavascript").ToString()

        ' The advanced sign-up link passes the user id, the trimmed return address and the
        ' redirect flag ("True" or "False") as query-string values.
        strSignUpAdvance = "http://" + ConfigurationManager.AppSettings("subscriptionSite").ToString() + _
                "SubscribeFormAdvance.aspx?UserID=" + intUserID.ToString + _
                "&re=" + tbReturnAddress.Text.Trim + "&redirect=" + chkboxAutoRedirect.Checked.ToString

        Dim objUsers As DataTable = UserM.dsGetUser(intUserID).Tables(0)
        ' Logo handling runs only when a user row exists; otherwise the [LOGO] token is left in
        ' the output.
        If objUsers.Rows.Count > 0 Then
            With objUsers.Rows(0)
                Dim strLogoPath, strImageVirtualPath As String
                strLogoPath = getSpreaderFilesPath() + "logo.jpg" 'logo file
                ' An ApplicationPath of "/" adds nothing, while "/s" adds "/s/"; with host h,
                ' setting "f/" and user 7 the image source becomes http, then h/s/f/7/logo.jpg.
                strImageVirtualPath = String.Format("<img src=""http://{0}{1}{2}/logo.jpg"" border=""0"">", HttpContext.Current.Request.Url.Host & IIf(HttpContext.Current.Request.ApplicationPath = "/", "", HttpContext.Current.Request.ApplicationPath + "/"), ConfigurationManager.AppSettings("SpreaderFiles"), intUserID)
                'check if logo file is avaliable
                If File.Exists(strLogoPath) Then
                    ' The logo cell is inserted only when logo.jpg exists in the user's folder on
                    ' disk.
                    strHTMLTemplate = strHTMLTemplate.Replace("[LOGO]", "<td>" & strImageVirtualPath & "</td>")
                Else
                    strHTMLTemplate = strHTMLTemplate.Replace("[LOGO]", "")
                End If

                'add hyperlink to logo if website address is avaliable
                If Not IsDBNull(.Item("web_address")) AndAlso Not String.IsNullOrEmpty(.Item("web_address")) Then
                    strLogoWebSite = .Item("web_address")
                    strLogoWebSite = IIf(strLogoWebSite.ToLower.StartsWith("http://"), strLogoWebSite, "http://" & strLogoWebSite)
                    ' This finds the exact img markup inserted for [LOGO]; when no logo file
                    ' exists there is nothing to match, and no link is added.
                    strHTMLTemplate = strHTMLTemplate.Replace(strImageVirtualPath, "<a href=""" & strLogoWebSite & """>" & strImageVirtualPath & "</a>")
                End If
            End With
        End If


        'replace spread link, s-id
        strHTMLTemplate = strHTMLTemplate.Replace("[JAVASCRIPT_LOCATION]", strJavascriptLocation)
        strHTMLTemplate = strHTMLTemplate.Replace("[ACTION_URL]", strSubscriptionSite)
        strHTMLTemplate = strHTMLTemplate.Replace("[USER_ID]", intUserID.ToString())
        ' The checkbox state is written as "True" or "False".
        strHTMLTemplate = strHTMLTemplate.Replace("[REDIRECT]", chkboxAutoRedirect.Checked.ToString())
        strHTMLTemplate = strHTMLTemplate.Replace("[RETURN_ADDRESS]", tbReturnAddress.Text.Trim)
        ' The id inserted here is the one returned by intGetSubscription for the single checked
        ' row.
        strHTMLTemplate = strHTMLTemplate.Replace("[TARGET_SUB]", intSubscriptionID.ToString())
        strHTMLTemplate = strHTMLTemplate.Replace("[SUBSCRIBE_ADVANCE]", strSignUpAdvance)
        Return strHTMLTemplate
    End Function

    Private Sub dgSubscription_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgSubscription.ItemCommand
        If e.CommandName = "Select" Then
            Response.Write(e.Item.ItemIndex & "<br>")
            Response.Write(dgSubscription.Items(e.Item.ItemIndex).Cells(0).Text)
            ' The category id is read from the first cell of the clicked row.
            Dim intCategoryID As Integer = dgSubscription.Items(e.Item.ItemIndex).Cells(0).Text
        End If
    End Sub

    ''' <summary>
    ''' Scans the rows on the current grid page for a checked dgCheckbox; it returns the id in cell
    ''' 1 of the only checked row, -1 as soon as a second checked row is found, and 0 when none is
    ''' checked.
    ''' </summary>
    Private Function intGetSubscription() As Integer
        Dim intIndex, intItemIndex, intSubscriptionID As Integer
        intIndex = 0
        intItemIndex = 0
        Dim blnGotOne As Boolean = False
        For Each objItem As DataGridItem In dgSubscription.Items()
            Dim dgCheckbox As HtmlControls.HtmlInputCheckBox = CType(objItem.FindControl("dgCheckbox"), HtmlControls.HtmlInputCheckBox)
            If Not dgCheckbox Is Nothing And dgCheckbox.Checked Then
                If blnGotOne Then
                    Return -1
                End If
                intItemIndex = intIndex
                ' intItemIndex equals the position of objItem, so this reads the same row the
                ' checkbox belongs to.
                intSubscriptionID = dgSubscription.Items(intItemIndex).Cells(1).Text
                blnGotOne = True
            End If
            intIndex += 1
        Next
        Return intSubscriptionID
    End Function

    Protected Sub bCreate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bCreate.Click
        Dim intSubscriptionID As Integer
        intSubscriptionID = intGetSubscription()
        ' A positive id generates the page, -1 means several rows were checked, and anything else
        ' (0) means none was.
        If intSubscriptionID > 0 Then
            lbError.Text = ""
            tbHtmlContent.Text = GenerateSubscribePageHTML(intSubscriptionID)
            If tbReturnAddress.Text = "" Then
                lbStatus.Text = "Subscription page without return address"
            Else
                ' The return address is attribute-encoded for the href and HTML-encoded for the
                ' link text before it goes into the label markup.
                lbStatus.Text = "Subscription page with return address: <a href=""http://" + HttpUtility.HtmlAttributeEncode(tbReturnAddress.Text) + """>" + HttpUtility.HtmlEncode(tbReturnAddress.Text) + "</a>"
            End If

            tbHtmlContent.Visible = True
        ElseIf intSubscriptionID = -1 Then
            lbError.Text = "Please select ONE subscription only."
        Else
            lbError.Text = "Please select a subscription."
        End If
    End Sub

    Private Sub dgSubscription_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgSubscription.PageIndexChanged
        Dim intPageIndex As Integer = 0
        If e.NewPageIndex >= 0 And e.NewPageIndex <= dgSubscription.PageCount Then
            intPageIndex = e.NewPageIndex
        End If
        ' The last sort column comes from lbRow and the direction from lbSort, so paging keeps the
        ' current sort order.
        LoadFilteredDataGrid(intPageIndex, lbRow.Text)
    End Sub

    Private Sub dgSubscription_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgSubscription.SortCommand
        lbRow.Text = e.SortExpression
        ' The direction toggles on every sort click, whichever column is clicked: an empty lbSort
        ' becomes "desc", then "asc", then "desc" again.
        If lbSort.Text = "desc" Then
            lbSort.Text = "asc"
        Else
            lbSort.Text = "desc"
        End If
        ' Sorting keeps the grid on its current page index.
        LoadFilteredDataGrid(dgSubscription.CurrentPageIndex, e.SortExpression)
    End Sub
End Class
