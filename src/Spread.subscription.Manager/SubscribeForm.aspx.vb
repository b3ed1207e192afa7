Imports System.Data
Imports System.Data.SqlClient
Imports System.IO

Partial Class DesktopModules_Spread_SubscribeForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Option type passed to UserM.intGetOption in subscribe; its result decides whether a
    ''' brand-new subscriber starts Active or Unconfirmed.
    ''' </summary>
    Private Const intDoubleOpt As Integer = 1

    ''' <summary>
    ''' On the first request subscribe runs at once. A link that carries a valid spread_email
    ''' subscribes without showing the form, and the form only appears when that address is missing
    ''' or rejected.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Me.IsPostBack Then
            subscribe()
        End If
    End Sub

    ''' <summary>
    ''' Runs subscribe again on the button postback once the page validators pass. The text box
    ''' value then takes precedence over spread_email.
    ''' </summary>
    Protected Sub submit(ByVal sender As Object, ByVal e As EventArgs) Handles bSubmit.Click
        If Page.IsValid Then
            subscribe()
        End If
    End Sub

    Protected Sub subscribe()

        Dim intUserID As Integer = 0
        Dim strRe As String = ""
        Dim blnRedirect As Boolean = False
        Dim strEmail As String = ""
        Dim intSubscriptionID As Integer = 0
        Dim blnShowPendingMsg As Boolean = False
        Dim blnPendingMsg As Boolean

        If Not String.IsNullOrEmpty(Request.QueryString.Item("user")) Then
            Try
                ' A non-numeric user makes CInt throw here. The empty Catch swallows it, intUserID
                ' stays 0, and isParametersValid then sends the visitor to InvalidPage.
                intUserID = CInt(Request.QueryString.Item("user"))

                ' The logo is checked on disk under the mapped sitePath setting but served from
                ' the site setting. For user 5 both use the relative path
                ' spreaderfiles/5/logo.jpg.
                Dim strLogoPath As String = "spreaderfiles/" & intUserID & "/logo.jpg"
                If File.Exists(Request.MapPath(System.Configuration.ConfigurationManager.AppSettings("sitePath") & strLogoPath)) Then
                    Me.hlLogo.Visible = True
                    Me.hlLogo.ImageUrl = "http://" + System.Configuration.ConfigurationManager.AppSettings("site") + strLogoPath
                End If
            Catch ex As Exception

            End Try
        End If

        If Not String.IsNullOrEmpty(Request.QueryString.Item("target")) Then
            ' This conversion sits outside any Try, so a non-numeric target surfaces as an
            ' exception instead of a redirect.
            intSubscriptionID = CInt(Request.QueryString.Item("target"))
        End If

        ' Response.Redirect with one argument ends the response, so nothing below runs for a user
        ' and target pair that does not match.
        If Not isParametersValid(intUserID, intSubscriptionID) Then
            Response.Redirect("InvalidPage.aspx")
        End If

        If Not String.IsNullOrEmpty(Request.QueryString.Item("re")) Then
            strRe = Request.QueryString.Item("re").ToString()
        Else
            Me.hlinkPrevious.Visible = False
        End If

        If Not String.IsNullOrEmpty(Request.QueryString.Item("redirect")) Then
            If Request.QueryString.Item("redirect").ToLower = "true" Or "false" Then
                blnRedirect = CBool(Request.QueryString.Item("redirect").ToLower)
            End If
        End If

        ' On the first load the text box is empty, so the address comes from the query string.
        If Not String.IsNullOrEmpty(Me.tbEmail.Text.Trim()) Then
            strEmail = Me.tbEmail.Text.Trim()
        ElseIf Not String.IsNullOrEmpty(Request.QueryString.Item("spread_email")) Then
            strEmail = Request.QueryString.Item("spread_email").ToString()
        End If

        blnPendingMsg = UserM.intGetOption(intUserID, intDoubleOpt)

        ' check if subscriber email is valid
        If EmailM.IsValidEmail(strEmail) Then

            Dim intSubscriberID As Integer = SubscriberM.intGetSubscriberID(intUserID, strEmail)
            Dim intSubscriberStatusID As SubscriberM.SubscriberStatus = SubscriberM.intGetSubscriberStatusID(intSubscriberID)

            ' An existing subscriber who is neither Active nor PermanentlyDeleted, for example one
            ' who unsubscribed, is always set back to Unconfirmed and mailed a confirmation,
            ' whatever the double-opt option says. An Active subscriber matches neither branch and
            ' goes straight to the category step.
            If (intSubscriberID > 0) AndAlso Not (intSubscriberStatusID = SubscriberM.SubscriberStatus.PermanentlyDeleted Or intSubscriberStatusID = SubscriberM.SubscriberStatus.Active) Then

                ' subscriber is not deleted
                SubscriberM.intUpdateSubscriberStatus(intSubscriberID, SubscriberM.SubscriberStatus.Unconfirmed)
                EmailM.sendConfirmEmail(intUserID, intSubscriberID, strEmail)
                blnShowPendingMsg = True

            ElseIf intSubscriberID = 0 Or intSubscriberStatusID = SubscriberM.SubscriberStatus.PermanentlyDeleted Then

                ' A new or permanently deleted address gets a fresh subscriber row. When the
                ' option is off it is Active at once with a thank-you mail, and when it is on it
                ' is Unconfirmed with a confirmation mail.
                If Not blnPendingMsg Then ' direct subscribe
                    intSubscriberID = SubscriberM.intAddSubscriber(strEmail, SubscriberM.SubscriberStatus.Active, intUserID)
                    If intSubscriberID > 0 Then EmailM.sendThankYouEmail(intUserID, strEmail)
                Else
                    intSubscriberID = SubscriberM.intAddSubscriber(strEmail, SubscriberM.SubscriberStatus.Unconfirmed, intUserID)
                    If intSubscriberID > 0 Then
                        EmailM.sendConfirmEmail(intUserID, intSubscriberID, strEmail)
                        blnShowPendingMsg = True
                    End If
                End If
            End If

            'update SubscriberCategory
            Dim intSubscriberCategoryID As Integer = 0
            ' The same date and final argument 1 are used whether the link row is added or
            ' updated, so a returning subscriber's category link is reset just like a new one.
            intSubscriberCategoryID = CategoryM.intAddSubscriber(intSubscriptionID, intSubscriberID, DateTime.Now, 1)

            If intSubscriberCategoryID < 0 Then ' record already exist
                CategoryM.intUpdateCategorySubscriberStatus(intSubscriptionID, intSubscriberID, DateTime.Now, 1)
            End If

            ' add peak record
            PeakSubscriberM.intAddPeakRecord(intUserID)

            ' Pending subscribers skip the details form and go straight to SuccessfulSubscribe.
            ' Everyone else is sent to SubscribeFormDetail with the same SubID, re, type and
            ' redirect values. blnRedirect is written as True or False.
            If blnShowPendingMsg Then
                Response.Redirect("SuccessfulSubscribe.aspx?SubID=" & intSubscriberID & "&re=" & Server.UrlEncode(strRe) & "&type=pending&redirect=" & blnRedirect)
            Else
                Response.Redirect("SubscribeFormDetail.aspx?SubID=" & intSubscriberID & "&re=" & Server.UrlEncode(strRe) & "&type=subscribe&redirect=" & blnRedirect)
            End If

            PanelSubscribe.Visible = False

        Else
            ' Reached when the address is empty or fails IsValidEmail, so the form is shown for
            ' entry.
            PanelSubscribe.Visible = True
            Me.hlinkPrevious.NavigateUrl = "http://" + strRe

            LoadSpreader(intUserID)
        End If
    End Sub

    ''' <summary>
    ''' True only when both IDs are nonzero and the category's first row has user_id equal to
    ''' userID. For user=5 and target=12 the category 12 row must hold user_id 5. An empty result
    ''' gives False.
    ''' </summary>
    Private Function isParametersValid(ByVal userID As Integer, ByVal subscriptionID As Integer) As Boolean
        If Not (userID = 0 Or subscriptionID = 0) Then
            Dim dtSub As DataTable = CategoryM.dsGetSingleCategory(subscriptionID).Tables(0)
            If dtSub.Rows.Count > 0 Then
                Return dtSub.Rows(0)("user_id") = userID
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Builds the page title from the user's first non-empty field, in the order company_name,
    ''' first_name, last_name, Name, then Email. Each row overwrites the previous choice, so the
    ''' last row wins. On any exception the title is left unchanged.
    ''' </summary>
    Private Sub LoadSpreader(ByVal intSpreaderID As Integer)
        Dim strUserName As String = ""
        Try
            Dim ds As DataSet = UserM.dsGetUser(intSpreaderID)
            Dim dt As DataTable = ds.Tables(0)
            For Each dr As DataRow In dt.Rows
                If Not dr.Item("company_name") Is Nothing And dr.Item("company_name").ToString() <> "" Then
                    strUserName = dr.Item("company_name").ToString()
                ElseIf Not dr.Item("first_name") Is Nothing And dr.Item("first_name").ToString() <> "" Then
                    strUserName = dr.Item("first_name").ToString()
                ElseIf Not dr.Item("last_name") Is Nothing And dr.Item("last_name").ToString() <> "" Then
                    strUserName = dr.Item("last_name").ToString()
                ElseIf Not dr.Item("Name") Is Nothing And dr.Item("Name").ToString() <> "" Then
                    strUserName = dr.Item("Name").ToString()
                Else
                    strUserName = dr.Item("Email").ToString()
                End If
            Next dr
            Page.Title = Server.HtmlEncode(strUserName) & ": Newsletter Signup"
        Catch ex As Exception
            strUserName = "Spreader"
        End Try
    End Sub

    Private Function boolGetUserOption(ByVal intUserID As Integer, ByVal intOptionType As Integer) As Boolean

        If UserM.intGetOption(intUserID, intOptionType) Then Return True Else Return False

    End Function

End Class
