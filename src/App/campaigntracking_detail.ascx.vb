' A user control that lists URL click-tracking rows for one email campaign in a pageable, sortable
' grid. Page_Load requires a signed-in user and resolves their numeric ID; on the first request it
' saves a return link and reads the campaign ID from the "campid" query string. Paging, sorting
' and page-size changes each read "campid" again and call LoadURLTracking, which checks that the
' campaign belongs to the current user before binding. Sort direction and the last sort column are
' held in the Text of lbSort and lbRow between events.
Imports System.Web.Security
Imports Spread.Manager

Partial Class DesktopModules_Spread_CampaignTracking_Detail
    Inherits System.Web.UI.UserControl

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

    ''' <summary>
    ''' Set in Page_Load on every request, before any event handler runs, so LoadURLTracking can
    ''' compare the campaign owner against it.
    ''' </summary>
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

        Dim objIndentity As System.Security.Principal.IIdentity

        '/*** 1. check credential
        objIndentity = System.Web.HttpContext.Current.User.Identity
        If objIndentity.Name Is Nothing Or objIndentity.Name = "" Then
            FormsAuthentication.RedirectToLoginPage()
        End If

        intUserID = UserM.intGetUserID(objIndentity.Name)

        '/*** 2. load data
        Try

            If Not IsPostBack Then

                ' Saved in lbReferer on the first request so bPrevious can still use it on later
                ' postbacks.
                lbReferer.Text = strLocalReferer(Request.ServerVariables("HTTP_REFERER"), "~/Management/Campaign/campaignMgt.aspx")

                Dim intCurrentCampID As Integer = 0

                If Not String.IsNullOrEmpty(Request.QueryString("campid")) Then
                    intCurrentCampID = CInt(Request.QueryString("campid"))
                Else
                    ' A missing or empty campid sends the user back to the saved return link.
                    Response.Redirect(lbReferer.Text)
                End If

                LoadURLTracking(intCurrentCampID, 0, "")

            End If

        Catch ex As Exception
            Response.Write("Error occurred, please refresh this page to retry or report to us at <a href=mailto:support@example.com>support@example.com</a>.<br>" + Server.HtmlEncode(ex.Message) + "<br>" + Server.HtmlEncode(ex.StackTrace))
        End Try

    End Sub

    Private Function strLocalReferer(ByVal strReferer As String, ByVal strDefault As String) As String
        Dim uriReferer As Uri = Nothing
        If Not String.IsNullOrEmpty(strReferer) _
            AndAlso Uri.TryCreate(strReferer, UriKind.Absolute, uriReferer) _
            AndAlso (uriReferer.Scheme = Uri.UriSchemeHttp OrElse uriReferer.Scheme = Uri.UriSchemeHttps) _
            AndAlso String.Equals(uriReferer.Host, Request.Url.Host, StringComparison.OrdinalIgnoreCase) Then
            Return uriReferer.AbsoluteUri
        End If
        Return strDefault
    End Function
    Private Sub LoadURLTracking(ByVal intCampaignID As Integer, _
                                Optional ByVal intCurrentPage As Integer = 0, _
                                Optional ByVal strRowSorting As String = "")
        '/*** 1. check credential

        Dim ds As DataSet = EmailCampaignM.dsGetCampaign(intCampaignID)

        ' A missing campaign and a campaign owned by another user both go to the login page, and
        ' the grid is not bound.
        If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
            If ds.Tables(0).Rows(0).Item("user_id") <> intUserID Then
                FormsAuthentication.RedirectToLoginPage()
                Exit Sub
            End If
        Else
            FormsAuthentication.RedirectToLoginPage()
            Exit Sub
        End If

        '/*** 2. load data

        Dim dv As New DataView
        With dv
            .Table = TrackingM.dsGetURLTracking(intCampaignID).Tables(0)
            ' A sort is applied only when a column is given. For example, column "url" with lbSort
            ' "asc" gives "url asc".
            If strRowSorting <> "" Then
                .Sort = strRowSorting & " " & lbSort.Text
            End If
        End With

        ' PageIndex is set before DataBind so the grid shows the requested page of the view.
        gvURLTracking.PageIndex = intCurrentPage
        gvURLTracking.DataSource = dv
        gvURLTracking.DataBind()

    End Sub

    Protected Sub gvURLTracking_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gvURLTracking.PageIndexChanging

        '//** 1: check maximum pages

        Dim intCurrentPage As Integer = 0
        ' Indexes from 0 through PageCount are kept; any other value falls back to the first page.
        ' Passing lbRow keeps the current sort order while paging.
        If (e.NewPageIndex) >= 0 And e.NewPageIndex <= gvURLTracking.PageCount Then
            intCurrentPage = e.NewPageIndex
        End If

        '//** 2: reload data

        Dim intCurrentCampID As Integer = 0

        ' The ID stays 0 when campid is absent.
        If Not Request.QueryString("campid") Is Nothing Then
            intCurrentCampID = CInt(Request.QueryString("campid"))
        End If

        LoadURLTracking(intCurrentCampID, intCurrentPage, lbRow.Text)

    End Sub

    Protected Sub gvURLTracking_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gvURLTracking.Sorting

        '//** 1: reverse Sorting

        If lbSort.Text = "desc" Then
            lbSort.Text = "asc"
        Else
            lbSort.Text = "desc"
        End If

        '//** 2: reload data

        Dim intCurrentCampID As Integer = 0

        If Not Request.QueryString("campid") Is Nothing Then
            intCurrentCampID = CInt(Request.QueryString("campid"))
        End If

        LoadURLTracking(intCurrentCampID, gvURLTracking.PageIndex, e.SortExpression)
        ' Set after loading so that later paging reuses this column.
        lbRow.Text = e.SortExpression

    End Sub

    Protected Sub ddlRecord_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlRecord.SelectedIndexChanged

        '//** Load

        Dim intCurrentCampID As Integer = 0

        If Not Request.QueryString("campid") Is Nothing Then
            intCurrentCampID = CInt(Request.QueryString("campid"))
        End If

        ' Reloading without page or sort arguments returns to the first page, unsorted.
        gvURLTracking.PageSize = CInt(ddlRecord.SelectedValue)
        LoadURLTracking(intCurrentCampID)

    End Sub

    Protected Sub bPrevious_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bPrevious.Click
        ' Goes back to the link saved on the first request.
        Response.Redirect(lbReferer.Text)
    End Sub

End Class
