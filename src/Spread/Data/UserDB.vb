Imports Spread.Util
Imports System.Data.SqlClient
Imports System.Configuration

Namespace Data
''' <summary>
''' Every method opens its own SqlConnection from the "DefConnStr" connection string and calls one
''' stored procedure; no connection or command is kept between calls.
''' </summary>
Public Class UserDB

    ''' <summary>
    ''' Fill opens the closed connection and closes it again itself. There is no Try block, so any
    ''' SQL error reaches the caller as an exception.
    ''' </summary>
    Public Shared Function dsGetUser() As DataSet
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim da As New SqlDataAdapter("NewsLetterSystem_UserDB_GetAllUser", cnDB)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        Dim ds As New DataSet
        da.Fill(ds)
        Return ds
    End Function

    Public Shared Function dsGetUser(ByVal intUserID As Integer) As DataSet
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim da As New SqlDataAdapter("NewsLetterSystem_UserDB_GetUser", cnDB)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        Dim par1 As New SqlParameter("@UserID", SqlDbType.Int)
        par1.Value = intUserID
        da.SelectCommand.Parameters.Add(par1)
        Dim ds As New DataSet
        da.Fill(ds)
        Return ds
    End Function

    Public Shared Function dsGetUser(ByVal strEmail As String) As DataSet
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim da As New SqlDataAdapter("NewsLetterSystem_UserDB_GetUserByEmail", cnDB)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        Dim par1 As New SqlParameter("@Email", SqlDbType.NVarChar)
        par1.Value = strEmail
        da.SelectCommand.Parameters.Add(par1)
        Dim ds As New DataSet
        da.Fill(ds)
        Return ds
    End Function

    ''' <summary>
    ''' Returns the row count from ExecuteNonQuery, or -1 when anything fails; errors are not
    ''' rethrown. ExecuteNonQuery also yields -1 when the procedure runs with SET NOCOUNT ON, so the
    ''' value alone does not tell that case from a failure.
    ''' </summary>
    Public Shared Function intUpdateUser(ByVal intUserID As Integer, ByVal strName As String, ByVal strEmail As String) As Integer
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLettterSystem_UserDB_UpdateUser", cnDB)
        cmd.CommandType = CommandType.StoredProcedure
        Dim par1 As New SqlParameter("@UserID", SqlDbType.Int)
        par1.Value = intUserID
        cmd.Parameters.Add(par1)
        Dim par2 As New SqlParameter("@Name", SqlDbType.NVarChar)
        par2.Value = strName
        cmd.Parameters.Add(par2)
        Dim par3 As New SqlParameter("@Email", SqlDbType.NVarChar)
        par3.Value = strEmail
        cmd.Parameters.Add(par3)
        Dim intResult As Integer = 0
        Try
            cnDB.Open()
            intResult = cmd.ExecuteNonQuery
        Catch ex As Exception
            Return -1
        Finally
            ' The state check covers the case where Open itself threw.
            If cnDB.State = ConnectionState.Open Then
                cnDB.Close()
            End If
            cmd = Nothing
            cnDB = Nothing
        End Try
        Return intResult
    End Function

    ''' <summary>
    ''' Takes every profile field in one call. With no As clause the function returns Object,
    ''' holding the same row count or -1 as intUpdateUser.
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
        ' With CommandType.StoredProcedure, SqlClient binds parameters by name. The order of the
        ' Add calls need not follow the procedure's list, but each name must match the procedure
        ' exactly.
        Dim par1 As New SqlParameter("@UserID", SqlDbType.Int)
        par1.Value = intUserID
        cmd.Parameters.Add(par1)
        Dim par2 As New SqlParameter("@FirstName", SqlDbType.NVarChar)
        par2.Value = strFirstName
        cmd.Parameters.Add(par2)
        Dim par3 As New SqlParameter("@LastName", SqlDbType.NVarChar)
        par3.Value = strLastName
        cmd.Parameters.Add(par3)
        Dim par4 As New SqlParameter("@Company", SqlDbType.NVarChar)
        par4.Value = strCompany
        cmd.Parameters.Add(par4)
        Dim par5 As New SqlParameter("@Phone", SqlDbType.NVarChar)
        par5.Value = strPhone
        cmd.Parameters.Add(par5)
        Dim par6 As New SqlParameter("@WebAddress", SqlDbType.NVarChar)
        par6.Value = strWebAddress
        cmd.Parameters.Add(par6)
        Dim par7 As New SqlParameter("@Address1", SqlDbType.NVarChar)
        par7.Value = strAddress1
        cmd.Parameters.Add(par7)
        Dim par8 As New SqlParameter("@Address2", SqlDbType.NVarChar)
        par8.Value = strAddress2
        cmd.Parameters.Add(par8)
        Dim par9 As New SqlParameter("@Address3", SqlDbType.NVarChar)
        par9.Value = strAddress3
        cmd.Parameters.Add(par9)
        Dim par10 As New SqlParameter("@City", SqlDbType.NVarChar)
        par10.Value = strCity
        cmd.Parameters.Add(par10)
        Dim par11 As New SqlParameter("@InternationalState", SqlDbType.NVarChar)
        par11.Value = strInternationalState
        cmd.Parameters.Add(par11)
        Dim par12 As New SqlParameter("@PostalCode", SqlDbType.NVarChar)
        par12.Value = strPostalCode
        cmd.Parameters.Add(par12)
        Dim par13 As New SqlParameter("@CountryID", SqlDbType.Int)
        par13.Value = intCountryID
        cmd.Parameters.Add(par13)
        Dim par14 As New SqlParameter("@Fax", SqlDbType.NVarChar)
        par14.Value = strFax
        cmd.Parameters.Add(par14)
        Dim par15 As New SqlParameter("@JobTitle", SqlDbType.NVarChar)
        par15.Value = strJobTitle
        cmd.Parameters.Add(par15)
        Dim par16 As New SqlParameter("@MiddleName", SqlDbType.NVarChar)
        par16.Value = strMiddleName
        cmd.Parameters.Add(par16)
        Dim par17 As New SqlParameter("@Email", SqlDbType.NVarChar)
        par17.Value = strEmail
        cmd.Parameters.Add(par17)
        Dim par18 As New SqlParameter("@Name", SqlDbType.NVarChar)
        par18.Value = strName
        cmd.Parameters.Add(par18)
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
    ''' Sets the user's status ID. Returns rows affected, or -1 on failure.
    ''' </summary>
    Public Shared Function intUpdateUserStatus(ByVal intUserID As Integer, ByVal intStatusID As Integer) As Integer
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLetterSystem_UserDB_UpdateUserStatus", cnDB)
        cmd.CommandType = CommandType.StoredProcedure
        Dim par1 As New SqlParameter("@UserID", SqlDbType.Int)
        par1.Value = intUserID
        cmd.Parameters.Add(par1)
        Dim par3 As New SqlParameter("@StatusID", SqlDbType.Int)
        par3.Value = intStatusID
        cmd.Parameters.Add(par3)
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
    ''' Records an e-mail as verified for the user. A row that already exists is reported as 0, not
    ''' -1.
    ''' </summary>
    Public Shared Function intVerifyEmail(ByVal intUserID As Integer, ByVal strEmail As String) As Integer
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLetterSystem_UserDB_AddVerifyEmail", cnDB)
        cmd.CommandType = CommandType.StoredProcedure
        Dim par1 As New SqlParameter("@UserID", SqlDbType.Int)
        par1.Value = intUserID
        cmd.Parameters.Add(par1)
        Dim par3 As New SqlParameter("@Email", SqlDbType.NVarChar)
        par3.Value = strEmail
        cmd.Parameters.Add(par3)
        Dim intResult As Integer = 0
        Try
            cnDB.Open()
            intResult = cmd.ExecuteNonQuery
        Catch ex As Exception
            ' The duplicate is detected from the SQL Server error text. A key violation counts as
            ' "already there" only while the message contains "PRIMARY KEY".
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
    ''' The password is sent to the procedure exactly as the caller passes it; this method does not
    ''' transform it.
    ''' </summary>
    Public Shared Function intUpdatePassword(ByVal intUserID As Integer, ByVal strPassword As String) As Integer
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLetterSystem_UserDB_UpdatePassword", cnDB)
        cmd.CommandType = CommandType.StoredProcedure
        Dim par1 As New SqlParameter("@UserID", SqlDbType.Int)
        par1.Value = intUserID
        cmd.Parameters.Add(par1)
        Dim par2 As New SqlParameter("@Password", SqlDbType.NVarChar)
        par2.Value = strPassword
        cmd.Parameters.Add(par2)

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
    ''' Adds a named signature with its sender e-mail. Returns rows affected, or -1 on failure.
    ''' </summary>
    Public Shared Function intAddUserSignature(ByVal intUserID As Integer, ByVal strSignatureName As String, ByVal strSignature As String, ByVal strEmail As String) As Integer
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLetterSystem_UserDB_AddUserSignature", cnDB)
        cmd.CommandType = CommandType.StoredProcedure
        Dim par1 As New SqlParameter("@UserID", SqlDbType.Int)
        par1.Value = intUserID
        cmd.Parameters.Add(par1)
        Dim par2 As New SqlParameter("@UserSignatureName", SqlDbType.NVarChar)
        par2.Value = strSignatureName
        cmd.Parameters.Add(par2)
        Dim par3 As New SqlParameter("@UserSignature", SqlDbType.NVarChar)
        par3.Value = strSignature
        cmd.Parameters.Add(par3)
        Dim par4 As New SqlParameter("@UserEmail", SqlDbType.NVarChar)
        par4.Value = strEmail
        cmd.Parameters.Add(par4)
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

    Public Shared Function dsGetUserSignature(ByVal intUserID As Integer) As DataSet
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim da As New SqlDataAdapter("NewsLetterSystem_UserDB_GetUserSignature", cnDB)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        Dim par1 As New SqlParameter("@UserID", SqlDbType.Int)
        par1.Value = intUserID
        da.SelectCommand.Parameters.Add(par1)
        Dim ds As New DataSet
        da.Fill(ds)
        Return ds
    End Function

    '--------- User Email Account ----------
    Public Shared Function intAddUserEmail(ByVal intUserID As Integer, ByVal strUserEmail As String) As Integer
        ' Returns rows affected, or -1 on failure; errors are not rethrown.
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLetterSystem_UserDB_AddUserEmail", cnDB)
        cmd.CommandType = CommandType.StoredProcedure
        Dim par1 As New SqlParameter("@UserID", SqlDbType.Int)
        par1.Value = intUserID
        cmd.Parameters.Add(par1)
        Dim par2 As New SqlParameter("@UserEmail", SqlDbType.NVarChar)
        par2.Value = strUserEmail
        cmd.Parameters.Add(par2)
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

    Public Shared Function dsGetUserEmail(ByVal intUserID As Integer) As DataSet
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim da As New SqlDataAdapter("NewsLetterSystem_UserDB_UserEmail", cnDB)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        Dim par1 As New SqlParameter("@UserID", SqlDbType.Int)
        par1.Value = intUserID
        da.SelectCommand.Parameters.Add(par1)
        Dim ds As New DataSet
        da.Fill(ds)
        Return ds
    End Function

    ' Return string array with
    ' 0 = signature, 1 = email
    Public Shared Function strGetUserSignatureInfo(ByVal intUserID As Integer, ByVal strUserSignatureName As String) As String()
        ' Unlike the update methods, errors here are not caught. An exception from Open or
        ' ExecuteReader goes to the caller.
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLetterSystem_UserDB_GetUserSignatureInfo", cnDB)
        cmd.CommandType = CommandType.StoredProcedure
        Dim par1 As New SqlParameter("@UserID", SqlDbType.Int)
        par1.Value = intUserID
        cmd.Parameters.Add(par1)
        Dim par2 As New SqlParameter("@UserSignatureName", SqlDbType.NVarChar)
        par2.Value = strUserSignatureName
        cmd.Parameters.Add(par2)
        cnDB.Open()
        ' CloseConnection ties the connection to the reader, so dr.Close below is what closes
        ' cnDB.
        Dim dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Dim signature As String()
        ' ReDim signature(2) gives three slots, 0 to 2. Only 0 and 1 are filled, and with no
        ' matching row both stay Nothing.
        ReDim signature(2)
        ' If several rows come back, the last one wins. CStr on a NULL column (DBNull) raises
        ' InvalidCastException, so both columns must be non-null.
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
    ''' The numbers are not sent to the database. UpdateOption maps them to the option names
    ''' "double_opt_in" and "language".
    ''' </summary>
    Enum UserOption
        double_opt_in = 1
        language = 2
    End Enum

    ''' <summary>
    ''' This equals UserOption.double_opt_in (1). The Select Case in UpdateOption tests against this
    ''' constant, so the two must keep the same value.
    ''' </summary>
    Const intDoubleOpt As Integer = 1

    ''' <summary>
    ''' Returns only the first result set. ds.Tables(0) throws if the procedure returns none.
    ''' </summary>
    Public Shared Function dtGetOption(ByVal intUserID As Integer) As DataTable
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim da As New SqlDataAdapter("NewsLetterSystem_UserDB_GetOption", cnDB)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        Dim par1 As New SqlParameter("@UserID", SqlDbType.Int)
        par1.Value = intUserID
        da.SelectCommand.Parameters.Add(par1)
        Dim ds As New DataSet
        da.Fill(ds)
        Dim dt As DataTable = ds.Tables(0)
        Return dt
    End Function

    ''' <summary>
    ''' Writes one option value as text. Unlike the other update methods, failures are rethrown to
    ''' the caller rather than returned as -1.
    ''' </summary>
    Public Shared Function UpdateOption(ByVal intUserID As Integer, ByVal intOption As UserOption, ByVal strValue As String) As Integer
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLetterSystem_UserDB_UpdateOption", cnDB)
        cmd.CommandType = CommandType.StoredProcedure

        Dim par4 As New SqlParameter("@UserID", SqlDbType.Int)
        par4.Value = intUserID
        cmd.Parameters.Add(par4)
        Dim par5 As New SqlParameter("@Value", SqlDbType.NVarChar)
        par5.Value = strValue
        cmd.Parameters.Add(par5)
        Dim par6 As New SqlParameter("@Option", SqlDbType.NVarChar)
        ' Any other UserOption value leaves @Option without a value.
        Select Case intOption
            Case intDoubleOpt
                par6.Value = "double_opt_in"
            Case UserOption.language
                par6.Value = "language"
        End Select

        cmd.Parameters.Add(par6)
        Dim intResult As Integer = 0
        Try
            cnDB.Open()
            intResult = cmd.ExecuteNonQuery
        Catch ex As Exception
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
    ''' Creates the option row for a user. Errors are caught and dropped, so the caller gets no sign
    ''' of failure.
    ''' </summary>
    Public Shared Sub addOptionRecord(ByVal intUserID As Integer)
        Dim cnDB As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmd As New SqlCommand("NewsLetterSystem_UserDB_OptionAddNewRecord", cnDB)
        cmd.CommandType = CommandType.StoredProcedure
        Dim par1 As New SqlParameter("@UserID", SqlDbType.Int)
        par1.Value = intUserID
        cmd.Parameters.Add(par1)
        Try
            cnDB.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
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
