Imports Spread.Manager
Imports Spread.Web

' The engine: campaigns made through the Manager classes the admin site uses, sent by
' EmailM.SendActiveEmail through the SMTP servers of the database. Each campaign is scheduled at
' its own time in the past and the engine is asked for the campaigns due by then, so campaigns
' of others in the shared database stay out of the run.
Public Class EngineTests
    ''' <summary>
    ''' Campaign status codes as the engine uses them.
    ''' </summary>
    Private Const Waiting As Integer = 5, Sending As Integer = 4, Sent As Integer = 1

    Friend Shared Function NewSpreader(ByVal statusID As Integer) As Integer
        ' The status decides how the engine treats the spreader. Status 1 sends in full, status 4
        ' stops after one batch of 100, and the dashboard's expired-user test uses 2.
        Dim userID As Integer = CInt(New UsersDB().AddUser("Engine Test", Db.NewEmail("spreader"), SpreadSecurity.Encrypt("pw"), statusID, Date.Now))
        ' Role 2 is Spreaders, as the role test in DatabaseTests shows.
        Call New RolesDB().AddUserRole(2, userID)
        Return userID
    End Function

    ' A waiting send-once campaign with a link, to one new subscription list holding the addresses.
    Friend Const News As String = "<p>Hello [FIRSTNAME], read <a href=""http://example.org/news"">our news</a>.</p>"

    ''' <summary>
    ''' Returns the campaign id. Each call makes its own list, subscribers and campaign, and no rows
    ''' are removed.
    ''' </summary>
    Friend Shared Function NewCampaign(ByVal userID As Integer, ByVal schedule As Date, ByVal content As String, ByVal ParamArray emails As String()) As Integer
        Dim categoryID As Integer = CategoryM.intAddCategory("Engine " & Guid.NewGuid().ToString("N"), 0, userID, "", 1)
        For i As Integer = 0 To emails.Length - 1
            ' Subscriber i gets first name Name{i}, which the [FIRSTNAME] substitutions are
            ' checked against.
            Dim subscriberID As Integer = SubscriberM.intAddSubscriber(emails(i), 1, Date.Now, userID, "Name" & i, "", "", "", "", "", "", "", "", "", "", 0, "", "", "", "", "")
            CategoryM.intAddSubscriber(categoryID, subscriberID, Date.Now.AddDays(-1), 1)
        Next
        ' The campaign is due at the given schedule and starts Waiting.
        Dim campaignID As Integer = EmailCampaignM.intAddCampaign("Engine " & Guid.NewGuid().ToString("N"), "news@spread.local", "Spread News", "News for [FIRSTNAME]",
            1, "", "", content, "", Date.Now, schedule, userID, 0, 0, -1, Waiting)
        ' The list link has status 1, the status NewCampaign in CampaignDashboardTests also uses.
        EmailCampaignM.intAddCategory(campaignID, categoryID, 1, Date.Now)
        Return campaignID
    End Function

    Friend Shared Function Run(ByVal schedule As Date) As String
        Spread.Engine.EmailM.RefreshServer()
        ' Passing the schedule as the run time makes the engine take only campaigns due by then.
        ' The returned text is the run's result message.
        Return Spread.Engine.EmailM.SendActiveEmail(schedule, False)
    End Function

    Private Shared Function Status(ByVal campaignID As Integer) As Integer
        Return CInt(Db.Scalar("SELECT status_id FROM NewsLetterSystem_EmailCampaign WHERE campaign_id = @p0", campaignID))
    End Function

    ''' <summary>
    ''' Counts per-subscriber send rows of a campaign by status: 1 for a delivered send, -1 for a
    ''' failed one.
    ''' </summary>
    Private Shared Function SentRows(ByVal campaignID As Integer, ByVal statusID As Integer) As Integer
        Return CInt(Db.Scalar("SELECT COUNT(*) FROM NewsLetterSystem_CampaignCategorySubscriber WHERE campaign_id = @p0 AND status_id = @p1", campaignID, statusID))
    End Function

    Private Shared Function SubscriberID(ByVal email As String) As Integer
        Return CInt(Db.Scalar("SELECT subscriber_id FROM NewsLetterSystem_Subscriber WHERE subscriber_email = @p0", email))
    End Function

    <Fact>
    Public Sub ACampaignGoesOutPersonalisedWithTrackedLinks_ThenIsMarkedSent()
        Dim schedule As Date = New Date(2001, 1, 1).AddMinutes(New Random().Next(1, 500000))
        Dim userID As Integer = NewSpreader(1)
        ' example.com has its own header file in the header folder; the other domain gets the default.
        Dim first As String = "first" & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.com", second As String = Db.NewEmail("second")
        ' Two recipients: first gets the header file of its domain and second gets the default
        ' header.
        Dim campaignID As Integer = NewCampaign(userID, schedule, News, first, second)

        Assert.Equal("Complete sending campaigns.", Run(schedule))
        Assert.Equal(2, SentRows(campaignID, 1))
        ' After the first run both sends are recorded, but the campaign stays Sending until a
        ' later run finds nothing left.
        Assert.Equal(Sending, Status(campaignID))
        For Each email As String In New String() {first, second}
            ' i is the recipient's position in the emails passed to NewCampaign, so it picks the
            ' expected Name0 or Name1.
            Dim subID As Integer = SubscriberID(email), i As Integer = If(email = first, 0, 1)
            Dim mail As MimeKit.MimeMessage = Mailbox.Latest(email)
            Assert.NotNull(mail)
            Assert.Equal("News for Name" & i, mail.Subject)
            Assert.Contains("Hello Name" & i, mail.HtmlBody)
            ' The link is rewritten to the tracking page with the subscriber and campaign ids,
            ' followed by the original host and path without the scheme.
            Assert.Equal(String.Format("http://127.0.0.1:8082/t.aspx/subid/{0}/camid/{1}/example.org/news", subID, campaignID), Mailbox.Link(mail, "t.aspx"))
            Assert.Contains(String.Format("<img src=""http://127.0.0.1:8082/OpenTracking.aspx?subid={0}&camid={1}""", subID, campaignID), mail.HtmlBody)
            Assert.Equal(String.Format("http://127.0.0.1:8081/Unsubscribe.aspx?sub={0}&user={1}&campid={2}&type=h", subID, userID, campaignID), Mailbox.Link(mail, "Unsubscribe.aspx"))
            Assert.Equal(String.Format("http://127.0.0.1:8081/ConfirmReceive.aspx?subid={0}&campid={1}", subID, campaignID), Mailbox.Link(mail, "ConfirmReceive.aspx"))
            Assert.Contains(If(email = first, "To example.com readers", "You receive this mail as a subscriber of"), mail.HtmlBody)
            Assert.Contains("Hello Name" & i, mail.TextBody)
            Assert.Contains("type=p", mail.TextBody)
            ' count_sent is still 0 after the send. The second run is what raises it to 1.
            Assert.Equal(0, CInt(Db.Scalar("SELECT count_sent FROM NewsLetterSystem_Subscriber WHERE subscriber_id = @p0", subID)))
        Next

        ' The next run finds nobody left: the campaign is Sent and the headers are counted.
        Assert.Equal("Complete sending campaigns.", Run(schedule))
        ' Closing the campaign marks it Sent without adding any send rows.
        Assert.Equal(Sent, Status(campaignID))
        Assert.Equal(2, SentRows(campaignID, 1))
        Assert.Equal(1, CInt(Db.Scalar("SELECT count_sent FROM NewsLetterSystem_Subscriber WHERE subscriber_id = @p0", SubscriberID(first))))
        Assert.Equal(1, CInt(Db.Scalar("SELECT count_sent FROM NewsLetterSystem_Subscriber WHERE subscriber_id = @p0", SubscriberID(second))))
    End Sub

    <Fact>
    Public Sub ATrialUsersCampaignSendsOneBatchOf100AndIsClosed()
        Dim schedule As Date = New Date(2001, 1, 1).AddMinutes(New Random().Next(1, 500000))
        ' An upper bound of 100 gives 101 addresses, indexes 0 through 100.
        Dim emails(100) As String
        For i As Integer = 0 To 100
            emails(i) = Db.NewEmail("trial" & i & "-")
        Next
        Dim campaignID As Integer = NewCampaign(NewSpreader(4), schedule, News, emails)

        Run(schedule)
        ' One run sends exactly 100 and closes the campaign at once, even though one subscriber
        ' remains.
        Assert.Equal(100, SentRows(campaignID, 1))
        Assert.Equal(Sent, Status(campaignID))
        Assert.NotNull(Mailbox.Latest(emails(99)))
        ' The 101st subscriber gets no send row at all, not even a failed one.
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM NewsLetterSystem_CampaignCategorySubscriber WHERE subscriber_id = @p0", SubscriberID(emails(100)))))
    End Sub

    <Fact>
    Public Sub ASendTheSmtpServerRefusesIsLoggedAsFailed()
        Dim schedule As Date = New Date(2001, 1, 1).AddMinutes(New Random().Next(1, 500000))
        ' A server group of its own whose one server is a closed port.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ' Port 0 asks the system for a free port. Stopping the listener leaves a port that refuses
        ' connections.
        listener.Start()
        Dim closedPort As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        ' A random group number keeps this server row apart from the groups other campaigns use.
        Dim group As Integer = New Random().Next(1000, 1000000)
        Db.Scalar("INSERT INTO Spread_Server (Host_addr, Login_name, Pwd, Port, SMTP_Auth, ServerGroup) VALUES ('127.0.0.1', '', '', @p0, 0, @p1)", closedPort, group)
        Try
            Dim userID As Integer = NewSpreader(1)
            ' The user's ServerGroup routes its sends to the closed-port server.
            Db.Scalar("UPDATE Users SET ServerGroup = @p0 WHERE UserID = @p1", group, userID)
            Dim email As String = Db.NewEmail("refused")
            Dim campaignID As Integer = NewCampaign(userID, schedule, News, email)

            Run(schedule)
            ' The refused send is stored as a -1 row, and no row is stored as sent.
            Assert.Equal(1, SentRows(campaignID, -1))
            Assert.Equal(0, SentRows(campaignID, 1))
            Run(schedule)
            ' A run with only failed sends left still closes the campaign as Sent, without
            ' counting the send for the subscriber.
            Assert.Equal(Sent, Status(campaignID))
            Assert.Equal(0, CInt(Db.Scalar("SELECT count_sent FROM NewsLetterSystem_Subscriber WHERE subscriber_id = @p0", SubscriberID(email))))
        Finally
            ' Removes the server row even when an assert fails, so later runs do not meet the
            ' closed port.
            Db.Scalar("DELETE FROM Spread_Server WHERE ServerGroup = @p0", group)
        End Try
    End Sub
End Class
