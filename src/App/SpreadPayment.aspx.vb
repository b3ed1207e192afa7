' Shows the signed-in user's latest peak subscriber count, the period it covers and a subscription
' payment form priced for that count, and compares it with the previous peak when one exists.
' Page_Load requires a user ID in session, stores it in intUserID and, on the first request only,
' calls LoadPeakRecord. LoadPeakRecord passes the latest count to strEditHTML for the form and
' then to LoadPreviousRecord. LoadPreviousRecord maps both counts to tiers through
' intGetSubscriptionPlan and, when the tier changes, fills the change labels and emails the user
' from a template file with bracketed placeholders.
Imports System.Text
Imports System.Data
Imports System.IO
Imports Spread.Manager
Imports System.Configuration


Partial Class DesktopModules_Spread_SpreadPayment
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Backing field for intUserID, which every lookup below reads; Page_Load sets it before any of
    ''' them run.
    ''' </summary>
    Dim _intUserID As Integer

    Private Property intUserID() As Integer
        Get
            Return _intUserID
        End Get
        Set(ByVal Value As Integer)
            _intUserID = Value
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' A missing session value sends the user to the forms login page; otherwise CInt converts
        ' the stored value and throws if it is not numeric.
        If Session("UserID") Is Nothing Then
            System.Web.Security.FormsAuthentication.RedirectToLoginPage()
        Else
            intUserID = CInt(Session("UserID"))
            Session("UserID") = intUserID.ToString
        End If

        ' Labels are filled only on the first request and are not reloaded on postbacks.
        If Page.IsPostBack = False Then
            LoadPeakRecord()
        End If
    End Sub

    ''' <summary>
    ''' Reads the latest peak and fills the count, period and payment labels, then runs the
    ''' previous-peak comparison with the same count.
    ''' </summary>
    Private Sub LoadPeakRecord()
        Dim dsGetLatestPeak As DataSet = Spread.Manager.PeakSubscriberM.dsGetLatestPeak(intUserID)
        Dim dtGetLatestPeak As DataTable = dsGetLatestPeak.Tables(0)
        Dim dr As DataRow
        Dim dtmPeak As Date = DateTime.Now
        Dim intSubscriber As Integer = 0

        ' If several rows come back the last one wins; with no rows the page shows 0 subscribers
        ' and a period starting now.
        For Each dr In dtGetLatestPeak.Rows
            dtmPeak = dr.Item("month")
            intSubscriber = dr.Item("peak_subscriber")
        Next

        lbSubscriber.Text = intSubscriber.ToString
        ' The period runs from the stored month value to exactly one calendar month later, both
        ' formatted day/month/year.
        lbMonth.Text = dtmPeak.ToString("dd/MM/yyyy") & " to " & dtmPeak.AddMonths(1).ToString("dd/MM/yyyy")
        lbPayment.Text = strEditHTML(intSubscriber)

        LoadPreviousRecord(intSubscriber)
    End Sub

