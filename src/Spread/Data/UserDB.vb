' Wraps stored procedures that read and change users, their emails, signatures and options. Every
' method builds its own connection from the DefConnStr connection string, and the methods share no
' state. Reads fill a new DataSet through a SqlDataAdapter. Most writes open the connection inside
' a Try, run ExecuteNonQuery and close the connection in Finally. Most write methods return the
' affected row count, or -1 when the command throws, so callers check for a negative value instead
' of catching exceptions. UpdateOption rethrows its errors instead, and addOptionRecord returns
' nothing.
Imports Spread.Util
Imports System.Data.SqlClient
Imports System.Configuration

Namespace Data
''' <summary>
''' Every member is Shared and no instance state exists. The only class-level values are the option
''' enum and the constant that matches one of its values.
''' </summary>
Public Class UserDB

    ''' <summary>
    ''' Returns every result set the procedure produces, one DataTable each, named Table, Table1 and
    ''' so on by Fill. Fill opens the closed connection itself and closes it again, so no Open or
    ''' Close is needed here.
    ''' </summary>
    Public Shared Function dsGetUser() As DataSet
        ' If the DefConnStr entry is absent, ConnectionStrings returns Nothing and this line
        ' throws. This happens outside any Try, so even the methods that otherwise return -1 pass
        ' that error straight to the caller.
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim da As New SqlDataAdapter("NewsLetterSystem_UserDB_GetAllUser", cnDB)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        Dim ds As New DataSet
        da.Fill(ds)
        Return ds
    End Function

    ''' <summary>
    ''' The overloads are told apart by parameter type. An Integer argument picks this lookup by ID,
    ''' and a String picks the lookup by email below.
    ''' </summary>
    Public Shared Function dsGetUser(ByVal intUserID As Integer) As DataSet
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim da As New SqlDataAdapter("NewsLetterSystem_UserDB_GetUser", cnDB)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        Dim parUserID As New SqlParameter("@UserID", SqlDbType.Int)
        parUserID.Value = intUserID
        da.SelectCommand.Parameters.Add(parUserID)
        Dim ds As New DataSet
        da.Fill(ds)
        Return ds
    End Function

    ''' <summary>
    ''' A numeric string such as "42" still binds to this overload, so it is searched for as an
    ''' email, not as a user ID.
    ''' </summary>
    Public Shared Function dsGetUser(ByVal strEmail As String) As DataSet
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim da As New SqlDataAdapter("NewsLetterSystem_UserDB_GetUserByEmail", cnDB)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        Dim parEmail As New SqlParameter("@Email", SqlDbType.NVarChar)
        parEmail.Value = strEmail
        da.SelectCommand.Parameters.Add(parEmail)
        Dim ds As New DataSet
        da.Fill(ds)
        Return ds
    End Function

    ''' <summary>
    ''' Returns what ExecuteNonQuery reports as rows affected, or -1 if Open or the execution
    ''' throws. The Return inside Catch still runs Finally, so the connection is closed on both
    ''' paths.
    ''' </summary>
    Public Shared Function intUpdateUser(ByVal intUserID As Integer, ByVal strName As String, ByVal strEmail As String) As Integer
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLettterSystem_UserDB_UpdateUser", cnDB)
        cmd.CommandType = CommandType.StoredProcedure
        Dim parUserID As New SqlParameter("@UserID", SqlDbType.Int)
        parUserID.Value = intUserID
        cmd.Parameters.Add(parUserID)
        Dim parName As New SqlParameter("@Name", SqlDbType.NVarChar)
        parName.Value = strName
        cmd.Parameters.Add(parName)
        Dim parEmail As New SqlParameter("@Email", SqlDbType.NVarChar)
        parEmail.Value = strEmail
        cmd.Parameters.Add(parEmail)
        ' Starts at 0. The success path always overwrites it, and the failure path returns -1
        ' before reaching the final Return.
        Dim intResult As Integer = 0
        Try
            cnDB.Open()
            intResult = cmd.ExecuteNonQuery
        Catch ex As Exception
            Return -1
        Finally
            ' The state check covers the case where Open itself threw and the connection never
            ' opened.
            If cnDB.State = ConnectionState.Open Then
                cnDB.Close()
            End If
            cmd = Nothing
            cnDB = Nothing
        End Try
        Return intResult
    End Function

    ''' <summary>
    ''' Uses the same result codes as the three-argument overload. No As clause is given, so the
    ''' declared return type is Object and callers receive the integer boxed.
    ''' </summary>
    Public Shared Function intUpdateUser(ByVal intUserID As Integer, ByVal strFirstName As String, ByVal strLastName As String, ByVal strCompany As String, _
                                        ByVal strPhone As String, ByVal strWebAddress As String, ByVal strAddress1 As String, _
                                        ByVal strAddress2 As String, ByVal strAddress3 As String, ByVal strCity As String, _
                                        ByVal strInternationalState As String, ByVal strPostalCode As String, ByVal intCountryID As Integer, _
                                        ByVal strFax As String, ByVal strJobTitle As String, ByVal strMiddleName As String, _
                                        ByVal strEmail As String, ByVal strName As String)
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLetterSystem_UserDB_UpdateUserInfo", cnDB)
        cmd.CommandType = CommandType.StoredProcedure
        ' SqlClient passes stored-procedure parameters by name. The Add order therefore need not
        ' follow the procedure's own order, but each name must match one declared there.
        Dim parUserID As New SqlParameter("@UserID", SqlDbType.Int)
        parUserID.Value = intUserID
        cmd.Parameters.Add(parUserID)
        Dim parFirstName As New SqlParameter("@FirstName", SqlDbType.NVarChar)
        parFirstName.Value = strFirstName
        cmd.Parameters.Add(parFirstName)
        Dim parLastName As New SqlParameter("@LastName", SqlDbType.NVarChar)
        parLastName.Value = strLastName
        cmd.Parameters.Add(parLastName)
        Dim parCompany As New SqlParameter("@Company", SqlDbType.NVarChar)
        parCompany.Value = strCompany
        cmd.Parameters.Add(parCompany)
        Dim parPhone As New SqlParameter("@Phone", SqlDbType.NVarChar)
        parPhone.Value = strPhone
        cmd.Parameters.Add(parPhone)
        Dim parWebAddress As New SqlParameter("@WebAddress", SqlDbType.NVarChar)
        parWebAddress.Value = strWebAddress
        cmd.Parameters.Add(parWebAddress)
        Dim parAddress1 As New SqlParameter("@Address1", SqlDbType.NVarChar)
        parAddress1.Value = strAddress1
        cmd.Parameters.Add(parAddress1)
        Dim parAddress2 As New SqlParameter("@Address2", SqlDbType.NVarChar)
        parAddress2.Value = strAddress2
        cmd.Parameters.Add(parAddress2)
        Dim parAddress3 As New SqlParameter("@Address3", SqlDbType.NVarChar)
        parAddress3.Value = strAddress3
        cmd.Parameters.Add(parAddress3)
        Dim parCity As New SqlParameter("@City", SqlDbType.NVarChar)
        parCity.Value = strCity
        cmd.Parameters.Add(parCity)
        Dim parInternationalState As New SqlParameter("@InternationalState", SqlDbType.NVarChar)
        parInternationalState.Value = strInternationalState
        cmd.Parameters.Add(parInternationalState)
        Dim parPostalCode As New SqlParameter("@PostalCode", SqlDbType.NVarChar)
        parPostalCode.Value = strPostalCode
        cmd.Parameters.Add(parPostalCode)
        ' CountryID is the only integer among the profile fields; every other field is sent as
        ' NVarChar.
        Dim parCountryID As New SqlParameter("@CountryID", SqlDbType.Int)
        parCountryID.Value = intCountryID
        cmd.Parameters.Add(parCountryID)
        Dim parFax As New SqlParameter("@Fax", SqlDbType.NVarChar)
        parFax.Value = strFax
        cmd.Parameters.Add(parFax)
        Dim parJobTitle As New SqlParameter("@JobTitle", SqlDbType.NVarChar)
        parJobTitle.Value = strJobTitle
        cmd.Parameters.Add(parJobTitle)
        Dim parMiddleName As New SqlParameter("@MiddleName", SqlDbType.NVarChar)
        parMiddleName.Value = strMiddleName
        cmd.Parameters.Add(parMiddleName)
        Dim parEmail As New SqlParameter("@Email", SqlDbType.NVarChar)
        parEmail.Value = strEmail
        cmd.Parameters.Add(parEmail)
        Dim parName As New SqlParameter("@Name", SqlDbType.NVarChar)
        parName.Value = strName
        cmd.Parameters.Add(parName)
        Dim intResult As Integer = 0
        Try
            cnDB.Open()
            intResult = cmd.ExecuteNonQuery
        Catch ex As Exception
            Return -1
        Finally
            If cnDB.State = ConnectionState.Open Then
                cnDB.Close()
            End If
            cmd = Nothing
            cnDB = Nothing
        End Try
        Return intResult
    End Function

    ''' <summary>
    ''' Rows affected on success, -1 on any exception. The status number is passed through
    ''' unchecked, so its allowed range is whatever the procedure and table accept.
    ''' </summary>
    Public Shared Function intUpdateUserStatus(ByVal intUserID As Integer, ByVal intStatusID As Integer) As Integer
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLetterSystem_UserDB_UpdateUserStatus", cnDB)
        cmd.CommandType = CommandType.StoredProcedure
        Dim parUserID As New SqlParameter("@UserID", SqlDbType.Int)
        parUserID.Value = intUserID
        cmd.Parameters.Add(parUserID)
        Dim parStatusID As New SqlParameter("@StatusID", SqlDbType.Int)
        parStatusID.Value = intStatusID
        cmd.Parameters.Add(parStatusID)
        Dim intResult As Integer = 0
        Try
            cnDB.Open()
            intResult = cmd.ExecuteNonQuery
        Catch ex As Exception
            Return -1
        Finally
            If cnDB.State = ConnectionState.Open Then
                cnDB.Close()
            End If
            cmd = Nothing
            cnDB = Nothing
        End Try
        Return intResult
    End Function

    ''' <summary>
    ''' Returns rows affected, 0 when the failure text mentions a primary key, and -1 for any other
    ''' exception.
    ''' </summary>
    Public Shared Function intVerifyEmail(ByVal intUserID As Integer, ByVal strEmail As String) As Integer
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLetterSystem_UserDB_AddVerifyEmail", cnDB)
        cmd.CommandType = CommandType.StoredProcedure
        Dim parUserID As New SqlParameter("@UserID", SqlDbType.Int)
        parUserID.Value = intUserID
        cmd.Parameters.Add(parUserID)
        Dim parEmail As New SqlParameter("@Email", SqlDbType.NVarChar)
        parEmail.Value = strEmail
        cmd.Parameters.Add(parEmail)
        Dim intResult As Integer = 0
        Try
            cnDB.Open()
            intResult = cmd.ExecuteNonQuery
        Catch ex As Exception
            ' The test is on the server's message text. An insert that hits a primary key
            ' violation is reported as 0, not as a failure, so callers can tell an existing entry
            ' (0) apart from other errors (-1).
            If ex.Message.Contains("PRIMARY KEY") Then
                Return 0
            End If
            Return -1
        Finally
            If cnDB.State = ConnectionState.Open Then
                cnDB.Close()
            End If
            cmd = Nothing
            cnDB = Nothing
        End Try
        Return intResult
    End Function

    ''' <summary>
    ''' The password string reaches the procedure exactly as given. Rows affected, or -1 on any
    ''' exception.
    ''' </summary>
    Public Shared Function intUpdatePassword(ByVal intUserID As Integer, ByVal strPassword As String) As Integer
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLetterSystem_UserDB_UpdatePassword", cnDB)
        cmd.CommandType = CommandType.StoredProcedure
        Dim parUserID As New SqlParameter("@UserID", SqlDbType.Int)
        parUserID.Value = intUserID
        cmd.Parameters.Add(parUserID)
        Dim parPassword As New SqlParameter("@Password", SqlDbType.NVarChar)
        parPassword.Value = strPassword
        cmd.Parameters.Add(parPassword)

        Dim intResult As Integer = 0
        Try
            cnDB.Open()
            intResult = cmd.ExecuteNonQuery
        Catch ex As Exception
            Return -1
        Finally
            If cnDB.State = ConnectionState.Open Then
                cnDB.Close()
            End If
            cmd = Nothing
            cnDB = Nothing
        End Try
        Return intResult
    End Function

