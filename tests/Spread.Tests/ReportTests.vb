Imports System.IO
Imports System.Text.RegularExpressions

' One campaign of a new spreader, made by the programs that make report rows: the engine sends
' it to three subscribers; the first opens the mail and clicks its link on the tracking site,
' the second unsubscribes through the mail's link on the subscription site, the third bounces
' (the helper reads the bounce from the POP3 box); a second engine run closes the campaign and
' builds its sent report.
Public Class ReportRun
    ''' <summary>
    ''' Owner is signed in as the campaign's spreader. Other is a second, unrelated spreader, used
    ''' to show that the reports refuse a campaign that is not its own.
    ''' </summary>
    Public ReadOnly Owner, Other As Browser
    Public ReadOnly OwnerEmail As String
    ''' <summary>
    ''' These are read once by the constructor and shared by every ReportTests fact.
    ''' </summary>
    Public ReadOnly Campaign, Link, OpenerID, LeaverID, BouncerID As Integer
    Public ReadOnly Opener, Leaver, Bouncer As String

    Public Sub New()
        ' A random offset of up to 500000 minutes from a fixed base makes the schedule time differ
        ' between runs; both engine runs use this same value.
        Dim schedule As Date = New Date(2001, 1, 1).AddMinutes(New Random().Next(1, 500000))
        ' Returns the new spreader's UserID, which is used here to look up the sign-in address.
        Dim userID As Integer = EngineTests.NewSpreader(1)
        OwnerEmail = CStr(Db.Scalar("SELECT Email FROM Users WHERE UserID = @p0", userID))
        Opener = Db.NewEmail("opener") : Leaver = Db.NewEmail("leaver") : Bouncer = Db.NewEmail("bouncer")
        ' The three subscribers are added in the order opener, leaver, bouncer, and their IDs are
        ' looked up by address just below.
        Campaign = EngineTests.NewCampaign(userID, schedule, EngineTests.News, Opener, Leaver, Bouncer)
        OpenerID = SubscriberID(Opener) : LeaverID = SubscriberID(Leaver) : BouncerID = SubscriberID(Bouncer)
        ' The first engine run sends the mail that Mailbox.Latest then reads for each of the three
        ' addresses.
        EngineTests.Run(schedule)

        Dim web As New Browser()
        ' Latest polls for about 20 seconds and returns Nothing if no mail arrives, in which case
        ' the link lookups below fail.
        Dim mail As MimeKit.MimeMessage = Mailbox.Latest(Opener)
        ' follow False stops at the tracking page's own response, so reaching it is enough to
        ' count the click.
        web.Send(Mailbox.Link(mail, "t.aspx"), Nothing, False)
        ' The open is recorded by requesting the tracking address found in the HTML body; the
        ' pattern stops at the closing quote of the attribute.
        web.Send(Regex.Match(mail.HtmlBody, "http://127.0.0.1:8082/OpenTracking.aspx[^""]*").Value, Nothing, False)
        ' ExecuteScalar returns the first row's link_id, which Clicks and the refusal test use for
        ' the per-link page.
        Link = CInt(Db.Scalar("SELECT link_id FROM NewsLetterSystem_URLTracking WHERE campaign_id = @p0", Campaign))
        web.GetPage(Mailbox.Link(Mailbox.Latest(Leaver), "Unsubscribe.aspx"))
        ' The bounce quotes the bouncer's own sent mail, so its headers carry the engine's real
        ' IDs.
        RunHelperWithBounce(Mailbox.Latest(Bouncer))

        ' This second run must follow the click, open, unsubscribe and bounce so that the report
        ' counts them.
        EngineTests.Run(schedule)
        Owner = Browser.SignedIn(OwnerEmail, "pw")
        ' A second new spreader signs in with the same password as the owner; that spreader owns
        ' none of this run's campaigns.
        Other = Browser.SignedIn(CStr(Db.Scalar("SELECT Email FROM Users WHERE UserID = @p0", EngineTests.NewSpreader(1))), "pw")
    End Sub

    Private Shared Function SubscriberID(ByVal email As String) As Integer
        Return CInt(Db.Scalar("SELECT subscriber_id FROM NewsLetterSystem_Subscriber WHERE subscriber_email = @p0", email))
    End Function

    ' A hard bounce quoting the headers of the engine's mail, read by one run of the helper.
    Private Sub RunHelperWithBounce(ByVal sent As MimeKit.MimeMessage)
        ' Copies every header of the sent mail as "Field: Value", so whatever IDs the engine wrote
        ' travel in the rfc822-headers part.
        Dim headers As String = String.Join(vbLf, sent.Headers.Select(Function(h) h.Field & ": " & h.Value))
        Dim bounce As String = "From: MAILER-DAEMON@mx.example" & vbLf & "To: bounce@spread.local" & vbLf &
            "Subject: Undelivered Mail Returned to Sender" & vbLf &
            "Date: " & Date.UtcNow.AddMinutes(-1).ToString("ddd, dd MMM yyyy HH:mm:ss +0000", Globalization.CultureInfo.InvariantCulture) & vbLf &
            "MIME-Version: 1.0" & vbLf & "Content-Type: multipart/report; report-type=delivery-status; boundary=""r1""" & vbLf & vbLf &
            "--r1" & vbLf & "Content-Type: text/plain" & vbLf & vbLf & "Your message could not be delivered." & vbLf &
            "--r1" & vbLf & "Content-Type: message/delivery-status" & vbLf & vbLf & "Reporting-MTA: dns; mx.example" & vbLf & vbLf &
            "Final-Recipient: rfc822; " & Bouncer & vbLf & "Action: failed" & vbLf & "Status: 5.1.1" & vbLf & "Diagnostic-Code: smtp; 550 5.1.1 No such user" & vbLf &
            "--r1" & vbLf & "Content-Type: text/rfc822-headers" & vbLf & vbLf & headers & vbLf & "--r1--" & vbLf
        ' This is the same maildir layout that HelperRun.Boxes uses.
        Dim box As String = Path.Combine(If(Environment.GetEnvironmentVariable("SPREAD_RUN"), "/tmp/spread-run"), "pop3", "bounce")
        ' The ".reporttest" suffix and the GUID keep this file apart from HelperRun's
        ' ".helpertest" files and from other runs.
        Dim name As String = "report" & Guid.NewGuid().ToString("N") & ".reporttest"
        File.WriteAllText(Path.Combine(box, "new", name), bounce)
        Try
            Dim root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))
            Using helper As Diagnostics.Process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", Path.Combine(root, "src/SpreadHelper/bin/Debug/net48/SpreadHelper.exe")) With {.UseShellExecute = False})
                helper.WaitForExit(120000)
            End Using
        Finally
            ' The Finally clause removes the file whether or not the helper run succeeded.
            ' Searching all folders for name & "*" also finds it in "cur" or under any suffix
            ' added after the name.
            For Each f As String In Directory.GetFiles(box, name & "*", SearchOption.AllDirectories)
                File.Delete(f)
            Next
        End Try
    End Sub
End Class

' The campaign reports of the admin site, through the site.
Public Class ReportTests
    Implements IClassFixture(Of ReportRun)

    Private ReadOnly run As ReportRun

    Public Sub New(ByVal run As ReportRun)
        Me.run = run
    End Sub

    ' The cells of the table row that holds the text.
    Private Shared Function Row(ByVal html As String, ByVal text As String) As String()
        ' Singleline lets a row span lines; the lazy match ends each row at its first "</tr>".
        For Each tr As Match In Regex.Matches(html, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline)
            ' The text may appear anywhere in the row, markup included, and the first matching row
            ' wins.
            If tr.Value.Contains(text) Then
                ' Tags inside each cell are stripped and the text trimmed, so a link cell gives
                ' just its visible text.
                Return Regex.Matches(tr.Groups(1).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match)() _
                    .Select(Function(m) Regex.Replace(m.Groups(1).Value, "<[^>]+>", "").Trim()).ToArray()
            End If
        Next
        ' Returns Nothing when no row holds the text; the AllSent fact relies on this to show a
        ' filtered-out campaign.
        Return Nothing
    End Function

    ' The absolute address of the page's first link whose address contains the part.
    Private Shared Function Href(ByVal b As Browser, ByVal part As String) As String
        ' The part is escaped, so dots and question marks match literally, and the first such href
        ' in the page is taken.
        Dim m As Match = Regex.Match(b.Html, "href=""([^""]*" & Regex.Escape(part) & "[^""]*)""")
        ' HtmlDecode turns "&amp;" back into "&" before the address is resolved against the
        ' current page. A miss gives "", so Assert.Equal fails on a value instead of an exception.
        Return If(m.Success, New Uri(New Uri(b.Url), Net.WebUtility.HtmlDecode(m.Groups(1).Value)).ToString(), "")
    End Function

    ' The four report tabs, or the overview's links, lead to the reports of the campaign.
    Private Sub AssertReportLinks(ByVal b As Browser)
        For Each page As String In {"Campaign/Report/CampaignRawDetail.aspx", "DesktopModules/Spread/CampaignOpenDetail.aspx",
                                    "DesktopModules/Spread/CampaignTrackingDetail.aspx", "DesktopModules/Spread/CampaignTrackingBounce.aspx"}
            ' The link is found by file name and campid alone, so the check holds whether the page
            ' links with a relative or an absolute path.
            Assert.Equal(Browser.Admin & page & "?campid=" & run.Campaign, Href(b, IO.Path.GetFileName(page) & "?campid=" & run.Campaign))
        Next
    End Sub

    <Fact>
    Public Sub Overview_ShowsTheFiguresOfTheCampaign_WithLinksToItsReports()
        Dim html As String = run.Owner.GetPage(Browser.Admin & "campaignreport.aspx")
        Dim name As String = CStr(Db.Scalar("SELECT campaign_name FROM NewsLetterSystem_EmailCampaign WHERE campaign_id = @p0", run.Campaign))
        Dim cells As String() = Row(html, name)
        Assert.NotNull(cells)
        ' Column 2 is left unchecked. With three subscribers the expected figures are 3 and 0,
        ' then 1 three times.
        Assert.Equal({name, "Sent", "3", "0", "1", "1", "1"}, {cells(0), cells(1), cells(3), cells(4), cells(5), cells(6), cells(7)})
        AssertReportLinks(run.Owner)
        ' Another spreader does not see it; a visitor is sent to sign in.
        Assert.DoesNotContain(name, run.Other.GetPage(Browser.Admin & "campaignreport.aspx"))
        Dim visitor As New Browser()
        visitor.GetPage(Browser.Admin & "campaignreport.aspx")
        ' GetPage follows the redirect, so Url ends on the sign-in page.
        Assert.Contains("desktopDefault.aspx", visitor.Url)
        Assert.DoesNotContain(name, visitor.Html)
    End Sub

    <Fact>
    Public Sub Clicks_PerLink_AndWhoClickedALink()
        Dim html As String = run.Owner.GetPage(Browser.Admin & "DesktopModules/Spread/CampaignTrackingDetail.aspx?campid=" & run.Campaign)
        ' The opener's single click gives 1 in both checked cells of the row for the tracked link.
        Dim cells As String() = Row(html, "example.org/news")
        Assert.Equal({"1", "1"}, {cells(1), cells(2)})
        AssertReportLinks(run.Owner)
        Dim link As String = Href(run.Owner, "campaigntracking-urlsub.aspx")
        Assert.Equal(Browser.Admin & "DesktopModules/Spread/campaigntracking-urlsub.aspx?lid=" & run.Link, link)

        ' The per-link page lists who clicked, so the opener appears and the leaver, who never
        ' clicked, does not.
        html = run.Owner.GetPage(link)
        Assert.Equal(Browser.Admin & "Management/Subscription/SubscriberDetail.aspx?sub_id=" & run.OpenerID, Href(run.Owner, "SubscriberDetail.aspx"))
        Assert.Contains(run.Opener, html)
        Assert.DoesNotContain(run.Leaver, html)
    End Sub

    <Fact>
    Public Sub Opens_ListWhoOpenedTheMail()
        Dim html As String = run.Owner.GetPage(Browser.Admin & "DesktopModules/Spread/CampaignOpenDetail.aspx?campid=" & run.Campaign)
        ' Cell 1 of the opener's row is the open count from the one tracking request.
        Assert.Equal("1", Row(html, run.Opener)(1))
        Assert.Equal(Browser.Admin & "Management/Subscription/SubscriberDetail.aspx?sub_id=" & run.OpenerID, Href(run.Owner, "SubscriberDetail.aspx"))
        Assert.DoesNotContain(run.Leaver, html)
        Assert.DoesNotContain(run.Bouncer, html)
    End Sub

    <Fact>
    Public Sub Bounces_ListTheBouncedAddresses_AndTheRowsPerPageListWritesNothingStray()
        ' Only the bouncer should appear here, since the opener's mail was delivered.
        Dim html As String = run.Owner.GetPage(Browser.Admin & "DesktopModules/Spread/CampaignTrackingBounce.aspx?campid=" & run.Campaign)
        ' Cell 1 holds the Status code and cell 2 the diagnostic text from the report that
        ' RunHelperWithBounce wrote.
        Assert.Equal("5.1.1", Row(html, run.Bouncer)(1))
        Assert.Contains("No such user", Row(html, run.Bouncer)(2))
        Assert.DoesNotContain(run.Opener, html)
        ' Changing rows per page posts back. StartsWith then checks that nothing is written before
        ' the page's own markup.
        run.Owner.PostEvent("ddlRecord", "", "ddlRecord", "20")
        Assert.Contains(run.Bouncer, run.Owner.Html)
        Assert.StartsWith("<html>", run.Owner.Html)
    End Sub

    <Fact>
    Public Sub Sent_ListsTheMailsOfTheCampaign_WithTheReportTabs()
        Dim html As String = run.Owner.GetPage(Browser.Admin & "Campaign/Report/CampaignRawDetail.aspx?campid=" & run.Campaign)
        For Each email As String In {run.Opener, run.Leaver, run.Bouncer}
            ' Cell 2 is 1 for each address, since the engine sent each of them one mail.
            Assert.Equal("1", Row(html, email)(2))
        Next
        AssertReportLinks(run.Owner)
    End Sub

    <Fact>
    Public Sub AnotherUsersCampaign_IsRefusedOnEveryReport()
        For Each page As String In {"Campaign/Report/CampaignRawDetail.aspx", "DesktopModules/Spread/CampaignOpenDetail.aspx",
                                    "DesktopModules/Spread/CampaignTrackingDetail.aspx", "DesktopModules/Spread/CampaignTrackingBounce.aspx"}
            ' follow False keeps the 302 itself, and its body must not leak the campaign's link
            ' host or any subscriber address.
            Dim html As String = run.Other.Send(Browser.Admin & page & "?campid=" & run.Campaign, Nothing, False)
            Assert.Equal(302, run.Other.Status)
            Assert.Contains("desktopDefault.aspx", run.Other.Location)
            Assert.DoesNotContain("example.org", html)
            For Each email As String In {run.Opener, run.Leaver, run.Bouncer}
                Assert.DoesNotContain(email, html)
            Next
        Next
        ' The per-link page is checked only for not showing the opener, without a status check.
        Assert.DoesNotContain(run.Opener, run.Other.GetPage(Browser.Admin & "DesktopModules/Spread/campaigntracking-urlsub.aspx?lid=" & run.Link))
    End Sub

    <Fact>
    Public Sub AllSent_ShowsEveryUsersCampaignsToAdmins_FilteredByUserAndStatus()
        Dim admin As Browser = Browser.SignedIn("admin@spread.local", "admin")
        admin.GetPage(Browser.Admin & "admin/Report/AllSentReport.aspx")
        ' PostBack resolves each key by name suffix, so short names reach the full dropdown and
        ' button names; status "1" keeps the sent campaign.
        admin.PostBack("ddlfilterUser", run.OwnerEmail, "ddlfilterStatus", "1", "btnFilter", "Filter")
        ' Cells 1, 2 and 4 (user, name, last sent) are left unchecked below.
        Dim cells As String() = Row(admin.Html, run.OwnerEmail)
        ' ID, user, name, status, last sent, sent, failed, opened, clicked, bounced, spam, unsubscribed
        Assert.Equal({CStr(run.Campaign), "Sent", "3", "0", "1", "1", "1", "0", "1"},
                     {cells(0), cells(3), cells(5), cells(6), cells(7), cells(8), cells(9), cells(10), cells(11)})
        ' Filtering on status "2" hides the campaign, so Row finds no row and returns Nothing.
        admin.PostBack("ddlfilterUser", run.OwnerEmail, "ddlfilterStatus", "2", "btnFilter", "Filter")
        Assert.Null(Row(admin.Html, run.OwnerEmail))
        ' The "Any" items add no condition: every user's newest campaigns again.
        admin.PostBack("ddlfilterUser", "", "ddlfilterStatus", "", "btnFilter", "Filter")
        ' The IDs come from rows whose first cell is only digits, in page order.
        Dim ids As Integer() = Regex.Matches(admin.Html, "<tr>\s*<td>(\d+)</td>").Cast(Of Match)().Select(Function(m) CInt(m.Groups(1).Value)).ToArray()
        ' The page shows at most ten rows, so with fewer rows in the view every one of them is
        ' shown.
        Assert.Equal(Math.Min(10, CInt(Db.Scalar("SELECT COUNT(*) FROM Spread_Report_Sent"))), ids.Length)
        ' The newest campaign comes first, so the first row holds the highest campaign_id.
        Assert.Equal(CInt(Db.Scalar("SELECT MAX(campaign_id) FROM Spread_Report_Sent")), ids(0))

        ' A spreader is sent to sign in.
        run.Owner.GetPage(Browser.Admin & "admin/Report/AllSentReport.aspx")
        Assert.Contains("desktopDefault.aspx", run.Owner.Url)
        Assert.DoesNotContain("Spam reports", run.Owner.Html)
    End Sub
End Class
