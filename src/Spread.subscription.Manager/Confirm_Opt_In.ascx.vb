Imports System.Configuration
Imports System.IO
Imports Spread.subscription

Partial Class DesktopModules_Spread_Confirm_Opt_In
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Status ids checkSubscriber accepts; intActive is also the status set once confirmation
    ''' succeeds.
    ''' </summary>
    Private Const intActive As Integer = 1
    Private Const intPending As Integer = 8
    Private _intUserID As Integer

    Public Property intUserID() As Object
        Get
            Return _intUserID
        End Get
        Set(ByVal value As Object)
            _intUserID = CInt(value)
        End Set
    End Property
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Confirms only on the first request, so postbacks never repeat the status updates or the
        ' email.
        If Not IsPostBack Then
            Subscribe()
        End If
    End Sub

    '******************************************************************************
    '** Description : Subscribe
    '******************************************************************************
    Private Sub Subscribe()
        Dim intUserID As Integer ' outside the Try, so the Catch reads this one, not the property
        Try
            ' The hex value "a" divided by 7 gives the user id: "23" is 35, and 35 / 7 = 5. The
            ' Double quotient is rounded when assigned, so 36 also gives 5.
            intUserID = Val("&h" & Request.QueryString("a"))
            ' Val reads four-digit hex with the top bit set as a negative 16-bit number (FFFF
            ' gives -1), so adding 65536 restores the unsigned value.
            If intUserID < 0 Then intUserID = intUserID + 65536
            intUserID = intUserID / 7
            Dim strLogo As String = "spreaderfiles/" & intUserID & "/logo.jpg"
            ' Any error from the logo check is swallowed, so the confirmation goes on without a
            ' logo.
            Try
                If System.IO.File.Exists(Request.MapPath(ConfigurationManager.AppSettings("sitePath") & strLogo)) Then
                    hlLogo.Visible = True
                    hlLogo.ImageUrl = "http://" & System.Configuration.ConfigurationManager.AppSettings("site") & strLogo
                End If
            Catch ex As Exception

            End Try


            ' Same decoding as the user id, but divided by 3: "f" gives 15, and 15 / 3 = 5.
            Dim intSubscriberID As Integer = Val("&h" & Request.QueryString("b"))
            If intSubscriberID < 0 Then intSubscriberID = intSubscriberID + 65536
            intSubscriberID = intSubscriberID / 3
            ' Only a pending or active row owned by this user passes. The status then becomes
            ' active, the pending record is updated, a peak record is added and the thank-you
            ' email is sent, in that order.
            If checkSubscriber(intUserID, intSubscriberID) Then
                Manager.SubscriberM.intUpdateSubscriberStatus(intSubscriberID, intActive)

                Manager.SubscriberM.intUpdatePendingSubscriber(intUserID, intSubscriberID)
                AddPeakRecord(intUserID)
                sendThankYouEmail(intUserID, intSubscriberID)

                'Redirect to subscriber detail form
                Response.Redirect("SubscribeFormDetail.aspx?SubID=" & intSubscriberID & "&re=&type=subscribe&redirect=False") ' now active: "subscribed", not "pending" (which asks to confirm)
            Else
                ' When the check fails, the owner's contact details are shown instead, unless no
                ' user id was decoded.
                If intUserID > 0 Then
                    loadSpreaderContactEmail(intUserID)
                End If
            End If
        Catch ex As Exception
            ' A bad hex string ends up here; the user id keeps any value decoded before the
            ' failure.
            If intUserID > 0 Then
                loadSpreaderContactEmail(intUserID)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shows the owner's email as a mailto link. When a web address exists, it also shows a link
    ''' and sets a meta refresh that goes there after 10 seconds.
    ''' </summary>
    Private Sub loadSpreaderContactEmail(ByVal intUserID)
        Dim dtUser As DataTable = Manager.UserM.dsGetUser(intUserID).Tables(0)
        If dtUser.Rows.Count > 0 Then
            lbEnquiry.Visible = True
            hlEmail.Text = CStr(dtUser.Rows(0)("email"))
            hlEmail.NavigateUrl = "mailto:" & hlEmail.Text

            Dim strSite As String = CStr(dtUser.Rows(0)("web_address"))
            If Not String.IsNullOrEmpty(strSite) Then
                hlRedirect.NavigateUrl = IIf(strSite.ToLower.StartsWith("http://"), strSite, "http://" & strSite)
                hlRedirect.Visible = True
                metaRedirect.Attributes("HTTP-EQUIV") = "Refresh"
                metaRedirect.Attributes("Content") = "10;URL=" & hlRedirect.NavigateUrl
            End If
        End If
    End Sub

    Private Sub AddPeakRecord(ByVal intUserID As Integer)
        Manager.PeakSubscriberM.intAddPeakRecord(intUserID)
    End Sub

    Private Sub sendThankYouEmail(ByVal intUserID As Integer, ByVal intSubscriberID As Integer)
        ' Takes the email of the last row returned; with no rows, an empty string is passed to the
        ' mailer.
        Dim dsUsers As DataSet = Manager.SubscriberM.dsGetSingleSubscriber(intSubscriberID)
        Dim dtUsers As DataTable = dsUsers.Tables(0)
        Dim strUserEmail As String = ""
        For Each row As DataRow In dtUsers.Rows
            strUserEmail = row("subscriber_email").ToString
        Next

        Manager.EmailM.sendThankYouEmail(intUserID, strUserEmail)
    End Sub

    ''' <summary>
    ''' With no row, both locals stay 0 and the check fails; with several rows, the last one
    ''' decides.
    ''' </summary>
    Private Function checkSubscriber(ByVal intUserID As Integer, ByVal intSubscriberID As Integer)
        Dim dsUsers As DataSet = Manager.SubscriberM.dsGetSingleSubscriber(intSubscriberID)
        Dim dtUsers As DataTable = dsUsers.Tables(0)
        Dim intStatus, intCheckedUserId As Integer
        For Each row As DataRow In dtUsers.Rows
            intStatus = row("status_id").ToString
            intCheckedUserId = row("user_id").ToString
        Next
        ' And binds tighter than Or, so this is false when the status is neither pending nor
        ' active, or when the row's owner differs from the decoded user id.
        If intStatus <> intPending And intStatus <> intActive Or intCheckedUserId <> intUserID Then
            Return False
        Else
            Return True
        End If
    End Function
End Class
