' Sends personalized campaign email to subscribers over SMTP and records the outcome of each send.
' SendActiveEmail reads the due campaigns, moves waiting ones to sending, and passes each to
' SendPersonalizedEmail. That method loads subscribers, fills placeholders, routes links through
' the tracking site, builds a plain-text copy, picks a server from the shared MailServers groups
' and calls intSendEmail. Each result goes into a shared DataTable, which is written to the
' database in batches and once more at campaign end; then the sent report is rebuilt.
' RefreshServer must fill MailServers before any sending, and many AppSettings keys (site,
' trackingSite, root, thresholds, batch sizes) must be present.
Option Explicit On

Imports System.Net.Mail, System.Text, System.Text.RegularExpressions, System.Collections.Generic, System.Web, System.IO, System.Collections.Specialized, System.Data
Imports System.Configuration
Imports Spread.Data
Imports System.Collections

''' <summary>
''' All members are Shared, so MailServers, the result buffer _objDataTable and LastBuildTime are
''' one copy for the whole process, used by every caller.
''' </summary>
Public Class EmailM

    'define constant variable to indicate status
    Private Const intActive As Integer = 1      'status id 1
    ''' <summary>
    ''' intActive and intTrial are compared with the user status, while the constants from intSent
    ''' on describe campaign and per-send status; the values 1 and 4 appear in both sets, so a
    ''' number's meaning depends on the column it is compared with or written to.
    ''' </summary>
    Private Const intTrial As Integer = 4
    ''' <summary>
    ''' intSendEmail returns intError for any failure, and SendPersonalizedEmail stores that value
    ''' as the status_id of the send.
    ''' </summary>
    Private Const intError As Integer = -1      'status id -1
    Private Const intDeleted As Integer = 0     'status id 0
    ''' <summary>
    ''' intSent equals the 1 that intSendEmail returns on success, so a successful send is recorded
    ''' with status 1.
    ''' </summary>
    Private Const intSent As Integer = 1
    Private Const intDraft As Integer = 2
    Private Const intPause As Integer = 3
    ''' <summary>
    ''' SendActiveEmail moves a campaign from intWaiting to intSending before its subscribers are
    ''' processed.
    ''' </summary>
    Private Const intSending As Integer = 4
    Private Const intWaiting As Integer = 5

    ''' <summary>
    ''' Keyed by server group number and filled only by RefreshServer through getServers.
    ''' SendPersonalizedEmail reads Count directly, so RefreshServer must run before sending; an
    ''' empty dictionary sends every message through localhost without credentials.
    ''' </summary>
    Shared MailServers As Dictionary(Of Integer, MailServersGroup)

    'function - send email
    'the function is to send a personalise email to a subscriber
    'input - required parameter
    'strFromName : sender name
    'strMailFrom : sender email
    'strMailTo : subscriber email
    'strSubject : email subject
    'strHTMLBody : email html body with personalized content
    'strPlainBody : email plain text body with personilized content
    'Return value; 1 -- success
    'Return value: -1 -- error
    Public Shared Function intSendEmail(ByVal strFromName As String, ByVal strMailFrom As String, ByVal strMailTo As String, _
                                        ByVal strSubject As String, ByVal strHTMLBody As String, ByVal strPlainBody As String, _
                                        ByVal mailServer As MailServer, ByVal CampaignID As Integer, ByVal subscriberID As Integer, _
                                        ByVal userID As Integer) As Integer

        Dim mvHTMLView As AlternateView

        Try
            ' Any exception from here on is logged and turned into intError, so callers only ever
            ' get 1 or -1. This covers an invalid strMailTo or strMailFrom, a missing setting and
            ' an SMTP failure.
            Dim oFromAddress As New MailAddress(strMailFrom, strFromName, System.Text.Encoding.UTF8)
            Dim oToAddress As New MailAddress(strMailTo)
            Dim oMailMessage As New MailMessage(oFromAddress, oToAddress)

            ' The custom headers put the campaign, subscriber and user ids on every message.
            oMailMessage.Headers.Add("X-Spread-CampaignId", CStr(CampaignID))
            oMailMessage.Headers.Add("X-Spread-SubscriberId", CStr(subscriberID))
            oMailMessage.Headers.Add("X-Spread-SpreaderId", CStr(userID))
            oMailMessage.Headers.Add("X-Mailer", "Reasonable Spread (http://" & _
                                     ConfigurationManager.AppSettings("site") & ")")

            ' Return-Path must be set and contain '@'; the user id is inserted just before the
            ' '@', so 'bounce@host' with userID 42 gives 'bounce42@host', used as both Sender and
            ' Reply-To. Without '@', IndexOf gives -1, Insert throws, and the outer Catch returns
            ' intError.
            Dim returnPath As String = ConfigurationManager.AppSettings("Return-Path")
            If String.IsNullOrEmpty(returnPath) Then
                Throw New Exception("Return-path Empty. Please enter a valid return-path in config file.")
            Else
                returnPath = returnPath.Insert(returnPath.IndexOf("@"), CStr(userID))
                Try
                    oMailMessage.Sender = New MailAddress(returnPath)
                    oMailMessage.ReplyTo = New MailAddress(returnPath)
                Catch ex As Exception
                    ' A malformed address after the insertion is reported with a settings message,
                    ' and that message replaces the original exception text in the log.
                    Throw New Exception("Invalid return-Path. Please enter a valid return-path in config file.")
                End Try
            End If

            oMailMessage.Subject = strSubject
            oMailMessage.SubjectEncoding = System.Text.Encoding.UTF8
            oMailMessage.Body = strPlainBody
            oMailMessage.BodyEncoding = System.Text.Encoding.UTF8
            ' The plain text is the main Body and the HTML is an alternate view, so clients that
            ' render HTML choose the view and others show the text; subject and both bodies are
            ' UTF-8.
            mvHTMLView = AlternateView.CreateAlternateViewFromString(strHTMLBody, System.Text.Encoding.UTF8, "text/html")
            oMailMessage.AlternateViews.Add(mvHTMLView)

            ' Credentials are set only when the server row has SMTP_Auth. A port of 0 means 25:
            ' the localhost fallback server never sets a port, so it connects on 25.
            Dim oSmtpClient As New SmtpClient(mailServer.address)
            If (mailServer.authentication) Then
                oSmtpClient.Credentials = New System.Net.NetworkCredential(mailServer.loginName, mailServer.password)
            End If

            oSmtpClient.Port = CInt(IIf(mailServer.port = 0, 25, mailServer.port))
            ' Send is synchronous, so each call blocks until the server accepts or rejects the one
            ' message.
            oSmtpClient.Send(oMailMessage)

        Catch ex As Exception
            ' The recipient, message and stack trace go to the event log as a Warning under the
            ' assembly name.
            EventLog.WriteEntry(My.Application.Info.AssemblyName, _
                                "Failed to send email to " & strMailTo & "." & vbCrLf & "Error: " & ex.Message & _
                                vbCrLf & "Stack: " & ex.StackTrace, EventLogEntryType.Warning)
            Return intError
        End Try

        Return 1

    End Function

    'private function - get all active campaigns
    'the function is for send out active campaign
    'The function to call store procedure of select all active campaign
    'input - schedule time
    'output - dataset of active campaigns
    Private Shared Function dsGetActiveCampaign(ByVal dSchedule As Date) As DataSet

        'call store procedure to get active campaign from EmailCampaign table
        Return EmailDB.dsGetActiveCampaign(dSchedule)

    End Function

    ''' <summary>
    ''' This variant and the non-preplan one below differ only in the EmailDB call; SendActiveEmail
    ''' picks one by its isPreplan flag.
    ''' </summary>
    Private Shared Function dsGetActivePreplanCampaign(ByVal dSchedule As Date) As DataSet

        'call store procedure to get active campaign from EmailCampaign table
        Return EmailDB.dsGetActivePreplanCampaign(dSchedule)

    End Function

    Private Shared Function dsGetActiveNonPreplanCampaign(ByVal dSchedule As Date) As DataSet

        'call store procedure to get active campaign from EmailCampaign table
        Return EmailDB.dsGetActiveNonPreplanCampaign(dSchedule)

    End Function

    'public function - get all active subscribers
    'the function is to get all active subscribers for the input campaignID
    'input - campaignID
    'output - dataset of email. The dataset contains results of ID, email
    'Return value; dataset
    Public Shared Function dsGetActiveSubscriber(ByVal intCampaignID As Integer, ByVal intCampaignCategoryStatusID As Integer, ByVal intCategorySubscriberStatusID As Integer, ByVal intSubscriberStatusID As Integer, ByVal intRegularInterval As Integer, ByVal dDate As Date) As DataSet

        'call store procedure to get all active subscribers of the campaign from EmailSubscrbrCampaign table
        'retrun datasource - results containing at least subscriber_id and subscriber_email
        Return EmailDB.dsGetActiveSubscriber(intCampaignID, intCampaignCategoryStatusID, intCategorySubscriberStatusID, intSubscriberStatusID, intRegularInterval, dDate)

    End Function

    ''' <summary>
    ''' Passes the same status filters and interval as dsGetActiveSubscriber, but no date, to
    ''' EmailDB.
    ''' </summary>
    Public Shared Function dsGetTopNActiveSubscriber(ByVal intCampaignID As Integer, ByVal intCampaignCategoryStatusID As Integer, ByVal intCategorySubscriberStatusID As Integer, ByVal intSubscriberStatusID As Integer, ByVal intRegularInterval As Integer) As DataSet
        Return EmailDB.dsGetTopNActiveSubscriber(intCampaignID, intCampaignCategoryStatusID, intCategorySubscriberStatusID, intSubscriberStatusID, intRegularInterval)
    End Function

    'public function - get all active subscribers
    'the function is to get all active subscribers for the input campaignID
    'input - campaignID
    'output - datareader of email. The datareader contains results of ID, email
    'Return value; datareader
    Public Shared Function drGetActiveSubscriber(ByVal intCampaignID As Integer, ByVal intCampaignCategoryStatusID As Integer, ByVal intCategorySubscriberStatusID As Integer, ByVal intSubscriberStatusID As Integer, ByVal intRegularInterval As Integer, ByVal dDate As Date) As SqlClient.SqlDataReader

        'call store procedure to get all active subscribers of the campaign from EmailSubscrbrCampaign table
        'retrun datasource - results containing at least subscriber_id and subscriber_email
        Return EmailDB.drGetActiveSubscriber(intCampaignID, intCampaignCategoryStatusID, intCategorySubscriberStatusID, intSubscriberStatusID, intRegularInterval, dDate)

    End Function

    'public function - get all active trial subscribers
    'the function is to get all active trial subscribers for the input campaignID
    'input - campaignID
    'output - dataset of email. The dataset contains results of ID, email
    'Return value; dataset
    Public Shared Function dsGetActiveSubscriberTrial(ByVal intCampaignID As Integer, ByVal intCampaignCategoryStatusID As Integer, ByVal intCategorySubscriberStatusID As Integer, ByVal intSubscriberStatusID As Integer, ByVal intRegularInterval As Integer) As DataSet

        'call store procedure to get all active subscribers of the campaign from EmailSubscrbrCampaign table
        'retrun datasource - results containing at least subscriber_id and subscriber_email
        Return EmailDB.dsGetActiveSubscriberTrial(intCampaignID, intCampaignCategoryStatusID, intCategorySubscriberStatusID, intSubscriberStatusID, intRegularInterval)

    End Function

    'public function - get all active trial subscribers
    'the function is to get all active trial subscribers for the input campaignID
    'input - campaignID
    'output - datareader of email. The datareader contains results of ID, email
    'Return value; datareader
    Public Shared Function drGetActiveSubscriberTrial(ByVal intCampaignID As Integer, ByVal intCampaignCategoryStatusID As Integer, ByVal intCategorySubscriberStatusID As Integer, ByVal intSubscriberStatusID As Integer, ByVal intRegularInterval As Integer, ByVal dDate As Date) As SqlClient.SqlDataReader

        'call store procedure to get all active subscribers of the campaign from EmailSubscrbrCampaign table
        'retrun datasource - results containing at least subscriber_id and subscriber_email
        Return EmailDB.drGetActiveSubscriberTrial(intCampaignID, intCampaignCategoryStatusID, intCategorySubscriberStatusID, intSubscriberStatusID, intRegularInterval, dDate)

    End Function

    'public function - update the subscriber sending status -when an email is sent to them
    'the function is to update subscriber sending status - after an email is sent to the subscriber, the satus of the subscriber 
    'changes and the status records the current time
    'input - intCampaignID, intSubscriberID
    Public Shared Function intUpdateSubscriber(ByVal intCampaignID As Integer, ByVal intSubscriberID As Integer, _
                                      ByVal intStatusID As Integer, ByVal dUpdateTime As Date) As Integer

        Return EmailDB.intUpdateSubscriber(intCampaignID, intSubscriberID, intStatusID, dUpdateTime)

    End Function

    ''' <summary>
    ''' A missing file gives an empty string rather than an error, which leaves the footer empty.
    ''' StreamReader's default detection reads the file as UTF-8 unless a byte-order mark says
    ''' otherwise.
    ''' </summary>
    Public Shared Function strGetFileContent(ByVal strPhyicalPath As String) As String

        'default string
        Dim strContent As String = ""
        'get file content by given file path
        If File.Exists(strPhyicalPath) Then
            Dim filecontent As StreamReader = New StreamReader(strPhyicalPath)
            strContent = filecontent.ReadToEnd()
            filecontent.Close()
        End If
        'return file content
        Return strContent

    End Function

    'public function - send active email campaign to active subscribers and update status of subscriber
    Public Shared Function SendActiveEmail(ByVal dSchedule As Date, ByVal isPreplan As Boolean) As String

        'define variables
        Dim ds As New DataSet
        ' isPreplan only chooses which query supplies campaigns; each row's regular_interval
        ' decides the later branches in SendPersonalizedEmail.
        If (isPreplan) Then
            ds = dsGetActivePreplanCampaign(dSchedule)
        Else
            ds = dsGetActiveNonPreplanCampaign(dSchedule)
        End If

        ' Tables(0) is read outside the Try, so a failure to load campaigns reaches the caller
        ' instead of being logged here.
        Dim dt As DataTable = ds.Tables(0)
        Dim dr As DataRow

        Try

            ' Campaigns run one after another on this thread. SendPersonalizedEmail catches its
            ' own errors, so an exception here comes from reading a row or updating status, and it
            ' stops the remaining campaigns.
            For Each dr In dt.Rows

                'variables
                Dim intCampaignID As Integer
                Dim intRegularInterval As Integer
                Dim strCampaignName As String
                Dim strCampaignEmail As String
                Dim strFromName As String
                Dim strSubject As String
                Dim strContent As String
                Dim strSignature As String
                Dim strLanguage As String = "en"
                Dim dCampaignSchedule As Date
                Dim intStatusID As Integer
                Dim intUserID As Integer
                Dim intUStatusID As Integer
                Dim intRoleID As Integer
                Dim intSpreaderServerGroup As Integer

                'put values in variables
                intCampaignID = CInt(dr("campaign_id"))
                strCampaignName = CStr(dr("campaign_name"))
                strCampaignEmail = CStr(dr("campaign_email"))
                strFromName = CStr(dr("campaign_from"))
                strSubject = CStr(dr("campaign_subject"))
                strContent = CStr(dr("campaign_content"))
                strSignature = CStr(dr("campaign_signature"))
                ' language falls back to "en" when null or empty; it is passed to
                ' HeaderContent.GetHeader together with each subscriber's email.
                If (Not IsDBNull(dr("language")) AndAlso Not String.IsNullOrEmpty(dr("language").ToString())) Then
                    strLanguage = dr("language").ToString()
                End If

                dCampaignSchedule = CDate(dr("schedule"))
                intRegularInterval = CInt(dr("regular_interval"))
                intStatusID = CInt(dr("status_id"))
                intUserID = CInt(dr("user_id"))
                intUStatusID = CInt(dr("Ustatus_id"))
                intRoleID = CInt(dr("RoleID"))
                ' A null ServerGroup becomes -1, which tells SendPersonalizedEmail to take the
                ' group from each subscriber row instead.
                intSpreaderServerGroup = CInt(IIf(IsDBNull(dr("ServerGroup")), -1, dr("ServerGroup")))

                ' Only waiting campaigns are switched to sending; campaigns with other statuses
                ' keep their status while they are processed.
                If intStatusID = intWaiting Then
                    EmailCampaignDB.intUpdateCampaignStatus(intCampaignID, intSending)
                End If
                ' Escaped ampersands are turned back into "&" before personalization and link
                ' rewriting, so tracked URLs do not carry "&amp;".
                SendPersonalizedEmail(intUserID, intRoleID, intUStatusID, intCampaignID, strFromName, strCampaignEmail, strSubject, strContent.Replace("&amp;", "&"), strSignature, strLanguage, intRegularInterval, intSpreaderServerGroup)
                'clear variables
                intCampaignID = Nothing
                strCampaignName = Nothing
                strCampaignEmail = Nothing
                strFromName = Nothing
                strSubject = Nothing
                strContent = Nothing
                strSignature = Nothing
                dCampaignSchedule = Nothing
                intRegularInterval = Nothing
                intStatusID = Nothing

            Next

        Catch ex As Exception
            ' The log and the returned text carry the same message; on success the caller gets
            ' "Complete sending campaigns." instead.
            EventLog.WriteEntry(My.Application.Info.AssemblyName, "Fail to send campaigns. Error:" & ex.Message, EventLogEntryType.Warning)
            Return "Failed to send campaigns. Error: " & ex.Message
        Finally
            dr = Nothing
            dt = Nothing
            ds = Nothing
        End Try

        Return "Complete sending campaigns."

    End Function

    ''' <summary>
    ''' Shared buffer of per-send results, created on first use by objDataTable and reused across
    ''' campaigns and calls; SendPersonalizedEmail clears it after each batch write.
    ''' </summary>
    Private Shared _objDataTable As DataTable
    Private Shared ReadOnly Property objDataTable() As DataTable
        Get
            If _objDataTable Is Nothing Then
                ' ForceBatchUpdateSent reads campaign_id and subscriber_id back from the last row
                ' by name, so renaming a column affects it as well.
                _objDataTable = New DataTable("CampaignCategorySubscriber")

                Dim colCampaignId As DataColumn = New DataColumn("campaign_id", GetType(Int32))
                Dim colCategoryId As DataColumn = New DataColumn("category_id", GetType(Int32))
                Dim colSubscriberId As DataColumn = New DataColumn("subscriber_id", GetType(Int32))
                Dim colStatusId As DataColumn = New DataColumn("status_id", GetType(Int32))
                Dim colSendingStatusTime As DataColumn = New DataColumn("sending_status_time", GetType(DateTime))

                _objDataTable.Columns.Add(colCampaignId)
                _objDataTable.Columns.Add(colCategoryId)
                _objDataTable.Columns.Add(colSubscriberId)
                _objDataTable.Columns.Add(colStatusId)
                _objDataTable.Columns.Add(colSendingStatusTime)
            End If
            Return _objDataTable
        End Get
    End Property

    'private function - send personalized version of email
    Private Shared Sub SendPersonalizedEmail(ByVal intUserID As Integer, ByVal intUserRoleID As Integer, ByVal intUserStatusID As Integer, ByVal intCampaignID As Integer, _
ByVal strFromName As String, ByVal strCampaignEmail As String, ByVal strSubject As String, ByVal strContent As String, ByVal strSignature As String, _
                                             ByVal strLanguage As String, ByVal intRegularInterval As Integer, ByVal SpreaderServerGroup As Integer)

        'define variables
        Dim intServerGroup As Integer = 0
        Dim oServer As MailServer

        'define work variables
        Dim intLowConfirmThreshold As Integer
        Dim intLowDayThreshold As Integer

        Dim intSubscriberID As Integer
        Dim strConfirmLink As String
        Dim dtSubscriber As DataTable
        Dim intStatus As Integer
        Dim strSubscriberEmail As String
        Dim intRecordCount As Integer
        Dim drSubscriber As DataRow
        Dim strFullPath As String
        Dim strEmailFooter As String
        Dim strLogoPath As String
        Dim intSubscriberEmailCategoryID As Integer
        Dim strHeader As String = ""
        Dim intSentCount As Integer = 0
        Dim strEmailContent As String
        Dim strEmailFrom As String
        Dim strEmailSubject As String
        Dim objHeaderContent As HeaderContent
        Dim sb As StringBuilder
        Dim strPlainBody As String

        'get sender - root url used for links on email
        Dim site As String
        Dim spreadWebLocation As String
        Dim subscriptionSite As String

        ' Fetches one set of subscribers and builds the footer once. For each subscriber it builds
        ' and personalizes the body, rewrites links, adds unsubscribe and confirm links, picks a
        ' server, sends and buffers the result. It then updates campaign records, writes the
        ' buffer and rebuilds the report. Every exception is logged and swallowed, so the caller
        ' moves on to the next campaign.
        Try
            'log event information
            EventLog.WriteEntry(My.Application.Info.AssemblyName, _
                                "Start to send " & IIf(intRegularInterval >= 0, "preplan", "non-preplan") & " campaign: " & intCampaignID, EventLogEntryType.Information)

            ' The scheme is fixed to http and the setting values are joined as they are, so 'site'
            ' and 'subscriptionSite' hold host and path without a scheme, and subscriptionSite
            ' needs a trailing '/' for the page name to attach.
            site = "http://" & ConfigurationManager.AppSettings("site").ToString()
            subscriptionSite = "http://" & ConfigurationManager.AppSettings("subscriptionSite").ToString() & "Unsubscribe.aspx"

            'link placeholder for confirm email
            strConfirmLink = "href=""http://" & ConfigurationManager.AppSettings("subscriptionSite").ToString() & "ConfirmReceive.aspx?subid=[SUBSCRIBER_ID]&campid=" & intCampaignID & """"

            'Return value - dataset containing at least required fields subscriberID & subscriber_email.
            dtSubscriber = New DataTable
            ' Active and trial users pass different second arguments (1000 and 100) to the
            ' subscriber query; any other user status leaves dtSubscriber empty, which leads to
            ' the no-subscriber branch and completes the campaign.
            If intUserStatusID = intActive Then
                dtSubscriber = EmailDB.dsGetCampaignSubscribers(intCampaignID, 1000, intRegularInterval)
            ElseIf intUserStatusID = intTrial Then
                dtSubscriber = EmailDB.dsGetCampaignSubscribers(intCampaignID, 100, intRegularInterval)
            End If

            intStatus = intActive
            ' Both thresholds must parse as integers, or CInt throws and the Catch abandons the
            ' campaign. ConfirmThreshold decides who gets the header below, and both are passed to
            ' intUpdateSubscribersCountSent.
            intLowConfirmThreshold = CInt(ConfigurationManager.AppSettings("ConfirmThreshold"))
            intLowDayThreshold = CInt(ConfigurationManager.AppSettings("DayThreshold"))

            'get subscriber(s)
            If dtSubscriber.Rows.Count > 0 Then

                ' The originals are saved because strFromName and strSubject are overwritten in
                ' place during personalization and must be restored after each subscriber.
                strEmailContent = strContent
                strEmailFrom = strFromName
                strEmailSubject = strSubject

                intRecordCount = 0
                strPlainBody = ""

                strEmailFooter = ""
                ' A user whose role equals the 'Admins' setting gets an empty footer. Any other
                ' user gets root + SpreaderFiles + "42\footer.html" (for user 42) if that file
                ' exists, else the shared SpreadEmailFooter file.
                If intUserRoleID <> CInt(ConfigurationManager.AppSettings("Admins")) Then
                    Dim root As String = ConfigurationManager.AppSettings("root")
                    strFullPath = root + ConfigurationManager.AppSettings("SpreaderFiles") & intUserID & "\footer.html"
                    If System.IO.File.Exists(strFullPath) Then
                        strEmailFooter = strGetFileContent(strFullPath)
                    Else
                        strEmailFooter = strGetFileContent(ConfigurationManager.AppSettings("root").ToString() & ConfigurationManager.AppSettings("SpreadEmailFooter").ToString())
                    End If

                    'footer logo picture
                    strLogoPath = ConfigurationManager.AppSettings("root") & ConfigurationManager.AppSettings("SpreaderFiles") & intUserID & "\logo.jpg"
                    ' When the user has a logo.jpg, every src attribute in the footer is pointed
                    ' at that logo's public URL, so a footer with several images shows the logo in
                    ' each.
                    If System.IO.File.Exists(strLogoPath) Then
                        strEmailFooter = Regex.Replace(strEmailFooter, "src=""[^""]*?""", String.Format("src=""http://{0}{1}{2}/logo.jpg""", ConfigurationManager.AppSettings("site"), ConfigurationManager.AppSettings("SpreaderFiles"), intUserID))
                    End If
                End If

                strHeader = ""
                ' One HeaderContent is built per call and reused for every subscriber in the loop.
                objHeaderContent = GetNewHeaderContent()

                For Each drSubscriber In dtSubscriber.Rows

                    'email address
                    intSubscriberID = CInt(drSubscriber("subscriber_id"))
                    strSubscriberEmail = drSubscriber("subscriber_email").ToString()
                    intSubscriberEmailCategoryID = CInt(drSubscriber("category_id"))

                    ' Subscribers whose count_sent is below ConfirmThreshold get the header in
                    ' front of the content and are counted in intSentCount; that count later
                    ' decides whether sent counts are updated. The comparison is late-bound, so
                    ' count_sent must hold a number.
                    If drSubscriber("count_sent") < intLowConfirmThreshold Then
                        strHeader = objHeaderContent.GetHeader(strSubscriberEmail, strLanguage)
                        intSentCount = intSentCount + 1
                    Else
                        strHeader = ""
                    End If

                    ' The body is header + content + a paragraph holding [EMAIL_FOOTER]. The order
                    ' of the replacements below matters, because text inserted by one step can
                    ' hold placeholders that a later step fills.
                    sb = New StringBuilder
                    With sb
                        .AppendLine(strHeader + strContent + "<P>[EMAIL_FOOTER]</P>")
                        ' The two SpreadPlaceHolder settings are markers in stored content that
                        ' become <style> and </style> before any personalization.
                        .Replace(ConfigurationManager.AppSettings("SpreadPlaceHolder1").ToString(), "<style>")
                        .Replace(ConfigurationManager.AppSettings("SpreadPlaceHolder2").ToString(), "</style>")

                        ' Each field fills its placeholder in the body, the from name and the
                        ' subject; a null field fills it with an empty string, so none of these
                        ' bracketed names is left in the message. The from name and subject are
                        ' reset from the saved copies after the send.
                        If Not IsDBNull(drSubscriber("subscriber_email")) Then
                            .Replace("[EMAIL]", drSubscriber("subscriber_email").ToString())
                            strFromName = strFromName.Replace("[EMAIL]", drSubscriber("subscriber_email").ToString())
                            strSubject = strSubject.Replace("[EMAIL]", drSubscriber("subscriber_email").ToString())
                        Else
                            .Replace("[EMAIL]", "")
                            strFromName = strFromName.Replace("[EMAIL]", "")
                            strSubject = strSubject.Replace("[EMAIL]", "")
                        End If
                        If Not IsDBNull(drSubscriber("first_name")) Then
                            .Replace("[FIRSTNAME]", drSubscriber("first_name").ToString())
                            strFromName = strFromName.Replace("[FIRSTNAME]", drSubscriber("first_name").ToString())
                            strSubject = strSubject.Replace("[FIRSTNAME]", drSubscriber("first_name").ToString())
                        Else
                            .Replace("[FIRSTNAME]", "")
                            strFromName = strFromName.Replace("[FIRSTNAME]", "")
                            strSubject = strSubject.Replace("[FIRSTNAME]", "")
                        End If
                        If Not IsDBNull(drSubscriber("middle_name")) Then
                            .Replace("[MIDDLENAME]", drSubscriber("middle_name").ToString())
                            strFromName = strFromName.Replace("[MIDDLENAME]", drSubscriber("middle_name").ToString())
                            strSubject = strSubject.Replace("[MIDDLENAME]", drSubscriber("middle_name").ToString())
                        Else
                            .Replace("[MIDDLENAME]", "")
                            strFromName = strFromName.Replace("[MIDDLENAME]", "")
                            strSubject = strSubject.Replace("[MIDDLENAME]", "")
                        End If
                        If Not IsDBNull(drSubscriber("last_name")) Then
                            .Replace("[LASTNAME]", drSubscriber("last_name").ToString())
                            strFromName = strFromName.Replace("[LASTNAME]", drSubscriber("last_name").ToString())
                            strSubject = strSubject.Replace("[LASTNAME]", drSubscriber("last_name").ToString())
                        Else
                            .Replace("[LASTNAME]", "")
                            strFromName = strFromName.Replace("[LASTNAME]", "")
                            strSubject = strSubject.Replace("[LASTNAME]", "")
                        End If
                        If Not IsDBNull(drSubscriber("job_title")) Then
                            .Replace("[JOBTITLE]", drSubscriber("job_title").ToString())
                            strFromName = strFromName.Replace("[JOBTITLE]", drSubscriber("job_title").ToString())
                            strSubject = strSubject.Replace("[JOBTITLE]", drSubscriber("job_title").ToString())
                        Else
                            .Replace("[JOBTITLE]", "")
                            strFromName = strFromName.Replace("[JOBTITLE]", "")
                            strSubject = strSubject.Replace("[JOBTITLE]", "")
                        End If
                        If Not IsDBNull(drSubscriber("company_name")) Then
                            .Replace("[COMPANY]", drSubscriber("company_name").ToString())
                            strFromName = strFromName.Replace("[COMPANY]", drSubscriber("company_name").ToString())
                            strSubject = strSubject.Replace("[COMPANY]", drSubscriber("company_name").ToString())
                        Else
                            .Replace("[COMPANY]", "")
                            strFromName = strFromName.Replace("[COMPANY]", "")
                            strSubject = strSubject.Replace("[COMPANY]", "")
                        End If
                        If Not IsDBNull(drSubscriber("home_phone")) Then
                            .Replace("[HOMEPHONE]", drSubscriber("home_phone").ToString())
                            strFromName = strFromName.Replace("[HOMEPHONE]", drSubscriber("home_phone").ToString())
                            strSubject = strSubject.Replace("[HOMEPHONE]", drSubscriber("home_phone").ToString())
                        Else
                            .Replace("[HOMEPHONE]", "")
                            strFromName = strFromName.Replace("[HOMEPHONE]", "")
                            strSubject = strSubject.Replace("[HOMEPHONE]", "")
                        End If
                        If Not IsDBNull(drSubscriber("address1")) Then
                            .Replace("[ADDRESS1]", drSubscriber("address1").ToString())
                            strFromName = strFromName.Replace("[ADDRESS1]", drSubscriber("address1").ToString())
                            strSubject = strSubject.Replace("[ADDRESS1]", drSubscriber("address1").ToString())
                        Else
                            .Replace("[ADDRESS1]", "")
                            strFromName = strFromName.Replace("[ADDRESS1]", "")
                            strSubject = strSubject.Replace("[ADDRESS1]", "")
                        End If
                        If Not IsDBNull(drSubscriber("address2")) Then
                            .Replace("[ADDRESS2]", drSubscriber("address2").ToString())
                            strFromName = strFromName.Replace("[ADDRESS2]", drSubscriber("address2").ToString())
                            strSubject = strSubject.Replace("[ADDRESS2]", drSubscriber("address2").ToString())
                        Else
                            .Replace("[ADDRESS2]", "")
                            strFromName = strFromName.Replace("[ADDRESS2]", "")
                            strSubject = strSubject.Replace("[ADDRESS2]", "")
                        End If
                        If Not IsDBNull(drSubscriber("address3")) Then
                            .Replace("[ADDRESS3]", drSubscriber("address3").ToString())
                            strFromName = strFromName.Replace("[ADDRESS3]", drSubscriber("address3").ToString())
                            strSubject = strSubject.Replace("[ADDRESS3]", drSubscriber("address3").ToString())
                        Else
                            .Replace("[ADDRESS3]", "")
                            strFromName = strFromName.Replace("[ADDRESS3]", "")
                            strSubject = strSubject.Replace("[ADDRESS3]", "")
                        End If
                        If Not IsDBNull(drSubscriber("city")) Then
                            .Replace("[CITY]", drSubscriber("city").ToString())
                            strFromName = strFromName.Replace("[CITY]", drSubscriber("city").ToString())
                            strSubject = strSubject.Replace("[CITY]", drSubscriber("city").ToString())
                        Else
                            .Replace("[CITY]", "")
                            strFromName = strFromName.Replace("[CITY]", "")
                            strSubject = strSubject.Replace("[CITY]", "")
                        End If
                        If Not IsDBNull(drSubscriber("state")) Then
                            .Replace("[STATE]", drSubscriber("state").ToString())
                            strFromName = strFromName.Replace("[STATE]", drSubscriber("state").ToString())
                            strSubject = strSubject.Replace("[STATE]", drSubscriber("state").ToString())
                        Else
                            .Replace("[STATE]", "")
                            strFromName = strFromName.Replace("[STATE]", "")
                            strSubject = strSubject.Replace("[STATE]", "")
                        End If
                        If Not IsDBNull(drSubscriber("country")) Then
                            .Replace("[COUNTRY]", drSubscriber("country").ToString())
                            strFromName = strFromName.Replace("[COUNTRY]", drSubscriber("country").ToString())
                            strSubject = strSubject.Replace("[COUNTRY]", drSubscriber("country").ToString())
                        Else
                            .Replace("[COUNTRY]", "")
                            strFromName = strFromName.Replace("[COUNTRY]", "")
                            strSubject = strSubject.Replace("[COUNTRY]", "")
                        End If
                        If Not IsDBNull(drSubscriber("postal_code")) Then
                            .Replace("[POSTALCODE]", drSubscriber("postal_code").ToString())
                            strFromName = strFromName.Replace("[POSTALCODE]", drSubscriber("postal_code").ToString())
                            strSubject = strSubject.Replace("[POSTALCODE]", drSubscriber("postal_code").ToString())
                        Else
                            .Replace("[POSTALCODE]", "")
                            strFromName = strFromName.Replace("[POSTALCODE]", "")
                            strSubject = strSubject.Replace("[POSTALCODE]", "")
                        End If
                        If Not IsDBNull(drSubscriber("sub_post_code")) Then
                            .Replace("[SUBPOSTALCODE]", drSubscriber("sub_post_code").ToString())
                            strFromName = strFromName.Replace("[SUBPOSTALCODE]", drSubscriber("sub_post_code").ToString())
                            strSubject = strSubject.Replace("[SUBPOSTALCODE]", drSubscriber("sub_post_code").ToString())
                        Else
                            .Replace("[SUBPOSTALCODE]", "")
                            strFromName = strFromName.Replace("[SUBPOSTALCODE]", "")
                            strSubject = strSubject.Replace("[SUBPOSTALCODE]", "")
                        End If
                        If Not IsDBNull(drSubscriber("custom_field1")) Then
                            .Replace("[CUSTOMFIELD1]", drSubscriber("custom_field1").ToString())
                            strFromName = strFromName.Replace("[CUSTOMFIELD1]", drSubscriber("custom_field1").ToString())
                            strSubject = strSubject.Replace("[CUSTOMFIELD1]", drSubscriber("custom_field1").ToString())
                        Else
                            .Replace("[CUSTOMFIELD1]", "")
                            strFromName = strFromName.Replace("[CUSTOMFIELD1]", "")
                            strSubject = strSubject.Replace("[CUSTOMFIELD1]", "")
                        End If
                        If Not IsDBNull(drSubscriber("custom_field2")) Then
                            .Replace("[CUSTOMFIELD2]", drSubscriber("custom_field2").ToString())
                            strFromName = strFromName.Replace("[CUSTOMFIELD2]", drSubscriber("custom_field2").ToString())
                            strSubject = strSubject.Replace("[CUSTOMFIELD2]", drSubscriber("custom_field2").ToString())
                        Else
                            .Replace("[CUSTOMFIELD2]", "")
                            strFromName = strFromName.Replace("[CUSTOMFIELD2]", "")
                            strSubject = strSubject.Replace("[CUSTOMFIELD2]", "")
                        End If
                        If Not IsDBNull(drSubscriber("custom_field3")) Then
                            .Replace("[CUSTOMFIELD3]", drSubscriber("custom_field3").ToString())
                            strFromName = strFromName.Replace("[CUSTOMFIELD3]", drSubscriber("custom_field3").ToString())
                            strSubject = strSubject.Replace("[CUSTOMFIELD3]", drSubscriber("custom_field3").ToString())
                        Else
                            .Replace("[CUSTOMFIELD3]", "")
                            strFromName = strFromName.Replace("[CUSTOMFIELD3]", "")
                            strSubject = strSubject.Replace("[CUSTOMFIELD3]", "")
                        End If
                        'signature
                        If Not strSignature Is Nothing Then
                            .Replace("[SIGNATURE]", strSignature)
                        Else
                            .Replace("[SIGNATURE]", "")
                        End If

                        'rewrite links
                        .Replace(sb.ToString(), rewriteURLs(sb.ToString(), intCampaignID, intSubscriberID))
                        .Replace("[EMAIL_FOOTER]", strEmailFooter)
                        ' Two steps: [EMAIL_FROM] first becomes a mailto anchor holding the
                        ' placeholder twice, then all three are set to the campaign address.
                        ' Because the footer went in just before, placeholders in the footer are
                        ' filled too.
                        .Replace("[EMAIL_FROM]", "<a href=""mailto:[EMAIL_FROM]"">[EMAIL_FROM]</a>")
                        .Replace("[EMAIL_FROM]", strCampaignEmail)
                        ' The unsubscribe link carries type=h here; the plain-text copy later
                        ' changes it to type=p. The format puts the subscriber id in sub and the
                        ' user id in user.
                        .Replace("[UNSUBSCRIBE]", String.Format("<a href=""{0}?sub={2}&user={1}&campid={3}&type=h"">Unsubscribe</a>", subscriptionSite, intUserID, intSubscriberID, intCampaignID))
                        .Replace("[SITE]", "<a href=""" + site + """>Reasonable Spread</a>")
                        .Replace("[ABUSE]", "<a href=""mailto:" + ConfigurationManager.AppSettings("Abuse") _
                                                       + """>" + ConfigurationManager.AppSettings("Abuse") _
                                                       + "</a>")
                        ' Both quoted empty forms, [confirm_link="" and [confirm_link='', become
                        ' [CONFIRM_LINK], so one replacement below handles all three spellings.
                        .Replace("[confirm_link=""""", "[CONFIRM_LINK]")
                        .Replace("[confirm_link=''", "[CONFIRM_LINK]")

                        'replace the link placeholder for confirm email
                        .Replace("[CONFIRM_LINK]", strConfirmLink)

                        'replace place holder have to put last.
                        'replace subscriber id
                        .Replace("[SUBSCRIBER_ID]", CStr(intSubscriberID))

                        spreadWebLocation = ConfigurationManager.AppSettings("SpreadWeb-location")
                        If spreadWebLocation Is Nothing Then
                            spreadWebLocation = "http://localhost/SpreadWeb"
                        End If

                        .Replace("[LOCALHOST]", spreadWebLocation)

                        If spreadWebLocation(spreadWebLocation.Length - 1) <> "/" Then
                            spreadWebLocation = spreadWebLocation + "/"
                        End If

                        spreadWebLocation = spreadWebLocation + "about.aspx"

                        .Replace("[ABOUTUS]", spreadWebLocation)

                        'add tracking image
                        .AppendLine("<img src=""http://" + ConfigurationManager.AppSettings("trackingSite").ToString() + "OpenTracking.aspx?subid=" + intSubscriberID.ToString() + "&camid=" + intCampaignID.ToString() + """ width=""1"" height=""1"" >")
                    End With

                    'for one to one mapping of campaign and spreader - Use one main server
                    intServerGroup = 0

                    'get mail server
                    If SpreaderServerGroup = -1 Then
                        ' When the campaign had no ServerGroup (passed as -1), the subscriber
                        ' row's ServerGroup is used, or 0 if that is null; otherwise the
                        ' campaign's group applies to every subscriber.
                        If Not IsDBNull(drSubscriber("ServerGroup")) Then intServerGroup = CInt(drSubscriber("ServerGroup"))
                    Else
                        intServerGroup = SpreaderServerGroup
                    End If

                    ' The chosen group must exist in MailServers, or the lookup throws and the
                    ' Catch ends the campaign. GetServer rotates through the group's servers, one
                    ' per message.
                    If MailServers.Count > 0 Then
                        oServer = MailServers(intServerGroup).GetServer
                    Else
                        oServer = New MailServer
                        oServer.address = "localhost"
                        oServer.authentication = False
                    End If

                    'send personalized version of email

                    strPlainBody = sb.ToString()
                    ' The plain copy starts from the finished HTML, tracking image included,
                    ' changes the unsubscribe type to p, then turns anchors into "text (url)" and
                    ' strips all tags.
                    strPlainBody = strPlainBody.Replace("&type=h"">Unsubscribe</a>", "&type=p"">Unsubscribe</a>")
                    strPlainBody = convertToPlain(strPlainBody)

                    ' intStatus is 1 or intError and becomes this send's status_id; a failed send
                    ' does not stop the loop.
                    intStatus = intSendEmail(strFromName, strCampaignEmail, strSubscriberEmail, _
                                              strSubject, sb.ToString(), strPlainBody, oServer, intCampaignID, intSubscriberID, intUserID)
                    sb = Nothing

                    'reduce memory requirement for string
                    strContent = strEmailContent
                    strFromName = strEmailFrom
                    strSubject = strEmailSubject

                    '2. update status of subscriber - update intStatusID in EmailSubsrcbrCampaign table for the campaign sent to the subscriber
                    'the table records the sending status, failed to send to the subscriber due to invalid email address
                    'will change the subscriber's status in EmailESSubscriber table in which tracking the subscriber's email address validity
                    'for future campaign sending, won't sent email the subscriber again

                    Dim dataRow As DataRow = objDataTable.NewRow()
                    ' Each send adds one row to the shared buffer, stamped with the current time;
                    ' category_id comes from the subscriber row.
                    dataRow("campaign_id") = intCampaignID
                    dataRow("category_id") = intSubscriberEmailCategoryID
                    dataRow("subscriber_id") = intSubscriberID
                    dataRow("status_id") = intStatus
                    dataRow("sending_status_time") = DateTime.Now
                    objDataTable.Rows.Add(dataRow)

                    intRecordCount = intRecordCount + 1
                    ' After InstanceUpdateSize rows in this call, the buffer is written with
                    ' BatchUpdateSize as the batch argument and cleared. With InstanceUpdateSize
                    ' 500, 1200 sends are written at 500 and 1000, and the last 200 after the
                    ' loop.
                    If intRecordCount >= CInt(ConfigurationManager.AppSettings("InstanceUpdateSize")) Then
                        BatchUpdateCampaignCategorySubscriber(objDataTable, CInt(ConfigurationManager.AppSettings("BatchUpdateSize")))
                        objDataTable.Clear()
                        intRecordCount = 0
                    End If

                Next

                ' A regular_interval of -1 records the last subscriber handled, because
                ' intSubscriberID still holds the final row's id. Any other value updates sent
                ' counts only when some header was sent, then marks the campaign complete.
                If intRegularInterval = -1 Then
                    'update send time
                    EmailCampaignDB.nUpdateCampaignLastSentSubscrbrs(intCampaignID, intSubscriberID)
                Else
                    If intSentCount > 0 Then
                        SubscriberDB.intUpdateSubscribersCountSent(intCampaignID, intLowConfirmThreshold, intLowDayThreshold)
                    End If
                    EmailDB.CampaignComplete(intCampaignID)
                End If

                ' Writes the rows left below InstanceUpdateSize; this runs even when the buffer is
                ' already empty.
                BatchUpdateCampaignCategorySubscriber(objDataTable, CInt(ConfigurationManager.AppSettings("BatchUpdateSize")))
                objDataTable.Clear()

                'Else no more active subscriber
            Else

                ' With no subscribers, a negative interval puts the campaign back to intActive and
                ' updates sent counts; in every case the campaign is marked complete.
                If intRegularInterval < 0 Then
                    EmailCampaignDB.intUpdateCampaignStatus(intCampaignID, intActive)
                    SubscriberDB.intUpdateSubscribersCountSent(intCampaignID, intLowConfirmThreshold, intLowDayThreshold)
                End If

                'complete sending campaign
                EmailDB.CampaignComplete(intCampaignID)
            End If

            ' For a trial user, a campaign with a negative interval is set back to active and
            ' completed at the end of this call, even when subscribers were found and mailed.
            If intUserStatusID = intTrial And intRegularInterval < 0 Then
                EmailCampaignDB.intUpdateCampaignStatus(intCampaignID, intActive)
                EmailDB.CampaignComplete(intCampaignID)
            End If
            ' The sent report for this campaign is rebuilt after every call, whether or not mail
            ' went out, and LastBuildTime is updated with it.
            BuildSentReport(intCampaignID)

            EventLog.WriteEntry(My.Application.Info.AssemblyName, "Complete sending " & IIf(intRegularInterval >= 0, "preplan", "non-preplan") & " campaign: " & intCampaignID, EventLogEntryType.Information)

        Catch ex As Exception
            EventLog.WriteEntry(My.Application.Info.AssemblyName, "Failed to send " & IIf(intRegularInterval >= 0, "preplan", "non-preplan") & " campaign: " & intCampaignID & " Error: " & ex.Message, EventLogEntryType.Warning)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the whole shared dictionary in one assignment; round-robin positions restart
    ''' because new MailServersGroup objects are created.
    ''' </summary>
    Public Shared Sub RefreshServer()
        MailServers = getServers()
    End Sub

    ''' <summary>
    ''' Servers of one group, with a rotating index so that consecutive GetServer calls cycle
    ''' through them.
    ''' </summary>
    Public Class MailServersGroup
        Inherits System.Collections.ArrayList
        Private counter As Integer

        Sub New()
            counter = -1
        End Sub

        ''' <summary>
        ''' counter starts at -1, so the first call returns item 0; with three servers the calls
        ''' return 0, 1, 2, 0 and so on. counter is never reset, and Mod keeps the index inside the
        ''' list.
        ''' </summary>
        Public Function GetServer() As MailServer
            counter += 1
            Return CType(MyBase.Item(counter Mod MyBase.Count), MailServer)
        End Function

    End Class

    ''' <summary>
    ''' groupNo is text and is converted with CInt when servers are grouped; intSendEmail treats a
    ''' port of 0 as 25.
    ''' </summary>
    Public Structure MailServer
        Public groupNo As String
        Public address As String
        Public loginName As String
        Public password As String
        Public port As Integer
        Public authentication As Boolean
    End Structure

    'private function - get SMTP servers for sending email
    'the function is to collect all the SMTP email servers details and build 
    'the groups of servers for sending email
    'input - none
    'output - dictionary of server groups
    Private Shared Function getServers() As Dictionary(Of Integer, MailServersGroup)

        'get the email servers details
        Dim ds As DataSet = ServerDB.dsGetSMTPServers(-1)

        'the data contains results of server address, login name, and password
        If ds.Tables.Count >= 0 Then

            Dim dt As DataTable = ServerDB.dsGetSMTPServers(-1).Tables(0)

            'assign servers array into dictionary
            Dim oMailServersDictionary As Dictionary(Of Integer, MailServersGroup) = New Dictionary(Of Integer, MailServersGroup)
            Dim intRecords As Integer = 0

            ' Each row becomes one MailServer, and every column must be non-null for the CStr,
            ' CInt and CBool conversions. A group is created when its number first appears and
            ' always starts with one server, so no group in the dictionary is empty and Mod in
            ' GetServer never divides by zero.
            For Each drServers As DataRow In dt.Rows
                Dim oMailServer As MailServer
                oMailServer.address = CStr(drServers("Host_addr"))
                oMailServer.loginName = CStr(drServers("Login_name"))
                oMailServer.password = CStr(drServers("Pwd"))
                oMailServer.port = CInt(drServers("Port"))
                oMailServer.authentication = CBool(drServers("SMTP_Auth"))
                oMailServer.groupNo = CStr(drServers("ServerGroup"))

                If oMailServersDictionary.ContainsKey(CInt(oMailServer.groupNo)) Then
                    oMailServersDictionary(CInt(oMailServer.groupNo)).Add(oMailServer)
                Else
                    Dim oMailServersGroup As New MailServersGroup()
                    oMailServersGroup.Add(oMailServer)
                    oMailServersDictionary(CInt(oMailServer.groupNo)) = oMailServersGroup
                End If
            Next

            Return oMailServersDictionary
        Else
            Return New Dictionary(Of Integer, MailServersGroup)
        End If


    End Function

    'private function - get SMTP servers of one group for sending email
    Private Shared Function getServersInGroup(Optional ByVal groupNO As Integer = 0) As MailServer()

        'get the email servers details of the group
        Dim oTable As DataTable = ServerDB.dsGetSMTPServers(groupNO).Tables(0)

        'the data contains results of server address, login name, and password
        Dim oMailServersArray(oTable.Rows.Count - 1) As MailServer

        'assign servers into array
        Dim intRecords As Integer = 0
        ' The array's upper bound is Rows.Count - 1, so zero rows give an empty array; rows fill
        ' it in the order returned.
        For Each drServers As DataRow In oTable.Rows
            oMailServersArray(intRecords).address = CStr(drServers("Host_addr"))
            oMailServersArray(intRecords).loginName = CStr(drServers("Login_name"))
            oMailServersArray(intRecords).password = CStr(drServers("Pwd"))
            oMailServersArray(intRecords).port = CInt(drServers("Port"))
            oMailServersArray(intRecords).authentication = CBool(drServers("SMTP_Auth"))
            oMailServersArray(intRecords).groupNo = CStr(drServers("ServerGroup"))
            intRecords += 1
        Next

        Return oMailServersArray

    End Function

    ' Mono's AppSettings is read-only, so the last build time is kept here, in memory.
    Friend Shared LastBuildTime As String = ConfigurationManager.AppSettings("LastBuildTime")

    ''' <summary>
    ''' The default -1 is passed to ReportDB unchanged. LastBuildTime is written with CStr, so its
    ''' text follows the current culture's date format.
    ''' </summary>
    Friend Shared Sub BuildSentReport(Optional ByVal campaignId As Integer = -1)
        ReportDB.BuildSentReport(campaignId)
        LastBuildTime = CStr(DateTime.Now)
    End Sub

    ''' <summary>
    ''' Writes whatever rows are still buffered, records the last buffered row's campaign and
    ''' subscriber as last sent, and rebuilds that campaign's report. DataRow lookup by column name
    ''' ignores case, so "campaign_Id" finds campaign_id.
    ''' </summary>
    Public Shared Sub ForceBatchUpdateSent()
        If Not _objDataTable Is Nothing AndAlso _objDataTable.Rows.Count > 0 Then
            Dim campaignId As Integer = CInt(_objDataTable.Rows(_objDataTable.Rows.Count - 1)("campaign_Id"))
            Dim subscriberId As Integer = CInt(_objDataTable.Rows(_objDataTable.Rows.Count - 1)("subscriber_id"))
            EmailDB.BatchUpdateCampaignCategorySubscriber(_objDataTable, CInt(ConfigurationManager.AppSettings("BatchUpdateSize")))
            EmailCampaignDB.nUpdateCampaignLastSentSubscrbrs(campaignId, subscriberId)
            BuildSentReport(campaignId)
        End If
    End Sub

    Public Shared Sub BatchUpdateCampaignCategorySubscriber(ByVal dataTable As DataTable, ByVal batchSize As Integer)
        EmailDB.BatchUpdateCampaignCategorySubscriber(dataTable, batchSize)
    End Sub

    ''' <summary>
    ''' Sends every href through the click-tracking page, in the form
    ''' {tracking}t.aspx/subid/{subscriber}/camid/{campaign}/ followed by the original target
    ''' without an http scheme.
    ''' </summary>
    Private Shared Function rewriteURLs(ByVal strContent As String, ByVal intCampaignID As Integer, ByVal intSubscriberID As Integer) As String

        Dim strPrefix As String = "http://" & ConfigurationManager.AppSettings("trackingSite").ToString() & "t.aspx/subid/" & intSubscriberID.ToString() & "/camid/" & intCampaignID.ToString() & "/"

        strContent = System.Text.RegularExpressions.Regex.Replace(strContent, "http://(" & ConfigurationManager.AppSettings("trackingSite").ToString() & "t.aspx/subid/\d+/camid/\d+/)+", "", RegexOptions.IgnoreCase)

        Dim strEncodedColon As String = "gjf34e", strHttpUrl As String = "", urlSuffix As String = ""

        ' Markers left by an earlier rewrite turn back into "://", so the scheme is split again
        ' below.
        strContent = strContent.Replace(strEncodedColon, "://")

        ' Matches href= with optional quotes and captures the value up to the next quote. The
        ' whole match text is the search string, so every identical href in the content is
        ' rewritten at once.
        Dim pattern As String = "((?<href>(href)\s*=\s*[\'\""]*(?<url>[^'""]+)['""]))"

        Dim regex As New Regex(pattern, RegexOptions.IgnoreCase Or _
                                    RegexOptions.Compiled)

        Dim matches As MatchCollection = regex.Matches(strContent)
        Dim match As Match
        Dim href As String
        Dim url As String

        For Each match In matches
            href = match.Groups("href").Value
            url = match.Groups("url").Value

            ' Fragment links, mailto links and links already pointing at the tracking page are
            ' left unchanged.
            If Not url.StartsWith("#") And Not url.ToLower.StartsWith("mailto") And Not url.StartsWith("http://" & ConfigurationManager.AppSettings("trackingSite").ToString() & "t.aspx/") Then

                urlSuffix = ""
                If url.Contains("://") Then
                    strHttpUrl = url.Substring(0, url.IndexOf("://"))
                    url = url.Substring(url.IndexOf("://") + 3)
                    If strHttpUrl.ToLower <> "http" Then
                        urlSuffix = strHttpUrl + strEncodedColon
                    End If
                End If

                ' urlSuffix is reset for every link, so one https link does not affect the next.
                strContent = strContent.Replace(href, "href=""" & strPrefix & urlSuffix & url & """")
            End If
        Next

        Return strContent

    End Function

    Public Shared Function strReplaceURLEmail(ByVal strContent As String, ByVal intCampaignID As Integer, ByVal intSubscriberID As Integer) As String


        'defin user regular expression for getting href contains links with start etc
        Dim strPrefix As String = """http://" & ConfigurationManager.AppSettings("trackingSite").ToString() & "Tracking.aspx?subid=" & intSubscriberID.ToString() & "&camid=" & intCampaignID.ToString() & "&url="

        Dim strPattern As String = "((?<href>(href)\s*=\s*[\'\""]*(?<url>[^'""]+)['""]))"

        Dim regex As New Regex(strPattern, RegexOptions.IgnoreCase Or _
                    RegexOptions.Compiled)
        Dim matches As MatchCollection = regex.Matches(strContent)

        Dim match As Match
        Dim strStartLink As String
        Dim strHrefLink As String
        For Each match In matches

            strStartLink = match.Groups("url").Value
            strHrefLink = match.Groups("href").Value
            If Not strStartLink.StartsWith("#") Then
                'replace url clicks in email
                strContent = strContent.Replace(strHrefLink, "href=" + strPrefix + strStartLink + """")
            End If
        Next

        'return url tracking attached email content
        Return strContent

    End Function

    Private Shared Function strEncodeURLEmail(ByVal strContent As String) As String

        ' This removes every "amp;" in the content, so "&amp;" anywhere becomes "&" before
        ' matching.
        strContent = strContent.Replace("amp;", "")

        'defin user regular expression for getting href contains links with start etc
        Dim strPattern As String = "(camid=\d+(?<href>&url=(?<url>[^'""]+))['""])"
        Dim regex As New Regex(strPattern, RegexOptions.IgnoreCase Or _
                    RegexOptions.Compiled)
        Dim matches As MatchCollection = regex.Matches(strContent)

        Dim match As Match
        Dim strStartLink As String
        Dim strHrefLink As String
        Dim strEncodedLink As String
        For Each match In matches
            strStartLink = match.Groups("url").Value
            strHrefLink = match.Groups("href").Value
            'replace url clicks in email
            strEncodedLink = System.Web.HttpUtility.UrlEncode(strStartLink)
            strContent = strContent.Replace(strHrefLink, "&url=" + strEncodedLink)
        Next

        'return url tracking attached email content
        Return strContent

    End Function

    Protected Shared Function convertToPlain(ByVal src As String) As String
        ' Newlines become spaces first, so anchors that span lines can still match in
        ' rewriteURLforPlain.
        Return StripHTML(rewriteURLforPlain(src.Replace(vbNewLine, " ")))
    End Function

    Protected Shared Function rewriteURLforPlain(ByVal src As String) As String
        'define user regular expression for getting href contains links with start etc
        Dim strPattern As String = "(?<href>(<a .*?(href)\s*=\s*[\'\""]*(?<url>[^'""]+)['""])[^\>]*?>(?<text>(.*?))</a>)"
        Dim regex As New Regex(strPattern, RegexOptions.IgnoreCase Or _
                    RegexOptions.Multiline Or RegexOptions.Compiled)
        Dim matches As MatchCollection = regex.Matches(src)

        Dim strHrefLink As String = ""
        Dim strStartLink As String = ""
        Dim strContent As String = ""
        Dim match As Match
        For Each match In matches
            strHrefLink = match.Groups("href").Value
            strStartLink = match.Groups("url").Value
            strContent = match.Groups("text").Value
            'replace url clicks in email
            src = src.Replace(strHrefLink, strContent & " (" & strStartLink & ")")
        Next

        Return src
    End Function

    ''' <summary>
    ''' Flattens whitespace, removes head, script and style blocks, maps block tags to tabs and line
    ''' breaks, drops the other tags and entities, then collapses runs of breaks and tabs. Any
    ''' exception returns the input unchanged.
    ''' </summary>
    Protected Shared Function StripHTML(ByVal source As String) As String
        Try
            Dim result As String

            ' Remove HTML Development formatting
            ' Replace line breaks with space
            ' because browsers inserts space
            result = source.Replace(vbCr, " ")
            ' Replace line breaks with space
            ' because browsers inserts space
            result = result.Replace(vbLf, " ")
            ' Remove step-formatting
            result = result.Replace(vbTab, String.Empty)
            ' Remove repeating spaces because browsers ignore them
            result = Regex.Replace(result, "( )+", " ")

            ' Remove the header (prepare first by clearing attributes)
            result = Regex.Replace(result, _
                     "<( )*head([^>])*>", "<head>", _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
                     "(<( )*(/)( )*head( )*>)", "</head>", _
                     RegexOptions.IgnoreCase)
            ' All line breaks are spaces by now, so ".*" can span the whole text; being greedy, it
            ' removes from the first <head> to the last </head>, and the script and style steps
            ' below work the same way.
            result = Regex.Replace(result, _
                     "(<head>).*(</head>)", String.Empty, _
                     RegexOptions.IgnoreCase)

            ' remove all scripts (prepare first by clearing attributes)
            result = Regex.Replace(result, _
                     "<( )*script([^>])*>", "<script>", _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
                     "(<( )*(/)( )*script( )*>)", "</script>", _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
                     "(<script>).*(</script>)", String.Empty, _
                     RegexOptions.IgnoreCase)

            ' remove all styles (prepare first by clearing attributes)
            result = Regex.Replace(result, _
                     "<( )*style([^>])*>", "<style>", _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
                     "(<( )*(/)( )*style( )*>)", "</style>", _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
                     "(<style>).*(</style>)", String.Empty, _
                     RegexOptions.IgnoreCase)

            ' insert tabs in spaces of <td> tags
            result = Regex.Replace(result, _
                     "<( )*td([^>])*>", vbTab, _
                     RegexOptions.IgnoreCase)

            ' insert line breaks in places of <BR> and <LI> tags
            result = Regex.Replace(result, _
                     "<( )*br( )*>", vbCr, _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
                     "<( )*li( )*>", vbCr, _
                     RegexOptions.IgnoreCase)

            ' insert line paragraphs (double line breaks) in place
            ' if <P>, <DIV> and <TR> tags
            result = Regex.Replace(result, _
                     "<( )*div([^>])*>", vbCr & vbCr, _
                     RegexOptions.IgnoreCase)
            ' Opening row, div and paragraph tags give a blank line; their closing tags are not
            ' matched and vanish with the general tag removal below.
            result = Regex.Replace(result, _
                     "<( )*tr([^>])*>", vbCr & vbCr, _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
             "<( )*p([^>])*>", vbCr & vbCr, _
             RegexOptions.IgnoreCase)

            ' Remove remaining tags like <a>, links, images, 
            ' comments etc - anything thats enclosed inside < >
            result = Regex.Replace(result, _
                     "<[^>]*>", String.Empty, _
                     RegexOptions.IgnoreCase)

            ' replace special characters:
            result = Regex.Replace(result, _
                     "&nbsp;", " ", _
                     RegexOptions.IgnoreCase)

            result = Regex.Replace(result, _
                     "&bull;", " * ", _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
                     "&lsaquo;", "<", _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
                     "&rsaquo;", ">", _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
                     "&trade;", "(tm)", _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
                     "&frasl;", "/", _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
                     "&lt;", "<", _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
                     "&gt;", ">", _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
                     "&copy;", "(c)", _
                     RegexOptions.IgnoreCase)
            ' The next pattern drops every remaining entity of two to six characters, so &amp;
            ' and &quot; disappear rather than being decoded.
            result = Regex.Replace(result, _
                     "&reg;", "(r)", _
                     RegexOptions.IgnoreCase)

            ' Remove all others
            result = Regex.Replace(result, _
                     "&(.{2,6});", String.Empty, _
                     RegexOptions.IgnoreCase)

            result = result.Replace(vbLf, vbCr)

            ' make line breaking consistent 
            result = Regex.Replace(result, _
                     "(" & vbCr & ")( )+(" & vbCr & ")", vbCr & vbCr, _
                     RegexOptions.IgnoreCase)

            ' Remove extra line breaks and tabs: replace over 2 breaks with 2 and 
            ' over 4 tabs with 4. 
            ' Prepare first to remove any whitespaces in between 
            ' the escaped characters and remove redundant tabs in between line breaks
            result = Regex.Replace(result, _
                     "(" & vbTab & ")( )+(" & vbTab & ")", vbTab & vbTab, _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
                     "(" & vbTab & ")( )+(" & vbCr & ")", vbTab & vbCr, _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
                     "(" & vbCr & ")( )+(" & vbTab & ")", vbCr & vbTab, _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
                     "(" & vbCr & ")(" & vbTab & ")+(" & vbCr & ")", vbCr & vbCr, _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
                     "(" & vbCr & ")(" & vbTab & ")+", vbCr & vbTab, _
                     RegexOptions.IgnoreCase)
            ' Three or more breaks shrink to two and five or more tabs to four, so five vbCr in a
            ' row become two.
            result = Regex.Replace(result, _
                     "(" & vbCr & "){3,}", vbCr & vbCr, _
                     RegexOptions.IgnoreCase)
            result = Regex.Replace(result, _
                     "(" & vbTab & "){5,}", vbTab & vbTab & vbTab & vbTab, _
                     RegexOptions.IgnoreCase)

            ' Thats it.
            Return result
        Catch
            'This is beyond regex
            Return source
        End Try
    End Function

    Public Shared Function GetNewHeaderContent() As HeaderContent
        Dim iis_WebRoot_PhyPath As String ' IIS Web Root object
        Dim MandatoryHeaderFile, HeaderFolder As String

        ' Without the setting, New Uri in the Try below fails and the root setting is used.
        Dim webroot As String = ConfigurationManager.AppSettings("SpreadWeb-location")
        iis_WebRoot_PhyPath = ""

        Try
            Dim uri As New Uri(webroot)

            Dim Port As Integer = FindServerNum("80")
            Dim webRootObjStr As String = "IIS://" + Environment.MachineName + "/W3SVC/" + Port.ToString + "/ROOT"
            Dim fullObjectPath As String = webRootObjStr + uri.LocalPath
            Dim IIS_WebRoot_Obj As Object = GetObject(fullObjectPath)

            iis_WebRoot_PhyPath = IIS_WebRoot_Obj.Path & "\"

            IIS_WebRoot_Obj = Nothing
        Catch ex As Exception
        End Try

        ' Any IIS failure leaves the path empty, so the 'root' setting is used; without that
        ' setting an exception goes to the caller.
        If iis_WebRoot_PhyPath = "" Then
            If String.IsNullOrEmpty(ConfigurationManager.AppSettings("root")) Then
                Throw New Exception("Root Path has not been specified yet. Please specify in the 'root' property.")
            End If
            iis_WebRoot_PhyPath = ConfigurationManager.AppSettings("root")
        End If

        MandatoryHeaderFile = ""
        ' Exactly one backslash is placed between the root and the SpreadMandatoryHeader name,
        ' whether or not the root already ends with one.
        If iis_WebRoot_PhyPath.Length > 0 AndAlso iis_WebRoot_PhyPath.Chars(iis_WebRoot_PhyPath.Length - 1) = "\" Then
            MandatoryHeaderFile = iis_WebRoot_PhyPath & ConfigurationManager.AppSettings("SpreadMandatoryHeader").ToString()
        Else
            MandatoryHeaderFile = iis_WebRoot_PhyPath & "\" & ConfigurationManager.AppSettings("SpreadMandatoryHeader").ToString()
        End If

        HeaderFolder = ConfigurationManager.AppSettings("HeaderFolder").ToString()

        ' HeaderContent receives the root path, the HeaderFolder setting and the header file path;
        ' SendPersonalizedEmail calls its GetHeader once per subscriber under the threshold.
        GetNewHeaderContent = New HeaderContent(iis_WebRoot_PhyPath, HeaderFolder, MandatoryHeaderFile)
    End Function

    Private Shared Function GetIISObject(ByVal strFullObjectPath As String) As Object
        'Summary:
        '    Opens an IIS object and returns a reference.
        '
        ' Inputs:   strFullObjectPath   Full path of the object
        ' Returns:  Reference to object
        ' Notes:    Handles any errors by raising them to the calling procedures

        Try
            ' Failures come back as error number 9999 with the path in the message, which callers
            ' receive as an exception.
            Return GetObject(strFullObjectPath)
        Catch ex As Exception
            Err.Raise(9999, "GetIISObject", "Error opening: " & strFullObjectPath & ". " & ex.Message)
            Exit Function
        End Try
    End Function

    Private Shared Function FindServerNum(ByVal strPort As String) As Integer
        'Summary:
        '    Packages methods to find what server instances 
        '    are on each server.
        '
        ' Inputs:   strPort     Port the web site is bound to
        ' Returns:  instance number of the started web site bound to the port
        ' Notes:    

        Dim nitems, i As Integer
        Dim obj As Object
        Dim strServerNum, path, strBinding, strBindingPort As String
        Dim arrsb As Array
        Dim col As New Collection
        Dim sName, target As String
        Dim svc As Object
        Dim intServerNum As Integer

        ' The first pass collects the numeric site ids among the W3SVC children; names that fail
        ' CInt are skipped.
        target = Environment.MachineName
        sName = "IIS://" & target & "/W3SVC" ' Web Site object
        svc = GetIISObject(sName)

        'Enumerates the web sites collection
        For Each obj In svc
            path = obj.AdsPath
            'Gets rightmost portion of the Adspath. This is the  instance value of the web site
            strServerNum = Right$(path, Len(path) - InStrRev(path, "/"))
            Try
                intServerNum = CInt(strServerNum) 'Only want to try adding numerics to collection
                col.Add(intServerNum)
            Catch 'This is ugly, but needed to work around anomalies in IIS where values don't follow rules
            End Try
        Next

        ' The second pass walks from the last collected id to the first; going backwards lets
        ' col.Remove(i) drop a site without shifting the positions still to be visited.
        nitems = col.Count

        'Starts with highest instance id first, favoring IIS instance
        For i = nitems To 1 Step -1
            'A surprising construct, but required to build the AdsPath to the desired web site
            sName = "IIS://" & target & "/W3SVC/" & col.Item(i)
            svc = GetIISObject(sName)

            'Pulls port number for particular web site instance
            arrsb = svc.ServerBindings
            ' Only the first binding of each site is checked. Binding text has the form
            ' IP:port:host; cutting at the last colon and then after the first colon leaves the
            ' port, so ":80:" becomes ":80" and then "80".
            strBinding = arrsb(0)
            strBindingPort = Left$(strBinding, InStrRev(strBinding, ":") - 1)
            strBindingPort = Right$(strBindingPort, Len(strBindingPort) - InStr(strBindingPort, ":"))

            'Once a site bound to the requested port is found, we're done
            If strPort = strBindingPort Then
                ' A matching site that is started (ServerState 2) is returned at once; a matching
                ' site that is not started stays in col.
                If svc.ServerState = 2 Then '2 = server started
                    Return col.Item(i)
                End If
            Else
                col.Remove(i)
            End If
        Next

        ' Reached only when no started match was found. A single remaining match is returned even
        ' though it is not started, while none or several raise error 9999; GetNewHeaderContent
        ' catches that and uses the root setting.
        Select Case col.Count
            Case 0
                Err.Raise(9999, "FindServerNum", "No Active Servers with the requested port were found. Port=" & strPort & ". ")
                Exit Function
            Case 1
                FindServerNum = col.Item(1)
            Case Else
                Err.Raise(9999, "FindServerNum", "More than " & "one Active servers with the requested port were found. Port=" & strPort & ". ")
                Exit Function
        End Select

    End Function

End Class
