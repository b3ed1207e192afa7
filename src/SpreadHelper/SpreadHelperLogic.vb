' Processes two POP3 mailboxes for a newsletter system: abuse reports mark subscribers as
' spam-reported, and nondelivery reports are recorded as bounces and used to mark subscribers
' undeliverable. Two more routines delete messages at least three days old from each mailbox.
' Unsubscribe and Undelivered resume after a message UID stored in My.Settings, parse each message
' with regular expressions, and update Newslettersystem_subscriber through SqlClient using the
' DefConnStr connection string. Errors are written to the Windows event log through ReportError,
' and progress entries go to event log sources built from mSrc.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Public Class SpreadHelperLogic
    ''' <summary>
    ''' Base event log source name; each public routine appends its own suffix such as "-abuse" or
    ''' "-DeleteNDR", and ReportError uses it unchanged.
    ''' </summary>
    Private mSrc As String = "SpreadHelper"
    ''' <summary>
    ''' Values of the status_id column. Abuse handling writes nSpamReport but never touches rows in
    ''' nPermanantDel; bounce handling only moves rows in nActive or nUnconfirmed to nUndeliverable.
    ''' </summary>
    Private Const nUndeliverable As Integer = 9
    Private Const nActive As Integer = 1
    Private Const nSpamReport As Integer = 10
    Private Const nPermanantDel As Integer = 7
    Private Const nUnconfirmed As Integer = 8


