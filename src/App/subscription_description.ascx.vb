Imports System.Security.Principal
Imports System.Web.Security
Imports Spread.Manager

Public Class DesktopModules_Spread_Subscription_Description
    Inherits System.Web.UI.UserControl

    Protected WithEvents lbReferer As Global.System.Web.UI.WebControls.Label
    Protected WithEvents hlinkSubscription As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlinkSubscriber As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlinkHome As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents lbSubscription As Global.System.Web.UI.WebControls.Label
    Protected WithEvents tbDescription As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents bPrevious As Global.System.Web.UI.WebControls.Button
    Protected WithEvents bSave As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lbResult As Global.System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Filled on every request, postbacks included, from the signed-in name, so that both the load
    ''' and the save paths can compare it with the owner of the category.
    ''' </summary>
    Dim _intUserID As Integer

    Protected Shadows ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            ' Casts the request's profile to the default profile type so members of this control
            ' can use it with that type.
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected Shadows ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property

    Private Property intUserID() As Integer
        Get
            Return _intUserID
        End Get
        Set(ByVal value As Integer)
            _intUserID = value
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try

            Dim objIdentity As IIdentity = Web.HttpContext.Current.User.Identity

            ' A missing or empty identity name means no signed-in user: the request goes to the
            ' forms login page and is ended before any user lookup runs.
            If objIdentity.Name Is Nothing Or objIdentity.Name = "" Then
                FormsAuthentication.RedirectToLoginPage()
                Response.End()
            End If

            intUserID = UserM.intGetUserID(objIdentity.Name)

            ' Only the first request fills the links and the text box; on a postback the box keeps
            ' what the user typed, which is what the save handler reads.
            If Not IsPostBack Then
                If Not String.IsNullOrEmpty(Request.QueryString("category_id")) Then
                    ' Keeping the referring URL in a label lets it survive postbacks through view
                    ' state, so the Previous button can return to it later.
                    lbReferer.Text = Request.ServerVariables("HTTP_REFERER")
                    hlinkSubscription.NavigateUrl = "~/Management/Subscription/AddSubscription.aspx?category_id=" & Request.QueryString("category_id")
                    hlinkSubscriber.NavigateUrl = "~/Management/Subscription/SubscriptionDetail.aspx?category_id=" & Request.QueryString("category_id")
                    hlinkHome.NavigateUrl = "~/Management/Subscription/SubscriptionMgt.aspx"

                    ' A non-numeric category_id, such as "abc", makes CInt throw, and the catch
                    ' block below reports it.
                    LoadDescription(CInt(Request.QueryString("category_id")))
                Else
                    ' Without a category_id there is no record to show, so the user is sent back
                    ' to the subscription management page.
                    Response.Redirect("~/Management/Subscription/SubscriptionMgt.aspx")
                End If
            End If
        Catch ex As Exception
            ' Any exception is written into the response with its message HTML-encoded, rather
            ' than being passed on.
            Response.Write("Error occurred, please refresh this page to retry or report to us at <a href=mailto:support@example.com>support@example.com</a>." & "<br>" & Server.HtmlEncode(ex.Message))
        End Try
    End Sub

    Private Sub LoadDescription(ByVal intSubscriptionID As Integer)
        Dim ds As DataSet = CategoryM.dsGetSingleCategory(intSubscriptionID)
        Dim dt As DataTable = ds.Tables(0)
        For Each dr As DataRow In dt.Rows
            ' The row's owner must match the signed-in user before any text from the row is shown.
            If intUserID <> dr("user_id") Then
                ' If User tries to view other User's records
                ' redirect the User to login page
                FormsAuthentication.RedirectToLoginPage()
                Exit Sub
            End If
            lbSubscription.Text = dr("category_name").ToString
            tbDescription.Text = dr("description").ToString
        Next
    End Sub

    Protected Sub bSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bSave.Click
        ' The category id comes from the query string again on each postback, and the description
        ' is trimmed before it is stored.
        SaveDescription(CInt(Request.QueryString("category_id")), tbDescription.Text.Trim)
    End Sub

    Private Sub SaveDescription(ByVal intSubscriptionID As Integer, ByVal strDescription As String)
        Dim ds As DataSet = CategoryM.dsGetSingleCategory(intSubscriptionID)
        Dim dt As DataTable = ds.Tables(0)
        For Each dr As DataRow In dt.Rows
            ' Ownership is checked again on save, because the query string on a postback can name
            ' any category.
            If intUserID <> dr("user_id") Then
                ' If User tries to change other User's records
                ' redirect the User to login page
                FormsAuthentication.RedirectToLoginPage()
                Exit Sub
            End If
        Next
        ' If the lookup returns no rows, the loop checks nothing and this update still runs.
        CategoryM.intUpdateCategoryDescription(intSubscriptionID, strDescription)
        lbResult.Text = "The subscription is updated successfully."
    End Sub

    Protected Sub bPrevious_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bPrevious.Click
        ' Goes back to the referer captured on the first load.
        Response.Redirect(lbReferer.Text)
    End Sub
End Class
