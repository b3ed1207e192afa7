Imports Spread.Web
Imports Spread.Data

' The data classes through SqlClient, the SQL Server stand-in and MariaDB. The tests give the
' program's connection string DefConnStr in the test assembly's config file.
Public Class DatabaseTests

    ''' <summary>
    ''' Passwords are stored encrypted, with user status 4. AddUser returns the new id, or -1 when
    ''' the email is already taken.
    ''' </summary>
    Private Shared Function NewUser(ByVal email As String, ByVal password As String) As Integer
        Return CInt(New UsersDB().AddUser("Test User", email, SpreadSecurity.Encrypt(password), 4, Date.Now))
    End Function

    <Fact>
    Public Sub AddUser_ThenLoginWithTheRightAndAWrongPassword()
        Dim email As String = Db.NewEmail("login")
        Assert.True(NewUser(email, "secret") > 0)
        ' Login takes the encrypted password too, so both sides compare encrypted text. It returns
        ' the user's name on a match.
        Assert.Equal("Test User", New UsersDB().Login(email, SpreadSecurity.Encrypt("secret")))
        Assert.Equal("", New UsersDB().Login(email, SpreadSecurity.Encrypt("wrong")))
    End Sub

    <Fact>
    Public Sub AddUser_WithATakenEmailGivesMinusOne()
        Dim email As String = Db.NewEmail("taken")
        Assert.True(NewUser(email, "a") > 0)
        Assert.Equal(-1, NewUser(email, "b"))
        ' The three-argument overload of AddUser refuses a taken email the same way.
        Assert.Equal(-1, New UsersDB().AddUser("Other", email, "x"))
    End Sub

    <Fact>
    Public Sub GetRoles_ListsTheRolesOfAUser()
        ' The seeded admin account holds only the Admins role.
        Assert.Equal(New String() {"Admins"}, New UsersDB().GetRoles("admin@spread.local"))
        Dim email As String = Db.NewEmail("roles")
        Dim userID As Integer = NewUser(email, "a")
        Dim roles As New RolesDB()
        ' Role 2 shows up as Spreaders and role 1 as Admins. GetRoles gives no fixed order, so the
        ' next assert sorts before comparing.
        roles.AddUserRole(2, userID)
        roles.AddUserRole(1, userID)
        Assert.Equal(New String() {"Admins", "Spreaders"}, New UsersDB().GetRoles(email).OrderBy(Function(r) r).ToArray())
        roles.DeleteUserRole(1, userID)
        Assert.Equal(New String() {"Spreaders"}, New UsersDB().GetRoles(email))
    End Sub

    <Fact>
    Public Sub DsGetUser_HasTheColumnsItsCallersRead()
        Dim email As String = Db.NewEmail("columns")
        Dim userID As Integer = NewUser(email, "a")
        Dim row As DataRow = UserDB.dsGetUser(userID).Tables(0).Rows(0)
        ' The columns the data row must carry, checked by name one at a time; the column name is
        ' the assert message.
        For Each column As String In New String() {"UserID", "Name", "Email", "first_name", "middle_name", "last_name", "company_name", "job_title",
                "telephone_no", "fax", "web_address", "address1", "address2", "address3", "city", "us_status", "international_state",
                "zip_postal_code", "country_id", "date_registered", "status_id", "status"}
            Assert.True(row.Table.Columns.Contains(column), column)
        Next
        Assert.Equal(email, row("Email"))
        Assert.Equal(4, CInt(row("status_id")))
        Dim user As New Spread.User(userID)
        Assert.True(user.isExist)
        Assert.Equal("Test User", user.Name)
    End Sub

    <Fact>
    Public Sub AddRole_ReturnsTheNewIdThroughAnOutputParameter()
        Dim roles As New RolesDB()
        Dim first As Integer = roles.AddRole("Role " & Guid.NewGuid().ToString("N"))
        Dim second As Integer = roles.AddRole("Role " & Guid.NewGuid().ToString("N"))
        ' The seeded roles take ids 1 and 2. Two calls in a row must get consecutive ids through
        ' the output parameter.
        Assert.True(first > 2)
        Assert.Equal(first + 1, second)
    End Sub

    <Fact>
    Public Sub VerifyEmail_TwiceAnswersZeroTheSecondTime()
        Dim email As String = Db.NewEmail("verify")
        Dim userID As Integer = NewUser(email, "a")
        ' The first verification changes one row and a repeat changes none, yet the email still
        ' counts as verified.
        Assert.Equal(1, UserDB.intVerifyEmail(userID, email))
        Assert.Equal(0, UserDB.intVerifyEmail(userID, email))
        Assert.True(Spread.Manager.UserM.isVerifiedEmail(userID, email))
    End Sub

    <Fact>
    Public Sub UpdateUserStatus_ReportsTheRowItChanged()
        Dim userID As Integer = NewUser(Db.NewEmail("status"), "a")
        Assert.Equal(1, UserDB.intUpdateUserStatus(userID, 2))
        ' An id with no user changes no row.
        Assert.Equal(0, UserDB.intUpdateUserStatus(-5, 2))
        Assert.Equal(2, CInt(Db.Scalar("SELECT status_id FROM Users WHERE UserID = @p0", userID)))
    End Sub
End Class