#Region "1.Unsubscribe"

    ''' <summary>
    ''' Reads new abuse messages and sets the matching subscriber to nSpamReport. It takes ids from
    ''' an unsubscribe link or x-spread headers in the message or its attachments, and otherwise
    ''' falls back to the sender address.
    ''' </summary>
    Public Sub Unsubscribe()
        Dim startTime As DateTime = Now

        Dim Pop3Client As OpenPOP.POP3.POPClient
        Pop3Client = New OpenPOP.POP3.POPClient

        ' Connection errors are only logged, and the code below still runs. This routine and the
        ' other three call Disconnect before Connect.
        Try
            Pop3Client.Disconnect()
            Pop3Client.Connect(My.Settings.AbusePop3Host, 110)
            Pop3Client.Authenticate(My.Settings.AbusePop3User, My.Settings.AbusePop3Pass)
        Catch ex As Exception
            ReportError(ex)
        End Try

        Dim log As New EventLog()
        log.Source = mSrc & "-abuse"

        ' Message numbers run from 1 to count; the loop below addresses messages by these numbers.
        Dim count As Long = Pop3Client.GetMessageCount()

        Dim aryUids As ArrayList
        Dim current As Integer

        Dim resumed As Boolean = False
        ' Resume point: IndexOf is 0-based, so adding 1 gives the 1-based number of the last
        ' handled message. For UIDs [a,b,c,d,e] with "c" saved, current is 3 and messages 4 and 5
        ' are processed. An unknown UID gives -1 + 1 = 0, so every message is processed.
        If My.Settings.AbuseLastMsgID <> "" Then
            Try
                aryUids = Pop3Client.GetMessageUIDs
                current = aryUids.IndexOf(My.Settings.AbuseLastMsgID) + 1
                resumed = (current > 0)
            Catch ex As Exception
                ReportError(ex)
            End Try
        End If
        ' Logged before the reset below; the numbers in later entries are relative to current,
        ' such as "2 of 5".
        If count > current Then
            log.WriteEntry((count - current) & " new abuse message(s) found. Total = " & count, EventLogEntryType.Information)
        End If
        ' When the saved UID was not found or the lookup threw, the scan starts from message 1.
        If Not resumed Then
            current = 0
        End If

        Dim message As OpenPOP.MIMEParser.Message = Nothing
        Dim retry As Integer
        For index As Integer = current + 1 To count
            Try
                retry = 1
                ' Up to three attempts while GetMessage returns Nothing. An exception leaves the
                ' Do loop, and the For loop moves on to the next message.
                Do

                    message = Pop3Client.GetMessage(index, False)

                    If message IsNot Nothing Then

                        ' Returns {spreader id, subscriber id, campaign id or -1}, or Nothing when
                        ' no usable ids are found.
                        Dim info As Integer() = ParseUnsubscribeInfo(message.RawMessage)
                        Dim attachFound As Boolean = False

                        If info Is Nothing Then
                            ' For a message attachment with body parts, only the first body part
                            ' is searched; otherwise the decoded text is searched. The first
                            ' attachment that yields ids wins.
                            For Each attachment As OpenPOP.MIMEParser.Attachment In message.Attachments
                                If attachment.DecodeAsMessage().MessageBody.Count > 0 Then
                                    info = ParseUnsubscribeInfo(attachment.DecodeAsMessage().MessageBody(0))
                                Else
                                    info = ParseUnsubscribeInfo(attachment.DecodeAsText())
                                End If
                                If info IsNot Nothing Then
                                    Exit For
                                End If
                            Next
                        End If

                        If info Is Nothing Then
                            ' A message with no ids and no sender cannot be matched to any
                            ' subscriber, so it is only logged.
                            If String.IsNullOrEmpty(message.FromEmail) Then
                                log.WriteEntry(Now & " - " & _
                                               String.Format("Cannot unsubscribe {1} of {2} from database - {3}MsgID = {0} , From Email Missing", _
                                                             Pop3Client.GetMessageUID(index), index - current, count - current, vbCrLf), EventLogEntryType.Warning)
                            Else

                                ' The email overload can update several rows; a spam record is
                                ' written only when at least one row changed, with -1 as campaign.
                                If UnsubscribeDB(message.FromEmail) > 0 Then
                                    Spread.Manager.ReportM.boolInsertSpamRecord(message.FromEmail, -1)
                                    My.Application.Log.WriteEntry(Now & " - " & _
                                                                  String.Format("Unsubscribed {1} of {2} from database - {3}Email = {0}", _
                                                                                message.FromEmail, index - current, count - current, vbCrLf))
                                Else
                                    log.WriteEntry(Now & " - " & _
                                                   String.Format("Cannot unsubscribe {1} of {2} from database - {3}MsgID = {0} ,Email={4}", _
                                                                 Pop3Client.GetMessageUID(index), index - current, count - current, vbCrLf, message.FromEmail), EventLogEntryType.Warning)
                                End If
                            End If
                        Else

                            ' info(0) is the spreader (user_Id) and info(1) the subscriber;
                            ' info(2) is the campaign, or -1 when neither the link nor the header
                            ' gave one.
                            If UnsubscribeDB(info(0), info(1)) > 0 Then
                                Spread.Manager.ReportM.boolInsertSpamRecord(info(1), info(2))
                                My.Application.Log.WriteEntry(Now & " - " & _
                                                              String.Format("Unsubscribed {2} of {3} from database - {4}SpreaderID = {0}, SubscriberID = {1}", _
                                                                            info(0), info(1), index - current, count - current, vbCrLf))
                            Else
                                log.WriteEntry(Now & " - " & _
                                               String.Format("Cannot unsubscribed {2} of {3} from database - {4}SpreaderID = {0}, SubscriberID = {1},MsgID = {5}", _
                                                             info(0), info(1), index - current, count - current, vbCrLf, Pop3Client.GetMessageUID(index)), EventLogEntryType.Warning)
                            End If
                        End If

                        Debug.WriteLine(index)

                        ' The checkpoint advances after every retrieved message whatever the
                        ' database result, so a message whose update failed is not read again on
                        ' the next run.
                        My.Settings.AbuseLastMsgID = Pop3Client.GetMessageUID(index)

                    Else
                        ' Logged once per failed attempt, so one message can produce up to three
                        ' warnings.
                        log.WriteEntry(String.Format("Failed to retrieve abuse message {0} of {1}.", index - current, count - current), EventLogEntryType.Warning)
                    End If

                    retry += 1
                Loop Until message IsNot Nothing Or retry > 3
            Catch ex As Exception
                ReportError(ex)
            End Try
        Next

        If Pop3Client IsNot Nothing Then
            Pop3Client.Disconnect()
            Pop3Client = Nothing
        End If

        ' The completion entry is written only when there were messages past the resume point.
        If count - current > 0 Then
            log.WriteEntry("Abuse handling completed.", EventLogEntryType.SuccessAudit)
        End If

    End Sub

    ''' <summary>
    ''' First looks for an unsubscribe link. "Unsubscribe.aspx?sub=42&amp;user=7&amp;campid=3" gives
    ''' {7, 42, 3}, and without campid it gives {7, 42, -1}.
    ''' </summary>
    Private Function ParseUnsubscribeInfo(ByVal content As String) As Integer()
        Try
            ' -1 marks a value that was not found; the check at the end relies on it.
            Dim retVal As Integer() = {-1, -1, -1}
            Dim myRegex As New Regex( _
                "Unsubscribe.aspx\?sub=(?<SubscriberID>\d*)&user=(?<SpreaderID>\d*)(&campid=(?<CampaignID>-?\d+))?", _
                RegexOptions.IgnoreCase + RegexOptions.ExplicitCapture + RegexOptions.Compiled)

            Dim m As Match = myRegex.Match(content)

            If m.Success Then
                ' The groups use \d*, so an empty match reaches CInt. The resulting exception is
                ' reported and the function returns Nothing.
                retVal(0) = CInt(m.Groups("SpreaderID").Value)
                retVal(1) = CInt(m.Groups("SubscriberID").Value)
                If m.Groups("CampaignID").Success Then retVal(2) = CInt(m.Groups("CampaignID").Value)
            End If

            ' Header fallback runs only when the link gave no subscriber. Each header found
            ' overrides its own slot on its own, so the link's spreader id can survive alongside a
            ' header subscriber id.
            If retVal(1) = -1 Then
                Dim spreaderReg As New Regex("x-spread-spreaderid: (?<spreaderID>\d*)", RegexOptions.IgnoreCase + RegexOptions.ExplicitCapture + RegexOptions.Compiled)
                Dim mtchSpreader As Match = spreaderReg.Match(content)
                If mtchSpreader.Success Then retVal(0) = CInt(mtchSpreader.Groups("spreaderID").Value)

                Dim subscriberReg As New Regex("x-spread-subscriberid: (?<subscriberID>\d*)", RegexOptions.IgnoreCase + RegexOptions.ExplicitCapture + RegexOptions.Compiled)
                Dim mtchSubscriber As Match = subscriberReg.Match(content)
                If mtchSubscriber.Success Then retVal(1) = CInt(mtchSubscriber.Groups("subscriberID").Value)

                Dim campaignReg As New Regex("x-spread-campaignid: (?<campaignID>\d*)", RegexOptions.IgnoreCase + RegexOptions.ExplicitCapture + RegexOptions.Compiled)
                Dim mtchCampaign As Match = campaignReg.Match(content)
                If mtchCampaign.Success Then retVal(2) = CInt(mtchCampaign.Groups("campaignID").Value)
            End If

            ' Both spreader and subscriber ids are required; the campaign may stay -1.
            If retVal(1) > -1 AndAlso retVal(0) > -1 Then
                Return retVal
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ReportError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sets one subscriber row, matched by spreader and subscriber id, to nSpamReport unless it is
    ''' in nPermanantDel. Returns the affected row count, or 0 after a reported error.
    ''' </summary>
    Private Function UnsubscribeDB(ByVal SpreaderID As Integer, ByVal SubscriberID As Integer) As Integer
        Dim RowCnt As Integer = 0
        Dim cmdStr As String
        Dim Conn As SqlConnection
        Dim cmd As SqlCommand

        Try
            Conn = New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            ' Both ids are Integers, so only digits and a possible minus sign reach the SQL text.
            cmdStr = String.Format("Update Newslettersystem_subscriber set status_id={0} where user_Id={1} and subscriber_id={2} and status_id <> {3}", nSpamReport, SpreaderID, SubscriberID, nPermanantDel)
            cmd = New SqlCommand(cmdStr, Conn)

            Conn.Open()
            RowCnt = cmd.ExecuteNonQuery
        Catch ex As Exception
            ReportError(ex)
        Finally
            ' The connection is closed here only if Open succeeded, whether or not the update
            ' threw.
            If Conn.State = System.Data.ConnectionState.Open Then
                Conn.Close()
            End If
            cmd = Nothing
            Conn = Nothing
        End Try

        Return RowCnt
    End Function

    ''' <summary>
    ''' Email overload: matches every row with this address, across all spreaders, so it can return
    ''' more than 1. The address is trimmed and passed as a parameter.
    ''' </summary>
    Private Function UnsubscribeDB(ByVal Subscriber_email As String) As Integer
        Dim RowCnt As Integer = 0
        Dim cmdStr As String
        Dim Conn As SqlConnection
        Dim cmd As SqlCommand
        Try
            Conn = New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            cmdStr = String.Format("Update Newslettersystem_subscriber set status_id={0} where subscriber_email=@email and status_id <> {1}", nSpamReport, nPermanantDel)
            cmd = New SqlCommand(cmdStr, Conn)
            cmd.Parameters.AddWithValue("@email", Subscriber_email.Trim())

            Conn.Open()
            RowCnt = cmd.ExecuteNonQuery
        Catch ex As Exception
            ReportError(ex)
        Finally
            If Conn.State = System.Data.ConnectionState.Open Then
                Conn.Close()
            End If
            cmd = Nothing
            Conn = Nothing
        End Try

        Return RowCnt
    End Function

#End Region

#Region "2.Non Delivery"

    ''' <summary>
    ''' Reads new nondelivery reports, stores each as a bounce record, and sets hard-bounced
    ''' addresses to nUndeliverable in batches. It then applies the soft-bounce rule to the whole
    ''' bounce table.
    ''' </summary>
    Public Sub Undelivered()
        ' Batch size: once this many hard bounces are collected they are written and the
        ' checkpoint advances.
        Dim maxHardBounceNumber As Integer = 100

        Dim Pop3Client As OpenPOP.POP3.POPClient = New OpenPOP.POP3.POPClient

        Try
            ' Replaces the client created on the declaration line, so this one is the one that
            ' connects.
            Pop3Client = New OpenPOP.POP3.POPClient
            Pop3Client.Disconnect()
            Pop3Client.Connect(My.Settings.ndrPop3Host, 110)
            Pop3Client.Authenticate(My.Settings.ndrPop3User, My.Settings.ndrPop3Pass)
        Catch ex As Exception
            ReportError(ex)
        End Try

        Dim log As New EventLog()
        log.Source = mSrc & "-Nondelivery"

        Dim count As Long = Pop3Client.GetMessageCount()

        Dim aryUids As ArrayList
        Dim current As Integer
        Dim resumed As Boolean = False
        ' Same resume logic as in Unsubscribe, with ndrLastMsgID as the stored UID.
        If My.Settings.ndrLastMsgID <> "" Then
            Try
                aryUids = Pop3Client.GetMessageUIDs
                current = aryUids.IndexOf(My.Settings.ndrLastMsgID) + 1
                resumed = (current > 0)
            Catch ex As Exception
                ReportError(ex)
            End Try
        End If

        If count > current Then
            log.WriteEntry((count - current) & " new nondelivery message(s) found. Total = " & count, EventLogEntryType.Information)
        End If

        ' Filled as a side effect of ParseUndeliveryInfo, with one trimmed recipient for each
        ' report whose Status begins with "5".
        Dim hardBounceList As ArrayList = New ArrayList()
        If Not resumed Then
            current = 0
        End If

        Dim message As OpenPOP.MIMEParser.Message = Nothing
        Dim retry As Integer
        For index As Integer = current + 1 To count
            Try
                retry = 1
                Do

                    message = Pop3Client.GetMessage(index, False)

                    ' A subject containing "delay" in any case goes to the Else branch and is
                    ' logged as a retrieval failure. It is not retried, because message is not
                    ' Nothing.
                    If (message IsNot Nothing) AndAlso message.Subject.ToLower.Contains("delay") = False Then

                        ' Campaign id from the x-spread-campaignid header of the raw message, or
                        ' -1.
                        Dim campaignID As Integer = ParseCampaignID(message.RawMessage)
                        Dim undeliveryInfo As String() = ParseUndeliveryInfo(message.RawMessage, hardBounceList)

                        If undeliveryInfo Is Nothing Then
                            For Each attachment As OpenPOP.MIMEParser.Attachment In message.Attachments
                                ' Only delivery-status parts are parsed. The search stops at the
                                ' first one that yields a non-empty recipient, but every parsed
                                ' part can add to hardBounceList.
                                If attachment.ContentType = "message/delivery-status" Or attachment.DecodeAsText.Contains("message/delivery-status") Then
                                    undeliveryInfo = ParseUndeliveryInfo(attachment.DecodeAsText(), hardBounceList)
                                    If undeliveryInfo IsNot Nothing AndAlso String.IsNullOrEmpty(undeliveryInfo(0)) = False Then
                                        Exit For
                                    End If
                                End If
                            Next
                        End If

                        If undeliveryInfo Is Nothing Then
                            log.WriteEntry(String.Format("Cannot handle nondelivery {1} of {2} from POP3 - {3}MsgID = {0}", Pop3Client.GetMessageUID(index), index - current, count - current, vbCrLf), EventLogEntryType.Warning)
                        Else
                            'Save bounces to database
                            Spread.Manager.ReportM.boolInsertBounceRecord(Pop3Client.GetMessageUID(index), undeliveryInfo(0), undeliveryInfo(1), undeliveryInfo(2), message.Date, campaignID)
                            My.Application.Log.WriteEntry(Now & " - " & String.Format("Handled nondelivery {4} of {5} from database - {3}Email: {0}{3}Status: {1}{3}Diagnostic code:{2}", undeliveryInfo(0), undeliveryInfo(1), undeliveryInfo(2), vbCrLf, index - current, count - current))
                        End If

                        ' The checkpoint is saved only when a batch is flushed. If the run stops
                        ' before that, the messages after the last flush are processed again next
                        ' time.
                        If (hardBounceList.Count = maxHardBounceNumber) Then
                            changeStatusHardDB(hardBounceList)
                            hardBounceList.Clear()
                            My.Settings.ndrLastMsgID = Pop3Client.GetMessageUID(index)
                        End If

                        Debug.WriteLine(index)

                    Else
                        log.WriteEntry(String.Format("Failed to retrieve nondelivery message {0} of {1}.", index - current, count - current), EventLogEntryType.Warning)
                    End If

                    retry += 1
                Loop Until message IsNot Nothing Or retry > 3
            Catch ex As Exception
                ReportError(ex)
            End Try
        Next

        ' Writes the last partial batch, which holds fewer than maxHardBounceNumber addresses.
        If hardBounceList.Count() > 0 Then
            changeStatusHardDB(hardBounceList)
            hardBounceList.Clear()
        End If
        ' Marks the last message on the server as handled, whether or not hard bounces were left
        ' over, so the next run does not record the same bounces again.
        If Pop3Client.GetMessageCount() > 0 Then My.Settings.ndrLastMsgID = Pop3Client.GetMessageUID(count)

        ' Runs after the hard-bounce updates, using the bounce records stored above as well as all
        ' earlier ones.
        changeStatusSoftDB()

        If Pop3Client IsNot Nothing Then
            Pop3Client.Disconnect()
            Pop3Client = Nothing
        End If

        ' As in Unsubscribe, the completion entry depends on there being messages past the resume
        ' point.
        If count - current > 0 Then
            log.WriteEntry("Nondelivery handling completed.", EventLogEntryType.SuccessAudit)
        End If
    End Sub

    ''' <summary>
    ''' Returns the number after the first x-spread-campaignid header, or -1 when there is none or
    ''' conversion fails.
    ''' </summary>
    Private Function ParseCampaignID(ByVal content As String) As Integer
        Try
            Dim myRegex As New Regex("x-spread-campaignid: (?<campaignID>\d*)", RegexOptions.IgnoreCase + RegexOptions.ExplicitCapture + RegexOptions.Compiled)
            Dim m As Match = myRegex.Match(content)

            If m.Success Then
                Return CInt(m.Groups("campaignID").Value)
            Else
                Return -1
            End If
        Catch ex As Exception
            ReportError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Parse the failure details from the nondelivery message
    ''' </summary>
    ''' <param name="content">The message to parse</param>
    ''' <returns>The array of failure details
    ''' Index 0: Subscriber email that cannot be delivered
    ''' Index 1: Delivery status
    ''' Index 2: Diagnostic codes
    ''' </returns>
    Private Function ParseUndeliveryInfo(ByVal content As String, ByVal hardBounceList As ArrayList) As String()
        ' Each pattern takes its first match in the content. "Final-Recipient: rfc822; <address>"
        ' gives the text after the semicolon, trimmed on return. "Status: 5.1.1" gives "5.1.1" and
        ' adds the recipient to hardBounceList.
        Try
            Dim recipientID As String = Nothing
            Dim statusCode As String = Nothing
            Dim diagnosticCode As String = ""

            Dim recipientReg As New Regex("Final-Recipient:[^;]*;(?<subscriber_email>[^\r\n]*)", RegexOptions.IgnoreCase + RegexOptions.ExplicitCapture + RegexOptions.Compiled)
            Dim mtchRecipient As Match = recipientReg.Match(content)
            If mtchRecipient.Success Then
                recipientID = mtchRecipient.Groups("subscriber_email").Value
            End If

            Dim statusReg As New Regex("Status: (?<status>[^\r\n]*)", RegexOptions.IgnoreCase + RegexOptions.ExplicitCapture + RegexOptions.Compiled)
            Dim mtchStatus As Match = statusReg.Match(content)
            If mtchStatus.Success Then
                statusCode = mtchStatus.Groups("status").Value
            End If

            ' With Multiline, .* stops at the end of the line, so only the first line of a folded
            ' diagnostic is kept.
            Dim diagnosticReg As New Regex("Diagnostic-Code: smtp;(?<Diagnostic_Code>.*)", RegexOptions.IgnoreCase + RegexOptions.Multiline + RegexOptions.ExplicitCapture + RegexOptions.Compiled)
            Dim diagnosticMtch As Match = diagnosticReg.Match(content)
            If diagnosticMtch.Success Then
                diagnosticCode = diagnosticMtch.Groups("Diagnostic_Code").Value
                ' Single quotes are doubled, the escaping form of SQL string literals, before the
                ' value is returned to the caller.
                diagnosticCode = diagnosticCode.Replace("'", "''")
            End If
            ' Only permanent failures, whose status class is 5, are collected. Status 4.x reports
            ' are handled later by the count in changeStatusSoftDB.
            If statusCode IsNot Nothing AndAlso statusCode.StartsWith("5") Then
                If recipientID IsNot Nothing Then hardBounceList.Add(recipientID.Trim)
            End If

            ' A recipient alone is enough to return a result; the status may be Nothing and the
            ' diagnostic an empty string.
            If recipientID IsNot Nothing Then
                Return {recipientID.Trim, statusCode, diagnosticCode}
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ReportError(ex)
            Return Nothing
        End Try
    End Function

    Private Function changeStatusHardDB(ByVal emailArrayList As ArrayList) As Integer
        Dim rowCnt As Integer
        Dim status As String()
        ReDim status(emailArrayList.Count - 1)
        emailArrayList.CopyTo(status)
        Dim Conn As SqlConnection
        Dim cmd As SqlCommand

        Try
            Conn = New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim paramNames As String()
            ReDim paramNames(status.Length - 1)
            For i As Integer = 0 To status.Length - 1
                paramNames(i) = "@email" & i
            Next
            Dim cmdStr As String
            cmdStr = String.Format("update newslettersystem_subscriber set status_id = {1} where (status_id = {2} or status_id = {3}) and subscriber_email in ({0})", String.Join(",", paramNames), nUndeliverable, nActive, nUnconfirmed)
            cmd = New SqlCommand(cmdStr, Conn)
            For i As Integer = 0 To status.Length - 1
                cmd.Parameters.AddWithValue(paramNames(i), status(i))
            Next

            Conn.Open()
            rowCnt = cmd.ExecuteNonQuery

        Catch ex As Exception
            ReportError(ex)
        Finally
            If Conn.State = System.Data.ConnectionState.Open Then
                Conn.Close()
            End If
            cmd = Nothing
            Conn = Nothing
        End Try
        Return rowCnt
    End Function

    ''' <summary>
    ''' Sets subscribers in nActive or nUnconfirmed to nUndeliverable once they have 10 or more
    ''' bounce records whose delivery_status begins with '4'. The count covers the whole bounce
    ''' table, so it grows across runs.
    ''' </summary>
    Private Function changeStatusSoftDB() As Integer
        Dim rowCnt As Integer
        Dim Conn As SqlConnection
        Dim cmd As SqlCommand

        Try
            Conn = New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim cmdStr As String
            cmdStr = String.Format("update newslettersystem_subscriber set status_id = {0} where (status_id = {1} or status_id = {2}) and subscriber_id in (select subscriber_id from newslettersystem_bounce where substring(delivery_status,1,1) = '4' group by subscriber_id having count(*) >= 10)", nUndeliverable, nActive, nUnconfirmed)
            cmd = New SqlCommand(cmdStr, Conn)

            Conn.Open()
            rowCnt = cmd.ExecuteNonQuery

        Catch ex As Exception
            ReportError(ex)
        Finally
            If Conn.State = System.Data.ConnectionState.Open Then
                Conn.Close()
            End If
            cmd = Nothing
            Conn = Nothing
        End Try
        Return rowCnt
    End Function