#Region " sendemail notification "

    ''' <summary>
    ''' Compares the previous peak with intLatestPeak by tier, not by raw count, so a rise inside
    ''' one tier shows nothing.
    ''' </summary>
    Private Sub LoadPreviousRecord(ByVal intLatestPeak As Integer)
        Dim dsGetPreviousPeak As DataSet = Spread.Manager.PeakSubscriberM.dsGetPreviousPeak(intUserID)
        Dim dtGetPreviousPeak As DataTable = dsGetPreviousPeak.Tables(0)
        Dim dr As DataRow
        Dim dtmPreviousMonth As Date = DateTime.Now
        ' -1 marks "no previous row", because the loop only overwrites it when the query returns
        ' data.
        Dim intPreviousSubscriber As Integer = -1

        For Each dr In dtGetPreviousPeak.Rows
            dtmPreviousMonth = dr.Item("month")
            intPreviousSubscriber = dr.Item("peak_subscriber")
        Next

        ' With no previous row the comparison table is hidden; equal tiers leave its visibility
        ' untouched.
        If intPreviousSubscriber >= 0 Then
            'check whether is higher or lower of the subscription plan and compare its difference
            Dim intSubscription As Integer
            Dim intPreviousSubscription As Integer

            ' Example: previous 800 gives tier 1, latest 1200 gives tier 2, so the
            ' "increase"/"upgrade" branch runs with 800 and 1200.
            intPreviousSubscription = intGetSubscriptionPlan(intPreviousSubscriber)
            intSubscription = intGetSubscriptionPlan(intLatestPeak)

            If intSubscription > intPreviousSubscription Then
                table_UpDownGrade.Visible = True

                lbChange.Text = "increase"
                lbPreviousPeak.Text = intPreviousSubscriber.ToString
                lbLatestPeak.Text = intLatestPeak.ToString
                lbUpDownGrade.Text = "upgrade"
                ' The email is sent on each first load where the tiers differ, and the label then
                ' shows the address it went to.
                lbEmail.Text = strSendNotificationEmail(lbChange.Text, intPreviousSubscriber, intLatestPeak, lbUpDownGrade.Text)
            ElseIf intSubscription < intPreviousSubscription Then
                table_UpDownGrade.Visible = True

                lbChange.Text = "decrease"
                lbPreviousPeak.Text = intPreviousSubscriber.ToString
                lbLatestPeak.Text = intLatestPeak.ToString
                lbUpDownGrade.Text = "downgrade"
                lbEmail.Text = strSendNotificationEmail(lbChange.Text, intPreviousSubscriber, intLatestPeak, lbUpDownGrade.Text)
            End If

        Else
            table_UpDownGrade.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Looks up the user's name and address, fills the template and sends it, returning the
    ''' recipient address for display.
    ''' </summary>
    Private Function strSendNotificationEmail(ByVal strChange As String, ByVal intPreviousPeak As Integer, ByVal intLatestPeak As Integer, ByVal strUpDownGrade As String) As String
        Dim strBody As String
        Dim dsGetUser As DataSet = Spread.Manager.UserM.dsGetUser(intUserID)
        Dim dtGetUser As DataTable = dsGetUser.Tables(0)
        Dim strUserEmail As String = ""
        Dim strUserName As String = ""
        Dim dr As DataRow

        ' The last user row wins; with no rows the name and address stay empty.
        For Each dr In dtGetUser.Rows
            strUserName = dr.Item("Name").ToString
            strUserEmail = dr.Item("Email").ToString
        Next

        ' The template path is the application's physical root plus a relative path from app
        ' settings; a missing file gives an empty body.
        strBody = strGetFileContent(Request.ServerVariables("APPL_PHYSICAL_PATH") & ConfigurationManager.AppSettings("SpreadSubscriptionNotification").ToString)
        ' Replace substitutes every occurrence of each bracketed placeholder, matching case
        ' exactly.
        strBody = strBody.Replace("[Name]", strUserName)
        strBody = strBody.Replace("[Change]", strChange)
        strBody = strBody.Replace("[PreviousPeak]", intPreviousPeak.ToString)
        strBody = strBody.Replace("[UpDownGrade]", strUpDownGrade)
        strBody = strBody.Replace("[LatestPeak]", intLatestPeak.ToString)
        strBody = strBody.Replace("[Email]", strUserEmail)

        'send email to user.
        Spread.Manager.EmailM.intSendEmail("Fabrikam Spread", ConfigurationManager.AppSettings("SMTPUser").ToString, strUserEmail, strUpDownGrade & " of Spread Subscription", strBody)

        Return strUserEmail
    End Function

    ''' <summary>
    ''' Reads a whole text file into a string, or returns an empty string when the path does not
    ''' exist.
    ''' </summary>
    Private Function strGetFileContent(ByVal strPhyicalPath As String) As String
        Dim strRead As String = ""

        If File.Exists(strPhyicalPath) Then
            Dim objReader As StreamReader
            objReader = New StreamReader(strPhyicalPath)
            strRead = objReader.ReadToEnd()
            objReader.Close()
        End If

        Return strRead
    End Function

#End Region

#Region " spread subscription "

    ''' <summary>
    ''' Maps a peak count to a tier index from 0 to 7; for example 5000 gives 3 and 5001 gives 4,
    ''' while a negative count gives -1.
    ''' </summary>
    Private Function intGetSubscriptionPlan(ByVal intPeak As Integer) As Integer
        If intPeak >= 0 And intPeak <= 50 Then
            Return 0
        ElseIf intPeak >= 51 And intPeak <= 1000 Then
            Return 1
        ElseIf intPeak >= 1001 And intPeak <= 2500 Then
            Return 2
        ElseIf intPeak >= 2501 And intPeak <= 5000 Then
            Return 3
        ElseIf intPeak >= 5001 And intPeak <= 10000 Then
            Return 4
        ElseIf intPeak >= 10001 And intPeak <= 25000 Then
            Return 5
        ElseIf intPeak >= 25001 And intPeak <= 50000 Then
            Return 6
        ElseIf intPeak >= 50001 Then
            Return 7
        Else
            Return -1
        End If
    End Function

