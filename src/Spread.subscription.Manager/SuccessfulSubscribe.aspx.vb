Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Configuration
Imports System.IO

Partial Public Class DesktopModules_Spread_SuccessfulSubscribe
    Inherits Page

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As HttpApplication
        Get
            Return Context.ApplicationInstance
        End Get
    End Property

    ''' <summary>
    ''' Runs on the first request only. It resolves the spreader from userID or SubID, requires a
    ''' type, and optionally accepts a return address. It then either redirects straight to that
    ''' address or shows the success panel for the type and fills the page from the spreader's
    ''' record.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim strSubscribeType As String = "", strRedirectUrl As String = ""
        Dim intSpreaderID As Integer

        If Not Page.IsPostBack Then
            If Not String.IsNullOrEmpty(Request.QueryString("userID")) Then
                Try
                    ' A non-numeric value throws before the logo check and is swallowed, leaving
                    ' the ID at 0 so the page redirects below.
                    intSpreaderID = Request.QueryString("userID")
                    Dim path As String = "spreaderfiles/" & intSpreaderID & "/logo.jpg"
                    If File.Exists(Request.MapPath(ConfigurationManager.AppSettings.Item("sitePath") & path)) Then
                        hlLogo.Visible = True
                        hlLogo.ImageUrl = "http://" & ConfigurationManager.AppSettings.Item("site") & path
                    End If
                Catch ex As Exception
                End Try
            ElseIf Not String.IsNullOrEmpty(Request.QueryString("SubID")) Then
                Try
                    intSpreaderID = getUserID(Request.QueryString("SubID"))
                Catch ex As Exception
                End Try
            End If

            ' Response.Redirect ends the response here, so nothing below runs for a missing or
            ' unparsed spreader.
            If intSpreaderID <= 0 Then Response.Redirect("InvalidPage.aspx")

            If Not String.IsNullOrEmpty(Request.QueryString("type")) Then
                strSubscribeType = Request.QueryString("type").ToLower()
            Else
                Response.Redirect("InvalidPage.aspx")
            End If

            ' Only a return address on the spreader's own web site is followed.
            If Not String.IsNullOrEmpty(Request.QueryString("re")) AndAlso isSpreaderSite(intSpreaderID, Request.QueryString("re").Trim) Then
                strRedirectUrl = Request.QueryString("re").Trim
                Me.metaRedirect.Attributes("HTTP-EQUIV") = "Refresh"
                ' The page refreshes to the accepted return address after 10 seconds if the
                ' visitor stays on it.
                Me.metaRedirect.Attributes("Content") = "10;URL=" & "http://" & strRedirectUrl
            End If

            Dim redirect As Boolean = False
            If Not String.IsNullOrEmpty(Request.QueryString("redirect")) Then
                If (Request.QueryString("redirect").ToLower = "true") Or "false" Then
                    redirect = Request.QueryString("redirect")
                End If
            End If

            ' With redirect=true and an accepted return address, the visitor is sent there at
            ' once, so no success panel or spreader details are loaded.
            If redirect And Not String.IsNullOrEmpty(strRedirectUrl) Then
                Response.Redirect("http://" & strRedirectUrl)
            Else
                ' The type sets the label text through LoadSuccessfulPage: subscribe gives
                ' subscribed, unsubscribe gives unsubscribed, and pending stays pending.
                If strSubscribeType = "subscribe" Then
                    LoadSuccessfulPage("subscribed")
                    Me.Page.Title += ": Newsletter Signup"
                ElseIf strSubscribeType = "unsubscribe" Then
                    LoadSuccessfulPage("unsubscribed")
                    Me.Page.Title += ": Unsubscribe Newsletter"
                ElseIf strSubscribeType = "pending" Then
                    LoadSuccessfulPage("pending")
                    Me.Page.Title += ": Newsletter Signup"
                Else
                    Response.Redirect("InvalidPage.aspx") 'other type than subscribe | unsubscribe
                End If

                If (Not String.IsNullOrEmpty(strRedirectUrl)) Then
                    ' Setting the link here means LoadSpreader sees a non-empty URL and does not
                    ' replace it with the spreader's own web address.
                    Me.hlRedirect.NavigateUrl = IIf(strRedirectUrl.ToLower.StartsWith("http://"), strRedirectUrl, "http://" & strRedirectUrl)
                End If
            End If

            Call LoadSpreader(intSpreaderID)
        End If
    End Sub

    ' True when the address is on the host of the spreader's web address.
    Private Function isSpreaderSite(ByVal intSpreaderID As Integer, ByVal strAddress As String) As Boolean
        ' An unknown user or a null web address means no return address is accepted.
        Dim dt As DataTable = Spread.subscription.Manager.UserM.dsGetUser(intSpreaderID).Tables(0)
        If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)("web_address")) Then Return False
        Dim strWebsite As String = dt.Rows(0)("web_address")
        Dim uriWebsite As Uri = Nothing, uriAddress As Uri = Nothing
        Return Uri.TryCreate(IIf(strWebsite.ToLower.StartsWith("http://"), strWebsite, "http://" & strWebsite), UriKind.Absolute, uriWebsite) _
            AndAlso Uri.TryCreate(IIf(strAddress.ToLower.StartsWith("http://"), strAddress, "http://" & strAddress), UriKind.Absolute, uriAddress) _
            AndAlso String.Equals(uriWebsite.Host, uriAddress.Host, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Uses the same lookup as the master page: the user_id of the last row, or 0 when there are no
    ''' rows.
    ''' </summary>
    Private Function getUserID(ByVal intSubscriberID As Integer) As Integer
        Dim ds As DataSet = Spread.subscription.Manager.SubscriberM.dsGetSingleSubscriber(intSubscriberID)
        Dim dt As DataTable = ds.Tables(0)
        Dim intID As Integer = 0

        For Each dr As DataRow In dt.Rows
            intID = dr("user_id")
        Next

        Return intID
    End Function

    ''' <summary>
    ''' Picks the first non-empty value of company_name, first_name, last_name and Name, falling
    ''' back to Email, and makes that the page title, HTML-encoded. When there are several rows, the
    ''' last one wins.
    ''' </summary>
    Private Sub LoadSpreader(ByVal intSpreaderID As Integer)
        Dim ds As DataSet
        Dim dt As DataTable
        Dim strSpreader As String = ""

        Try
            ' Any exception during the lookup or while reading the rows jumps to the catch, which
            ' skips the title update.
            ds = Spread.subscription.Manager.UserM.dsGetUser(intSpreaderID)
            dt = ds.Tables(0)

            For Each dr As DataRow In dt.Rows
                ' ToString on a DBNull value is empty, so a null column falls through to the next
                ' candidate.
                If Not dr("company_name") Is Nothing And dr("company_name").ToString <> "" Then
                    strSpreader = dr("company_name").ToString
                ElseIf Not dr("first_name") Is Nothing And dr("first_name").ToString <> "" Then
                    strSpreader = dr("first_name").ToString
                ElseIf Not dr("last_name") Is Nothing And dr("last_name").ToString <> "" Then
                    strSpreader = dr("last_name").ToString
                ElseIf Not dr("Name") Is Nothing And dr("Name").ToString <> "" Then
                    strSpreader = dr("Name").ToString
                Else
                    strSpreader = dr("Email").ToString
                End If

                ' This applies only when no return address was accepted. The spreader's web
                ' address then becomes both the link and a 10-second refresh target, and if it is
                ' empty the link is hidden.
                If Me.hlRedirect.NavigateUrl = "" Then
                    Dim strWebsite As String = dr("web_address")
                    If (Not String.IsNullOrEmpty(strWebsite)) Then
                        Me.hlRedirect.NavigateUrl = IIf(strWebsite.ToLower.StartsWith("http://"), strWebsite, "http://" & strWebsite)
                        Me.metaRedirect.Attributes("HTTP-EQUIV") = "Refresh"
                        Me.metaRedirect.Attributes("Content") = "10;URL=" & Me.hlRedirect.NavigateUrl
                    Else
                        Me.hlRedirect.Visible = False  'setup nothing
                    End If
                End If
            Next

            Me.Page.Title = Server.HtmlEncode(strSpreader)
        Catch ex As Exception
            strSpreader = "Spreader"
        End Try
    End Sub

    ''' <summary>
    ''' lbType shows the type word. A type of pending reveals the confirmation panel, and any other
    ''' value reveals the subscribe panel.
    ''' </summary>
    Private Sub LoadSuccessfulPage(ByVal strType As String)
        Me.lbType.Text = strType

        If strType <> "pending" Then
            Me.pSubscribe.Visible = True
        Else
            Me.pConfirm.Visible = True
        End If
    End Sub
End Class
