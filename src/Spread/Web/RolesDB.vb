Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration

Namespace Web


    ''' <summary>
    ''' Data access for roles, role membership and the user list. Each call opens its own connection
    ''' from "DefConnStr" and runs one stored procedure.
    ''' </summary>
    Public Class RolesDB

        ''' <summary>
        ''' Returns an open reader whose connection closes only when the caller closes the reader.
        ''' </summary>
        Public Function GetRoles() As SqlDataReader

            'Create instance of connection and command object
            Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim myCommand As New SqlCommand("Spread_GetRoles", myConnection)

            'Mark the command as a SPROC
            myCommand.CommandType = CommandType.StoredProcedure

            'Execute the command
            myConnection.Open()
            Dim result As SqlDataReader = myCommand.ExecuteReader(CommandBehavior.CloseConnection)

            Return result
        End Function

        Public Function AddRole(ByVal roleName As String) As Integer
            'create instance of connction and command object
            Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim myCommand As New SqlCommand("Spread_AddRole", myConnection)

            'Mark the command as a SPROC
            myCommand.CommandType = CommandType.StoredProcedure

            'Add parameter
            Dim paramName As New SqlParameter("@RoleName", SqlDbType.NVarChar, 50)
            paramName.Value = roleName
            myCommand.Parameters.Add(paramName)

            Dim roleID As New SqlParameter("@RoleID", SqlDbType.Int, 4)
            roleID.Direction = ParameterDirection.Output
            myCommand.Parameters.Add(roleID)

            'execute the command
            myConnection.Open()
            myCommand.ExecuteNonQuery()
            myConnection.Close()

            ' roleID.Value is an Object that is converted to Integer on return. A NULL output
            ' cannot convert and throws.
            Return roleID.Value

        End Function

        Public Sub DeleteRole(ByVal roleId As Integer)

            'create instance of connction and command object
            Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim myCommand As New SqlCommand("Spread_DeleteRole", myConnection)

            'Mark the commmand as a SPROC
            myCommand.CommandType = CommandType.StoredProcedure

            'Add parameters
            Dim paramID As New SqlParameter("@RoleID", SqlDbType.Int, 4)
            paramID.Value = roleId
            myCommand.Parameters.Add(paramID)

            'Execute the command
            myConnection.Open()
            myCommand.ExecuteNonQuery()
            myConnection.Close()

        End Sub

        ''' <summary>
        ''' Renames the role identified by roleId to roleName.
        ''' </summary>
        Public Sub UpdateRole(ByVal roleId As Integer, ByVal roleName As String)

            'create instance of connection and command object
            Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim myCommand As New SqlCommand("Spread_UpdateRole", myConnection)

            'Mark the command as SPROC
            myCommand.CommandType = CommandType.StoredProcedure

            'Add parameters
            Dim paramID As New SqlParameter("@RoleID", SqlDbType.Int, 4)
            paramID.Value = roleId
            myCommand.Parameters.Add(paramID)

            Dim paramName As New SqlParameter("@RoleName", SqlDbType.NVarChar, 50)
            paramName.Value = roleName
            myCommand.Parameters.Add(paramName)

            ' Execute the command
            myConnection.Open()
            myCommand.ExecuteNonQuery()
            myConnection.Close()

        End Sub

        ''' <summary>
        ''' Returns an open reader of the members of one role. The caller must close it to release
        ''' the connection.
        ''' </summary>
        Public Function GetRoleMembers(ByVal roleId As Integer) As SqlDataReader

            ' Create instance of connection and command object
            Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim myCommand As New SqlCommand("Spread_GetRoleMembership", myConnection)

            ' Mark the command as a SPROC
            myCommand.CommandType = CommandType.StoredProcedure

            ' Add parameters
            Dim paramID As New SqlParameter("@RoleID", SqlDbType.Int, 4)
            paramID.Value = roleId
            myCommand.Parameters.Add(paramID)

            ' Execute the command
            myConnection.Open()
            Dim result As SqlDataReader = myCommand.ExecuteReader(CommandBehavior.CloseConnection)

            Return result

        End Function

        ''' <summary>
        ''' roleId comes first and userId second. Both are Integer, so swapped arguments compile
        ''' without error.
        ''' </summary>
        Public Sub AddUserRole(ByVal roleId As Integer, ByVal userId As Integer)

            ' Create instance of connection and command object
            Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim myCommand As New SqlCommand("Spread_AddUserRole", myConnection)

            ' Mark the command as a SPROC
            myCommand.CommandType = CommandType.StoredProcedure

            ' Add parameters
            Dim paramRoleID As New SqlParameter("@RoleID", SqlDbType.Int, 4)
            paramRoleID.Value = roleId
            myCommand.Parameters.Add(paramRoleID)

            Dim paramUserID As New SqlParameter("@UserID", SqlDbType.Int, 4)
            paramUserID.Value = userId
            myCommand.Parameters.Add(paramUserID)

            ' Add and execute the command
            myConnection.Open()
            myCommand.ExecuteNonQuery()
            myConnection.Close()

        End Sub

        ''' <summary>
        ''' This uses the same argument order as AddUserRole: roleId, then userId.
        ''' </summary>
        Public Sub DeleteUserRole(ByVal roleId As Integer, ByVal userId As Integer)

            ' Create instance of connection and command object
            Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim myCommand As New SqlCommand("Spread_DeleteUserRole", myConnection)

            ' Mark the command as a SPROC
            myCommand.CommandType = CommandType.StoredProcedure

            ' Add parameters
            Dim paramRoleID As New SqlParameter("@RoleID", SqlDbType.Int, 4)
            paramRoleID.Value = roleId
            myCommand.Parameters.Add(paramRoleID)

            Dim paramUeserID As New SqlParameter("@UserID", SqlDbType.Int, 4)
            paramUeserID.Value = userId
            myCommand.Parameters.Add(paramUeserID)

            ' Execute the command
            myConnection.Open()
            myCommand.ExecuteNonQuery()
            myConnection.Close()
        End Sub

        ''' <summary>
        ''' Returns an open reader from Spread_GetUsers. Closing the reader closes its connection.
        ''' </summary>
        Public Function GetUsers() As SqlDataReader

            ' Create instance of connection and command object
            Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim myCommand As New SqlCommand("Spread_GetUsers", myConnection)

            ' Mark the command as a SPROC
            myCommand.CommandType = CommandType.StoredProcedure

            ' Execute the command
            myConnection.Open()
            Dim result As SqlDataReader = myCommand.ExecuteReader(CommandBehavior.CloseConnection)

            Return result

        End Function

    End Class

End Namespace
