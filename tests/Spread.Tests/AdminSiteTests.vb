' The admin site's home page jobs, through the site on the web host.
Public Class AdminSiteTests

    <Fact>
    Public Sub SignIn_WithTheSeededAdminShowsTheWelcomePanel_AndSignOutReturnsToTheLogin()
        ' The seeded admin account signs in with the password "admin".
        Dim b As Browser = Browser.SignedIn("admin@spread.local", "admin")
        Assert.Contains("Welcome to Spread", b.Html)
        ' With SigninBtn gone, the login form is no longer on the page.
        Assert.DoesNotContain("SigninBtn", b.Html)
        ' PostEvent with an empty argument posts the sign-out link's event.
        b.PostEvent("lbSignOut", "")
        Assert.Contains("SigninBtn", b.Html)
        Assert.DoesNotContain("Welcome to Spread", b.Html)
    End Sub

    <Fact>
    Public Sub SignUp_MailsAVerificationLinkThatVerifiesTheAddress()
        Dim email As String = Db.NewEmail("signup")
        Dim b As New Browser()
        b.SignUp("New Spreader", email, "pw1")
        Assert.Contains("A mail to verify your e-mail was sent", b.Html)
        Dim userID As Integer = CInt(Db.Scalar("SELECT UserID FROM Users WHERE Email = @p0", email))
        ' Sign-up stores status 4, which the account page shows as Trial.
        Assert.Equal(4, CInt(Db.Scalar("SELECT status_id FROM Users WHERE UserID = @p0", userID)))
        ' A new sign-up holds exactly one role, Spreaders.
        Assert.Equal(New String() {"Spreaders"}, New Spread.Web.UsersDB().GetRoles(email))

        Dim link As String = Mailbox.Link(Mailbox.Latest(email), "VerifyAccount.aspx")
        ' The link's host and path are fixed, and the query string starts with the a parameter.
        Assert.StartsWith("http://127.0.0.1/VerifyAccount.aspx?a=", link)
        Assert.Contains("Email Verification Successful!", New Browser().GetPage(link))
        Assert.True(Spread.Manager.UserM.isVerifiedEmail(userID, email))
        ' The unchanged link has just succeeded, so the failure comes from putting "00" in front
        ' of the b value.
        Assert.Contains("Email Verification Failed!", New Browser().GetPage(link.Replace("&b=", "&b=00")))
    End Sub

    <Fact>
    Public Sub ForgottenPassword_MailsARenewLinkThatSetsANewPassword()
        Dim email As String = Db.NewEmail("forgot")
        Dim b As New Browser()
        b.SignUp("Forgetful", email, "old")
        ' The forgot-password event carries the address in the posted email field.
        b.PostEvent("ForgotBtn", "", "email", email)
        Assert.Contains("A link to renew your password was sent", b.Html)

        Dim link As String = Mailbox.Link(Mailbox.Latest(email), "RenewPassword.aspx")
        Assert.StartsWith("http://127.0.0.1/admin/RenewPassword.aspx?a=", link)
        ' Loading the renew page first gives PostBack the form it posts back.
        b.GetPage(link)
        b.PostBack("password1", "new", "password2", "new", "Button1", "Renew password")
        Assert.Contains("Password renewal successful!", b.Html)
        Assert.Contains("Welcome to Spread", Browser.SignedIn(email, "new").Html)
        Assert.Contains("Login failed", Browser.SignedIn(email, "old").Html)
    End Sub

    <Fact>
    Public Sub AnAdminAddsAnAnnouncementThatTheHomePageShows()
        ' Six random hex characters keep the title unique, so the home page check finds this run's
        ' announcement only.
        Dim title As String = "News " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim b As Browser = Browser.SignedIn("admin@spread.local", "admin")
        b.GetPage(Browser.Admin & "admin/AdminAnnouncement.aspx")
        b.PostBack("EditAnnouncementToPublic$tbTitle", title, "EditAnnouncementToPublic$tbDescription", "Spread is up.",
                   "EditAnnouncementToPublic$bSave", "Save announcement")
        ' A Browser with no session fetches the home page, so announcements are shown to anonymous
        ' visitors.
        Assert.Contains(title, New Browser().GetPage(Browser.Admin & "desktopDefault.aspx"))

        ' A spreader sees the page but may not edit.
        Dim email As String = Db.NewEmail("noedit")
        Dim s As New Browser()
        s.SignUp("Plain", email, "pw")
        ' The sign-up Browser is replaced by a signed-in one before the admin page is opened.
        s = Browser.SignedIn(email, "pw")
        s.GetPage(Browser.Admin & "admin/AdminAnnouncement.aspx")
        ' With no save button on the page, the spreader cannot submit the form.
        Assert.DoesNotContain("bSave", s.Html)
    End Sub
End Class