#Region "User Signature DB"

    ''' <summary>
    ''' Stores a named signature together with an email for the user. The result codes are the same
    ''' as the other writes: rows affected, or -1 on any exception.
    ''' </summary>
    Public Shared Function intAddUserSignature(ByVal intUserID As Integer, ByVal strSignatureName As String, ByVal strSignature As String, ByVal strEmail As String) As Integer
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLetterSystem_UserDB_AddUserSignature", cnDB)
        cmd.CommandType = CommandType.StoredProcedure
        Dim parUserID As New SqlParameter("@UserID", SqlDbType.Int)
        parUserID.Value = intUserID
        cmd.Parameters.Add(parUserID)
        Dim parUserSignatureName As New SqlParameter("@UserSignatureName", SqlDbType.NVarChar)
        parUserSignatureName.Value = strSignatureName
        cmd.Parameters.Add(parUserSignatureName)
        Dim parUserSignature As New SqlParameter("@UserSignature", SqlDbType.NVarChar)
        parUserSignature.Value = strSignature
        cmd.Parameters.Add(parUserSignature)
        Dim parUserEmail As New SqlParameter("@UserEmail", SqlDbType.NVarChar)
        parUserEmail.Value = strEmail
        cmd.Parameters.Add(parUserEmail)
        Dim intResult As Integer = 0
        Try
            cnDB.Open()
            intResult = cmd.ExecuteNonQuery
        Catch ex As Exception
            Return -1
        Finally
            If cnDB.State = ConnectionState.Open Then
                cnDB.Close()
            End If
        End Try
        Return intResult
    End Function

    ''' <summary>
    ''' Reads through Fill, so an error here reaches the caller as an exception instead of a -1.
    ''' </summary>
    Public Shared Function dsGetUserSignature(ByVal intUserID As Integer) As DataSet
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim da As New SqlDataAdapter("NewsLetterSystem_UserDB_GetUserSignature", cnDB)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        Dim parUserID As New SqlParameter("@UserID", SqlDbType.Int)
        parUserID.Value = intUserID
        da.SelectCommand.Parameters.Add(parUserID)
        Dim ds As New DataSet
        da.Fill(ds)
        Return ds
    End Function

    '--------- User Email Account ----------
    Public Shared Function intAddUserEmail(ByVal intUserID As Integer, ByVal strUserEmail As String) As Integer
        ' Adds another email address for the user. Rows affected on success, -1 on any exception.
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLetterSystem_UserDB_AddUserEmail", cnDB)
        cmd.CommandType = CommandType.StoredProcedure
        Dim parUserID As New SqlParameter("@UserID", SqlDbType.Int)
        parUserID.Value = intUserID
        cmd.Parameters.Add(parUserID)
        Dim parUserEmail As New SqlParameter("@UserEmail", SqlDbType.NVarChar)
        parUserEmail.Value = strUserEmail
        cmd.Parameters.Add(parUserEmail)
        Dim intResult As Integer = 0
        Try
            cnDB.Open()
            intResult = cmd.ExecuteNonQuery
        Catch ex As Exception
            Return -1
        Finally
            If cnDB.State = ConnectionState.Open Then
                cnDB.Close()
            End If
        End Try
        Return intResult
    End Function

    ''' <summary>
    ''' Each result set of the procedure becomes one table in the returned DataSet.
    ''' </summary>
    Public Shared Function dsGetUserEmail(ByVal intUserID As Integer) As DataSet
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim da As New SqlDataAdapter("NewsLetterSystem_UserDB_UserEmail", cnDB)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        Dim parUserID As New SqlParameter("@UserID", SqlDbType.Int)
        parUserID.Value = intUserID
        da.SelectCommand.Parameters.Add(parUserID)
        Dim ds As New DataSet
        da.Fill(ds)
        Return ds
    End Function

    ' Return string array with
    ' 0 = signature, 1 = email
    Public Shared Function strGetUserSignatureInfo(ByVal intUserID As Integer, ByVal strUserSignatureName As String) As String()
        ' Looks up one signature by user and signature name. Index 0 holds the signature and index
        ' 1 the email, both read from the same row.
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLetterSystem_UserDB_GetUserSignatureInfo", cnDB)
        cmd.CommandType = CommandType.StoredProcedure
        Dim parUserID As New SqlParameter("@UserID", SqlDbType.Int)
        parUserID.Value = intUserID
        cmd.Parameters.Add(parUserID)
        Dim parUserSignatureName As New SqlParameter("@UserSignatureName", SqlDbType.NVarChar)
        parUserSignatureName.Value = strUserSignatureName
        cmd.Parameters.Add(parUserSignatureName)
        ' This method has no Try. An error while opening or reading goes to the caller, and the
        ' reader is then left unclosed.
        cnDB.Open()
        ' CloseConnection ties the connection to the reader, so the dr.Close below also closes the
        ' connection.
        Dim dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Dim signature As String()
        ' ReDim with 2 creates three slots, 0 to 2. Only 0 and 1 are filled and slot 2 stays
        ' Nothing. When no row matches, all three stay Nothing.
        ReDim signature(2)
        ' With several matching rows, each pass overwrites both slots, so the last row read wins.
        ' A NULL column makes CStr throw an InvalidCastException.
        While dr.Read
            signature(0) = CStr(dr("user_signature"))
            signature(1) = CStr(dr("user_email"))
        End While
        dr.Close()
        Return signature
    End Function
