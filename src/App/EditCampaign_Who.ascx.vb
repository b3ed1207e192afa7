Option Explicit On 

Imports System.Web.Profile
Imports System.Web.Security
Imports Spread.Common.Context

Imports Spread.Model
Imports Spread.Manager
Imports Spread.EmailCampaignManager
Imports Spread.CategoryManager

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Security.Principal
Imports System.Data.OleDb


''' <summary>
''' A user control that lets the signed-in owner of an email campaign choose which categories the
''' campaign goes to. On every request Page_Load checks the login and that the user owns the
''' campaign named by the campaign_id query value. On the first request it then fills the campaign
''' name labels, a grid of categories the user may pick from, a grid of categories already attached,
''' and the links to the other steps. The Add and Remove buttons walk the checked rows of one grid
''' and write status changes through EmailCampaignM, then rebind the attached-categories grid.
''' </summary>
Public Class EditCampaign_Who
    Inherits System.Web.UI.UserControl


    Protected WithEvents lbReferer As System.Web.UI.WebControls.Label
    Protected WithEvents hlinkName As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlinkTemplate As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlinkWhat As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlinkWhen As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hiddenRow1 As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents hlinkHome As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lbCampaign As Label
    Protected WithEvents hiddenRow2 As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents bAdd As System.Web.UI.WebControls.Button
    Protected WithEvents BRemove As System.Web.UI.WebControls.Button
    Protected WithEvents lbCampaign2 As Label
    Protected WithEvents dgAllSubscription As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Panel1 As System.Web.UI.WebControls.Panel
    Protected WithEvents dgCurrentSubscription As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Panel2 As System.Web.UI.WebControls.Panel
    Protected WithEvents bBack As System.Web.UI.WebControls.Button
    Protected WithEvents bNext As System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Status codes that are written to and filtered on in the category tables. Removing a category
    ''' sets status 0 rather than deleting the row, so AddSubscription can make the link active
    ''' again later.
    ''' </summary>
    Const intDeleted As Integer = 0
    Const intActive As Integer = 1
    Const intInvisible As Integer = 5

    ''' <summary>
    ''' Declared without a type, so it holds an Object, and the Integer property reads and writes
    ''' it. Page_Load sets it from the login name on every request, before any button handler runs.
    ''' </summary>
    Private _intUserID

#Region " Web Form Designer Generated Code "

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
        Set(ByVal Value As Integer)
            _intUserID = Value
        End Set
    End Property

    'RFP: the page request without login should be redirected to the main login page.
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim objIdentity As IIdentity
            objIdentity = HttpContext.Current.User.Identity
            ' An anonymous request has an empty name. After the redirect, Response.End stops the
            ' page so that no campaign data is loaded.
            If objIdentity.Name Is Nothing Or objIdentity.Name = "" Then
                FormsAuthentication.RedirectToLoginPage()
                Response.End()
            End If

            ' This must be set before the ownership check and LoadSubscription, because both
            ' depend on it.
            intUserID = UserM.intGetUserID(objIdentity.Name)

            ' Only the owner may see or change the campaign's subscriptions.
            If Not String.IsNullOrEmpty(Request.QueryString("campaign_id")) Then
                ' The check also runs on postbacks, so a button click cannot act on another user's
                ' campaign. If no row exists for the id, or the row has a different user_id, the
                ' user is sent to login. A non-numeric id makes CInt throw, and the Catch below
                ' handles it.
                Dim dtOwner As DataTable = EmailCampaignM.dsGetCampaign(CInt(Request.QueryString("campaign_id"))).Tables(0)
                If dtOwner.Rows.Count = 0 OrElse CInt(dtOwner.Rows(0)("user_id")) <> intUserID Then
                    FormsAuthentication.RedirectToLoginPage()
                    Response.End()
                End If
            End If

            ' The grids and links are filled only on the first request. On postback the DataGrids
            ' keep their rows in view state, and the Add and Remove handlers read those rows.
            If Not IsPostBack Then
                If Not String.IsNullOrEmpty(Request.QueryString("campaign_id")) Then
                    Dim intCampaignID As Integer

                    intCampaignID = CInt(Request.QueryString("campaign_id"))
                    LoadCampaign(intCampaignID)
                    LoadSubscription()
                    LoadCampaignSubscription(intCampaignID)

                    hlinkName.NavigateUrl = "~/Management/Campaign/AddCampaign.aspx?campaign_id=" & intCampaignID.ToString
                    hlinkTemplate.NavigateUrl = "~/Management/Campaign/AddCampaignTemplate.aspx?campaign_id=" & intCampaignID.ToString
                    hlinkWhat.NavigateUrl = "~/Management/Campaign/AddCampaignContent.aspx?campaign_id=" & intCampaignID.ToString
                    hlinkWhen.NavigateUrl = "~/Management/Campaign/AddCampaignWhen.aspx?campaign_id=" & intCampaignID.ToString
                    hlinkHome.NavigateUrl = "~/Management/Campaign/CampaignMgt.aspx"

                    ' Stores where the user came from so that bBack can return there. With no
                    ' referrer header, it falls back to the content step link.
                    lbReferer.Text = CStr(IIf(Not Request.ServerVariables("HTTP_REFERER") Is Nothing, Request.ServerVariables("HTTP_REFERER"), hlinkWhat.NavigateUrl))

                Else
                    ' With no campaign id there is nothing to edit, so the user is sent to the
                    ' campaign list.
                    Response.Redirect("~/Management/Campaign/CampaignMgt.aspx")
                End If
            End If

        Catch ex As Exception
            ' Any exception is shown inline. Its message is HTML-encoded before it is written to
            ' the response.
            Response.Write("Error occurred, please refresh this page to retry or report to us at <a href=mailto:support@mailhost.example>support@mailhost.example</a>.<br>" & Server.HtmlEncode(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' If the campaign has several rows, the labels end up showing the last row's name. If it has
    ''' none, the labels are left unchanged.
    ''' </summary>
    Private Sub LoadCampaign(ByVal intCampaignID)

        Dim dsCampaign As DataSet
        dsCampaign = EmailCampaignM.dsGetCampaign(intCampaignID)

        Dim dtCampaign As DataTable
        dtCampaign = dsCampaign.Tables(0)

        Dim drCampaign As DataRow
        For Each drCampaign In dtCampaign.Rows
            lbCampaign.Text = drCampaign("campaign_name").ToString
            lbCampaign2.Text = drCampaign("campaign_name").ToString
        Next

    End Sub

    ' list categories that current client can access
    Private Sub LoadSubscription()
        ' Keeps the user's categories whose status is active (1) or invisible (5) and filters out
        ' deleted (0) ones. For example, statuses 1, 5 and 0 show only the first two.
        Dim dvCategoryAll As DataView = New DataView

        With dvCategoryAll
            .Table = CategoryM.dsGetCategory(intUserID).Tables(0)
            .RowFilter = "status_id = " & intActive.ToString & " or status_id = " & intInvisible.ToString
        End With

        dgAllSubscription.DataSource = dvCategoryAll
        dgAllSubscription.DataBind()

    End Sub

    ' list categories that are already selected for a specific campaign
    Private Sub LoadCampaignSubscription(ByVal intCampaignID As Integer)
        ' Shows only links whose CC_status_id is active (1), so links marked deleted by
        ' RemoveSubscription disappear after the rebind.
        Dim dvCategoryCampaign As DataView = New DataView

        With dvCategoryCampaign
            .Table = EmailCampaignM.dsGetCategory(intCampaignID).Tables(0)
            .RowFilter = "CC_status_id = " & intActive.ToString
        End With

        dgCurrentSubscription.DataSource = dvCategoryCampaign
        dgCurrentSubscription.DataBind()

    End Sub


    ''' <summary>
    ''' Pairs each checked row with its category id, read from the grid's second cell (index 1),
    ''' which must hold the id column. intCounter tracks the same index as the For Each row.
    ''' </summary>
    Private Sub AddSubscription()
        Dim intCounter As Integer = 0
        Dim intCategoryID As Integer = 0
        Dim chkBox As HtmlInputCheckBox

        Dim dataGridRow As DataGridItem

        For Each dataGridRow In dgAllSubscription.Items
            chkBox = CType(dataGridRow.FindControl("dgAllCheckbox"), HtmlInputCheckBox)
            If Not chkBox Is Nothing And chkBox.Checked Then
                ' store corresponding category_id related to the "to be added" checkbox
                intCategoryID = CInt(dgAllSubscription.Items(intCounter).Cells(1).Text)

                ' try to insert a new row to the CampaignCategory table
                ' if there is no such CampaignCategory in database, insert corresponding row
                ' if there is such CampaignCategory in database but "deleted", change to "active" status
                If EmailCampaignM.intAddCategory(CInt(Request.QueryString("campaign_id")), intCategoryID, intActive, Date.Now) = -1 Then
                    ' A return of -1 from intAddCategory is taken to mean the link already exists,
                    ' so its status is set back to active instead.
                    EmailCampaignM.intUpdateCampaignCategoryStatus(CInt(Request.QueryString("campaign_id")), intCategoryID, intActive, Date.Now)
                End If
            End If
            intCounter += 1
        Next

    End Sub


    ''' <summary>
    ''' Only the attached-categories grid is rebound. The available grid keeps its rows from view
    ''' state.
    ''' </summary>
    Private Sub bAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bAdd.Click
        AddSubscription()
        LoadCampaignSubscription(CInt(Request.QueryString("campaign_id")))
    End Sub


    ''' <summary>
    ''' Marks each checked attached category as deleted (0) instead of removing its row. It reads
    ''' the id from cell index 1, the same way AddSubscription does.
    ''' </summary>
    Private Sub RemoveSubscription()
        Dim intCounter As Integer = 0
        Dim intCategoryID As Integer = 0
        Dim chkBox As HtmlInputCheckBox

        Dim dataGridRow As DataGridItem

        For Each dataGridRow In dgCurrentSubscription.Items
            chkBox = CType(dataGridRow.FindControl("dgCurrentCheckbox"), HtmlInputCheckBox)
            If Not chkBox Is Nothing And chkBox.Checked Then
                intCategoryID = CInt(dgCurrentSubscription.Items(intCounter).Cells(1).Text)

                ' modify "Active" status to "Deleted"
                EmailCampaignM.intUpdateCampaignCategoryStatus(CInt(Request.QueryString("campaign_id")), intCategoryID, intDeleted, Date.Now)
            End If
            intCounter += 1
        Next

    End Sub


    Private Sub BRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BRemove.Click
        RemoveSubscription()
        LoadCampaignSubscription(CInt(Request.QueryString("campaign_id")))
    End Sub
    ''' <summary>
    ''' Returns to the page stored in lbReferer on the first load. The label's text survives
    ''' postbacks through view state.
    ''' </summary>
    Private Sub bBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bBack.Click
        Response.Redirect(lbReferer.Text)
    End Sub

    ''' <summary>
    ''' Moves on to the When step for the same campaign id.
    ''' </summary>
    Protected Sub bNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bNext.Click
        Response.Redirect("~/Management/Campaign/AddCampaignWhen.aspx?campaign_id=" & Request.QueryString("campaign_id").ToString)
    End Sub

End Class
