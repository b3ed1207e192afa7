Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Spread.subscription
Imports System.Configuration
Imports System.IO

''' <summary>
''' Serves a public signup page for one sender's newsletter categories, identified by the UserID
''' query value, where a visitor can subscribe to chosen categories or unsubscribe an address. On
''' first load Page_Load shows the sender's logo and name and binds the active categories to the
''' grid. On postback bSubmit_Click reads the ticked grid checkboxes, adds or reactivates the
''' subscriber, links it to each category and redirects, while bUnsubscribe_Click marks the
''' subscriber unsubscribed and records it. Both handlers read UserID, re and redirect from the
''' query string again instead of from page state, and they rely on the grid rows that were bound on
''' first load still being present on postback.
''' </summary>
Public Class DesktopModules_Spread_SubscribeFormAdvance
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents hlLogo As System.Web.UI.WebControls.HyperLink
    Protected WithEvents tbEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents bSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents RegularExpressionValidator1 As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents gvSubscription As System.Web.UI.WebControls.GridView
    Protected WithEvents lbSubscribe As System.Web.UI.WebControls.Label
    Protected WithEvents hlinkPrevious As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lbResult As System.Web.UI.WebControls.Label
    Protected WithEvents hlLogo2 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents tbUnsubscribe As System.Web.UI.WebControls.TextBox
    Protected WithEvents bUnsubscribe As System.Web.UI.WebControls.Button
    Protected WithEvents RegularExpressionValidator2 As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents hlinkBack As System.Web.UI.WebControls.HyperLink

    ''' <summary>
    ''' Status codes written to and compared with subscriber and category records; intActive also
    ''' filters the category grid, and intPending marks subscribers that still have to confirm.
    ''' </summary>
    Const intActive As Integer = 1
    Const intUnsubscribed As Integer = 3
    Const intPermanentDeleted As Integer = 7
    Const intPending As Integer = 8
    ''' <summary>
    ''' Option type passed to intGetOption to ask whether the sender uses double opt-in; it has the
    ''' same value as intActive but belongs to a different set of codes.
    ''' </summary>
    Const intDoubleOpt As Integer = 1

    Const intOn As Integer = 1
    Const intOff As Integer = 0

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

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Setup runs only on the first request, so the grid is bound once and the click handlers
        ' read the checkboxes from the rows restored on postback.
        If Page.IsPostBack = False Then

            Dim intUserID As Integer
            Dim strPrevious As String = ""
            Dim strRedirect As String = "False"

            ' A non-numeric UserID makes CInt throw, and the empty Catch swallows it, so intUserID
            ' stays 0: the logo and title are skipped but LoadSubscription still runs with 0.
            If Not String.IsNullOrEmpty(Request.QueryString("UserID")) Then
                Try
                    intUserID = CInt(Request.QueryString("userID"))

                    'check if logo exists then display it
                    Dim strDestinationFileName As String = "spreaderfiles/" & intUserID & "/logo.jpg"

                    ' The logo is checked on disk under sitePath but served from the site host, so
                    ' both settings must lead to the same spreaderfiles folder; for user 42 the
                    ' file is sitePath followed by spreaderfiles/42/logo.jpg.
                    If File.Exists(Request.MapPath(ConfigurationManager.AppSettings("sitePath") & strDestinationFileName)) Then
                        Dim logoUrl As String = "http://" + ConfigurationManager.AppSettings("site") & strDestinationFileName
                        hlLogo.Visible = True
                        hlLogo.ImageUrl = logoUrl
                        hlLogo2.Visible = True
                        hlLogo2.ImageUrl = logoUrl
                    End If

                    LoadSpreader(intUserID)
                Catch ex As Exception

                End Try
            End If

            If Not String.IsNullOrEmpty(Request.QueryString("re")) Then
                strPrevious = Request.QueryString("re")
            End If
            LoadSubscription(intUserID)

            'assign value to hyperlink control
            If strPrevious <> "" Then
                hlinkPrevious.Visible = True

                hlinkPrevious.NavigateUrl = "http://" & strPrevious
                hlinkBack.Visible = True
                hlinkBack.NavigateUrl = "http://" & strPrevious
            Else
                hlinkBack.Visible = False
                hlinkPrevious.Visible = False
            End If
        End If
    End Sub

    'load spreader detail 
    Private Sub LoadSpreader(ByVal intSpreaderID As Integer)
        Dim strCompanyName As String = ""
        Try
            ' Any failure, including a DataSet with no tables, is caught and leaves the page title
            ' unchanged.
            Dim objTable As DataSet = Manager.UserM.dsGetUser(intSpreaderID)
            Dim UserT As DataTable = objTable.Tables(0)

            ' Each row overwrites the name, so with several rows the last one decides; within a
            ' row the first non-empty of company_name, first_name, last_name and Name wins,
            ' falling back to Email.
            For Each sub_row As DataRow In UserT.Rows
                ' And does not short-circuit, so both sides are evaluated; a DBNull value passes
                ' the Is Nothing test but its ToString is empty, so the chain moves on to the next
                ' column.
                If (Not sub_row("company_name") Is Nothing) And sub_row("company_name").ToString <> "" Then
                    strCompanyName = sub_row("company_name").ToString
                ElseIf (Not sub_row("first_name") Is Nothing) And sub_row("first_name").ToString <> "" Then
                    strCompanyName = sub_row("first_name").ToString
                ElseIf (Not sub_row("last_name") Is Nothing) And sub_row("last_name").ToString <> "" Then
                    strCompanyName = sub_row("last_name").ToString
                ElseIf (Not sub_row("Name") Is Nothing) And sub_row("Name").ToString <> "" Then
                    strCompanyName = sub_row("Name").ToString
                Else
                    strCompanyName = sub_row("Email").ToString
                End If
            Next
            Page.Title = Server.HtmlEncode(strCompanyName) & ": Newsletter Signup"
        Catch ex As Exception
            strCompanyName = "Spreader"
        End Try
    End Sub

    'load subscription depend on userid
    Private Sub LoadSubscription(ByVal intUserID As Integer)
        Dim objTable As DataSet = Manager.CategoryM.dsGetCategory(intUserID)

        Dim dv As New DataView
        With dv
            .Table = objTable.Tables(0)
            ' Only categories whose status_id equals intActive are bound, so other categories
            ' never get a checkbox and cannot be selected.
            .RowFilter = "status_id=" & intActive.ToString
        End With

        gvSubscription.DataSource = dv
        gvSubscription.DataBind()
    End Sub

    'function to handle if user click the subscribe button
    'fire the submit and process the subscriber detail into database
    Protected Sub bSubmit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bSubmit.Click

        If Page.IsValid Then
            Dim intUserID As Integer = 0
            Dim strPrevious As String = ""
            Dim bolRedirect As Boolean = False
            Dim strEmail As String = tbEmail.Text.Trim
            Dim bolShowThankYou As Boolean = False


            'check the status email for confirm or thankyou email
            If Not String.IsNullOrEmpty(Request.QueryString("userID")) Then
                ' Unlike Page_Load, this conversion is not inside a Try, so a non-numeric UserID
                ' raises an exception here.
                intUserID = CInt(Request.QueryString("userID"))
            End If

            If Not String.IsNullOrEmpty(Request.QueryString("re")) Then
                strPrevious = Request.QueryString("re")
            End If

            If Not String.IsNullOrEmpty(Request.QueryString("redirect")) Then
                ' Only true or false, in any letter case, reach CBool, so any other value leaves
                ' bolRedirect False instead of throwing.
                If (Request.QueryString("redirect").ToLower = "true" Or Request.QueryString("redirect").ToLower = "false") Then
                    bolRedirect = CBool(Request.QueryString("redirect"))
                End If
            End If

            'check user option on double opt
            'if doubleopt, one confirm email is sent
            'if no doubleopt, one thankyou email is sent


            Dim bolDoublOptIn As Boolean = Manager.UserM.intGetOption(intUserID, intDoubleOpt)

            'other option for subscribers
            Dim ArrCategory As ArrayList = getSelectedCategory()

            ' When this test fails, a missing category is reported before an invalid email, even
            ' if both are wrong.
            If Manager.EmailM.IsValidEmail(strEmail) And ArrCategory.Count > 0 Then
                ' The branches below treat an id of 0 as meaning no subscriber exists yet for this
                ' sender and address.
                Dim intSubscriberID As Integer = Manager.SubscriberM.intGetSubscriberID(intUserID, strEmail)

                Dim subscriberStatus As Manager.SubscriberM.SubscriberStatus = Manager.SubscriberM.intGetSubscriberStatusID(intSubscriberID)

                Dim bolResult As Boolean

                'add subscriber if not exists, update subscriber if status is inactive
                If intSubscriberID > 0 AndAlso (subscriberStatus <> Manager.SubscriberM.SubscriberStatus.PermanentlyDeleted And subscriberStatus <> Manager.SubscriberM.SubscriberStatus.Active) Then
                    Manager.SubscriberM.intUpdateSubscriberStatus(intSubscriberID, intPending)
                    Manager.EmailM.sendConfirmEmail(intUserID, intSubscriberID, strEmail)
                    bolShowThankYou = True
                ElseIf intSubscriberID = 0 Or subscriberStatus = Manager.SubscriberM.SubscriberStatus.PermanentlyDeleted Then
                    If bolDoublOptIn = False Then
                        intSubscriberID = Manager.SubscriberM.intAddSubscriber(strEmail, intActive, intUserID)
                        If intSubscriberID > 0 Then
                            Manager.EmailM.sendThankYouEmail(intUserID, strEmail)
                        End If
                    Else
                        intSubscriberID = Manager.SubscriberM.intAddSubscriber(strEmail, intPending, intUserID)
                        If intSubscriberID > 0 Then
                            Manager.EmailM.sendConfirmEmail(intUserID, intSubscriberID, strEmail)
                            bolShowThankYou = True
                        End If
                    End If
                End If

                'add category subscriber
                Dim i As Integer = 0
                Dim intRes As Integer
                For i = 0 To ArrCategory.Count - 1
                    ' A negative result from intAddSubscriber is treated as an already existing
                    ' link, which is then set back to active with the current time.
                    intRes = Manager.CategoryM.intAddSubscriber(CInt(ArrCategory.Item(i)), intSubscriberID, System.DateTime.Now, intActive)
                    If intRes < 0 Then
                        Manager.CategoryM.intUpdateCategorySubscriberStatus(CInt(ArrCategory.Item(i)), intSubscriberID, System.DateTime.Now, intActive)
                    End If
                Next

                'updatepeakstat
                Manager.PeakSubscriberM.intAddPeakRecord(intUserID)
                ' Response.Redirect ends the request; pending subscribers go to
                ' SuccessfulSubscribe with type=pending, while direct activations and already
                ' active subscribers go to SubscribeFormDetail.
                If bolShowThankYou = True Then
                    Response.Redirect("SuccessfulSubscribe.aspx?SubID=" & intSubscriberID & "&re=" & strPrevious & "&type=pending&redirect=" & bolRedirect)
                Else
                    Response.Redirect("SubscribeFormDetail.aspx?SubID=" & intSubscriberID & "&re=" & strPrevious & "&type=subscribe&redirect=" & bolRedirect)
                End If
            Else
                If ArrCategory.Count = 0 Then
                    lbSubscribe.Text = "Please select at least 1 subscription"
                Else
                    lbSubscribe.Text = "Please fill in a valid email."
                End If
            End If
        End If
    End Sub

    Private Sub AddPeakRecord(ByVal intUserID As Integer)
        Manager.PeakSubscriberM.intAddPeakRecord(intUserID)
    End Sub

    Private Function isValidEmail(ByVal strEmail As String) As Boolean

        Return Manager.EmailM.IsValidEmail(strEmail)

    End Function

    'start unsubscribe process
    Protected Sub bUnsubscribe_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bUnsubscribe.Click

        If Page.IsValid Then
            ' The email is trimmed before it is checked and looked up, matching how bSubmit_Click
            ' treats its address.
            Me.Unsubscribe(CInt(Request.QueryString("UserID")), tbUnsubscribe.Text.Trim)
        End If
    End Sub

    'unsubscriber subscriber emails from the subscription options
    Private Sub Unsubscribe(ByVal intUserID As Integer, ByVal strEmail As String)
        If isValidEmail(strEmail) Then
            Dim strPrevious As String = ""
            Dim bolRedirect As Boolean = False
            If Not String.IsNullOrEmpty(Request.QueryString("redirect")) Then
                If Request.QueryString("redirect").ToLower = "true" Or "false" Then
                    bolRedirect = CBool(Request.QueryString("redirect"))
                End If
            End If

            If Not String.IsNullOrEmpty(Request.QueryString("re")) Then
                strPrevious = Request.QueryString("re")
            Else
                ' Without a re value the previous link is hidden, but strPrevious stays empty and
                ' is still passed on in the redirect.
                hlinkPrevious.Visible = False
            End If

            Dim intSubscriberID As Integer = Manager.SubscriberM.intGetSubscriberID(intUserID, strEmail)
            Dim intSubscriberStatus As Integer = Manager.SubscriberM.intGetSubscriberStatusID(intSubscriberID)
            ' Unknown addresses and permanently deleted ones both end in the same not-found
            ' message; the status is compared with intPermanentDeleted as a plain integer here,
            ' while bSubmit_Click uses the SubscriberStatus enum.
            If intSubscriberID > 0 And intSubscriberStatus <> intPermanentDeleted Then
                Dim intRes As Integer = Manager.SubscriberM.intUpdateSubscriberStatus(intSubscriberID, intUnsubscribed)
                If intRes > 0 Then
                    ' The redirect happens only when both the status update and the unsubscribe
                    ' record succeed; otherwise the page renders again without setting lbResult.
                    If Spread.Manager.ReportM.boolInsertUnsubscribeRecord(intSubscriberID, "w", -1) = True Then
                        Response.Redirect("SuccessfulSubscribe.aspx?SubID=" & intSubscriberID & _
                                          "&re=" & strPrevious & "&type=unsubscribe&redirect=" & bolRedirect)
                    End If
                End If
            Else
                lbResult.Text = "The email address does not exist."
            End If
        End If

    End Sub

    ''' <summary>
    ''' The Integer results 1 and 0 are converted to True and False by the Boolean return type.
    ''' </summary>
    Private Function boolGetUserOption(ByVal intUserID As Integer, ByVal intOptionType As Integer) As Boolean
        If Manager.UserM.intGetOption(intUserID, intOptionType) Then
            Return 1
        Else
            Return 0
        End If
    End Function

    Private Function getSelectedCategory() As ArrayList
        Dim Arr As New ArrayList

        For Each drv As GridViewRow In gvSubscription.Rows
            ' Expects the first cell of each row to hold an HtmlInputCheckBox at control index 1
            ' whose Value is the category id; a different template layout makes CType throw, and a
            ' non-numeric Value makes CInt throw.
            Dim cb As HtmlControls.HtmlInputCheckBox = CType(drv.Cells(0).Controls(1), HtmlControls.HtmlInputCheckBox)
            'ok we have the checkbox
            'we can check if its checked
            If Not cb Is Nothing AndAlso cb.Checked Then
                Arr.Add(CInt(cb.Value))
            End If
        Next
        Return Arr
    End Function

    Private Sub sendConfirmEmail(ByVal userID As Integer, ByVal intSubscriberID As Integer, ByVal strEmail As String)

        'send confirm External

        Manager.EmailM.sendConfirmEmail(userID, intSubscriberID, strEmail)

    End Sub

End Class