#End Region
#Region "Option"
    ''' <summary>
    ''' UpdateOption turns these numbers into the option names sent to the procedure.
    ''' </summary>
    Enum UserOption
        double_opt_in = 1
        language = 2
    End Enum

    ''' <summary>
    ''' Holds the same number as UserOption.double_opt_in. UpdateOption's Select Case matches on it
    ''' for that option.
    ''' </summary>
    Const intDoubleOpt As Integer = 1

    ''' <summary>
    ''' Returns only the first result set. Tables(0) throws if the procedure produces no result set.
    ''' </summary>
    Public Shared Function dtGetOption(ByVal intUserID As Integer) As DataTable
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim da As New SqlDataAdapter("NewsLetterSystem_UserDB_GetOption", cnDB)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        Dim parUserID As New SqlParameter("@UserID", SqlDbType.Int)
        parUserID.Value = intUserID
        da.SelectCommand.Parameters.Add(parUserID)
        Dim ds As New DataSet
        da.Fill(ds)
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Unlike the update methods above, this one rethrows failures instead of returning -1, so
    ''' callers must catch. On success it returns rows affected.
    ''' </summary>
    Public Shared Function UpdateOption(ByVal intUserID As Integer, ByVal intOption As UserOption, ByVal strValue As String) As Integer
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLetterSystem_UserDB_UpdateOption", cnDB)
        cmd.CommandType = CommandType.StoredProcedure

        Dim parUserID As New SqlParameter("@UserID", SqlDbType.Int)
        parUserID.Value = intUserID
        cmd.Parameters.Add(parUserID)
        Dim parValue As New SqlParameter("@Value", SqlDbType.NVarChar)
        parValue.Value = strValue
        cmd.Parameters.Add(parValue)
        Dim parOption As New SqlParameter("@Option", SqlDbType.NVarChar)
        ' Maps the enum to the name the procedure expects: 1 (through intDoubleOpt) gives
        ' "double_opt_in" and 2 gives "language". Any other number matches no Case, and the
        ' parameter is added with no value set.
        Select Case intOption
            Case intDoubleOpt
                parOption.Value = "double_opt_in"
            Case UserOption.language
                parOption.Value = "language"
        End Select

        cmd.Parameters.Add(parOption)
        Dim intResult As Integer = 0
        Try
            cnDB.Open()
            intResult = cmd.ExecuteNonQuery
        Catch ex As Exception
            ' Closes the connection before the exception leaves. Finally also runs and then finds
            ' the connection already closed.
            cnDB.Close()
            Throw ex
        Finally
            If cnDB.State = ConnectionState.Open Then
                cnDB.Close()
            End If
            cmd = Nothing
            cnDB = Nothing
        End Try
        Return intResult
    End Function

    ''' <summary>
    ''' Any exception is caught and dropped, and the Sub returns nothing. Callers therefore get no
    ''' sign of whether the option row was added.
    ''' </summary>
    Public Shared Sub addOptionRecord(ByVal intUserID As Integer)
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLetterSystem_UserDB_OptionAddNewRecord", cnDB)
        cmd.CommandType = CommandType.StoredProcedure
        Dim parUserID As New SqlParameter("@UserID", SqlDbType.Int)
        parUserID.Value = intUserID
        cmd.Parameters.Add(parUserID)
        Try
            cnDB.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' Finally runs after this, but the connection is already closed, so the state check
            ' there skips the second Close.
            cnDB.Close()
        Finally
            If cnDB.State = ConnectionState.Open Then
                cnDB.Close()
            End If
            cmd = Nothing
            cnDB = Nothing
        End Try
    End Sub
#End Region
End Class
End Namespace
