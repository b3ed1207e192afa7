Imports System.web
Imports System.Configuration
Imports Spread.Data
Imports Spread.Web

Namespace Manager
''' <summary>
''' Contains logic to manipulate users.
''' </summary>
Public Class UserM
    Const intDoubleOpt As Integer = 1
    Const intActive As Integer = 1
    Const intTrial As Integer = 4
    Const intExpired As Integer = 2

    ''' <summary>
    ''' Returns DataSet object with all users information 
    ''' </summary>
    ''' <returns></returns>
    ''' <remark>dsGetUser</remark>
    Public Shared Function dsGetUser() As DataSet
        Return UserDB.dsGetUser()
    End Function

    ''' <summary>
    ''' Returns DataSet object with given user's information 
    ''' </summary>
    ''' <param name="intUserID">UserID of the user</param>
    ''' <returns></returns>
    ''' <remark>dsGetUser</remark>
    Public Shared Function dsGetUser(ByVal intUserID As Integer) As DataSet
        Return UserDB.dsGetUser(intUserID)
    End Function

    ''' <summary>
    ''' Returns DataSet object with given user's information 
    ''' </summary>
    ''' <param name="strEmail">Email address of the user</param>
    ''' <returns></returns>
    ''' <remark>dsGetUser</remark>
    Public Shared Function dsGetUser(ByVal strEmail As String) As DataSet
        Return UserDB.dsGetUser(strEmail)
    End Function

    ''' <summary>
    ''' Updates the user's detail information and return a integer
    ''' </summary>
    ''' <param name="intUserID">UserID of the user</param>
    ''' <param name="strName">Username of the user</param>
    ''' <param name="strEmail">Email address of the user</param>
    ''' <returns></returns>
    ''' <remark>intUpdateUser</remark>
    Public Shared Function intUpdateUser(ByVal intUserID As Integer, ByVal strName As String, ByVal strEmail As String) As Integer
        Return UserDB.intUpdateUser(intUserID, strName, strEmail)
    End Function

    ''' <summary>
    ''' Updates the user's detail information based on some info return by parameters 
    ''' </summary>
    ''' <param name="intUserID">UserID of the user.</param>
    ''' <param name="strFirstName">First name of the user.</param>
    ''' <param name="strLastName">Last name of the user.</param>
    ''' <param name="strCompany">Company of the user.</param>
    ''' <param name="strPhone">Phone number of the user.</param>
    ''' <param name="strWebAddress">Website address of the user.</param>
    ''' <param name="strAddress1">First line of address of the user.</param>
    ''' <param name="strAddress2">Second line of address of the user.</param>
    ''' <param name="strAddress3">Third line of address of the user.</param>
    ''' <param name="strCity">City of the user.</param>
    ''' <param name="strInternationalState">InternationalState of the user.</param>
    ''' <param name="strPostalCode">PostalCode of the user.</param>
    ''' <param name="intCountryID">CountryID of the user.</param>
    ''' <param name="strFax">Fax of the user.</param>
    ''' <param name="strJobTitle">JobTitle of the user.</param>
    ''' <param name="strMiddleName">MiddleName of the user.</param>
    ''' <param name="strEmail">Email address of the user.</param>
    ''' <param name="strName">Username of the user.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function intUpdateUser(ByVal intUserID As Integer, ByVal strFirstName As String, ByVal strLastName As String, ByVal strCompany As String, ByVal strPhone As String, ByVal strWebAddress As String, ByVal strAddress1 As String, ByVal strAddress2 As String, ByVal strAddress3 As String, ByVal strCity As String, ByVal strInternationalState As String, ByVal strPostalCode As String, ByVal intCountryID As Integer, ByVal strFax As String, ByVal strJobTitle As String, ByVal strMiddleName As String, ByVal strEmail As String, ByVal strName As String)
        Return UserDB.intUpdateUser(intUserID, strFirstName, strLastName, strCompany, strPhone, strWebAddress, strAddress1, strAddress2, strAddress3, strCity, strInternationalState, strPostalCode, intCountryID, strFax, strJobTitle, strMiddleName, strEmail, strName)
    End Function

    ''' <summary>
    ''' Gets the UserID by username
    ''' </summary>
    ''' <param name="strUsername">Username of the user</param>
    ''' <returns></returns>
    ''' <remark>intGetUserID</remark>
    Public Shared Function intGetUserID(ByVal strUsername As String) As Integer
        Dim intUserID As Integer

        Dim dsTemp As DataSet = dsGetUser(strUsername)
        Dim dtTemp As DataTable = dsTemp.Tables(0)

        For Each drTemp As DataRow In dtTemp.Rows
            intUserID = drTemp("UserID")
            Exit For
        Next

        Return intUserID
    End Function

    ''' <summary>
    ''' Updates the user's status
    ''' </summary>
    ''' <param name="intUserID">UserID of the user</param>
    ''' <param name="intStatusID">StatusID of the user</param>
    ''' <returns></returns>
    ''' <remark>intUpdateUserStatus</remark>
    Public Shared Function intUpdateUserStatus(ByVal intUserID As Integer, ByVal intStatusID As Integer) As integer
        Return UserDB.intUpdateUserStatus(intUserID, intStatusID)
    End Function

    ''' <summary>
    ''' Update the user's verified email
    ''' </summary>
    ''' <param name="intUserID">UserID of the user</param>
    ''' <param name="strEmail">Email address of the user</param>
    ''' <returns></returns>
    ''' <remark>intVerifyEmail</remark>
    Public Shared Function intVerifyEmail(ByVal intUserID As Integer, ByVal strEmail As String) As Integer
        Return UserDB.intVerifyEmail(intUserID, strEmail)
    End Function

    ''' <summary>
    ''' Update the user's password
    ''' </summary>
    ''' <param name="intUserID">UserID of the user</param>
    ''' <param name="strPassword">Password of the user</param>
    ''' <returns></returns>
    ''' <remark>intUpdatePassword</remark>
    Public Shared Function intUpdatePassword(ByVal intUserID As Integer, ByVal strPassword As String) As Integer
        Return UserDB.intUpdatePassword(intUserID, strPassword)
    End Function

    ''' <summary>
    ''' Add user's email signature
    ''' </summary>
    ''' <param name="intUserID">UserID of the user</param>
    ''' <param name="strSignatureName">Signautre name of the signature</param>
    ''' <param name="strSignature">Content of the email signature</param>
    ''' <param name="strEmail">Email of the email signature</param>
    ''' <returns></returns>
    ''' <remark>intAddUserSignature</remark>
    Public Shared Function intAddUserSignature(ByVal intUserID As Integer, ByVal strSignatureName As String, ByVal strSignature As String, ByVal strEmail As String) As Integer
        Return UserDB.intAddUserSignature(intUserID, strSignatureName, strSignature, strEmail)
    End Function

    ''' <summary>
    ''' Returns DataSet object with all email's signature information 
    ''' </summary>
    ''' <param name="intUserID">UserID of the user</param>
    ''' <returns></returns>
    ''' <remark>dsGetUserSignature</remark>
    Public Shared Function dsGetUserSignature(ByVal intUserID As Integer) As dataset
        Return UserDB.dsGetUserSignature(intUserID)
    End Function

    ''' <summary>
    ''' Stores user's name and email into database
    ''' </summary>
    ''' <param name="intUserID">UserID of the user</param>
    ''' <param name="strUserEmail">A string of the user's name and email</param>
    ''' <returns></returns>
    ''' <remark>intAddUserEmail</remark>
    Public Shared Function intAddUserEmail(ByVal intUserID As Integer, ByVal strUserEmail As String) As Integer
        Return UserDB.intAddUserEmail(intUserID, strUserEmail)
    End Function

    ''' <summary>
    ''' Retrieve a user's name and email information
    ''' </summary>
    ''' <param name="intUserID">UserID of the user</param>
    ''' <returns></returns>
    ''' <remark>dsGetUserEmail</remark>
    Public Shared Function dsGetUserEmail(ByVal intUserID As Integer) As dataset
        Return UserDB.dsGetUserEmail(intUserID)
    End Function

    ''' <summary>
    ''' Retrieve a user's email signature
    ''' </summary>
    ''' <param name="intUserID">UserID of the user</param>
    ''' <param name="strUserSignatureName">Signature name of user</param>
    ''' <returns></returns>
    ''' <remark>strGetUserSignatureInfo</remark>
    Public Shared Function strGetUserSignatureInfo(ByVal intUserID As Integer, ByVal strUserSignatureName As String) As String()
        Return UserDB.strGetUserSignatureInfo(intUserID, strUserSignatureName)
    End Function

    ''' <summary>
    ''' Get all email's option for email that is set by user
    ''' </summary>
    ''' <param name="intUserID"></param>
    ''' <returns></returns>
    Public Shared Function dtGetOption(ByVal intUserID As Integer) As DataTable
        Return UserDB.dtGetOption(intUserID)
    End Function

    ''' <summary>
    ''' Get a specific option for a user
    ''' </summary>
    ''' <param name="intoption"></param>
    ''' <param name="intUserID"></param>
    ''' <returns></returns>
    Public Shared Function intGetOption(ByVal intUserID As Integer, ByVal intoption As Integer) As Integer
        Dim dtOption As DataTable = dtGetOption(intUserID)
        Dim drRow As DataRow
        Dim intReturn As Integer
        Select Case intoption
            Case intDoubleOpt
                For Each drRow In dtOption.Rows
                    intReturn = drRow.Item("double_opt_in")
                Next
        End Select
        If drRow Is Nothing Then
            addOptionRecord(intUserID)
            Return Nothing
        Else
            Return intReturn
        End If
    End Function

    Public Shared Sub UpdateOption(ByVal intUserID As Integer, ByVal intOption As Integer, ByVal intValue As Integer)
        UserDB.UpdateOption(intUserID, intOption, intValue)
    End Sub

    'Add an option record when user first create their account
    Public Shared Sub addOptionRecord(ByVal intUserID As Integer)
        UserDB.addOptionRecord(intUserID)
    End Sub

    ''' <summary>
    ''' Check if the email has been verified
    ''' </summary>
    ''' <param name="strEmail">Email string</param>
    ''' <param name="userID"></param>
    ''' <returns></returns>
    Public Shared Function isVerifiedEmail(ByVal userID As Integer, ByVal strEmail As String) As Boolean
        Dim userEmails As DataTable = dsGetUserEmail(userID).Tables(0)
        Dim keys(userEmails.Columns.Count - 1) As DataColumn
        userEmails.Columns.CopyTo(keys, 0)
        userEmails.PrimaryKey = keys
        If userEmails.Rows.Find(New Object() {strEmail}) Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the country name by given country ID
    ''' </summary>
    ''' <param name="countryID"></param>
    ''' <returns></returns>
    Public Shared Function strGetCountry(ByVal countryID As Integer) As String
        Dim countries As DataTable = GeneralDB.dsGetCountry.Tables(0)
        Dim keys(0) As DataColumn
        keys(0) = countries.Columns("country_id")
        countries.PrimaryKey = keys
        Dim result As DataRow = countries.Rows.Find(New Object() {countryID})
        If result Is Nothing Then
            Return ""
        Else
            Return result("country")
        End If

    End Function

    ''' <summary>
    ''' Log out the current user
    ''' </summary>
    ''' <remark>LogoutUser</remark>
    Public Shared Sub LogoutUser()
        If Not HttpContext.Current Is Nothing Then
            ' Get the IP address of the user, so that we can find it in the status lists.
            Dim IP As String = HttpContext.Current.Request.UserHostAddress
            ' get the admin list
            If HttpContext.Current.Application("AdminsOnline") Is Nothing = False Then
                Dim usersList As UsersStatus = CType(HttpContext.Current.Application("AdminsOnline"), UsersStatus)
                Dim index As Integer = usersList.IndexOf(IP)

                If index >= 0 Then
                    ' if user was found then remove it right away
                    ' update the collection and remove the user from the list
                    HttpContext.Current.Application.Lock()
                    usersList.RemoveAt(index)
                    HttpContext.Current.Application("AdminsOnline") = usersList
                    HttpContext.Current.Application.UnLock()
                End If
            End If
            ' get the spreaders list
            If HttpContext.Current.Application("SpreadersOnline") Is Nothing = False Then
                Dim usersList As UsersStatus = CType(HttpContext.Current.Application("SpreadersOnline"), UsersStatus)
                Dim index As Integer = usersList.IndexOf(IP)

                ' if user was found then remove it right away
                If index >= 0 Then
                    ' update the collection and remove the user from the list
                    HttpContext.Current.Application.Lock()
                    usersList.RemoveAt(index)
                    HttpContext.Current.Application("SpreadersOnline") = usersList
                    HttpContext.Current.Application.UnLock()
                End If
            End If
            'sign out the user
            SpreadSecurity.SignOut()

        End If
    End Sub

    ''' <summary>
    ''' Login the current user
    ''' </summary>
    ''' <param name="name">Username of the user</param>
    ''' <param name="IsRememberMe">true or false value - to remember the user, true to remember or false for not to remember</param>
    ''' <returns></returns>
    ''' <remark>LoginUser</remark>
    Public Shared Function LoginUser(ByVal name As String, ByVal IsRememberMe As Boolean) As Boolean

        If Not HttpContext.Current Is Nothing Then
            SpreadSecurity.SignIn(name, IsRememberMe)

            Dim strUser As New UsersDB
            Dim dbread As SqlClient.SqlDataReader = strUser.GetSingleUser(name)
            Dim status As Integer = 0
            Dim dateRegist As Date = Date.Now
            Dim intUserId As Integer = 0
            If dbread.Read Then
                intUserId = CInt(dbread("UserID"))
                status = CInt(dbread("status_id"))
                dateRegist = CDate(dbread("date_registered"))
            End If
            dbread.Close()
            'If trial user expired
            If status = intTrial Then

                If Date.Compare(Date.Now, dateRegist.AddDays(CDbl(ConfigurationManager.AppSettings("TrialPeriod")))) > 0 Then
                    intUpdateUserStatus(intUserId, intExpired)
                End If
            End If

            Return True
        End If
        Return False

    End Function


End Class
End Namespace
