Imports System.IO

' The helper through its console start: the abuse and bounce mailboxes of the POP3 server
' (start.sh) are filled with messages made here, SpreadHelper.exe runs once, then the subscribers,
' the spam and bounce rows and the messages left in the boxes are checked.
Public Class HelperRun
    ''' <summary>
    ''' The maildir root comes from SPREAD_RUN or falls back to a fixed path. Each box under it has
    ''' "new" and "cur" folders, and Clear, Write and Left all rely on that layout.
    ''' </summary>
    Public ReadOnly Boxes As String = Path.Combine(If(Environment.GetEnvironmentVariable("SPREAD_RUN"), "/tmp/spread-run"), "pop3")
    ''' <summary>
    ''' These IDs are set once by the constructor and read by HelperTests after the helper has run.
    ''' </summary>
    Public ReadOnly User, Campaign As Integer
    Public ReadOnly Sub1, Sub2, Sub3, Sub4, Sub5, Sub6, Sub7, Sub8, Sub9 As Integer
    ''' <summary>
    ''' This is the exit code of the single helper run; each fact checks it is 0 before it looks at
    ''' rows.
    ''' </summary>
    Public ExitCode As Integer

    ''' <summary>
    ''' As a class fixture this runs once for all HelperTests. The order matters: the user, the
    ''' campaign and the subscribers must exist before the messages quote their addresses and IDs,
    ''' and the boxes must be filled before the helper starts.
    ''' </summary>
    Public Sub New()
        ' The returned user ID is what every subscriber row and X-Spread-SpreaderId header below
        ' refers to.
        User = CInt(New Spread.Web.UsersDB().AddUser("Helper Test", Db.NewEmail("spreader"), "x", 4, Date.Now))
        ' The random name makes the select by campaign_name below return only this run's campaign.
        Dim name As String = "helper " & Guid.NewGuid().ToString("N")
        Db.Scalar("INSERT INTO NewsLetterSystem_EmailCampaign (campaign_name, user_id, status_id) VALUES (@p0, @p1, 1)", name, User)
        Campaign = CInt(Db.Scalar("SELECT campaign_id FROM NewsLetterSystem_EmailCampaign WHERE campaign_name = @p0", name))
        ' NewSubscriber reads User, so User must be assigned before these calls.
        Sub1 = NewSubscriber() : Sub2 = NewSubscriber() : Sub3 = NewSubscriber() : Sub4 = NewSubscriber()
        Sub5 = NewSubscriber() : Sub6 = NewSubscriber() : Sub7 = NewSubscriber() : Sub8 = NewSubscriber() : Sub9 = NewSubscriber()
        ' Sub7 has nine soft bounces already; the tenth comes by mail.
        For i As Integer = 1 To 9
            ' The "earlier-" uid prefix lets Bounces leave out these nine seeded rows, so Sub7's
            ' assertion sees only the row the helper adds, while the status rule still sees all
            ' ten.
            Db.Scalar("INSERT INTO newslettersystem_bounce (uid, subscriber_id, subscriber_email, delivery_status, chkdate, campaign_id) VALUES (@p0, @p1, @p2, '4.2.2', NOW(), @p3)",
                      "earlier-" & i, Sub7, Email(Sub7), Campaign)
        Next

        ' Five minutes old against five days old decides which messages the helper is expected to
        ' delete. The invariant culture keeps day and month names in English, in the RFC 822 Date
        ' format.
        Dim recent As String = Date.UtcNow.AddMinutes(-5).ToString("ddd, dd MMM yyyy HH:mm:ss +0000", Globalization.CultureInfo.InvariantCulture)
        Dim old As String = Date.UtcNow.AddDays(-5).ToString("ddd, dd MMM yyyy HH:mm:ss +0000", Globalization.CultureInfo.InvariantCulture)
        ' The placeholders are {0} subscriber, {1} user and {2} campaign, in the order the
        ' String.Format calls below pass them.
        Dim link As String = "http://127.0.0.1:8081/Unsubscribe.aspx?sub={0}&user={1}&campid={2}&type=p"
        ' {0} is the recipient, {1} an optional header block placed before Content-Type, and {2}
        ' the base64 body. Passing "" for {1} gives the headerless forwarded mail of case 2.
        Dim campaignMail As String = "From: Spreader <news@spreader.example>" & vbLf & "To: {0}" & vbLf & "Subject: News" & vbLf &
            "MIME-Version: 1.0" & vbLf & "{1}Content-Type: text/plain; charset=utf-8" & vbLf & "Content-Transfer-Encoding: base64" & vbLf & vbLf & "{2}" & vbLf
        ' Only Sub1's quoted mail gets these headers, so case 1 is the only complaint that can be
        ' matched by headers.
        Dim headers As String = String.Format("X-Spread-CampaignId: {0}" & vbLf & "X-Spread-SubscriberId: {1}" & vbLf & "X-Spread-SpreaderId: {2}" & vbLf, Campaign, Sub1, User)

        ' Emptying both boxes first keeps files from earlier runs out of this helper run and out
        ' of the lists that Left returns.
        Clear("abuse") : Clear("bounce")
        ' 1. A feedback report carrying the campaign mail with its X-Spread headers (body base64).
        Write("abuse", "complaint", Mail("fbl@isp.example", "Abuse report", recent, "multipart/report; report-type=feedback-report; boundary=""b1""",
            Part("b1", "text/plain", "This is an abuse report for a message received from you.") &
            Part("b1", "message/feedback-report", "Feedback-Type: abuse" & vbLf & "Version: 1") &
            Part("b1", "message/rfc822", String.Format(campaignMail, Email(Sub1), headers, Base64("Hello" & vbLf & String.Format(link, Sub1, User, Campaign)))) & "--b1--"))
        ' 2. A complaint whose forwarded mail lost its headers and keeps only the unsubscribe link.
        Write("abuse", "link", Mail("someone@isp.example", "Spam", recent, "multipart/mixed; boundary=""b2""",
            Part("b2", "text/plain", "Please stop this.") &
            Part("b2", "message/rfc822", String.Format(campaignMail, Email(Sub2), "", Base64("Hello" & vbLf & String.Format(link, Sub2, User, Campaign)))) & "--b2--"))
        ' 3. A complaint quoting a thank-you mail, whose link has campid=-1.
        Write("abuse", "thanks", Mail("other@isp.example", "Fw: Thank you", recent, "text/plain",
            "> Thank you for subscribing." & vbLf & "> http://127.0.0.1:8081/Unsubscribe.aspx?sub=" & Sub3 & "&user=" & User & "&campid=-1&type=c"))
        ' 4. An old complaint from the subscriber's own address, without IDs.
        Write("abuse", "old", Mail(Email(Sub4), "stop it", old, "text/plain", "Stop sending me mail."))

        ' 5. A hard bounce with a delivery-status part and the original headers.
        Write("bounce", "hard", Bounce(Sub5, "5.1.1", "550 5.1.1 Recipient address rejected", "Undelivered Mail Returned to Sender", recent))
        ' 6. A soft bounce; 7. the tenth soft bounce of Sub7.
        Write("bounce", "soft", Bounce(Sub6, "4.2.2", "452 4.2.2 Mailbox full", "Undelivered Mail Returned to Sender", recent))
        ' With the nine seeded rows this is Sub7's tenth 4.2.2 bounce, while Sub6 has only the one
        ' above.
        Write("bounce", "soft10", Bounce(Sub7, "4.2.2", "452 4.2.2 Mailbox full", "Undelivered Mail Returned to Sender", recent))
        ' 8. A delay notice; 9. an old hard bounce.
        Write("bounce", "delay", Bounce(Sub8, "4.4.7", "421 4.4.7 Try again later", "Delayed Mail (still being retried)", recent))
        ' Sub9's bounce is five days old. Its file is expected to be gone afterwards, yet its
        ' bounce row and status change are still expected.
        Write("bounce", "old", Bounce(Sub9, "5.1.1", "550 5.1.1 No such user", "Undelivered Mail Returned to Sender", old))

        ' Five levels above the test output folder is taken as the repository root that holds the
        ' helper's build output.
        Dim root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))
        ' UseShellExecute False starts mono directly, so ExitCode is the helper's own code.
        Using helper As Diagnostics.Process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", Path.Combine(root, "src/SpreadHelper/bin/Debug/net48/SpreadHelper.exe")) With {.UseShellExecute = False})
            ' If the helper has not exited after 120 seconds, reading ExitCode throws and the
            ' fixture fails.
            helper.WaitForExit(120000)
            ExitCode = helper.ExitCode
        End Using
    End Sub

    ''' <summary>
    ''' Db.NewEmail gives each subscriber a unique address, so the select by address returns just
    ''' this row. The status_id 1 written here is the value the soft and delay cases expect to
    ''' remain.
    ''' </summary>
    Private Function NewSubscriber() As Integer
        Dim address As String = Db.NewEmail("helper")
        Db.Scalar("INSERT INTO NewsLetterSystem_Subscriber (user_id, subscriber_email, status_id, subscriber_date_added) VALUES (@p0, @p1, 1, NOW())", User, address)
        Return CInt(Db.Scalar("SELECT subscriber_id FROM NewsLetterSystem_Subscriber WHERE subscriber_email = @p0", address))
    End Function

    ''' <summary>
    ''' Reads the address back by ID; the constructor and Bounce use it to put the same address in
    ''' the mails.
    ''' </summary>
    Public Shared Function Email(ByVal subscriber As Integer) As String
        Return CStr(Db.Scalar("SELECT subscriber_email FROM NewsLetterSystem_Subscriber WHERE subscriber_id = @p0", subscriber))
    End Function

    ''' <summary>
    ''' The report names the subscriber twice, as Final-Recipient in the delivery-status part and as
    ''' X-Spread-SubscriberId in the quoted headers. The Status value is the code the Bounces
    ''' assertions expect back.
    ''' </summary>
    Private Function Bounce(ByVal subscriber As Integer, ByVal status As String, ByVal diagnostic As String, ByVal subject As String, ByVal sent As String) As String
        Return Mail("MAILER-DAEMON@mx.example", subject, sent, "multipart/report; report-type=delivery-status; boundary=""b3""",
            Part("b3", "text/plain", "I'm sorry to have to inform you that your message could not be delivered.") &
            Part("b3", "message/delivery-status", "Reporting-MTA: dns; mx.example" & vbLf & vbLf & "Final-Recipient: rfc822; " & Email(subscriber) & vbLf &
                 "Action: failed" & vbLf & "Status: " & status & vbLf & "Diagnostic-Code: smtp; " & diagnostic) &
            Part("b3", "text/rfc822-headers", "From: news@spreader.example" & vbLf & "To: " & Email(subscriber) & vbLf & "Subject: News" & vbLf &
                 "X-Spread-CampaignId: " & Campaign & vbLf & "X-Spread-SubscriberId: " & subscriber & vbLf & "X-Spread-SpreaderId: " & User) & "--b3--")
    End Function

    ''' <summary>
    ''' Every test mail uses this envelope with the same To address. Only From, Subject, Date and
    ''' the content type differ, and the body is followed by a final line feed.
    ''' </summary>
    Private Shared Function Mail(ByVal from As String, ByVal subject As String, ByVal sent As String, ByVal contentType As String, ByVal body As String) As String
        Return "From: " & from & vbLf & "To: abuse@spread.local" & vbLf & "Subject: " & subject & vbLf & "Date: " & sent & vbLf &
            "MIME-Version: 1.0" & vbLf & "Content-Type: " & contentType & vbLf & vbLf & body & vbLf
    End Function

    ''' <summary>
    ''' Returns one MIME part opening with its "--boundary" line; callers add the closing
    ''' "--boundary--" after the last part.
    ''' </summary>
    Private Shared Function Part(ByVal boundary As String, ByVal contentType As String, ByVal content As String) As String
        Return "--" & boundary & vbLf & "Content-Type: " & contentType & vbLf & vbLf & content & vbLf
    End Function

    ''' <summary>
    ''' InsertLineBreaks wraps the base64 text every 76 characters, as MIME bodies expect.
    ''' </summary>
    Private Shared Function Base64(ByVal content As String) As String
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(content), Base64FormattingOptions.InsertLineBreaks)
    End Function

    ''' <summary>
    ''' Directory.GetFiles throws if either folder is missing, so both "new" and "cur" must exist in
    ''' each box before the fixture runs.
    ''' </summary>
    Private Sub Clear(ByVal box As String)
        For Each folder As String In {"new", "cur"}
            For Each file As String In Directory.GetFiles(Path.Combine(Boxes, box, folder))
                IO.File.Delete(file)
            Next
        Next
    End Sub

    ' Each run's files are named anew: dovecot gives a file name that comes back the UID it had.
    Private ReadOnly RunTag As String = Guid.NewGuid().ToString("N")

    ''' <summary>
    ''' Files are named "&lt;name&gt;.&lt;RunTag&gt;.helpertest" in "new"; Left splits on the first
    ''' dot to get the name back.
    ''' </summary>
    Private Sub Write(ByVal box As String, ByVal name As String, ByVal message As String)
        IO.File.WriteAllText(Path.Combine(Boxes, box, "new", name & "." & RunTag & ".helpertest"), message)
    End Sub

    ' The names of the messages left in a box.
    Public Function Left(ByVal box As String) As String()
        ' Both folders are read because a message the helper keeps may have moved from "new" to
        ' "cur". The names are sorted so the facts can compare them with alphabetical arrays.
        Return {"new", "cur"}.SelectMany(Function(f) Directory.GetFiles(Path.Combine(Boxes, box, f))) _
            .Select(Function(f) Path.GetFileName(f).Split("."c)(0)).OrderBy(Function(n) n).ToArray()
    End Function
End Class

''' <summary>
''' IClassFixture hands both facts the same HelperRun, so they check the results of one helper run.
''' </summary>
Public Class HelperTests
    Implements IClassFixture(Of HelperRun)

    Private ReadOnly run As HelperRun

    Public Sub New(ByVal run As HelperRun)
        Me.run = run
    End Sub

    ''' <summary>
    ''' Read straight from the table after the run, with no caching.
    ''' </summary>
    Private Shared Function Status(ByVal subscriber As Integer) As Integer
        Return CInt(Db.Scalar("SELECT status_id FROM NewsLetterSystem_Subscriber WHERE subscriber_id = @p0", subscriber))
    End Function

    Private Shared Function Spam(ByVal subscriber As Integer) As String
        ' GROUP_CONCAT joins the campaign IDs with commas and gives NULL when there are no rows.
        ' TryCast turns the DBNull into Nothing and If maps that to "", so one spam row for
        ' campaign 7 gives "7" and none gives "".
        Return If(TryCast(Db.Scalar("SELECT CAST(GROUP_CONCAT(campaign_id) AS CHAR) FROM Spread_Spam WHERE subscriber_id = @p0", subscriber), String), "")
    End Function

    Private Shared Function Bounces(ByVal subscriber As Integer) As String
        ' Each row becomes "status/campaign", for example "5.1.1/7". The uid filter drops the rows
        ' seeded with the "earlier-" prefix.
        Return If(TryCast(Db.Scalar("SELECT CAST(GROUP_CONCAT(CONCAT(delivery_status, '/', campaign_id)) AS CHAR) FROM newslettersystem_bounce WHERE subscriber_id = @p0 AND uid NOT LIKE 'earlier-%'", subscriber), String), "")
    End Function

    <Fact>
    Public Sub AbuseReports_MarkTheSubscribersAsSpamReporters()
        Assert.Equal(0, run.ExitCode)
        ' By the X-Spread headers, by the link alone, by a thank-you mail's link, by the sender.
        Assert.Equal(10, Status(run.Sub1)) : Assert.Equal(CStr(run.Campaign), Spam(run.Sub1))
        Assert.Equal(10, Status(run.Sub2)) : Assert.Equal(CStr(run.Campaign), Spam(run.Sub2))
        ' Sub3's link carries campid=-1, so the spam row holds -1 rather than the campaign.
        Assert.Equal(10, Status(run.Sub3)) : Assert.Equal("-1", Spam(run.Sub3))
        ' Sub4's complaint has no IDs and is matched by its sender, so it also gets -1; its file
        ' is then deleted because it is five days old.
        Assert.Equal(10, Status(run.Sub4)) : Assert.Equal("-1", Spam(run.Sub4))
        ' Only the old complaint is deleted.
        Assert.Equal({"complaint", "link", "thanks"}, run.Left("abuse"))
    End Sub

    <Fact>
    Public Sub Bounces_AreRecordedAndHardOrTenSoftMarkUndeliverable()
        Assert.Equal(0, run.ExitCode)
        ' One hard bounce both records a row and changes the status from the 1 it was created
        ' with.
        Assert.Equal("5.1.1/" & run.Campaign, Bounces(run.Sub5)) : Assert.Equal(9, Status(run.Sub5))
        ' A single soft bounce records a row but leaves the status at 1.
        Assert.Equal("4.2.2/" & run.Campaign, Bounces(run.Sub6)) : Assert.Equal(1, Status(run.Sub6))
        ' Only the new row is shown, yet the status changes as it did for Sub5, because the nine
        ' seeded rows count toward the ten.
        Assert.Equal("4.2.2/" & run.Campaign, Bounces(run.Sub7)) : Assert.Equal(9, Status(run.Sub7))
        ' A delay notice is left alone.
        Assert.Equal("", Bounces(run.Sub8)) : Assert.Equal(1, Status(run.Sub8))
        Assert.Equal("5.1.1/" & run.Campaign, Bounces(run.Sub9)) : Assert.Equal(9, Status(run.Sub9))
        ' "old" is missing from the list, while "delay" stays even though no row was written for
        ' it.
        Assert.Equal({"delay", "hard", "soft", "soft10"}, run.Left("bounce"))
    End Sub
End Class
