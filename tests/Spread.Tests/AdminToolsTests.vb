Imports System.Text.RegularExpressions

' The admins' pages: users and roles, spreader management, site settings, through the admin site.
Public Class AdminToolsTests

    ' The settings page as a signed-in admin, waiting while saving web.config restarts the site.
    Private Shared Function SettingsPage() As Browser
        Dim b As Browser = Nothing
        ' 41 tries with half-second waits, about 20 seconds; the loop stops as soon as the page
        ' answers 200 and shows its grid.
        For i As Integer = 0 To 40
            ' Each try signs in again, so no session from before the restart is relied upon.
            b = Browser.SignedIn("admin@spread.local", "admin")
            b.GetPage(Browser.Admin & "site-setup.aspx")
            If b.Status = 200 AndAlso b.Html.Contains("GridView1") Then Exit For
            Threading.Thread.Sleep(500)
        Next
        ' After the last try the Browser is returned whatever its state, and the caller's asserts
        ' report the failure.
        Return b
    End Function

    Private Shared Function RoleID(ByVal name As String) As String
        ' Returned as a string because it is posted as the allRoles list value.
        Return Db.Scalar("SELECT RoleID FROM Roles WHERE RoleName = @p0", name).ToString()
    End Function

    <Fact>
    Public Sub ManageUsers_CreatesAUser_SetsEmailAndPassword_AddsAndRemovesRoles()
        Dim email As String = Db.NewEmail("managed")
        Dim b As Browser = Browser.SignedIn("admin@spread.local", "admin")
        b.GetPage(Browser.Admin & "Admin/ManageUsers.aspx")
        ' Opening the page without a user id lands on a URL that carries the new user's id; the
        ' regex takes its digits.
        Dim userID As Integer = CInt(Regex.Match(b.Url, "userId=(\d+)").Groups(1).Value)
        Assert.Contains("Manage User: New User", b.Html)

        ' Passwords that differ save nothing.
        b.PostEvent("UpdateUserBtn", "", "Email", email, "Password", "a", "ConfirmPassword", "b")
        Assert.Contains("Please check the fields entered.", b.Html)
        ' No row has the new e-mail, so the mismatched post stored nothing.
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM Users WHERE Email = @p0", email)))

        b.PostEvent("UpdateUserBtn", "", "Email", email, "Password", "pw7", "ConfirmPassword", "pw7")
        Assert.Contains("Manage User: " & email, b.Html)
        ' The right passwords put the e-mail on the same user row the page opened with.
        Assert.Equal(email, Db.Scalar("SELECT Email FROM Users WHERE UserID = @p0", userID).ToString())

        ' allRoles is posted with the role's id, not its name.
        b.PostEvent("addExisting", "", "allRoles", RoleID("Spreaders"))
        b.PostEvent("addExisting", "", "allRoles", RoleID("Admins"))
        ' Both roles are held, with Admins listed before Spreaders.
        Assert.Equal(New String() {"Admins", "Spreaders"}, New Spread.Web.UsersDB().GetRoles(email))
        ' ctl00 is the first row of the user's role grid; with Spreaders left over, the row
        ' removed was Admins.
        b.PostEvent("userRoles$ctl00$removeRole", "")
        Assert.Equal(New String() {"Spreaders"}, New Spread.Web.UsersDB().GetRoles(email))

        ' The password set by the admin lets the user sign in.
        Assert.Contains("Welcome to Spread", Browser.SignedIn(email, "pw7").Html)
    End Sub

    <Fact>
    Public Sub SpreaderManagement_ListsByRegistrationDateRange_AndChangesTheStatusOfTickedSpreaders()
        ' A trial spreader registered mid-month in a past year; the range ends on the month's last day.
        Dim rnd As New Random()
        ' Random.Next leaves out its upper bound, so the year is 2007 to 2019 and the month 1 to
        ' 12; the day is always 15.
        Dim registered As New Date(rnd.Next(2007, 2020), rnd.Next(1, 13), 15)
        Dim email As String = Db.NewEmail("oldspreader")
        ' The user is added straight through UsersDB with status 4 and the chosen registration
        ' date.
        Dim userID As Integer = CInt(New Spread.Web.UsersDB().AddUser("Old Spreader", email, "x", 4, registered))
        ' For February 2012 this gives "29", so the range covers the whole month.
        Dim lastDay As String = Date.DaysInMonth(registered.Year, registered.Month).ToString()

        Dim b As Browser = Browser.SignedIn("admin@spread.local", "admin")
        b.GetPage(Browser.Admin & "admin/Spread/SpreaderManagement.aspx")
        Assert.Contains("admin@spread.local", b.Html)
        ' Picking the specific range posts back first, so that the date lists are on the page for
        ' the search.
        b.PostBack("rblDateRange", "SpecificDateRange")
        b.PostBack("ddlStartDate", "1", "ddlStartMonth", registered.Month.ToString(), "ddlStartYear", registered.Year.ToString(),
                   "ddlEndDate", lastDay, "ddlEndMonth", registered.Month.ToString(), "ddlEndYear", registered.Year.ToString(),
                   "bSearchDate", "Search by date")
        Assert.DoesNotContain("Please input a valid date range.", b.Html)
        Assert.Contains(email, b.Html)
        ' The admin, who is not on the list, shows that the date range filters the results.
        Assert.DoesNotContain("admin@spread.local", b.Html)

        ' Finds the name of the cbSpreader checkbox whose value is the new user's id.
        Dim box As String = Regex.Match(b.Html, "name=""([^""]*cbSpreader)""[^>]*value=""" & userID & """").Groups(1).Value
        b.PostBack(box, userID.ToString(), "bHold", "Hold")
        ' Hold sets status 6, and the spreader stays in the list.
        Assert.Equal(6, CInt(Db.Scalar("SELECT status_id FROM Users WHERE UserID = @p0", userID)))
        Assert.Contains(email, b.Html)
        b.PostBack(box, userID.ToString(), "bActive", "Active")
        ' Active sets status 1.
        Assert.Equal(1, CInt(Db.Scalar("SELECT status_id FROM Users WHERE UserID = @p0", userID)))
    End Sub

    <Fact>
    Public Sub SiteSettings_ShowsTheUserSettingBlock_AndSavesAValueIntoWebConfig()
        Dim b As Browser = SettingsPage()
        ' The grid shows the notification setting and leaves out SMTPServer.
        Assert.Contains("SpreadSubscriptionNotification", b.Html)
        Assert.DoesNotContain("SMTPServer", b.Html)
        Dim field As KeyValuePair(Of String, String) = NotificationField(b)
        ' A random file name keeps a value left from an earlier run from passing the check.
        Dim changed As String = "EmailTemplates/Notification-" & Guid.NewGuid().ToString("N").Substring(0, 6) & ".htm"
        Try
            ' field.Key is the posted name of the setting's text box.
            b.PostBack(field.Key, changed, "Button1", "Save settings")
            Assert.Equal(200, b.Status)
            ' A new SettingsPage waits for the restart before the saved value is read back.
            Assert.Equal(changed, NotificationField(SettingsPage()).Value)
        Finally
            Dim r As Browser = SettingsPage()
            ' The Finally block puts the first value back even when an assert fails.
            r.PostBack(NotificationField(r).Key, field.Value, "Button1", "Save settings")
        End Try
        ' Checks that the restore worked.
        Assert.Equal(field.Value, NotificationField(SettingsPage()).Value)
    End Sub

    ' The grid's text box of SpreadSubscriptionNotification (its value is under EmailTemplates/).
    Private Shared Function NotificationField(ByVal b As Browser) As KeyValuePair(Of String, String)
        ' First throws if no text box ending in "$value" holds a value with "Notification" in it.
        Return b.FormFields().First(Function(f) f.Key.EndsWith("$value") AndAlso f.Value.Contains("Notification"))
    End Function

    <Fact>
    Public Sub NonAdmins_AreSentToTheLoginPage()
        Dim email As String = Db.NewEmail("notadmin")
        Dim s As New Browser()
        s.SignUp("Plain", email, "pw")
        s = Browser.SignedIn(email, "pw")
        ' The admin's roles cookie gives the spreader no admin rights.
        Dim admin As Browser = Browser.SignedIn("admin@spread.local", "admin")
        ' The admin's portalroles cookie is copied into the spreader's cookie jar for the admin
        ' site.
        s.Cookies.Add(New Uri(Browser.Admin), admin.Cookies.GetCookies(New Uri(Browser.Admin))("portalroles"))
        Dim anonymous As New Browser()
        For Each page As String In New String() {"Admin/ManageUsers.aspx", "admin/Spread/SpreaderManagement.aspx", "templateSetting.aspx", "site-setup.aspx"}
            For Each b As Browser In New Browser() {s, anonymous}
                ' With False, the 302 stays readable through Status and Location.
                b.Send(Browser.Admin & page, Nothing, False)
                Assert.Equal(302, b.Status)
                Assert.Contains("desktopDefault.aspx", b.Location)
                ' No admin data leaks into the redirect body.
                Assert.DoesNotContain("admin@spread.local", b.Html)
            Next
        Next
    End Sub
End Class
