' Shows a grid of subscriber rows for the campaign named by the campid query string, but only to
' the signed-in user who owns that campaign. Page_Load resolves the user ID, and on first load it
' stores a same-host return path in lbReferer and calls LoadSubscriber to check ownership and bind
' the grid. That stored path is HTML-decoded for the Previous button and for a missing campid.
' getText and getURL run per row during binding.
Imports System.Web.Security

Public Class DesktopModules_Spread_CampaignTracking_Bounce
    Inherits System.Web.UI.UserControl

    Protected WithEvents lbReferer As System.Web.UI.WebControls.Label
    Protected WithEvents GridView1 As System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource1 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents ddlRecord As System.Web.UI.WebControls.DropDownList
    Protected WithEvents bPrevious As System.Web.UI.WebControls.Button

    ''' <summary>
    ''' A status_id with this value marks a permanently deleted subscriber. Both row helpers compare
    ''' against it.
    ''' </summary>
    Private Const intPermanantlyDeleted As Integer = 7
    Private _intUserID As Integer
    Private Property intUserID() As Integer
        Get
            Return _intUserID
        End Get
        Set(ByVal value As Integer)
            _intUserID = value
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim identity As System.Security.Principal.IIdentity = System.Web.HttpContext.Current.User.Identity()
        ' An anonymous request has an empty name, and Response.End stops the page before the user
        ' lookup runs.
        If identity.Name Is Nothing Or identity.Name = "" Then
            FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If

        Me.intUserID = Spread.Manager.UserM.intGetUserID(identity.Name)

        If Not IsPostBack Then
            ' The path is encoded here and decoded before each redirect. The label keeps it across
            ' postbacks.
            lbReferer.Text = Me.Server.HtmlEncode(strGetReferer())
            LoadSubscriber(0, "sending_status_time")
        End If

    End Sub

    Private Function strGetReferer() As String
        Dim strReferer As String = Me.Request.ServerVariables("HTTP_REFERER")
        Dim uriReferer As Uri = Nothing
        ' Only an absolute http or https referer on the current host is considered.
        If Not strReferer Is Nothing AndAlso Uri.TryCreate(strReferer, UriKind.Absolute, uriReferer) _
            AndAlso (uriReferer.Scheme = Uri.UriSchemeHttp OrElse uriReferer.Scheme = Uri.UriSchemeHttps) _
            AndAlso String.Equals(uriReferer.Host, Me.Request.Url.Host, StringComparison.OrdinalIgnoreCase) Then
            Dim strPath As String = uriReferer.PathAndQuery
            If strPath.StartsWith("/") AndAlso Not strPath.StartsWith("//") AndAlso Not strPath.StartsWith("/\") Then
                Return strPath
            End If
        End If
        Return "~/Management/Campaign/campaignMgt.aspx"
    End Function

    Private Sub LoadSubscriber(Optional ByVal intCurrentPage As Integer = 0, Optional ByVal strRowSorting As String = "")

        Dim intCampaignID As Integer = 0
        If Not String.IsNullOrEmpty(Me.Request.QueryString("campid")) Then
            ' CInt throws on a non-numeric campid.
            intCampaignID = CInt(Me.Request.QueryString("campid"))
        Else
            Me.Response.Redirect(Me.Server.HtmlDecode(Me.lbReferer.Text))
        End If

        Dim ds As DataSet = Spread.Manager.EmailCampaignM.dsGetCampaign(intCampaignID)
        If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
            ' A campaign owned by another user, or one not found, sends the request to login.
            If ds.Tables(0).Rows(0).Item("user_id") <> intUserID Then
                FormsAuthentication.RedirectToLoginPage()
                Response.End()
            End If
            GridView1.DataBind()
        Else
            FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If

    End Sub

    Protected Function getText() As String
        Dim strText As String = ""

        ' Eval reads the grid row being bound, so this only works inside a binding expression.
        If Me.Eval("status_id") = intPermanantlyDeleted Then
            strText = "Permanantly Deleted"
        Else
            strText = Me.Eval("subscriber_email")
        End If

        Return strText
    End Function

    Protected Function getURL() As String
        Dim strURL As String = ""

        ' A deleted subscriber gets an empty URL, so no detail link is built for it.
        If Not Me.Eval("status_id") = intPermanantlyDeleted Then
            strURL = "~/Management/Subscription/SubscriberDetail.aspx?sub_id=" & Me.Eval("subscriber_id")
        End If

        Return strURL
    End Function

    Protected Sub ddlRecord_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlRecord.SelectedIndexChanged
        ' The chosen option value becomes the page size, and the rebind applies it.
        GridView1.PageSize = CInt(ddlRecord.SelectedValue)
        GridView1.DataBind()
    End Sub

    Protected Sub bPrevious_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bPrevious.Click
        Me.Response.Redirect(Me.Server.HtmlDecode(Me.lbReferer.Text))
    End Sub
End Class
