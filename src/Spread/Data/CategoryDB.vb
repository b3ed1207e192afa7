' Wraps a set of stored procedures for category and subscriber records behind shared functions, so
' callers never hold a connection or command themselves. Each function builds its own
' SqlConnection from the DefConnStr connection string, attaches typed parameters and runs exactly
' one procedure. Lookups return a DataSet filled by a SqlDataAdapter, counts and the new category
' ID come back through an Int output parameter, and writes return the row count from
' ExecuteNonQuery. The write functions and intAddCategory turn an exception inside their Try into
' -1, while the lookup and count functions let exceptions reach the caller. No state is kept
' between calls, so the functions can be called in any order.
Imports System.Data.SqlClient
Imports System.Configuration

Namespace Data
Public Class CategoryDB
    Public Shared Function intAddCategory(ByVal strCategoryName As String, ByVal intCategoryParentID As Integer, _
        ByVal intUserID As Integer, ByVal strDescription As String, ByVal intStatusID As Integer) As Integer

        Dim objParam As SqlParameter
        Dim objReturnParam As SqlParameter
        ' If the DefConnStr entry is absent, the lookup yields Nothing and this line throws before
        ' the Try is reached, so that case surfaces as an exception rather than as -1.
        Dim objConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCommand As New SqlCommand("NewsLetterSystem_CategoryDB_AddCategory", objConnection)

        ' With CommandType.StoredProcedure, SqlClient binds parameters by name, which is why the
        ' output parameter can be added ahead of the inputs.
        objCommand.CommandType = CommandType.StoredProcedure
        'Adds one output parameter.
        objReturnParam = New SqlParameter("@CategoryID", SqlDbType.Int)
        objReturnParam.Direction = ParameterDirection.Output
        objCommand.Parameters.Add(objReturnParam)

        'Add the rest of parameters.
        objParam = New SqlParameter("@CategoryName", SqlDbType.NVarChar)
        ' No Size is given, so the NVarChar length is taken from the value. A Nothing string
        ' leaves the parameter without a value, so the procedure's default applies, or the call
        ' fails and the function returns -1.
        objParam.Value = strCategoryName
        objCommand.Parameters.Add(objParam)

        objParam = New SqlParameter("@CategoryParentID", SqlDbType.Int)
        objParam.Value = intCategoryParentID
        objCommand.Parameters.Add(objParam)

        objParam = New SqlParameter("@UserID", SqlDbType.Int)
        objParam.Value = intUserID
        objCommand.Parameters.Add(objParam)

        ' NText carries the description without a fixed length limit, unlike the sized NVarChar
        ' used for names.
        objParam = New SqlParameter("@Description", SqlDbType.NText)
        objParam.Value = strDescription
        objCommand.Parameters.Add(objParam)

        objParam = New SqlParameter("@StatusID", SqlDbType.Int)
        objParam.Value = intStatusID
        objCommand.Parameters.Add(objParam)

        Try
            objConnection.Open()
            ' The row count is ignored here; the result that matters is the output parameter.
            objCommand.ExecuteNonQuery()

        Catch objException As Exception
            Return -1
        Finally
            If objConnection.State = ConnectionState.Open Then
                objConnection.Close()
            End If
        End Try

        ' An output value stays on the parameter after the connection closes, so reading it after
        ' the Finally is valid. For example, if the procedure sets @CategoryID to 42, the function
        ' returns 42.
        Return CInt(objReturnParam.Value)

    End Function

    ''' <summary>
    ''' Returns the category rows that the procedure selects for the user. Fill opens the closed
    ''' connection itself and closes it again, so no Open or Close is written, and any error from
    ''' Fill propagates to the caller.
    ''' </summary>
    Public Shared Function dsGetCategory(ByVal intUserID As Integer) As DataSet
        Dim objConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objParam As SqlParameter
        Dim objDataAdapter As New SqlDataAdapter("NewsLetterSystem_CategoryDB_GetCategory", objConnection)
        objDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

        objParam = New SqlParameter("@UserID", SqlDbType.Int)
        objParam.Value = intUserID
        objDataAdapter.SelectCommand.Parameters.Add(objParam)

        Dim ds As New DataSet
        objDataAdapter.Fill(ds)

        Return ds
    End Function

    Public Shared Function dsGetCategory(ByVal intUserID As Integer, ByVal intStatusID As Integer) As DataSet
        Dim objConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objParam As SqlParameter
        Dim objDataAdapter As New SqlDataAdapter("NewsLetterSystem_CategoryDB_GetCategoryByStatus", objConnection)
        objDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

        objParam = New SqlParameter("@UserID", SqlDbType.Int)
        objParam.Value = intUserID
        objDataAdapter.SelectCommand.Parameters.Add(objParam)

        objParam = New SqlParameter("@StatusID", SqlDbType.Int)
        objParam.Value = intStatusID
        objDataAdapter.SelectCommand.Parameters.Add(objParam)

        Dim ds As New DataSet
        objDataAdapter.Fill(ds)

        Return ds
    End Function

    ''' <summary>
    ''' Fetches one category by its ID. Fill puts the rows into the DataSet's first table, named
    ''' Table, so callers read them from Tables(0).
    ''' </summary>
    Public Shared Function dsGetSingleCategory(ByVal intCategoryID As Integer) As DataSet
        Dim objConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objParam As SqlParameter
        Dim objDataAdapter As New SqlDataAdapter("NewsLetterSystem_CategoryDB_GetSingleCategory", objConnection)
        objDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

        objParam = New SqlParameter("@CategoryID", SqlDbType.Int)
        objParam.Value = intCategoryID
        objDataAdapter.SelectCommand.Parameters.Add(objParam)

        Dim ds As New DataSet
        objDataAdapter.Fill(ds)

        Return ds
    End Function

    Public Shared Function dsGetSingleCategory(ByVal intUserID As Integer, ByVal strCategoryName As String) As DataSet
        Dim objConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objParam As SqlParameter
        Dim objDataAdapter As New SqlDataAdapter("NewsLetterSystem_CategoryDB_GetSingleCategoryByName", objConnection)
        objDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

        objParam = New SqlParameter("@UserID", SqlDbType.Int)
        objParam.Value = intUserID
        objDataAdapter.SelectCommand.Parameters.Add(objParam)

        objParam = New SqlParameter("@Name", SqlDbType.NVarChar)
        objParam.Value = strCategoryName
        objDataAdapter.SelectCommand.Parameters.Add(objParam)

        Dim ds As New DataSet
        objDataAdapter.Fill(ds)

        Return ds
    End Function

    Public Shared Function intGetSubscriberCount(ByVal intCategoryID As Integer) As Integer
        Dim objConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objParam As SqlParameter
        Dim objReturnParam As SqlParameter
        Dim objCommand As New SqlCommand("NewsLetterSystem_CategoryDB_GetSubscriberCount", objConnection)
        objCommand.CommandType = CommandType.StoredProcedure

        objParam = New SqlParameter("@CategoryID", SqlDbType.Int)
        objParam.Value = intCategoryID
        objCommand.Parameters.Add(objParam)

        objReturnParam = New SqlParameter("@Count", SqlDbType.Int)
        objReturnParam.Direction = ParameterDirection.Output
        objCommand.Parameters.Add(objReturnParam)

        ' Unlike Fill, ExecuteNonQuery requires an already open connection, so Open must come
        ' before it and Close after it.
        objConnection.Open()
        objCommand.ExecuteNonQuery()
        objConnection.Close()

        ' The output value is converted through its string form, so a count of 17 travels as "17"
        ' and comes back as 17.
        Return CInt(objReturnParam.Value.ToString)
    End Function

    Public Shared Function intGetSubscriberCount(ByVal intCategoryID As Integer, ByVal intStatusID As Integer) As Integer
        Dim objConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objParam As SqlParameter
        Dim objReturnParam As SqlParameter
        Dim objCommand As New SqlCommand("NewsLetterSystem_CategoryDB_GetSubscriberCountByStatus", objConnection)
        objCommand.CommandType = CommandType.StoredProcedure

        objParam = New SqlParameter("@CategoryID", SqlDbType.Int)
        objParam.Value = intCategoryID
        objCommand.Parameters.Add(objParam)

        objParam = New SqlParameter("@StatusID", SqlDbType.Int)
        objParam.Value = intStatusID
        objCommand.Parameters.Add(objParam)

        objReturnParam = New SqlParameter("@Count", SqlDbType.Int)
        objReturnParam.Direction = ParameterDirection.Output
        objCommand.Parameters.Add(objReturnParam)

        objConnection.Open()
        objCommand.ExecuteNonQuery()
        objConnection.Close()

        Return CInt(objReturnParam.Value.ToString)
    End Function

    Public Shared Function intGetTotalSubscription(ByVal intUserID As Integer) As Integer
        Dim objConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objParam As SqlParameter
        Dim objReturnParam As SqlParameter
        Dim objCommand As New SqlCommand("NewsLetterSystem_CategoryDB_GetTotalSubscription", objConnection)
        objCommand.CommandType = CommandType.StoredProcedure

        objParam = New SqlParameter("@UserID", SqlDbType.Int)
        objParam.Value = intUserID
        objCommand.Parameters.Add(objParam)

        objReturnParam = New SqlParameter("@Count", SqlDbType.Int)
        objReturnParam.Direction = ParameterDirection.Output
        objCommand.Parameters.Add(objReturnParam)

        objConnection.Open()
        objCommand.ExecuteNonQuery()
        objConnection.Close()

        Return CInt(objReturnParam.Value.ToString)
    End Function

    ''' <summary>
    ''' Renames a category and returns what ExecuteNonQuery reports as the rows affected by the
    ''' procedure, or -1 when an exception is caught.
    ''' </summary>
    Public Shared Function intUpdateCategoryName(ByVal intCategoryID As Integer, ByVal strNewName As String) As Integer
        Dim intAffectedRows As Integer
        Dim objConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCommand As New SqlCommand("NewsLetterSystem_CategoryDB_UpdateCategoryName", objConnection)
        objCommand.CommandType = CommandType.StoredProcedure

        Dim objParam As SqlParameter = New SqlParameter("@CategoryID", SqlDbType.Int)
        objParam.Value = intCategoryID
        objCommand.Parameters.Add(objParam)

        objParam = New SqlParameter("@CategoryName", SqlDbType.NVarChar)
        objParam.Value = strNewName
        objCommand.Parameters.Add(objParam)

        ' The count starts at 0, and only a completed ExecuteNonQuery replaces it.
        intAffectedRows = 0
        Try
            objConnection.Open()
            intAffectedRows = objCommand.ExecuteNonQuery()
        Catch objException As Exception
            Return -1
        Finally
            If objConnection.State = ConnectionState.Open Then
                objConnection.Close()
            End If
            ' The Finally runs on both the normal path and the Return -1 path, so the connection
            ' is closed before the local references are cleared.
            objCommand = Nothing
            objConnection = Nothing
        End Try

        Return intAffectedRows

    End Function

    ''' <summary>
    ''' Replaces a category's description and returns the rows affected, or -1 on any exception. It
    ''' follows the same open, execute and close pattern as intUpdateCategoryName.
    ''' </summary>
    Public Shared Function intUpdateCategoryDescription(ByVal intCategoryID As Integer, ByVal strDescription As String) As Integer
        Dim intAffectedRows As Integer
        Dim objConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCommand As New SqlCommand("NewsLetterSystem_CategoryDB_UpdateCategoryDescription", objConnection)
        objCommand.CommandType = CommandType.StoredProcedure

        'Add two parameters.
        Dim objParam As SqlParameter = New SqlParameter("@CategoryID", SqlDbType.Int)
        objParam.Value = intCategoryID
        objCommand.Parameters.Add(objParam)

        objParam = New SqlParameter("@Description", SqlDbType.NText)
        objParam.Value = strDescription
        objCommand.Parameters.Add(objParam)

        intAffectedRows = 0
        Try
            objConnection.Open()
            intAffectedRows = objCommand.ExecuteNonQuery()
        Catch objException As Exception
            Return -1
        Finally
            If objConnection.State = ConnectionState.Open Then
                objConnection.Close()
            End If
            objCommand = Nothing
            objConnection = Nothing
        End Try

        Return intAffectedRows
    End Function

    ''' <summary>
    ''' Sets a category's status ID and returns the rows affected, or -1 when the call throws.
    ''' </summary>
    Public Shared Function intUpdateCategoryStatus(ByVal intCategoryID As Integer, ByVal intStatusID As Integer) As Integer
        Dim intAffectedRows As Integer
        Dim objConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCommand As New SqlCommand("NewsLetterSystem_CategoryDB_UpdateCategoryStatus", objConnection)
        objCommand.CommandType = CommandType.StoredProcedure

        'Add two parameters.
        Dim objParam As SqlParameter = New SqlParameter("@CategoryID", SqlDbType.Int)
        objParam.Value = intCategoryID
        objCommand.Parameters.Add(objParam)

        objParam = New SqlParameter("@StatusID", SqlDbType.Int)
        objParam.Value = intStatusID
        objCommand.Parameters.Add(objParam)

        intAffectedRows = 0
        Try
            objConnection.Open()
            intAffectedRows = objCommand.ExecuteNonQuery()
        Catch objException As Exception
            Return -1
        Finally
            If objConnection.State = ConnectionState.Open Then
                objConnection.Close()
            End If
            objCommand = Nothing
            objConnection = Nothing
        End Try

        Return intAffectedRows
    End Function

    Public Shared Function intUpdateCategorySubscriberStatus(ByVal intCategoryID As Integer, ByVal intSubscriberID As Integer, _
        ByVal dDate As Date, ByVal intStatusID As Integer) As Integer

        Dim objParam As SqlParameter
        Dim intAffectedRows As Integer
        Dim objConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCommand As New SqlCommand("NewsLetterSystem_CategoryDB_UpdateCategorySubscriberStatus", objConnection)
        objCommand.CommandType = CommandType.StoredProcedure

        'Add four parameters.
        objParam = New SqlParameter("@CategoryID", SqlDbType.Int)
        objParam.Value = intCategoryID
        objCommand.Parameters.Add(objParam)

        objParam = New SqlParameter("@SubscriberID", SqlDbType.Int)
        objParam.Value = intSubscriberID
        objCommand.Parameters.Add(objParam)

        ' SqlDbType.DateTime accepts a narrower range than .NET Date, and the default Date value
        ' lies below that range. Passing it makes the execute step throw, which this function
        ' reports as -1.
        objParam = New SqlParameter("@AddedDate", SqlDbType.DateTime)
        objParam.Value = dDate
        objCommand.Parameters.Add(objParam)

        objParam = New SqlParameter("@StatusID", SqlDbType.Int)
        objParam.Value = intStatusID
        objCommand.Parameters.Add(objParam)

        intAffectedRows = 0
        Try
            objConnection.Open()
            intAffectedRows = objCommand.ExecuteNonQuery()
        Catch objException As Exception
            Return -1
        Finally
            If objConnection.State = ConnectionState.Open Then
                objConnection.Close()
            End If
            objCommand = Nothing
            objConnection = Nothing
        End Try

        Return intAffectedRows
    End Function

    ''' <summary>
    ''' Links a subscriber to a category using the same four values as
    ''' intUpdateCategorySubscriberStatus, but through the insert procedure. Any database error
    ''' raised during the call is returned as -1 rather than thrown.
    ''' </summary>
    Public Shared Function intAddSubscriber(ByVal intCategoryID As Integer, ByVal intSubscriberID As Integer, _
        ByVal dAddedDate As Date, ByVal intStatusID As Integer) As Integer

        Dim intAffectedRows As Integer
        Dim objConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objCommand As New SqlCommand("NewsLetterSystem_CategoryDB_AddSubscriberIntoCategory", objConnection)
        objCommand.CommandType = CommandType.StoredProcedure

        Dim objParam As SqlParameter = New SqlParameter("@CategoryID", SqlDbType.Int)
        objParam.Value = intCategoryID
        objCommand.Parameters.Add(objParam)

        objParam = New SqlParameter("@SubscriberID", SqlDbType.Int)
        objParam.Value = intSubscriberID
        objCommand.Parameters.Add(objParam)

        objParam = New SqlParameter("@AddedDate", SqlDbType.DateTime)
        objParam.Value = dAddedDate
        objCommand.Parameters.Add(objParam)

        objParam = New SqlParameter("@StatusID", SqlDbType.Int)
        objParam.Value = intStatusID
        objCommand.Parameters.Add(objParam)

        ' As in the update functions, 0 stays only until ExecuteNonQuery returns, and a caught
        ' exception returns -1 instead.
        intAffectedRows = 0
        Try
            objConnection.Open()
            intAffectedRows = objCommand.ExecuteNonQuery()
        Catch objException As Exception
            Return -1
        Finally
            If objConnection.State = ConnectionState.Open Then
                objConnection.Close()
            End If
            objCommand = Nothing
            objConnection = Nothing
        End Try

        Return intAffectedRows
    End Function

    ''' <summary>
    ''' Returns the subscriber rows that the procedure selects for a category. Fill manages the
    ''' connection, and errors propagate to the caller.
    ''' </summary>
    Public Shared Function dsGetSubscriber(ByVal intCategoryID As Integer) As DataSet
        Dim objConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objParam As SqlParameter
        Dim objDataAdapter As New SqlDataAdapter("NewsLetterSystem_CategoryDB_GetSubscriber", objConnection)
        objDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

        objParam = New SqlParameter("@CategoryID", SqlDbType.Int)
        objParam.Value = intCategoryID
        objDataAdapter.SelectCommand.Parameters.Add(objParam)

        Dim ds As New DataSet
        objDataAdapter.Fill(ds)

        Return ds
    End Function

    ''' <summary>
    ''' Fetches a single subscriber's rows within a category by passing both IDs. The
    ''' single-argument overload returns the category's subscribers instead.
    ''' </summary>
    Public Shared Function dsGetSubscriber(ByVal intCategoryID As Integer, ByVal intSubscriberID As Integer) As DataSet
        Dim objConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim objParam As SqlParameter
        Dim objDataAdapter As New SqlDataAdapter("NewsLetterSystem_CategoryDB_GetSingleSubscriber", objConnection)
        objDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

        objParam = New SqlParameter("@CategoryID", SqlDbType.Int)
        objParam.Value = intCategoryID
        objDataAdapter.SelectCommand.Parameters.Add(objParam)

        objParam = New SqlParameter("@SubscriberID", SqlDbType.Int)
        objParam.Value = intSubscriberID
        objDataAdapter.SelectCommand.Parameters.Add(objParam)

        Dim ds As New DataSet
        objDataAdapter.Fill(ds)

        Return ds
    End Function


End Class
End Namespace