#End Region

#Region " show paypal "
    ''' <summary>
    ''' Return the HTML code for the Subscribe Now button
    ''' </summary>
    Private Function strLoadHTML() As String

        ' The bracketed placeholders [ITEMNAME], [ITEMNUMBER] and [PRICE] are left in the markup
        ' for strEditHTML to fill.
        Dim strHTML As New StringBuilder

        With strHTML
            .AppendLine("<form action='https://www.paypal.com/cgi-bin/webscr' method='post'>")
            .AppendLine("<input type='image' src='https://www.paypal.com/en_US/i/btn/x-click-but20.gif' border='0' name='submit' alt='Make payments with PayPal - its fast, free and secure!'>")
            .AppendLine("<input type='hidden' name='cmd' value='_xclick-subscriptions'>")
            .AppendLine("<input type='hidden' name='business' value='cashier@shop.example'>")
            .AppendLine("<input type='hidden' name='item_name' value='[ITEMNAME]'>")
            .AppendLine("<input type='hidden' name='item_number' value='[ITEMNUMBER]'>")
            .AppendLine("<input type='hidden' name='no_shipping' value='1'>")
            .AppendLine("<input type='hidden' name='return' value='http://spread.shop.example/paypal.aspx'>")
            .AppendLine("<input type='hidden' name='cancel_return' value='http://spread.shop.example/paypal_cancel.aspx'>")
            .AppendLine("<input type='hidden' name='no_note' value='1'>")
            .AppendLine("<input type='hidden' name='currency_code' value='USD'>")
            .AppendLine("<input type='hidden' name='bn' value='PP-SubscriptionsBF'>")
            ' a3 carries the price, and the next two fields, p3 and t3, set a recurring billing
            ' period of one month.
            .AppendLine("<input type='hidden' name='a3' value='[PRICE]'>")
            .AppendLine("<input type='hidden' name='p3' value='1'>")
            .AppendLine("<input type='hidden' name='t3' value='M'>")
            .AppendLine("<input type='hidden' name='src' value='1'>")
            .AppendLine("<input type='hidden' name='sra' value='1'>")
            .AppendLine("</form>")
        End With

        Return strHTML.ToString

    End Function

    ''' <summary>
    ''' Picks the item name, number and price for a peak count and substitutes them into the form
    ''' markup from strLoadHTML.
    ''' </summary>
    Private Function strEditHTML(ByVal intPeak As Integer) As String
        Dim dblPrice As Double
        Dim strMasterHTML As String
        Dim strItemNumber As String = ""
        Dim strItemName As String = ""

        strMasterHTML = strLoadHTML()
        dblPrice = 0

        ' Counts from 0 to 50 and from 51 to 1000 both get the 9 plan, although
        ' intGetSubscriptionPlan gives them separate tiers; for example 3000 gives 29 and S5000.
        If intPeak >= 0 And intPeak <= 50 Then
            dblPrice = 9
            strItemNumber = "S1000"
            strItemName = "Spread 1000"
        ElseIf intPeak >= 51 And intPeak <= 1000 Then
            dblPrice = 9
            strItemNumber = "S1000"
            strItemName = "Spread 1000"
        ElseIf intPeak >= 1001 And intPeak <= 2500 Then
            dblPrice = 19
            strItemNumber = "S2500"
            strItemName = "Spread 2500"
        ElseIf intPeak >= 2501 And intPeak <= 5000 Then
            dblPrice = 29
            strItemNumber = "S5000"
            strItemName = "Spread 5000"
        ElseIf intPeak >= 5001 And intPeak <= 10000 Then
            dblPrice = 39
            strItemNumber = "S10000"
            strItemName = "Spread 10000"
        ElseIf intPeak >= 10001 And intPeak <= 25000 Then
            dblPrice = 59
            strItemNumber = "S25000"
            strItemName = "Spread 25000"
        ElseIf intPeak >= 25001 And intPeak <= 50000 Then
            dblPrice = 89
            strItemNumber = "S50000"
            strItemName = "Spread 50000"
        End If

        strMasterHTML = strMasterHTML.Replace("[ITEMNAME]", strItemName)
        strMasterHTML = strMasterHTML.Replace("[ITEMNUMBER]", strItemNumber)
        ' The Double is converted to text when passed to Replace, so 29 fills the price field as
        ' "29".
        strMasterHTML = strMasterHTML.Replace("[PRICE]", dblPrice)
        Return strMasterHTML
    End Function

#End Region

End Class
