Imports System.Security.Principal
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Security

Partial Public Class AddSubscription_Create
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Passed as the last argument to intAddCategory when AddSubscription creates a category;
    ''' nothing in this class changes it.
    ''' </summary>
    Dim intActive As Integer = 1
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
    ''' <summary>
    ''' Set by Page_Load on every request, postbacks included, so the click handlers and lookup
    ''' functions below can use the signed-in user's ID.
    ''' </summary>
    Private _intUserID As Integer
    Private Property intUserID() As Integer
        Get
            Return _intUserID
        End Get
        Set(ByVal Value As Integer)
            _intUserID = Value
        End Set
    End Property
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        Dim identity As System.Security.Principal.IIdentity
        Dim exp As System.Exception
        Try
            identity = HttpContext.Current.User.Identity
            ' A missing or empty name means there is no signed-in user, so the request is sent to
            ' the login page and Response.End stops it before a user ID is needed.
            If identity.Name Is Nothing Or identity.Name = "" Then
                System.Web.Security.FormsAuthentication.RedirectToLoginPage()
                Response.End()
            End If
            Me.intUserID = Spread.Manager.UserM.intGetUserID(identity.Name)
            If Not IsPostBack Then
                Me.lbExist.Text = ""

                Me.hlinkHome.NavigateUrl = "~/Management/Subscription/SubscriptionMgt.aspx"


                ' No category_id means a new subscription, so the name box is prefilled with the
                ' current date and time; with an ID, the existing category is loaded and the two
                ' links carry the same ID.
                If String.IsNullOrEmpty(Request.QueryString("category_id")) Then
                    Me.lbSubscription.Text = "A New Subscription"
                    Me.tbSubscriptionName.Text = (Now.ToString("dd MMM yyyy hh:mm tttt"))
                Else
                    LoadSubscription()

                    Me.hlinkSubscriber.NavigateUrl = "~/Management/Subscription/SubscriptionDetail.aspx?category_id=" & Request.QueryString("category_id").ToString()
                    Me.hlinkDescription.NavigateUrl = "~/Management/Subscription/SubscriptionDescription.aspx?category_id=" & Request.QueryString("category_id").ToString()
                End If

                ' Stores the previous page in a label so it survives postbacks, falling back to
                ' the home link when no referer header was sent; bPrevious_Click and the "ed"
                ' branch of bNext_Click redirect to it.
                Me.lbReferer.Text = CType(IIf(Request.ServerVariables("HTTP_REFERER") Is Nothing, hlinkHome.NavigateUrl, Request.ServerVariables("HTTP_REFERER")), String)

                ' In "ed" mode, bNext_Click returns to the stored referer rather than the detail
                ' page, so the button reads Finish.
                If String.Equals(Request.QueryString("mode"), "ed") Then
                    Me.bNext.Text = "Finish"
                End If
            End If

        Catch exp
            ' Any failure in loading is written into the page with the HTML-encoded exception
            ' message instead of being rethrown.
            Response.Write("Error occurred, please refresh this page to retry or report to us at <a href=mailto:support@mailer.example>support@mailer.example</a>.<br>" & Server.HtmlEncode(exp.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Reads the category named by category_id; CInt throws on a non-numeric value, which
    ''' Page_Load's handler reports. Any row whose user_id differs from the current user ends the
    ''' request with a login redirect. Otherwise the name fills the heading, the text box and
    ''' lbCurrentName, the value boolExist compares against. With no rows, nothing is filled.
    ''' </summary>
    Private Sub LoadSubscription()
        Dim dsSubscription As DataSet = Spread.Manager.CategoryM.dsGetSingleCategory(CInt(Request.QueryString("category_id")))
        Dim dtSubscription As DataTable = dsSubscription.Tables(0)
        Dim dr As DataRow

        For Each dr In dtSubscription.Rows
            If intUserID <> dr("user_id") Then
                FormsAuthentication.RedirectToLoginPage()
                Response.End()
            End If
            Me.lbCurrentName.Text = dr("category_name").ToString()

            Me.lbSubscription.Text = dr("category_name").ToString()

            Me.tbSubscriptionName.Text = dr("category_name").ToString
        Next
    End Sub

    Private Sub bNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bNext.Click
        Dim strName As String
        strName = Me.tbSubscriptionName.Text.Trim

        ' Only acts once the page validators pass. A name clash shows a message; otherwise the
        ' code creates or renames the category and then redirects.
        If Me.Page.IsValid Then
            If boolExist(strName) Then
                Me.lbExist.Text = "* This name has already been used."
            Else
                If Request.QueryString("category_id") = "" Then
                    Dim intRecipientID As Integer = AddSubscription()
                    Response.Redirect("~/Management/Subscription/SubscriptionDetail.aspx?category_id=" & intRecipientID.ToString)
                Else
                    ' LoadSubscription runs only on the first load, so a postback must check
                    ' ownership here before the rename.
                    If Not boolIsOwner(CInt(Request.QueryString("category_id"))) Then
                        FormsAuthentication.RedirectToLoginPage()
                        Exit Sub
                    End If
                    ' Any mode other than "ed" sends the user to the detail page after renaming;
                    ' "ed" sends them back to the stored referer.
                    If Request.QueryString("mode") Is Nothing Or Not String.Equals(Request.QueryString("mode"), "ed") Then
                        Dim intRecipientID As Integer = CInt(Request.QueryString("category_id"))
                        Spread.Manager.CategoryM.intUpdateCategoryName(intRecipientID, strName)
                        Me.lbSubscription.Text = tbSubscriptionName.Text.Trim
                        Response.Redirect("~/Management/Subscription/SubscriptionDetail.aspx?category_id=" & intRecipientID.ToString)
                    Else
                        If String.Equals(Request.QueryString("mode"), "ed") Then
                            Dim intRecipientID As Integer = CInt(Request.QueryString("category_id"))
                            Spread.Manager.CategoryM.intUpdateCategoryName(intRecipientID, strName)
                            Me.lbSubscription.Text = Me.tbSubscriptionName.Text.Trim
                            Response.Redirect(Me.lbReferer.Text)
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns False as soon as a row belongs to another user; an ID that returns no rows counts as
    ''' owned.
    ''' </summary>
    Private Function boolIsOwner(ByVal intCategoryID As Integer) As Boolean
        Dim dtCategory As DataTable = Spread.Manager.CategoryM.dsGetSingleCategory(intCategoryID).Tables(0)
        For Each dr As DataRow In dtCategory.Rows
            If intUserID <> CInt(dr("user_id")) Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' The returned ID becomes the category_id in the redirect to the detail page.
    ''' </summary>
    Private Function AddSubscription() As Integer
        Return Spread.Manager.CategoryM.intAddCategory(Me.tbSubscriptionName.Text.Trim, 0, intUserID, "", intActive)
    End Function
    ''' <summary>
    ''' Returns True if the lookup for this user and name returns at least one row, and False
    ''' otherwise.
    ''' </summary>
    Private Function isSubscriptionNameExist(ByVal strName As String) As Boolean
        Dim dsRecipient As DataSet = Spread.Manager.CategoryM.dsGetSingleCategory(intUserID, strName)
        Dim dtRecipient As DataTable = dsRecipient.Tables(0)
        isSubscriptionNameExist = False
        Dim dr As DataRow
        For Each dr In dtRecipient.Rows
            isSubscriptionNameExist = True
        Next
    End Function
    ''' <summary>
    ''' Goes back to the address that Page_Load stored on the first load.
    ''' </summary>
    Protected Sub bPrevious_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bPrevious.Click
        Response.Redirect(Me.lbReferer.Text)
    End Sub
    ''' <summary>
    ''' Reports a clash only when this user already has a category with the name and the first match
    ''' differs from lbCurrentName. For example, when editing "News" and submitting "News"
    ''' unchanged, the row found matches lbCurrentName, so the result is False.
    ''' </summary>
    Private Function boolExist(ByVal strCategoryName As String) As Boolean
        Dim dsCategory As DataSet = Spread.Manager.CategoryM.dsGetSingleCategory(intUserID, strCategoryName)
        Dim dtCategory As DataTable = dsCategory.Tables(0)
        boolExist = False
        Dim strCurrentName As String = Me.lbCurrentName.Text
        Dim strName As String = ""
        If dtCategory.Rows.Count > 0 Then
            strName = dtCategory.Rows(0)("category_name").ToString()
            If Not String.Equals(strName, strCurrentName) Then
                boolExist = True
            End If
        End If
    End Function
End Class