#End Region


#Region "3.DeleteAbuse"

    ''' <summary>
    ''' Scans every abuse message from 1, not from the checkpoint. It deletes messages whose Date is
    ''' at least three days old, and messages with neither Date nor Subject.
    ''' </summary>
    Public Sub deleteAbuseMsg()
        Dim Pop3Client As OpenPOP.POP3.POPClient = New OpenPOP.POP3.POPClient()

        Try
            Pop3Client.Disconnect()
            Pop3Client.Connect(My.Settings.AbusePop3Host, 110)
            Pop3Client.Authenticate(My.Settings.AbusePop3User, My.Settings.AbusePop3Pass)
        Catch ex As Exception
            ReportError(ex)
        End Try

        Dim log As New EventLog()
        log.Source = mSrc & "-DeleteAbuse"

        Dim count As Long = Pop3Client.GetMessageCount()
        ' Cap on deletions per run; at Integer.MaxValue the Exit For checks are not reached in
        ' practice.
        Dim complete As Integer = Integer.MaxValue
        Dim deleteCount As Integer
        Dim message As OpenPOP.MIMEParser.Message = Nothing

        log.WriteEntry("Started to delete abuse message(s).")
        Dim retry As Integer
        For index As Integer = 1 To count
            Try
                retry = 1
                Do
                    message = Pop3Client.GetMessage(index, False)

                    If message IsNot Nothing Then

                        If message.Date IsNot Nothing Then
                            ' The last three characters are cut off and the rest converted to
                            ' DateTime. If the conversion fails it throws, and the catch below
                            ' skips that message.
                            Dim msgDate As DateTime = message.Date.Remove(message.Date.Length - 3, 3)
                            If (Date.Now - msgDate).TotalDays >= 3 Then
                                ' Under POP3, deleted messages keep their numbers until the
                                ' session ends, so index still addresses the same later messages.
                                Pop3Client.DeleteMessage(index)
                                deleteCount += 1
                                If deleteCount = complete Then Exit For
                            End If
                        ElseIf message.Subject Is Nothing Then
                            Pop3Client.DeleteMessage(index)
                            deleteCount += 1
                            If deleteCount = complete Then Exit For
                        End If
                    Else
                        log.WriteEntry(String.Format("Failed to retrieve old abuse message {0} of {1}.", index, count), EventLogEntryType.Warning)
                    End If

                    retry += 1
                Loop Until message IsNot Nothing Or retry > 3
            Catch ex As Exception
                ReportError(ex)
            End Try
        Next

        If Pop3Client IsNot Nothing Then
            count = Pop3Client.GetMessageCount()
            Pop3Client.Disconnect()
            Pop3Client = Nothing
        End If

        If deleteCount > 0 Then
            log.WriteEntry(deleteCount & " abuse message(s) deleted.", EventLogEntryType.SuccessAudit)
        End If

    End Sub

