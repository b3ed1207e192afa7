Imports System.IO
Imports System.Text.RegularExpressions
Imports Spread.Manager

' A user takes a campaign step by step through the admin site: name, template, content (and
' preview), recipients, schedule.
Public Class CampaignCreationTests
    ''' <summary>
    ''' Every user this class signs up uses this password.
    ''' </summary>
    Private Const Password As String = "pw"

    ' One spreader for the class: signed up on the site, e-mail verified, and a subscription list
    ' with two subscribers (made through the Manager classes).
    Friend Class Spreader
        ''' <summary>
        ''' The account's address, its user id and the id of its subscription list.
        ''' </summary>
        Public Email As String, UserID As Integer, ListID As Integer
    End Class
    ''' <summary>
    ''' The first use of User.Value builds the spreader; every later use in the class shares it, and
    ''' Lazy's default mode builds it only once even when tests run at the same time.
    ''' </summary>
    Private Shared ReadOnly User As New Lazy(Of Spreader)(Function() NewSpreader("Campaign User"))

    Private Shared Function SignUp(ByVal email As String, Optional ByVal name As String = "Campaign User") As Integer
        Dim b As New Browser()
        b.SignUp(name, email, Password)
        ' The new user's id is looked up through UserM by the address just signed up.
        Return UserM.intGetUserID(email)
    End Function

    Friend Shared Function NewSpreader(ByVal name As String) As Spreader
        Dim s As New Spreader()
        s.Email = Db.NewEmail("campaign")
        s.UserID = SignUp(s.Email, name)
        ' The address is verified through UserM instead of the mailed link, since making a
        ' campaign needs a verified address.
        UserM.intVerifyEmail(s.UserID, s.Email)
        ' The list gets a unique name, so lists from other runs or spreaders do not clash with it.
        s.ListID = CategoryM.intAddCategory(Unique("List"), 0, s.UserID, "", 1)
        For Each address As String In {Db.NewEmail("sub"), Db.NewEmail("sub")}
            ' Each subscriber is added for the user and then joined to the list, which gives the
            ' list its two subscribers.
            CategoryM.intAddSubscriber(s.ListID, SubscriberM.intAddSubscriber(address, 1, s.UserID), Now, 1)
        Next
        Return s
    End Function

    Friend Shared Function Unique(ByVal prefix As String) As String
        ' Eight hex characters of a new GUID follow the prefix, so "List" gives a name like List
        ' followed by 8 characters.
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Friend Shared Function Field(ByVal campaignID As Integer, ByVal column As String) As Object
        ' column is put into the SQL as text and must be a column name; the campaign id goes in as
        ' a parameter.
        Return Db.Scalar("SELECT " & column & " FROM NewsLetterSystem_EmailCampaign WHERE campaign_id = @p0", campaignID)
    End Function

    ' Step 1 through the site; returns the new campaign's id (the template step's query string).
    Private Shared Function NewCampaign(ByVal b As Browser, ByVal name As String) As Integer
        b.GetPage(Browser.Admin & "Management/Campaign/AddCampaign.aspx")
        ' The sender list is set to the shared spreader's verified address.
        b.PostBack("tbCampaignName", name, "ddlEmail", User.Value.Email, "bNext", "Next")
        ' The regex must match to the URL's end; if the page did not move on to the template step
        ' the capture is "", and CInt("") throws.
        Return CInt(Regex.Match(b.Url, "AddCampaignTemplate\.aspx\?campaign_id=(\d+)$").Groups(1).Value)
    End Function

    ' A campaign with content and the user's list, through the Manager classes.
    Private Shared Function ReadyCampaign(ByVal b As Browser) As Integer
        Dim id As Integer = NewCampaign(b, Unique("Ready"))
        ' Content with a [FIRSTNAME] field, subject "News" and language "en" is written through
        ' the Manager class, skipping the template and content pages.
        EmailCampaignM.intUpdateCampaignContent(id, User.Value.Email, "Campaign User", "News", 1, "", "", "<p>Hello [FIRSTNAME]</p>", "", Now, "en")
        ' The spreader's list is joined with status 1, the status the Who page gives an added
        ' list.
        EmailCampaignM.intAddCategory(id, User.Value.ListID, 1, Now)
        Return id
    End Function

    <Fact>
    Public Sub Name_ANewCampaignIsADraftFromAVerifiedSender_AndItsOwnerRenamesIt()
        Dim b As Browser = Browser.SignedIn(User.Value.Email, Password)
        Dim name As String = Unique("Camp")
        Dim id As Integer = NewCampaign(b, name)
        ' The URL is the message if the id is not positive.
        Assert.True(id > 0, b.Url)
        Assert.Equal(name, Field(id, "campaign_name").ToString())
        Assert.Equal(User.Value.Email, Field(id, "campaign_email").ToString())
        Assert.Equal("Campaign User", Field(id, "campaign_from").ToString())
        ' A new campaign starts at status 2, the draft status.
        Assert.Equal(2, CInt(Field(id, "status_id")))
        Assert.Equal(User.Value.UserID, CInt(Field(id, "user_id")))

        b.GetPage(Browser.Admin & "Management/Campaign/AddCampaign.aspx?campaign_id=" & id)
        Assert.Contains("value=""" & name & """", b.Html)
        ' Posting from the page opened with the campaign id renames the same campaign instead of
        ' making a new one.
        b.PostBack("tbCampaignName", name & " renamed", "bNext", "Next")
        Assert.EndsWith("AddCampaignTemplate.aspx?campaign_id=" & id, b.Url)
        Assert.Equal(name & " renamed", Field(id, "campaign_name").ToString())

        ' A user without a verified e-mail cannot make one, nor open another user's campaign.
        Dim other As String = Db.NewEmail("unverified")
        ' The sign-up leaves this user's address unverified.
        SignUp(other)
        Dim o As Browser = Browser.SignedIn(other, Password)
        o.GetPage(Browser.Admin & "Management/Campaign/AddCampaign.aspx")
        Assert.Contains("Please verify an e-mail address first", o.Html)
        Assert.Matches("name=""[^""]*bNext""[^>]*disabled", o.Html)
        o.GetPage(Browser.Admin & "Management/Campaign/AddCampaign.aspx?campaign_id=" & id)
        ' Opening another user's campaign ends on the home page.
        Assert.Contains("desktopDefault.aspx", o.Url)
    End Sub

    <Fact>
    Public Sub Name_AlreadyUsedIsRefused()
        Dim b As Browser = Browser.SignedIn(User.Value.Email, Password)
        Dim name As String = Unique("Twice")
        NewCampaign(b, name)
        b.GetPage(Browser.Admin & "Management/Campaign/AddCampaign.aspx")
        b.PostBack("tbCampaignName", name, "bNext", "Next")
        Assert.Contains("This name has already been used.", b.Html)
        ' Only the first campaign with the name was stored.
        Assert.Equal(1, CInt(Db.Scalar("SELECT COUNT(*) FROM NewsLetterSystem_EmailCampaign WHERE campaign_name = @p0", name)))
    End Sub

    <Fact>
    Public Sub Template_ChosenInItsCategoryBecomesTheContent()
        ' A template in its own category, with its source file in the site's Template folder.
        Dim category As String = Unique("TplCat"), template As String = Unique("Tpl")
        TemplateCategoryM.intAddCategory(category, 0)
        ' The category's id is read back by its unique name.
        Dim categoryID As Integer = CInt(Db.Scalar("SELECT tempcat_id FROM NewsLetterSystem_TemplateCategory WHERE category_name = @p0", category))
        Dim templateID As Integer = TemplateM.intAddTemplate(template, "news.html", "", Now, 1, categoryID)
        ' The file goes in web/admin/Template/<template id> next to the test's build folder, under
        ' the file name given to intAddTemplate.
        Dim folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../web/admin/Template", templateID.ToString())
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "news.html"), "<p>From the template</p>")

        Dim b As Browser = Browser.SignedIn(User.Value.Email, Password)
        Dim id As Integer = NewCampaign(b, Unique("Tpl"))
        Assert.Contains("Blank", b.Html)
        ' Takes the postback argument of the tree link whose text is the category name; &#39; is
        ' the encoded quote around it.
        Dim node As String = Regex.Match(b.Html, "(sel\|[0-9_]+)&#39;\)""[^>]*>" & category & "<").Groups(1).Value
        b.PostEvent("Tree", node)
        ' Finds the submit button that follows the template's name in the list.
        Dim use As String = Regex.Match(b.Html, template & "<br />\s*<input type=""submit"" name=""([^""]+)""").Groups(1).Value
        b.PostBack(use, "Use")
        ' Using the template leads to the content step with con=new.
        Assert.EndsWith("AddCampaignContent.aspx?campaign_id=" & id & "&con=new", b.Url)
        Assert.Equal(templateID, CInt(Field(id, "template_id")))
        ' The template file's text becomes the campaign content.
        Assert.Equal("<p>From the template</p>", Field(id, "campaign_content").ToString())
        ' The text box shows the content encoded; replacing &gt; makes the check hold whether or
        ' not ">" is encoded.
        Assert.Contains("&lt;p>From the template&lt;/p>", b.Html.Replace("&gt;", ">"))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub Content_IsSavedWithASavedSignature_AndThePreviewShowsIt()
        Dim b As Browser = Browser.SignedIn(User.Value.Email, Password)
        Dim id As Integer = NewCampaign(b, Unique("Content"))
        Dim page As String = Browser.Admin & "Management/Campaign/AddCampaignContent.aspx?campaign_id=" & id
        Dim signature As String = Unique("Sig")
        b.GetPage(page)
        ' The signature is saved under a unique name so it can be chosen from the list again.
        b.PostBack("tbSignature", "<i>The team</i>", "tbSignatureName", signature, "bSaveSignature", "Save signature")
        Assert.Contains("The signature is saved.", b.Html)
        ' On a fresh page the saved signature comes back from the list.
        b.GetPage(page)
        ' Choosing the name in the list posts back and fills the signature box.
        b.PostEvent("ddlSignature", "", "ddlSignature", signature)
        Assert.Contains("&lt;i>The team&lt;/i>", b.Html.Replace("&gt;", ">"))
        b.PostBack("tbSubject", "Hello [FIRSTNAME]", "tbContent", "<p>Dear [FIRSTNAME], from [EMAIL_FROM].</p>[SIGNATURE]",
                   "tbFrom", "The Team", "bNext", "Next")
        Assert.EndsWith("EditCampaignWho.aspx?campaign_id=" & id, b.Url)
        Assert.Equal("Hello [FIRSTNAME]", Field(id, "campaign_subject").ToString())
        Assert.Equal("The Team", Field(id, "campaign_from").ToString())
        ' The signature is stored apart from the content.
        Assert.Equal("<i>The team</i>", Field(id, "campaign_signature").ToString())
        Assert.Contains("[SIGNATURE]", Field(id, "campaign_content").ToString())

        ' The preview URL carries no campaign id; it shows the campaign the session worked on
        ' last.
        b.GetPage(Browser.Admin & "AddCampaign/PreviewCampaign.aspx")
        ' [FIRSTNAME] becomes Alex, [EMAIL_FROM] the sender's address, and [SIGNATURE] the saved
        ' signature.
        Assert.Contains("<p>Dear Alex, from " & User.Value.Email & ".</p><i>The team</i>", b.Html)
        ' A session without a campaign in it (a new sign-in) still gets the page.
        Dim fresh As Browser = Browser.SignedIn(User.Value.Email, Password)
        fresh.GetPage(Browser.Admin & "AddCampaign/PreviewCampaign.aspx")
        Assert.Equal(200, fresh.Status)
    End Sub

    <Fact>
    Public Sub Who_AddsAndRemovesASubscriptionList()
        Dim b As Browser = Browser.SignedIn(User.Value.Email, Password)
        Dim id As Integer = NewCampaign(b, Unique("Who"))
        Dim list As Integer = User.Value.ListID
        ' Reads the list's status for this campaign: 1 when added, 0 when removed.
        Dim status As Func(Of Object) = Function() Db.Scalar("SELECT status_id FROM NewsLetterSystem_CampaignCategory WHERE campaign_id = @p0 AND category_id = @p1", id, list)
        ' Finds the checkbox in the named grid whose row's next cell is the list id.
        Dim box As Func(Of String, String) = Function(grid) Regex.Match(b.Html, "name=""([^""]*" & grid & "[^""]*)""[^>]*/></td><td>" & list & "</td>").Groups(1).Value

        b.GetPage(Browser.Admin & "Management/Campaign/EditCampaignWho.aspx?campaign_id=" & id)
        ' The list's row shows its two subscribers.
        Assert.Contains(">2</td>", b.Html)
        b.PostBack(box("dgAllCheckbox"), "on", "bAdd", "Add")
        Assert.Equal(1, CInt(status()))
        b.PostBack(box("dgCurrentCheckbox"), "on", "BRemove", "Remove")
        ' Removing leaves the row with status 0 instead of deleting it.
        Assert.Equal(0, CInt(status()))
        ' After removal the list is no longer in the current grid, so no checkbox name is found.
        Assert.Equal("", box("dgCurrentCheckbox"))
        b.PostBack(box("dgAllCheckbox"), "on", "bAdd", "Add")
        Assert.Equal(1, CInt(status()))
        b.PostBack("bNext", "Next")
        Assert.EndsWith("AddCampaignWhen.aspx?campaign_id=" & id, b.Url)

        ' Another spreader is sent to sign in and does not see the campaign.
        Dim other As Browser = Browser.SignedIn(NewSpreader("Other User").Email, Password)
        ' With False the redirect is not followed, so the 302 and its body can be checked.
        Dim html As String = other.Send(Browser.Admin & "Management/Campaign/EditCampaignWho.aspx?campaign_id=" & id, Nothing, False)
        Assert.Equal(302, other.Status)
        Assert.DoesNotContain(CStr(Field(id, "campaign_name")), html)
    End Sub

    <Fact>
    Public Sub ANonNumericIdShowsTheErrorEncoded_WithoutTheStackTrace()
        Dim b As Browser = Browser.SignedIn(User.Value.Email, Password)
        For Each page As String In {"Management/Campaign/AddCampaignWhen.aspx?campaign_id=abc", "Management/Campaign/EditCampaignWho.aspx?campaign_id=abc",
                                    "Management/Campaign/AddCampaignTemplate.aspx?campaign_id=abc", "DesktopModules/Spread/viewcampaign.aspx?campaign_id=abc",
                                    "Management/Subscription/AddSubscription.aspx?category_id=abc", "Management/Subscription/SubscriptionDescription.aspx?category_id=abc",
                                    "Management/Subscription/UploadSubscribers.aspx?category_id=abc"}
            b.GetPage(Browser.Admin & page)
            ' The conversion error is shown with its quotes encoded as &quot;.
            Assert.Contains("Conversion from string &quot;abc&quot;", b.Html)
            ' No stack trace frames such as Page_Load or ToInteger reach the page.
            Assert.DoesNotContain("Page_Load", b.Html)
            Assert.DoesNotContain("ToInteger", b.Html)
        Next
    End Sub

    <Fact>
    Public Sub When_SendingSetsTheCampaignWaiting_OnceOrToEachSubscriberAfterHeJoins()
        Dim b As Browser = Browser.SignedIn(User.Value.Email, Password)
        Dim id As Integer = ReadyCampaign(b)
        Dim page As String = Browser.Admin & "Management/Campaign/AddCampaignWhen.aspx?campaign_id=" & id
        b.GetPage(page)
        b.PostBack("ddlWhen", "Tomorrow", "bSend", "Send")
        Assert.Contains("The campaign is ready to send.", b.Html)
        ' Sending puts the campaign at status 5, and -1 means no regular interval.
        Assert.Equal(5, CInt(Field(id, "status_id")))
        Assert.Equal(-1, CInt(Field(id, "regular_interval")))
        ' Tomorrow puts the schedule within an hour either side of 24 hours from now.
        Assert.InRange(CDate(Field(id, "schedule")), Now.AddHours(23), Now.AddHours(25))

        ' Every week after each subscriber joins, then again from a fresh page, then now.
        b.GetPage(page)
        ' RBPreplan with 7 sets a seven-day interval; After an hour schedules about 60 minutes
        ' ahead.
        b.PostBack("ddlWhen", "After an hour", "interval", "RBPreplan", "ddlRegularInterval", "7", "bSend", "Send")
        Assert.Equal(7, CInt(Field(id, "regular_interval")))
        Assert.InRange(CDate(Field(id, "schedule")), Now.AddMinutes(55), Now.AddMinutes(65))
        b.GetPage(page)
        b.PostBack("ddlWhen", "Tomorrow", "bSend", "Send")
        Assert.Contains("The campaign is ready to send.", b.Html)
        ' A post with no interval choice keeps the interval of 7 set before.
        Assert.Equal(7, CInt(Field(id, "regular_interval")))
        b.GetPage(page)
        b.PostBack("ddlWhen", "Now", "interval", "RBOnce", "bSend", "Send")
        Assert.Contains("The campaign is ready to send.", b.Html)
        ' Now schedules within the last two minutes.
        Assert.InRange(CDate(Field(id, "schedule")), Now.AddMinutes(-2), Now)
    End Sub

    <Fact>
    Public Sub When_ADateInThePastIsRefused_AndACampaignWithoutListsStaysADraft()
        Dim b As Browser = Browser.SignedIn(User.Value.Email, Password)
        Dim id As Integer = ReadyCampaign(b)
        b.GetPage(Browser.Admin & "Management/Campaign/AddCampaignWhen.aspx?campaign_id=" & id)
        ' Choosing Customize posts back first, so that the day, month, year and time lists are on
        ' the page.
        b.PostEvent("ddlWhen", "", "ddlWhen", "Customize...")
        ' 1 January of this year at 00:00 is earlier than now, so the date is refused.
        b.PostBack("ddlDay", "1", "ddlMonth", "Jan", "ddlYear", Now.Year.ToString(), "ddlHour", "00", "ddlMin", "00", "bSend", "Send")
        Assert.Contains("You cannot create a campaign with date earlier than now.", b.Html)
        ' The refused date leaves the campaign a draft.
        Assert.Equal(2, CInt(Field(id, "status_id")))

        ' Setting the list's status to 0 through the Manager class leaves the campaign with no
        ' active list.
        EmailCampaignM.intUpdateCampaignCategoryStatus(id, User.Value.ListID, 0, Now)
        b.PostBack("ddlWhen", "Tomorrow", "bSend", "Send")
        ' The message links to the Who page for this campaign.
        Assert.Contains("Please add <a href='/Management/Campaign/EditCampaignWho.aspx?campaign_id=" & id & "'>Subscriptions</a>", b.Html)
        Assert.Equal(2, CInt(Field(id, "status_id")))
    End Sub
End Class
