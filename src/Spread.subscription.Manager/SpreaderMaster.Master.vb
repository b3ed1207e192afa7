Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Configuration
Imports System.IO

Partial Public Class SpreaderMaster
    Inherits MasterPage

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As HttpApplication
        Get
            Return Context.ApplicationInstance
        End Get
    End Property

    ''' <summary>
    ''' Resolves the spreader's user ID from the first non-empty query parameter, in the order
    ''' UserID, User, a, SubID. It then fills the header from that user and hides the logo on the
    ''' subscription form pages. The ID stays 0 when nothing parses.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim intSpreaderID As Integer
        If Not String.IsNullOrEmpty(Request.QueryString("UserID")) Then
            Try
                ' The string converts implicitly to Integer, so a non-numeric value throws and is
                ' swallowed, leaving the ID at 0.
                intSpreaderID = Request.QueryString("UserID")
            Catch ex As Exception
            End Try
        ElseIf Not String.IsNullOrEmpty(Request.QueryString("User")) Then
            Try
                intSpreaderID = Request.QueryString("User")
            Catch ex As Exception
            End Try
        ElseIf Not String.IsNullOrEmpty(Request.QueryString("a")) Then
            ' Reads a as hexadecimal: for a=15, Val("&h15") gives 21, and 21 / 7 gives 3 once the
            ' result is stored as an Integer.
            intSpreaderID = Val("&h" + Request.QueryString("a"))
            If intSpreaderID < 0 Then
                ' A negative result from Val is shifted up by 65536 before the division by 7.
                intSpreaderID = intSpreaderID + 65536
            End If
            intSpreaderID = intSpreaderID / 7
        ElseIf Not String.IsNullOrEmpty(Request.QueryString("SubID")) Then
            Try
                intSpreaderID = getUserID(Request.QueryString("SubID"))
            Catch ex As Exception
            End Try
        End If
        ' This runs even when no parameter produced an ID, in which case loadSpreader is called
        ' with 0.
        Call loadSpreader(intSpreaderID)
        ' This must follow loadSpreader, which may have made the logo visible, because it
        ' overrides that on the form pages.
        Call hideLogo()
    End Sub

    ''' <summary>
    ''' Returns user_id from the last row found for the subscriber, or 0 when there are no rows.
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
    ''' Shows spreaderfiles/&lt;id&gt;/logo.jpg when it exists under the sitePath setting, serving
    ''' it over http from the site setting. Also shows the HTML-encoded company name and points the
    ''' logo link at the web address. Nothing changes when the user has no row.
    ''' </summary>
    Private Sub loadSpreader(ByVal intUserID As Integer)
        Dim ds As DataSet = Spread.subscription.Manager.UserM.dsGetUser(intUserID)
        Dim dt As DataTable = ds.Tables(0)

        If dt.Rows.Count > 0 Then
            Dim dr As DataRow = dt.Rows(0)
            Dim logoVisible As Boolean = False

            Try
                Dim path As String = "spreaderfiles/" & intUserID & "/logo.jpg"
                ' Any failure while mapping or checking the path is swallowed, which leaves the
                ' logo's visibility unchanged.
                If File.Exists(Request.MapPath(ConfigurationManager.AppSettings.Item("sitePath") & path)) Then
                    HLlogo.Visible = True
                    HLlogo.ImageUrl = "http://" & ConfigurationManager.AppSettings.Item("site") & path
                    logoVisible = True
                End If
            Catch ex As Exception
            End Try

            If Not IsDBNull(dr("company_name")) Then
                Dim company As String = dr("company_name")
                If Not String.IsNullOrEmpty(company) Then
                    LBCompany.Visible = True
                    ' The name is appended to whatever text the label already holds.
                    LBCompany.Text += Server.HtmlEncode(company)
                    ' A company name alone also counts, so the line break after the header is
                    ' shown even without a logo file.
                    logoVisible = True
                End If
            End If

            If Not IsDBNull(dr("web_address")) Then
                Dim website As String = dr("web_address")
                If (Not String.IsNullOrEmpty(website)) Then
                    website = IIf(website.ToLower.StartsWith("http://"), website, "http://" & website)
                    HLlogo.NavigateUrl = website
                End If
            End If

            If logoVisible Then lbBR.Visible = True
            dr = Nothing
        End If
    End Sub


    Private Sub hideLogo()
        ' These names are matched case-insensitively as substrings of the raw URL, which includes
        ' the query string.
        Dim virtualPaths() As String = {"subscribeform.aspx", "subscribeformadvance.aspx"}

        For Each str As String In virtualPaths
            If Request.RawUrl.ToLower.Contains(str.ToLower) Then
                HLlogo.Visible = False
                Exit For
            End If
        Next
    End Sub
End Class