#End Region

#Region "3.DeleteUndelivery"

    ''' <summary>
    ''' Same scan as deleteAbuseMsg on the nondelivery mailbox, with a more forgiving date
    ''' conversion.
    ''' </summary>
    Public Sub deleteUndeliveryMsg()
        Dim Pop3Client As OpenPOP.POP3.POPClient = New OpenPOP.POP3.POPClient()

        Try
            Pop3Client.Disconnect()
            Pop3Client.Connect(My.Settings.ndrPop3Host, 110)
            Pop3Client.Authenticate(My.Settings.ndrPop3User, My.Settings.ndrPop3Pass)

        Catch ex As Exception
            ReportError(ex)
        End Try

        Dim log As New EventLog()
        log.Source = mSrc & "-DeleteNDR"

        Dim count As Long = Pop3Client.GetMessageCount()
        Dim complete As Integer = Integer.MaxValue
        Dim deleteCount As Integer
        Dim message As OpenPOP.MIMEParser.Message = Nothing

        log.WriteEntry("Started to delete nondelivery message(s).")
        Dim retry As Integer
        For index As Integer = 1 To count
            Try
                retry = 1
                Do
                    message = Pop3Client.GetMessage(index, False)

                    If message IsNot Nothing Then

                        If message.Date IsNot Nothing Then
                            Dim msgDate As DateTime
                            ' The date is tried whole, then without its last three characters,
                            ' then without its first three. If all three fail, msgDate keeps its
                            ' default of year 1, which is more than three days old, so the message
                            ' is deleted.
                            Try
                                msgDate = message.Date
                            Catch ex As Exception
                                Try
                                    msgDate = message.Date.Remove(message.Date.Length - 3, 3)
                                Catch ex3 As Exception
                                    Try
                                        msgDate = message.Date.Remove(0, 3)
                                    Catch ex4 As Exception
                                    End Try
                                End Try
                            End Try

                            If (Date.Now - msgDate).TotalDays >= 3 Then
                                Pop3Client.DeleteMessage(index)
                                deleteCount += 1
                                If deleteCount = complete Then Exit For
                            End If
                        ElseIf message.Subject Is Nothing Then
                            Pop3Client.DeleteMessage(index)
                            deleteCount += 1
                            If deleteCount = complete Then Exit For
                        End If
                    Else
                        log.WriteEntry(String.Format("Failed to retrieve old nondelivery message {0} of {1}.", index, count), EventLogEntryType.Warning)
                    End If

                    retry += 1
                Loop Until message IsNot Nothing Or retry > 3
            Catch ex As Exception
                ReportError(ex)
            End Try
        Next

        If Pop3Client IsNot Nothing Then
            Pop3Client.Disconnect()
            Pop3Client = Nothing
        End If

        If deleteCount > 0 Then
            log.WriteEntry(deleteCount & " nondelivery message(s) deleted.", EventLogEntryType.SuccessAudit)
        End If

    End Sub

#End Region

#Region "Log Report"

    ''' <summary>
    ''' Writes the exception message and stack trace as an Error entry under the base source mSrc.
    ''' Every routine above calls it instead of letting exceptions propagate.
    ''' </summary>
    Private Sub ReportError(ByVal ex As Exception)
        Dim eventLog As New EventLog()
        eventLog.Source = mSrc
        eventLog.WriteEntry(ex.Message & vbCrLf & ex.StackTrace, EventLogEntryType.Error)
    End Sub

#End Region

End Class
