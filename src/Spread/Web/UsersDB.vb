Imports Microsoft.VisualBasic
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient

Namespace Web

''' <summary>
''' Each method opens its own SqlConnection from the DefConnStr connection string and calls one
''' stored procedure with typed parameters; no connection or state is shared between calls.
''' </summary>
Public Class UsersDB
    Const intActive As Integer = 1

    Public Function AddUser(ByVal strName As String, ByVal strEmail As String, ByVal strPassword As String, ByVal intStatusID As Integer, ByVal dDate As DateTime) As Object

        ' Create Instance of Connection and Command Object
        Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim myCommand As New SqlCommand("Spread_AddUser", myConnection)

        myCommand.CommandType = CommandType.StoredProcedure


        ' With no size given, SqlClient sizes these NVarChar parameters from the length of each
        ' value, unlike the fixed sizes in the overload below.
        Dim paramName As New SqlParameter("@Name", SqlDbType.NVarChar)
        paramName.Value = strName
        myCommand.Parameters.Add(paramName)

        Dim paramEmail As New SqlParameter("@Email", SqlDbType.NVarChar)
        paramEmail.Value = strEmail
        myCommand.Parameters.Add(paramEmail)

        Dim paramPass As New SqlParameter("@Password", SqlDbType.NVarChar)
        paramPass.Value = strPassword
        myCommand.Parameters.Add(paramPass)

        Dim paramStatusID As New SqlParameter("@StatusID", SqlDbType.Int)
        paramStatusID.Value = intStatusID
        myCommand.Parameters.Add(paramStatusID)

        ' @UserID is output-only; its value is filled in only after ExecuteNonQuery completes,
        ' which is why it is read after the Try block.
        Dim paramUserID As New SqlParameter("@UserID", SqlDbType.Int)
        paramUserID.Direction = ParameterDirection.Output
        myCommand.Parameters.Add(paramUserID)

        Dim paramDate As New SqlParameter("@Date", SqlDbType.DateTime)
        paramDate.Value = dDate
        myCommand.Parameters.Add(paramDate)


        ' Execute Command
        Try
            myConnection.Open()
            myCommand.ExecuteNonQuery()
        Catch e As Exception
            ' The Finally block still runs after this Return, so the connection is closed on the
            ' failure path too.
            Return -1
        Finally
            ' Close is only called when Open succeeded.
            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
            End If
        End Try


        Return CInt(paramUserID.Value)

    End Function


    Public Function AddUser(ByVal fullName As String, ByVal email As String, ByVal password As String) As Integer

        ' Create Instance of Connection and Command Object
        Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim myCommand As New SqlCommand("Spread_AddUser", myConnection)

        myCommand.CommandType = CommandType.StoredProcedure

        ' Add Parameter
        Dim paramName As New SqlParameter("@Name", SqlDbType.NVarChar, 50)
        ' With fixed sizes here (50, 100, 50), SqlClient truncates longer input strings to that
        ' length before sending.
        paramName.Value = fullName
        myCommand.Parameters.Add(paramName)

        Dim paramEmail As New SqlParameter("@Email", SqlDbType.NVarChar, 100)
        paramEmail.Value = email
        myCommand.Parameters.Add(paramEmail)

        Dim paramPass As New SqlParameter("@Password", SqlDbType.NVarChar, 50)
        paramPass.Value = password
        myCommand.Parameters.Add(paramPass)

        Dim paramUserID As New SqlParameter("@UserID", SqlDbType.Int)
        paramUserID.Direction = ParameterDirection.Output
        myCommand.Parameters.Add(paramUserID)


        ' Execute Command
        Try
            myConnection.Open()
            myCommand.ExecuteNonQuery()
        Catch
            ' Any exception yields -1, and Finally still closes the connection.
            Return -1
        Finally
            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
            End If
        End Try


        Return paramUserID.Value

    End Function

    ''' <summary>
    ''' Runs Spread_DeleteUser for the given ID; there is no Try, so any database exception reaches
    ''' the caller.
    ''' </summary>
    Public Sub DeleteUser(ByVal userId As Integer)
        ' Create Instance of Connection and Command Object
        Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim myCommand As New SqlCommand("Spread_DeleteUser", myConnection)

        myCommand.CommandType = CommandType.StoredProcedure

        Dim paramUserID As New SqlParameter("@UserID", SqlDbType.Int)
        paramUserID.Value = userId
        myCommand.Parameters.Add(paramUserID)

        myConnection.Open()
        myCommand.ExecuteNonQuery()
        myConnection.Close()

    End Sub

    ''' <summary>
    ''' Sends the email and password for the given user ID through Spread_UpdateUser; exceptions
    ''' propagate as in DeleteUser.
    ''' </summary>
    Public Sub UpdateUser(ByVal userId As Integer, ByVal email As String, ByVal password As String)
        ' Create Instance of Connection and Command Object
        Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim myCommand As New SqlCommand("Spread_UpdateUser", myConnection)

        myCommand.CommandType = CommandType.StoredProcedure

        Dim paramUserID As New SqlParameter("@UserID", SqlDbType.Int)
        paramUserID.Value = userId
        myCommand.Parameters.Add(paramUserID)

        Dim paramEmail As New SqlParameter("@Email", SqlDbType.NVarChar, 100)
        paramEmail.Value = email
        myCommand.Parameters.Add(paramEmail)

        Dim paramPass As New SqlParameter("@Password", SqlDbType.NVarChar, 50)
        paramPass.Value = password
        myCommand.Parameters.Add(paramPass)

        myConnection.Open()
        myCommand.ExecuteNonQuery()
        myConnection.Close()

    End Sub

    ''' <summary>
    ''' Returns an open reader that owns the connection: CommandBehavior.CloseConnection makes
    ''' closing the reader close the connection, so the caller must close it after reading.
    ''' </summary>
    Public Function GetRolesByUser(ByVal email As String) As SqlDataReader

        Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim myCommand As New SqlCommand("Spread_GetRolesByUser", myConnection)

        myCommand.CommandType = CommandType.StoredProcedure

        Dim paramEmail As New SqlParameter("@Email", SqlDbType.NVarChar, 100)
        paramEmail.Value = email
        myCommand.Parameters.Add(paramEmail)

        myConnection.Open()

        Dim result As SqlDataReader = myCommand.ExecuteReader(CommandBehavior.CloseConnection)

        Return result

    End Function

    ''' <summary>
    ''' Same ownership rule as GetRolesByUser: the caller closes the returned reader to release the
    ''' connection.
    ''' </summary>
    Public Function GetSingleUser(ByVal email As String) As SqlDataReader

        Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim myCommand As New SqlCommand("Spread_GetSingleUser", myConnection)

        myCommand.CommandType = CommandType.StoredProcedure

        Dim paramEmail As New SqlParameter("@Email", SqlDbType.NVarChar, 100)
        paramEmail.Value = email
        myCommand.Parameters.Add(paramEmail)

        myConnection.Open()

        Dim result As SqlDataReader = myCommand.ExecuteReader(CommandBehavior.CloseConnection)

        Return result

    End Function

    ''' <summary>
    ''' Runs the same procedure as GetRolesByUser but reads it fully here, returning one string per
    ''' row from the RoleName column; no rows gives an empty array.
    ''' </summary>
    Public Function GetRoles(ByVal email As String) As String()

        Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim myCommand As New SqlCommand("Spread_GetRolesByUser", myConnection)

        myCommand.CommandType = CommandType.StoredProcedure

        Dim paramEmail As New SqlParameter("@Email", SqlDbType.NVarChar, 100)
        paramEmail.Value = email
        myCommand.Parameters.Add(paramEmail)

        myConnection.Open()

        Dim reader As SqlDataReader = myCommand.ExecuteReader(CommandBehavior.CloseConnection)

        Dim result As ArrayList = New ArrayList()

        While reader.Read()
            result.Add(reader("RoleName"))
        End While

        ' Because the reader was opened with CloseConnection, this Close also closes myConnection.
        reader.Close()

        ' ToArray with GetType(String) builds a typed String array, so every RoleName value must
        ' be a string.
        Return CType(result.ToArray(GetType(String)), String())

    End Function

    Public Function Login(ByVal email As String, ByVal password As String) As String

        Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim myCommand As New SqlCommand("Spread_UserLogin", myConnection)

        myCommand.CommandType = CommandType.StoredProcedure

        Dim paramEmail As New SqlParameter("@Email", SqlDbType.NVarChar, 100)
        paramEmail.Value = email
        myCommand.Parameters.Add(paramEmail)

        Dim paramPass As New SqlParameter("@Password", SqlDbType.NVarChar, 50)
        paramPass.Value = password
        myCommand.Parameters.Add(paramPass)

        ' SqlClient needs a size on a variable-length output parameter; the returned name is held
        ' to 100 characters.
        Dim paramUserName As New SqlParameter("@UserName", SqlDbType.NVarChar, 100)
        paramUserName.Direction = ParameterDirection.Output
        myCommand.Parameters.Add(paramUserName)

        myConnection.Open()
        myCommand.ExecuteNonQuery()
        myConnection.Close()

        ' And evaluates both tests, which is harmless here since neither can throw; the cast only
        ' happens once both pass.
        If Not paramUserName.Value Is Nothing And Not paramUserName.Value Is DBNull.Value Then
            Return CType(paramUserName.Value, String).Trim()
        End If

        Return String.Empty

    End Function

End Class

End Namespace
