Imports System.Text.RegularExpressions
Imports Spread.Manager

' The campaign dashboard (Management/Campaign/CampaignMgt.aspx) and the pages it links: view and
' copy, content alone, details, and the one-page editor.
Public Class CampaignDashboardTests
    ''' <summary>
    ''' Every sign-in in this class uses this password. It also has to match the password "pw" that
    ''' EngineTests.NewSpreader encrypts, because two tests here sign in as spreaders made there.
    ''' </summary>
    Private Const Password As String = "pw"
    ''' <summary>
    ''' Dashboard address under Browser.Admin. Tests that follow a redirect check b.Url against the
    ''' tail of this path.
    ''' </summary>
    Private Const Mgt As String = Browser.Admin & "Management/Campaign/CampaignMgt.aspx"

    ' One spreader for the class, made as the campaign-creation tests make theirs.
    Private Shared ReadOnly User As New Lazy(Of CampaignCreationTests.Spreader)(Function() CampaignCreationTests.NewSpreader("Dashboard User"))

    ' A campaign of the user with content, on the user's list.
    Private Shared Function NewCampaign(ByVal name As String, ByVal status As Integer, Optional ByVal created As Date = Nothing) As Integer
        ' A Date parameter left out is Nothing, which is Date's default value. That value becomes
        ' the current time, so the minimum date itself can never be passed as a creation date.
        If created = Nothing Then created = Now
        ' The subject and content are built from the name so later asserts can find them in page
        ' HTML. The creation date is what the dashboard's date filters compare against, as the
        ' backdated campaign in the listing test shows. The status, last, decides which status
        ' filter lists the campaign.
        Dim id As Integer = EmailCampaignM.intAddCampaign(name, User.Value.Email, "Dashboard User", "Subject of " & name, 1, "", "", "<p>Content of " & name & "</p>", "",
            created, Now.AddDays(1), User.Value.UserID, 0, 0, -1, status)
        ' Links the campaign to the shared user's list with status 1. The copy test counts a
        ' status-1 link on the copy, so the copy carries this link over.
        EmailCampaignM.intAddCategory(id, User.Value.ListID, 1, Now)
        Return id
    End Function

    ' The dashboard's row checkbox of a campaign ("" when the row is not shown).
    Private Shared Function Box(ByVal b As Browser, ByVal campaignID As Integer) As String
        ' Captures the name of the input ending in dgCheckbox whose cell is directly followed by a
        ' cell holding exactly this id. The surrounding <td> and </td> keep id 12 from matching
        ' 123. Posting that name with "on" ticks the row. A failed match gives an empty group
        ' value, which the asserts read as "row not listed".
        Return Regex.Match(b.Html, "name=""([^""]*dgCheckbox)""[^>]*/>\s*</td><td>" & campaignID & "</td>").Groups(1).Value
    End Function

    <Fact>
    Public Sub Dashboard_ListsTheUsersCampaigns_FilteredByStatusAndByDate()
        ' Both campaigns are created now and differ only in status (2 and 5). This lets the status
        ' drop-down be checked apart from the date.
        Dim draft As Integer = NewCampaign(CampaignCreationTests.Unique("Draft"), 2), waiting As Integer = NewCampaign(CampaignCreationTests.Unique("Waiting"), 5)
        ' Created at midnight three days back. It falls inside Last 7 Days and the
        ' five-days-to-yesterday range, but outside Today.
        Dim old As Integer = NewCampaign(CampaignCreationTests.Unique("Old"), 2, Today.AddDays(-3))
        Dim b As Browser = Browser.SignedIn(User.Value.Email, Password)
        b.GetPage(Mgt)
        Assert.Contains("Dashboard User", b.Html)
        Assert.Contains("Make a subscription list", b.Html)
        ' Before any filter is posted, the dashboard lists all three campaigns whatever their
        ' status and date.
        For Each id As Integer In {draft, waiting, old}
            Assert.NotEqual("", Box(b, id))
        Next
        Assert.Contains("viewcampaign.aspx?campaign_id=" & draft, b.Html)

        ' Each status entry keeps only campaigns of that status: status 2 under Drafted, status 5
        ' under Waiting.
        b.PostEvent("ddlViewCampaign", "", "ddlViewCampaign", "View Drafted Campaigns")
        Assert.NotEqual("", Box(b, draft))
        Assert.Equal("", Box(b, waiting))
        b.PostEvent("ddlViewCampaign", "", "ddlViewCampaign", "View Waiting Campaigns")
        Assert.Equal("", Box(b, draft))
        Assert.NotEqual("", Box(b, waiting))

        ' The date filter replaces the status one. The draft, hidden under the Waiting filter just
        ' before, is listed again under Today.
        b.PostEvent("ddlDateRange", "", "ddlDateRange", "Today")
        Assert.NotEqual("", Box(b, draft))
        Assert.Equal("", Box(b, old))
        ' Last 7 Days leaves out campaigns created today. The draft disappears while old, three
        ' days back, stays.
        b.PostEvent("ddlDateRange", "", "ddlDateRange", "Last 7 Days")
        Assert.Equal("", Box(b, draft))
        Assert.NotEqual("", Box(b, old))

        ' From five days ago to yesterday, both days included.
        b.PostEvent("rblDateRange", "", "rblDateRange", "SpecificDateRange")
        ' Example: if today is the 10th, f is the 5th and t is the 9th. Old, made on the 7th, is
        ' inside the range, and the draft, made on the 10th, is not.
        Dim f As Date = Today.AddDays(-5), t As Date = Today.AddDays(-1)
        ' Months go as invariant three-letter names and days without a leading zero, so the posted
        ' values match the drop-down items on any machine culture.
        b.PostBack("ddlStartDate", f.Day.ToString(), "ddlStartMonth", f.ToString("MMM", Globalization.CultureInfo.InvariantCulture), "ddlStartYear", f.Year.ToString(),
                   "ddlEndDate", t.Day.ToString(), "ddlEndMonth", t.ToString("MMM", Globalization.CultureInfo.InvariantCulture), "ddlEndYear", t.Year.ToString(), "bSearchByDateRange", "Search")
        Assert.Equal("", Box(b, draft))
        Assert.NotEqual("", Box(b, old))
        ' Today alone.
        b.PostBack("ddlStartDate", Today.Day.ToString(), "ddlStartMonth", Today.ToString("MMM", Globalization.CultureInfo.InvariantCulture), "ddlStartYear", Today.Year.ToString(),
                   "ddlEndDate", Today.Day.ToString(), "ddlEndMonth", Today.ToString("MMM", Globalization.CultureInfo.InvariantCulture), "ddlEndYear", Today.Year.ToString(), "bSearchByDateRange", "Search")
        ' With start and end both today, the end day counts in full. The draft, created after
        ' midnight, is listed, and old is not.
        Assert.NotEqual("", Box(b, draft))
        Assert.Equal("", Box(b, old))
        ' Start (yesterday) is later than end (five days ago), so the page answers with a
        ' validation message instead of a filtered list.
        b.PostBack("ddlStartDate", t.Day.ToString(), "ddlStartMonth", t.ToString("MMM", Globalization.CultureInfo.InvariantCulture), "ddlStartYear", t.Year.ToString(), "ddlEndDate", f.Day.ToString(),
                   "ddlEndMonth", f.ToString("MMM", Globalization.CultureInfo.InvariantCulture), "ddlEndYear", f.Year.ToString(), "bSearchByDateRange", "Search")
        Assert.Contains("The starting date should not larger than the end date.", b.Html)
    End Sub

    <Fact>
    Public Sub Dashboard_PausesResumesDeletesAndRenames()
        ' The waiting campaign goes through pause, resume and delete. The draft one is used for
        ' rename.
        Dim waiting As Integer = NewCampaign(CampaignCreationTests.Unique("Pause"), 5), draft As Integer = NewCampaign(CampaignCreationTests.Unique("Rename"), 2)
        Dim b As Browser = Browser.SignedIn(User.Value.Email, Password)
        b.GetPage(Mgt)
        ' Only the ticked row is posted, so the button acts on that one campaign.
        b.PostBack(Box(b, waiting), "on", "bPause", "Pause")
        Assert.Equal(3, CInt(CampaignCreationTests.Field(waiting, "status_id")))
        ' Without RegexOptions.Singleline, .*? cannot cross a line break. The id cell and the
        ' status cell must therefore sit on one line of the HTML.
        Assert.Matches("<td>" & waiting & "</td>.*?<td>Pause</td>", b.Html)
        b.PostBack(Box(b, waiting), "on", "bResume", "Resume")
        Assert.Equal(5, CInt(CampaignCreationTests.Field(waiting, "status_id")))
        ' Delete stores status 0, and the dashboard no longer lists the campaign, as the empty Box
        ' result that follows shows.
        b.PostBack(Box(b, waiting), "on", "bDelete", "Delete")
        Assert.Equal(0, CInt(CampaignCreationTests.Field(waiting, "status_id")))
        Assert.Equal("", Box(b, waiting))

        ' Rename opens the name step of the campaign.
        Dim name As String = CampaignCreationTests.Unique("Renamed")
        ' Rename sends the browser to the first creation step for the existing campaign id rather
        ' than to a new campaign.
        b.PostBack(Box(b, draft), "on", "bRename", "Rename")
        Assert.EndsWith("Management/Campaign/AddCampaign.aspx?campaign_id=" & draft, b.Url)
        ' Next on that step saves the typed name onto the same campaign row.
        b.PostBack("tbCampaignName", name, "bNext", "Next")
        Assert.Equal(name, CampaignCreationTests.Field(draft, "campaign_name").ToString())
    End Sub

    <Fact>
    Public Sub Dashboard_WithTwentyRowsTheLowerDeleteButtonAlsoAsksFirst()
        ' A spreader of its own, so its dashboard holds exactly these 20 campaigns and none of the
        ' shared user's.
        Dim s As CampaignCreationTests.Spreader = CampaignCreationTests.NewSpreader("Long List")
        For i As Integer = 1 To 20
            ' Status 2 rows with no list attached; the test only needs rows to fill a page.
            EmailCampaignM.intAddCampaign(CampaignCreationTests.Unique("Row"), s.Email, "Long List", "Subject", 1, "", "", "<p>Row</p>", "", Now, Now.AddDays(1), s.UserID, 0, 0, -1, 2)
        Next
        Dim b As Browser = Browser.SignedIn(s.Email, Password)
        b.GetPage(Mgt)
        ' Page size 20 shows all twenty rows, which brings up the lower delete button bDelete2.
        b.PostEvent("ddlRecord", "", "ddlRecord", "20")
        ' The confirm prompt must appear in the onclick of bDelete2 itself, after its name
        ' attribute within the same tag.
        Assert.Matches("name=""[^""]*bDelete2""[^>]*onclick=""return confirm\(", b.Html)
    End Sub

    <Fact>
    Public Sub Dashboard_PausingOrRenamingACampaignAlreadySentIsRefused()
        ' A spreader's campaign sent by the engine (at its own time in the past, as EngineTests do).
        Dim schedule As Date = New Date(2001, 1, 1).AddMinutes(New Random().Next(1, 500000))
        ' Up to 500000 random minutes (about 347 days) give this campaign its own schedule, so the
        ' engine runs below pick it alone.
        Dim userID As Integer = EngineTests.NewSpreader(1)
        Dim sent As Integer = EngineTests.NewCampaign(userID, schedule, EngineTests.News, Db.NewEmail("sub"))
        ' The first run sends and leaves the campaign Sending (4). The second finds nobody left
        ' and marks it Sent (1), as EngineTests' first test shows.
        EngineTests.Run(schedule)
        EngineTests.Run(schedule)
        Assert.Equal(1, CInt(CampaignCreationTests.Field(sent, "status_id")))

        ' EngineTests.NewSpreader returns only the user id, so the email for signing in is read
        ' from Users.
        Dim b As Browser = Browser.SignedIn(Db.Scalar("SELECT Email FROM Users WHERE UserID = @p0", userID).ToString(), Password)
        b.GetPage(Mgt)
        Assert.DoesNotContain("Make a subscription list", b.Html)
        ' Pausing a sent campaign leaves its status at 1, and its row still shows Sent.
        b.PostBack(Box(b, sent), "on", "bPause", "Pause")
        Assert.Equal(1, CInt(CampaignCreationTests.Field(sent, "status_id")))
        Assert.Matches("<td>" & sent & "</td>.*?<td>Sent</td>", b.Html)
        ' Rename of a sent campaign shows an error and stays on the dashboard instead of opening
        ' the name step.
        b.PostBack(Box(b, sent), "on", "bRename", "Rename")
        Assert.Contains("* Cannot rename sent campaign.", b.Html)
        Assert.EndsWith("CampaignMgt.aspx", b.Url)
    End Sub

    <Fact>
    Public Sub ViewCampaign_ShowsItAndCopiesItUnderTheTypedName()
        Dim name As String = CampaignCreationTests.Unique("View")
        ' Status 2, the same status the copy is checked for below.
        Dim id As Integer = NewCampaign(name, 2)
        Dim b As Browser = Browser.SignedIn(User.Value.Email, Password)
        b.GetPage(Browser.Admin & "DesktopModules/Spread/viewcampaign.aspx?campaign_id=" & id)
        Assert.Contains("Subject of " & name, b.Html)
        ' Replacing &gt; first lets the check pass whether the page encodes > or not. The &lt;
        ' proves the content is shown as encoded text.
        Assert.Contains("&lt;p>Content of " & name, b.Html.Replace("&gt;", ">"))
        ' The copy-name box is prefilled with the source name plus " (1)".
        Assert.Contains("value=""" & name & " (1)""", b.Html)

        Dim copy As String = CampaignCreationTests.Unique("Copy")
        ' Copy makes a new campaign under the typed name and redirects to its content step. The id
        ' is read from the end of that address.
        b.PostBack("TCampaignName", copy, "create", "Copy")
        Dim m As Match = Regex.Match(b.Url, "AddCampaignContent\.aspx\?campaign_id=(\d+)$")
        Assert.True(m.Success, b.Url)
        Dim copyID As Integer = CInt(m.Groups(1).Value)
        Assert.Equal(copy, CampaignCreationTests.Field(copyID, "campaign_name").ToString())
        ' The copy takes over the content verbatim, starts at status 2, and gets one status-1 list
        ' link.
        Assert.Equal("<p>Content of " & name & "</p>", CampaignCreationTests.Field(copyID, "campaign_content").ToString())
        Assert.Equal(2, CInt(CampaignCreationTests.Field(copyID, "status_id")))
        Assert.Equal(1, CInt(Db.Scalar("SELECT COUNT(*) FROM NewsLetterSystem_CampaignCategory WHERE campaign_id = @p0 AND status_id = 1", copyID)))

        ' A name in use is refused.
        b.GetPage(Browser.Admin & "DesktopModules/Spread/viewcampaign.aspx?campaign_id=" & id)
        ' Posting the same name a second time, from a fresh load of the source campaign, is
        ' refused with a message.
        b.PostBack("TCampaignName", copy, "create", "Copy")
        Assert.Contains("* This name has already been used.", b.Html)
    End Sub

    <Fact>
    Public Sub ContentAndDetails_ShowOneCampaign()
        Dim name As String = CampaignCreationTests.Unique("Detail")
        Dim id As Integer = NewCampaign(name, 5)
        Dim b As Browser = Browser.SignedIn(User.Value.Email, Password)
        b.GetPage(Browser.Admin & "DesktopModules/Spread/CampaignContent.aspx?campaign_id=" & id)
        ' CampaignContent.aspx returns the stored content itself at the very start of the
        ' response.
        Assert.StartsWith("<p>Content of " & name & "</p>", b.Html)
        ' A visitor is sent to sign in.
        Dim visitor As New Browser()
        ' False keeps the redirect from being followed, so the 302 answer itself can be checked,
        ' and its body must not leak the content.
        visitor.Send(Browser.Admin & "DesktopModules/Spread/CampaignContent.aspx?campaign_id=" & id, Nothing, False)
        Assert.Equal(302, visitor.Status)
        Assert.DoesNotContain("Content of " & name, visitor.Html)

        ' The detail page sits at the admin root and shows the name as a heading and the status as
        ' text: Waiting for status 5.
        b.GetPage(Browser.Admin & "EmailCampaignDetail.aspx?campaign_id=" & id)
        Assert.Contains("<h2>" & name & "</h2>", b.Html)
        Assert.Contains("Subject of " & name, b.Html)
        Assert.Contains("Waiting", b.Html)
        ' Without a campaign it goes back to the dashboard.
        b.GetPage(Browser.Admin & "EmailCampaignDetail.aspx")
        ' Without a campaign_id, the detail page redirects to the dashboard.
        Assert.EndsWith("Management/Campaign/CampaignMgt.aspx", b.Url)
    End Sub

    <Fact>
    Public Sub EditCampaign_ChangesContentRecipientsAndScheduleOnOnePage()
        Dim id As Integer = NewCampaign(CampaignCreationTests.Unique("Edit"), 2)
        ' Sets the list link to status 0. Adding the list on the edit page then has to turn it
        ' back to 1, which the assert below checks.
        EmailCampaignM.intUpdateCampaignCategoryStatus(id, User.Value.ListID, 0, Now)
        Dim page As String = Browser.Admin & "Campaign/EditCampaign.aspx?campaign_id=" & id
        Dim b As Browser = Browser.SignedIn(User.Value.Email, Password)
        b.GetPage(page)
        ' A button inside a user control posts under the control id joined to the button id with
        ' $.
        b.PostBack("tbSubject", "Edited subject", "tbContent", "<p>Edited</p>", "AddCampaign_Content1$bSave", "Save")
        Assert.Contains("The content is saved.", b.Html)
        Assert.Equal("Edited subject", CampaignCreationTests.Field(id, "campaign_subject").ToString())
        Assert.Equal("<p>Edited</p>", CampaignCreationTests.Field(id, "campaign_content").ToString())

        ' The grid of all the user's lists has no whitespace between the input and the next cell,
        ' unlike the dashboard grid matched by Box.
        Dim list As String = Regex.Match(b.Html, "name=""([^""]*dgAllCheckbox)""[^>]*/></td><td>" & User.Value.ListID & "</td>").Groups(1).Value
        ' Adding the ticked list sets the campaign's link to that list back to status 1.
        b.PostBack(list, "on", "bAdd", "Add")
        Assert.Equal(1, CInt(Db.Scalar("SELECT status_id FROM NewsLetterSystem_CampaignCategory WHERE campaign_id = @p0 AND category_id = @p1", id, User.Value.ListID)))
        ' Send with Tomorrow chosen moves the campaign to status 5 and shows a confirmation on the
        ' same page.
        b.PostBack("ddlWhen", "Tomorrow", "bSend", "Send")
        Assert.Contains("The campaign is ready to send.", b.Html)
        Assert.Equal(5, CInt(CampaignCreationTests.Field(id, "status_id")))

        ' The recipients' Next goes on to the schedule page.
        b.GetPage(page)
        ' Only the Next button is posted. The recipients step redirects to the schedule step of
        ' the same campaign.
        b.PostBack("EditCampaign_Who1$bNext", "Next")
        Assert.EndsWith("Management/Campaign/AddCampaignWhen.aspx?campaign_id=" & id, b.Url)
    End Sub

    <Fact>
    Public Sub EditCampaign_AnExpiredUserIsSentToThePaymentPage()
        ' Spreader status 2. This test expects Send from such a user to end on the payment page.
        Dim userID As Integer = EngineTests.NewSpreader(2)
        Dim email As String = Db.Scalar("SELECT Email FROM Users WHERE UserID = @p0", userID).ToString()
        Dim id As Integer = EngineTests.NewCampaign(userID, Now.AddDays(1), EngineTests.News, Db.NewEmail("sub"))
        ' EngineTests.NewCampaign makes the campaign waiting (5). Setting it back to 2 lets the
        ' last assert show that the refused Send changed nothing.
        EmailCampaignM.intUpdateCampaignStatus(id, 2)
        Dim b As Browser = Browser.SignedIn(email, Password)
        b.GetPage(Browser.Admin & "Campaign/EditCampaign.aspx?campaign_id=" & id)
        b.PostBack("ddlWhen", "Tomorrow", "bSend", "Send")
        Assert.EndsWith("DesktopModules/Spread/SpreadPayment.aspx", b.Url)
        Assert.Contains("Monthly fee by peak subscribers", b.Html)
        ' The redirect to payment happens before the status is touched, so the campaign stays at
        ' 2.
        Assert.Equal(2, CInt(CampaignCreationTests.Field(id, "status_id")))
    End Sub
End Class
