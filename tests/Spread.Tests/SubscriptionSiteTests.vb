Imports System.Text.RegularExpressions

' The subscription site's jobs (on :8081): subscribe, confirm, unsubscribe, details.
Public Class SubscriptionSiteTests

    ' A new trial spreader signed up on the admin site; returns its UserID.
    Private Shared Function NewSpreader() As Integer
        ' The address is how the user is found again after sign-up, so it must not belong to an
        ' earlier user.
        Dim email As String = Db.NewEmail("spreader")
        Dim b As New Browser()
        ' Only the sign-up matters here; the browser is dropped and the tests on this site need
        ' just the id.
        b.SignUp("Spreader", email, "pw")
        Return CInt(Db.Scalar("SELECT UserID FROM Users WHERE Email = @p0", email))
    End Function

    Private Shared Function NewList(ByVal userID As Integer) As Integer
        ' Six characters of a new Guid keep list names apart for the same spreader; the list is
        ' added through the data layer without the admin pages.
        Return Spread.Data.CategoryDB.intAddCategory("List " & Guid.NewGuid().ToString("N").Substring(0, 6), 0, userID, "", 1)
    End Function

    ' What the admin site's generated sign-up form sends (subscribepage.ascx with SpreadSubscribeTemplate:
    ' method get, user, target, re, redirect, spread_email) to its action SubscribeForm.aspx.
    Private Shared Function SubscribeByGeneratedForm(ByVal b As Browser, ByVal userID As Integer, ByVal listID As Integer, ByVal email As String) As String
        ' The email is escaped so "@" travels as %40; the page the browser ends on is returned and
        ' also left in b.
        Return b.GetPage(Browser.Subscription & "SubscribeForm.aspx?user=" & userID & "&target=" & listID &
                         "&re=&redirect=False&spread_email=" & Uri.EscapeDataString(email))
    End Function

    Private Shared Function SubscriberID(ByVal userID As Integer, ByVal email As String) As Integer
        ' MAX picks the newest subscriber with that address for that user, should there be
        ' several.
        Return CInt(Db.Scalar("SELECT MAX(subscriber_id) FROM NewsLetterSystem_Subscriber WHERE user_id = @p0 AND subscriber_email = @p1", userID, email))
    End Function

    Private Shared Function Status(ByVal subscriberID As Integer) As Integer
        Return CInt(Db.Scalar("SELECT status_id FROM NewsLetterSystem_Subscriber WHERE subscriber_id = @p0", subscriberID))
    End Function

    ' The newest mail to the address whose subject starts so, waiting for it.
    Private Shared Function Mail(ByVal toAddress As String, ByVal subject As String) As MimeKit.MimeMessage
        ' Up to 41 tries 500 ms apart, about 20 seconds; only the latest mail to the address is
        ' looked at, so a later mail with another subject hides a matching one, and Nothing comes
        ' back on timeout.
        For i As Integer = 0 To 40
            Dim m As MimeKit.MimeMessage = Mailbox.Latest(toAddress)
            If m IsNot Nothing AndAlso m.Subject.StartsWith(subject) Then Return m
            Threading.Thread.Sleep(500)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub GeneratedForm_WithDoubleOptInOff_SubscribesAtOnce_AndMailsThankYou()
        Dim userID As Integer = NewSpreader(), listID As Integer = NewList(userID)
        Dim email As String = Db.NewEmail("direct")
        Dim b As New Browser()
        SubscribeByGeneratedForm(b, userID, listID, email)
        Dim subID As Integer = SubscriberID(userID, email)
        Assert.Contains("SubscribeFormDetail.aspx?SubID=" & subID, b.Url)
        ' Both the subscriber row and its link to the list hold status 1.
        Assert.Equal(1, Status(subID))
        Assert.Equal(1, CInt(Db.Scalar("SELECT status_id FROM NewsLetterSystem_CategorySubscriber WHERE category_id = @p0 AND subscriber_id = @p1", listID, subID)))
        Dim thanks As MimeKit.MimeMessage = Mail(email, "Thank you for your subscription")
        Assert.NotNull(thanks)
        ' The thank-you mail's unsubscribe link is checked exactly, with campid=-1 and type=c.
        Assert.Equal("http://127.0.0.1:8081/Unsubscribe.aspx?sub=" & subID & "&user=" & userID & "&campid=-1&type=c", Mailbox.Link(thanks, "Unsubscribe.aspx"))
    End Sub

    <Fact>
    Public Sub GeneratedForm_WithDoubleOptInOn_Pends_AndTheConfirmationLinkActivates()
        Dim userID As Integer = NewSpreader(), listID As Integer = NewList(userID)
        ' Double opt-in is turned on through the data layer before subscribing, so the form pends
        ' instead of subscribing.
        Spread.Data.UserDB.UpdateOption(userID, Spread.Data.UserDB.UserOption.double_opt_in, "1")
        Dim email As String = Db.NewEmail("optin")
        Dim b As New Browser()
        SubscribeByGeneratedForm(b, userID, listID, email)
        Assert.Contains("SuccessfulSubscribe.aspx", b.Url)
        Assert.Contains("please open the link in it to confirm", b.Html)
        Dim subID As Integer = SubscriberID(userID, email)
        ' The pending subscriber holds status 8 until the link in the confirmation mail is opened.
        Assert.Equal(8, Status(subID))

        Dim link As String = Mailbox.Link(Mail(email, "Please confirm"), "ConfirmOptIn.aspx")
        Assert.StartsWith("http://127.0.0.1:8081/ConfirmOptIn.aspx?a=", link)
        b.GetPage(link)
        ' After confirming, the browser lands on the details page with re empty and
        ' type=subscribe.
        Assert.Contains("SubscribeFormDetail.aspx?SubID=" & subID & "&re=&type=subscribe", b.Url)
        Assert.Equal(1, Status(subID))
        Assert.NotNull(Mail(email, "Thank you for your subscription"))

        ' A link for a subscriber of another spreader confirms nothing and shows the contact.
        Dim other As String = New Browser().GetPage(link.Substring(0, link.IndexOf("&b=")) & "&b=FFFFFFFFFF")
        Assert.Contains("could not be confirmed", other)
        Assert.Contains("mailto:", other)
    End Sub

    <Fact>
    Public Sub AdvancedForm_SubscribesToTwoLists_AndUnsubscribes()
        Dim userID As Integer = NewSpreader(), list1 As Integer = NewList(userID), list2 As Integer = NewList(userID)
        Dim email As String = Db.NewEmail("advance")
        Dim b As New Browser()
        ' The advanced form shows the spreader's lists as check boxes named by the page;
        ' CheckBoxName finds each by its value, the list id.
        b.GetPage(Browser.Subscription & "SubscribeFormAdvance.aspx?UserID=" & userID & "&re=&redirect=False")
        b.PostBack(CheckBoxName(b, list1), list1.ToString(), CheckBoxName(b, list2), list2.ToString(), "tbEmail", email, "bSubmit", "Subscribe")
        Dim subID As Integer = SubscriberID(userID, email)
        Assert.Contains("SubscribeFormDetail.aspx?SubID=" & subID, b.Url)
        ' Both list links must be active, status 1.
        Assert.Equal(2, CInt(Db.Scalar("SELECT COUNT(*) FROM NewsLetterSystem_CategorySubscriber WHERE subscriber_id = @p0 AND status_id = 1 AND category_id IN (@p1, @p2)", subID, list1, list2)))

        b.GetPage(Browser.Subscription & "SubscribeFormAdvance.aspx?UserID=" & userID & "&re=&redirect=False")
        ' Unsubscribing by address on the same form sets the subscriber to status 3 and stores an
        ' unsubscribe row of type "w".
        b.PostBack("tbUnsubscribe", email, "bUnsubscribe", "Unsubscribe")
        Assert.Contains("unsubscribed", b.Html)
        Assert.Equal(3, Status(subID))
        Assert.Equal("w", CStr(Db.Scalar("SELECT type FROM Spread_Unsubscribe WHERE subscriber_id = @p0", subID)))
    End Sub

    ' The name of the advanced form's check box for a list.
    Private Shared Function CheckBoxName(ByVal b As Browser, ByVal listID As Integer) As String
        ' Each check box input is scanned; the first whose value is the list id gives its name,
        ' and "" comes back if none does.
        For Each m As Match In Regex.Matches(b.Html, "<input\b[^>]*type=""checkbox""[^>]*>")
            If m.Value.Contains("value=""" & listID & """") Then Return Regex.Match(m.Value, "name=""([^""]+)""").Groups(1).Value
        Next
        Return ""
    End Function

    <Fact>
    Public Sub TheUnsubscribeLinkOfAnEngineMail_Unsubscribes()
        Dim userID As Integer = NewSpreader(), listID As Integer = NewList(userID)
        Dim email As String = Db.NewEmail("engine")
        SubscribeByGeneratedForm(New Browser(), userID, listID, email)
        Dim subID As Integer = SubscriberID(userID, email)
        ' Mod binds tighter than +, so campID is 900000 + (subID Mod 100000): subID 123456 gives
        ' 923456, and every result lies from 900000 to 999999.
        Dim campID As Integer = 900000 + subID Mod 100000
        ' as the engine's EmailM.vb builds [UNSUBSCRIBE] in the HTML body
        Dim link As String = String.Format("http://{0}Unsubscribe.aspx?sub={2}&user={1}&campid={3}&type=h", "127.0.0.1:8081/", userID, subID, campID)

        ' another spreader's link for this subscriber is refused
        Dim b As New Browser()
        ' The same link with the user id raised by one must go to InvalidPage.aspx and leave the
        ' status at 1.
        b.GetPage(link.Replace("&user=" & userID, "&user=" & (userID + 1)))
        Assert.Contains("InvalidPage.aspx", b.Url)
        Assert.Equal(1, Status(subID))

        b.GetPage(link)
        Assert.Contains("SuccessfulSubscribe.aspx", b.Url)
        Assert.Contains("unsubscribed", b.Html)
        Assert.Equal(3, Status(subID))
        ' The unsubscribe row records type "h" and the campaign id taken from the link.
        Assert.Equal("h", CStr(Db.Scalar("SELECT type FROM Spread_Unsubscribe WHERE subscriber_id = @p0 AND campaign_id = @p1", subID, campID)))
    End Sub

    <Fact>
    Public Sub TheConfirmLinkOfTheEngineHeader_ConfirmsReceipt()
        Dim userID As Integer = NewSpreader(), listID As Integer = NewList(userID)
        Dim email As String = Db.NewEmail("receive")
        SubscribeByGeneratedForm(New Browser(), userID, listID, email)
        Dim subID As Integer = SubscriberID(userID, email)
        ' as the engine's EmailM.vb builds [CONFIRM_LINK]
        Dim b As New Browser()
        b.GetPage("http://127.0.0.1:8081/ConfirmReceive.aspx?subid=" & subID & "&campid=7")
        Assert.Contains("you have confirmed", b.Html)
        Assert.True(CInt(Db.Scalar("SELECT count_sent FROM NewsLetterSystem_Subscriber WHERE subscriber_id = @p0", subID)) > 1000)
        ' A non-numeric subid goes to InvalidPage.aspx.
        b.GetPage("http://127.0.0.1:8081/ConfirmReceive.aspx?subid=x&campid=7")
        Assert.Contains("InvalidPage.aspx", b.Url)
    End Sub

    <Fact>
    Public Sub TheDetailsForm_Saves()
        Dim userID As Integer = NewSpreader(), listID As Integer = NewList(userID)
        Dim email As String = Db.NewEmail("details")
        Dim b As New Browser()
        ' After the generated form the browser is on the details page, so the PostBack below fills
        ' its fields.
        SubscribeByGeneratedForm(b, userID, listID, email)
        ' The lowest country id is taken so the value is one the drop-down holds.
        Dim countryID As Integer = CInt(Db.Scalar("SELECT MIN(country_id) FROM NewsLetterSystem_Country"))
        b.PostBack("tbFirstName", "Ada", "tbLastName", "Lovelace", "tbCity", "London", "ddlCountry", countryID.ToString(), "bSave", "Save")
        Assert.Contains("SuccessfulSubscribe.aspx", b.Url)
        Assert.Contains("subscribed", b.Html)
        Dim subID As Integer = SubscriberID(userID, email)
        ' CONCAT joins the four columns with spaces for a single comparison.
        Assert.Equal("Ada Lovelace London " & countryID, CStr(Db.Scalar("SELECT CONCAT(first_name, ' ', last_name, ' ', city, ' ', country_id) FROM NewsLetterSystem_Subscriber WHERE subscriber_id = @p0", subID)))
    End Sub

    <Fact>
    Public Sub TheSpreadersProfileShowsAsText_AndOnlyItsOwnSiteIsAReturnAddress()
        Dim userID As Integer = NewSpreader(), listID As Integer = NewList(userID)
        ' Each profile field holds an ampersand, so HTML encoding can be checked on both pages.
        Db.Scalar("UPDATE Users SET company_name = 'Smith & Sons', telephone_no = '555 & 556', fax = '557 & 558', web_address = 'shop.example/?a=1&b=2' WHERE UserID = @p0", userID)
        Dim email As String = Db.NewEmail("profile")
        Dim b As New Browser()
        SubscribeByGeneratedForm(b, userID, listID, email)
        Dim details As String = b.Html
        ' The array holds the details page and the advanced form page, the second loaded when the
        ' array is built.
        For Each html As String In {details, b.GetPage(Browser.Subscription & "SubscribeFormAdvance.aspx?UserID=" & userID & "&re=&redirect=False")}
            Assert.Contains("Smith &amp; Sons", html)
            For Each raw As String In {"Smith & Sons", "555 & 556", "557 & 558", "a=1&b=2"}
                Assert.DoesNotContain(raw, html)
            Next
        Next

        Dim page As String = Browser.Subscription & "SuccessfulSubscribe.aspx?SubID=" & SubscriberID(userID, email) & "&type=subscribe&redirect=True&re="
        b.Send(page & "shop.example/thanks", Nothing, False)
        Assert.Equal("http://shop.example/thanks", b.Location)
        ' A return address elsewhere is not followed; the page leads to the spreader's site.
        b.Send(page & "elsewhere.example/thanks", Nothing, False)
        Assert.Equal(200, b.Status)
        ' The meta refresh leads to the spreader's web address, HTML-encoded.
        Assert.Contains("URL=http://shop.example/?a=1&amp;b=2", b.Html)
    End Sub

    <Fact>
    Public Sub AListTheUserDoesNotOwn_GoesToInvalidPage()
        ' The list belongs to a second spreader made on the spot.
        Dim userID As Integer = NewSpreader(), otherList As Integer = NewList(NewSpreader())
        Dim email As String = Db.NewEmail("notown")
        Dim b As New Browser()
        SubscribeByGeneratedForm(b, userID, otherList, email)
        Assert.Contains("InvalidPage.aspx", b.Url)
        ' No subscriber row may exist for that address under any user.
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM NewsLetterSystem_Subscriber WHERE subscriber_email = @p0", email)))
    End Sub

    <Fact>
    Public Sub AnInvalidEmail_IsRefused()
        Dim userID As Integer = NewSpreader(), listID As Integer = NewList(userID)
        Dim b As New Browser()
        SubscribeByGeneratedForm(b, userID, listID, "not-an-email")
        ' An invalid address leaves the browser on SubscribeForm.aspx, which offers its own email
        ' box.
        Assert.Contains("SubscribeForm.aspx", b.Url)
        Assert.Contains("tbEmail", b.Html)
        b.PostBack("tbEmail", "still@bad", "bSubmit", "Subscribe")
        Assert.Contains("SubscribeForm.aspx", b.Url)
        ' Neither bad address created a subscriber for this user.
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM NewsLetterSystem_Subscriber WHERE user_id = @p0", userID)))
        ' the page's own form takes a valid one
        Dim email As String = Db.NewEmail("typed")
        b.PostBack("tbEmail", email, "bSubmit", "Subscribe")
        Assert.Contains("SubscribeFormDetail.aspx?SubID=" & SubscriberID(userID, email), b.Url)
    End Sub
End Class
