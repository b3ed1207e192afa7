Imports System.Text.RegularExpressions

' The user's own account pages of the admin site, through the site on the web host.
Public Class AccountTests

    ' Signs up a new trial user on the home page; returns the e-mail.
    Private Shared Function NewSpreader(ByVal prefix As String, ByVal password As String) As String
        Dim email As String = Db.NewEmail(prefix)
        ' The new Browser only signs up; each test then signs in on its own Browser through
        ' Browser.SignedIn with the password given here.
        Dim b As New Browser()
        b.SignUp("Acc " & prefix, email, password)
        Return email
    End Function

    Private Shared Function UserID(ByVal email As String) As Integer
        Return CInt(Db.Scalar("SELECT UserID FROM Users WHERE Email = @p0", email))
    End Function

    ' The text of the element whose id ends with the given control id.
    Private Shared Function Text(ByVal html As String, ByVal id As String) As String
        Return Regex.Match(html, "id=""[^""]*" & id & """[^>]*>([^<]*)<").Groups(1).Value.Trim()
    End Function

    <Fact>
    Public Sub MyAccount_ShowsStatusTrialDaysSubscriberCountsAndDoubleOptIn()
        Dim email As String = NewSpreader("summary", "pw")
        Dim id As Integer = UserID(email)
        ' Two subscribers with status 1 and one with status 8; the page is expected to count the
        ' two as current and the last one as pending.
        For Each status As Integer In New Integer() {1, 1, 8}
            Db.Scalar("INSERT INTO NewsLetterSystem_Subscriber (user_id, subscriber_email, status_id) VALUES (@p0, @p1, @p2)", id, Db.NewEmail("sub"), status)
        Next
        Dim b As Browser = Browser.SignedIn(email, "pw")
        ' In a day-first language the visit still records today's peak.
        b.Send(Browser.Admin & "MyAccount.aspx", Nothing, True, headers:=New Dictionary(Of String, String) From {{"Accept-Language", "en-GB"}})
        ' MAX([month]) is the user's latest peak row; it must equal Today exactly, so the stored
        ' value is today's date with no time of day.
        Assert.Equal(Today, CDate(Db.Scalar("SELECT MAX([month]) FROM NewsLetterSystem_PeakSubscriber WHERE user_id = @p0", id)))
        Assert.Contains("Home", b.Html)
        Assert.Equal(email, Text(b.Html, "lbEmail"))
        Assert.Equal("Trial", Text(b.Html, "lbStatus"))
        ' A user registered today still has the whole 60-day trial left.
        Assert.Contains("in <font color='red'>60</font> days", b.Html)
        Assert.Equal("2", Text(b.Html, "lbCurrent"))
        Assert.Equal("1", Text(b.Html, "lbPend"))
        Assert.Equal("OFF", Text(b.Html, "lbdouble"))
        ' The first visit recorded the peak; the next one shows it.
        b.GetPage(Browser.Admin & "MyAccount.aspx")
        ' The recorded peak is 2, not 3, so the pending subscriber is left out of the peak.
        Assert.Equal("2", Text(b.Html, "lbPeak"))
    End Sub

    <Fact>
    Public Sub Settings_SaveTheAccountLanguage()
        Dim email As String = NewSpreader("lang", "pw")
        Dim b As Browser = Browser.SignedIn(email, "pw")
        b.GetPage(Browser.Admin & "MyAccount/usersetting.aspx")
        ' The list must offer French before "fr" can be posted; the match stops at "fran" so the
        ' rest of the option text does not matter.
        Assert.Contains("<option value=""fr"">fran", b.Html)
        ' PostBack takes field names and values in pairs; the language and the submit button go in
        ' one post.
        b.PostBack("ddlLang", "fr", "bSubmit", "Save")
        Assert.Equal("Save Complete.", Text(b.Html, "lblResult"))
        Assert.Equal("fr", Db.Scalar("SELECT language FROM NewsLetterSystem_UserOption WHERE user_id = @p0", UserID(email)).ToString())
    End Sub

    <Fact>
    Public Sub Password_ChangesOnlyWithTheRightOldPassword()
        Dim email As String = NewSpreader("pass", "old")
        Dim b As Browser = Browser.SignedIn(email, "old")
        b.GetPage(Browser.Admin & "EditUserPassword.aspx")
        ' New and confirm agree, so only the old-password check can refuse this post.
        b.PostBack("tbOldPassword", "wrong", "tbNewPassword", "new", "tbConfirmPassword", "new", "bSave", "Change password")
        Assert.Equal("The old password is wrong.", Text(b.Html, "lbResult"))
        ' A fresh sign-in shows the refused change left the old password working.
        Assert.Contains("Welcome to Spread", Browser.SignedIn(email, "old").Html)

        ' The same Browser posts again from the page the refused post returned.
        b.PostBack("tbOldPassword", "old", "tbNewPassword", "new", "tbConfirmPassword", "new", "bSave", "Change password")
        Assert.Equal("Your password was changed.", Text(b.Html, "lbResult"))
        Assert.Contains("Welcome to Spread", Browser.SignedIn(email, "new").Html)
        Assert.Contains("Login failed", Browser.SignedIn(email, "old").Html)
    End Sub

    <Fact>
    Public Sub Details_AreSaved_AndAVerificationMailVerifiesTheNewEmail()
        Dim email As String = NewSpreader("details", "pw")
        Dim id As Integer = UserID(email)
        Dim b As Browser = Browser.SignedIn(email, "pw")
        b.GetPage(Browser.Admin & "edituser.aspx")
        Dim newEmail As String = Db.NewEmail("moved")
        ' The country list value 167 is posted as it stands and is expected back as country_id.
        b.PostBack("tbEmail", newEmail, "tbCompany", "Acme Ltd", "tbCity", "Oslo", "ddlCountry", "167", "bSave", "Save details")
        Assert.Equal("Your details were saved.", Text(b.Html, "lbResult"))
        Assert.Equal("Acme Ltd", Db.Scalar("SELECT company_name FROM Users WHERE UserID = @p0", id).ToString())
        Assert.Equal(167, CInt(Db.Scalar("SELECT country_id FROM Users WHERE UserID = @p0", id)))
        Assert.Equal(newEmail, Db.Scalar("SELECT Email FROM Users WHERE UserID = @p0", id).ToString())
        ' The new e-mail signs in, and this session goes on under it.
        Assert.Contains("Welcome to Spread", Browser.SignedIn(newEmail, "pw").Html)
        ' Back in the first session, the page shows the new address has not been verified yet.
        b.GetPage(Browser.Admin & "edituser.aspx")
        Assert.Equal("not verified", Text(b.Html, "lbVerified"))

        b.PostBack("bVerify", "Send a verification mail")
        Assert.Contains("A mail to verify your e-mail was sent", b.Html)
        ' The verification link is taken from the latest mail to the new address.
        Dim link As String = Mailbox.Link(Mailbox.Latest(newEmail), "VerifyAccount.aspx")
        ' The link is opened by a Browser with no session, so the verification rests on the link
        ' alone.
        Assert.Contains("Email Verification Successful!", New Browser().GetPage(link))
        b.GetPage(Browser.Admin & "edituser.aspx")
        Assert.Equal("verified", Text(b.Html, "lbVerified"))

        ' Another account's e-mail is refused.
        b.PostBack("tbEmail", "admin@spread.local", "bSave", "Save details")
        Assert.Contains("could not be saved", b.Html)
    End Sub

    <Fact>
    Public Sub DoubleOptIn_SwitchesOnAndOff()
        Dim email As String = NewSpreader("optin", "pw")
        Dim b As Browser = Browser.SignedIn(email, "pw")
        b.GetPage(Browser.Admin & "DoubleOptIn.aspx")
        ' The event target is the radio's unique name, and the form also posts the DoubleOptIn
        ' group with the chosen button, as an auto-postback radio would.
        b.PostEvent("Double_opt_in1$rbOn", "", "DoubleOptIn", "rbOn")
        Assert.Equal("ON.", Text(b.Html, "lbOption"))
        ' Option 1 of the user is read straight through the Manager class: 1 after switching on, 0
        ' after switching off.
        Assert.Equal(1, Spread.Manager.UserM.intGetOption(UserID(email), 1))
        b.GetPage(Browser.Admin & "MyAccount.aspx")
        ' The account page reads the same option the DoubleOptIn page wrote.
        Assert.Equal("ON", Text(b.Html, "lbdouble"))

        b.GetPage(Browser.Admin & "DoubleOptIn.aspx")
        b.PostEvent("Double_opt_in1$rbOff", "", "DoubleOptIn", "rbOff")
        Assert.Equal("OFF.", Text(b.Html, "lbOption"))
        Assert.Equal(0, Spread.Manager.UserM.intGetOption(UserID(email), 1))
    End Sub

    <Fact>
    Public Sub Payment_ShowsTheFeeAndPayPalForm_MailsATierChange_AndMarksNothingPaid()
        ' A new account stays on the payment page, which links to the fee.
        Dim fresh As Browser = Browser.SignedIn(NewSpreader("free", "pw"), "pw")
        fresh.GetPage(Browser.Admin & "Payment.aspx")
        ' The URL still ends in Payment.aspx, so a new account is not redirected to the fee page.
        Assert.EndsWith("/Payment.aspx", fresh.Url)
        ' The SpreadPayment link is resolved against the current page URL, which works whether the
        ' href is relative or absolute.
        fresh.GetPage(New Uri(New Uri(fresh.Url), Regex.Match(fresh.Html, "href=""([^""]*SpreadPayment.aspx)""").Groups(1).Value).ToString())
        ' The form's a3 field is 9 for a fresh account, against 19 for the 1500-subscriber account
        ' below.
        Assert.Contains("name='a3' value='9'", fresh.Html)

        ' An old account is sent on to the fee, for its peak that grew from 10 to 1500.
        Dim email As String = NewSpreader("pay", "pw")
        Dim id As Integer = UserID(email)
        ' Registered 70 days ago, past the 60-day trial, so signing in expires the account.
        Db.Scalar("UPDATE Users SET date_registered = @p0 WHERE UserID = @p1", Date.Now.AddDays(-70), id)
        ' Two peak rows: 10 forty days ago and 1500 today; the upgrade mail is expected to quote
        ' both.
        Db.Scalar("INSERT INTO NewsLetterSystem_PeakSubscriber (user_id, [month], peak_subscriber) VALUES (@p0, @p1, 10)", id, Date.Today.AddDays(-40))
        Db.Scalar("INSERT INTO NewsLetterSystem_PeakSubscriber (user_id, [month], peak_subscriber) VALUES (@p0, @p1, 1500)", id, Date.Today)
        Dim b As Browser = Browser.SignedIn(email, "pw")
        b.GetPage(Browser.Admin & "Payment.aspx")
        Assert.Contains("DesktopModules/Spread/SpreadPayment.aspx", b.Url)
        ' The subscriber count shown is today's peak, 1500, not the older 10.
        Assert.Equal("1500", Text(b.Html, "lbSubscriber"))
        Assert.Contains("<form action='https://www.paypal.com/cgi-bin/webscr'", b.Html)
        ' 1500 subscribers fall under the "Spread 2500" item, with a fee of 19.
        Assert.Contains("name='item_name' value='Spread 2500'", b.Html)
        Assert.Contains("name='a3' value='19'", b.Html)
        ' The peak grew from 10 to 1500, so the change is an upgrade.
        Assert.Equal("upgrade", Text(b.Html, "lbUpDownGrade"))
        ' Opening the payment page also mailed the tier change to the user.
        Dim mail As MimeKit.MimeMessage = Mailbox.Latest(email)
        Assert.Equal("upgrade of Spread Subscription", mail.Subject)
        Assert.Contains("increased from 10 to 1500", mail.HtmlBody)
        ' Status 2 is what the expiry at sign-in set; the payment page left it there.
        Assert.Equal(2, CInt(Db.Scalar("SELECT status_id FROM Users WHERE UserID = @p0", id)))
    End Sub

    <Fact>
    Public Sub SignIn_ExpiresATrialAccountPastItsTrialPeriod()
        Dim email As String = NewSpreader("expire", "pw")
        Dim id As Integer = UserID(email)
        ' 61 days is one past the 60-day trial.
        Db.Scalar("UPDATE Users SET date_registered = @p0 WHERE UserID = @p1", Date.Now.AddDays(-61), id)
        ' Changing the date alone leaves status 4; the expiry happens only at sign-in.
        Assert.Equal(4, CInt(Db.Scalar("SELECT status_id FROM Users WHERE UserID = @p0", id)))
        Dim b As Browser = Browser.SignedIn(email, "pw")
        Assert.Equal(2, CInt(Db.Scalar("SELECT status_id FROM Users WHERE UserID = @p0", id)))
        b.GetPage(Browser.Admin & "MyAccount.aspx")
        Assert.Equal("Expired", Text(b.Html, "lbStatus"))
        b.GetPage(Browser.Admin & "Payment.aspx")
        Assert.Contains("DesktopModules/Spread/SpreadPayment.aspx", b.Url)

        ' Within the TrialPeriod (60 days in web.config) the account stays on trial.
        Dim other As String = NewSpreader("intrial", "pw")
        Db.Scalar("UPDATE Users SET date_registered = @p0 WHERE UserID = @p1", Date.Now.AddDays(-45), UserID(other))
        ' The returned Browser is not needed; signing in is what runs the trial check.
        Browser.SignedIn(other, "pw")
        Assert.Equal(4, CInt(Db.Scalar("SELECT status_id FROM Users WHERE UserID = @p0", UserID(other))))
    End Sub
End Class
