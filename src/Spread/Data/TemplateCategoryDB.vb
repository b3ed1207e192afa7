' Static wrappers run the template-category stored procedures against the database named by the
' DefConnStr connection string. Each call builds its own connection and command and passes ids or
' names as typed parameters. The calls share no state, so they can be made in any order. The write
' calls open and close the connection themselves and return the row count from ExecuteNonQuery.
' The read calls leave the connection to a data adapter and return every result set the procedure
' yields as a DataSet.
Imports System.Data.SqlClient
Imports System.Configuration

Namespace Data
Public Class TemplateCategoryDB

#Region "Delete"
    ''' <summary>
    ''' Returns the row count reported by the delete procedure, or 0 when nothing matched. ADO.NET
    ''' reports -1 instead if the procedure sets NOCOUNT ON.
    ''' </summary>
    Public Shared Function intDeleteCategory(ByVal tempCat_id As Integer) As Integer

        Dim strConnStr As String = ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString
        Dim conConnStr As New SqlClient.SqlConnection(strConnStr)
        Dim cmdCat As New SqlClient.SqlCommand("NewsLetterSystem_TemplateCategoryDB_DeleteCategory", conConnStr)
        cmdCat.CommandType = CommandType.StoredProcedure

        Dim paramID As New SqlParameter("@cat_id", SqlDbType.Int)
        paramID.Value = tempCat_id
        cmdCat.Parameters.Add(paramID)


        Dim intAffectedRows As Integer = 0

        ' The Finally closes the connection even when ExecuteNonQuery throws, and the exception
        ' still reaches the caller.
        Try
            conConnStr.Open()
            intAffectedRows = cmdCat.ExecuteNonQuery
        Finally
            If conConnStr.State = ConnectionState.Open Then conConnStr.Close()
        End Try

        Return intAffectedRows

    End Function
#End Region


#Region "Insert"
    Public Shared Function intAddCategory(ByVal category_name As String, ByVal parent_id As Integer) As Integer

        Dim strConnStr As String = ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString
        Dim conConnStr As New SqlClient.SqlConnection(strConnStr)
        Dim cmdCat As New SqlClient.SqlCommand("NewsLetterSystem_TemplateCategoryDB_AddCategory ", conConnStr)
        cmdCat.CommandType = CommandType.StoredProcedure

        ' No size is given, so the NVarChar parameter is sized from the string's length when the
        ' command runs.
        Dim paramCategoryName As New SqlParameter("@cat_name", SqlDbType.NVarChar)
        paramCategoryName.Value = category_name
        cmdCat.Parameters.Add(paramCategoryName)

        Dim paramParentID As New SqlParameter("@parent", SqlDbType.Int)
        paramParentID.Value = parent_id
        cmdCat.Parameters.Add(paramParentID)

        Dim intAffectedRows As Integer = 0

        Try
            conConnStr.Open()
            intAffectedRows = cmdCat.ExecuteNonQuery
        Finally
            If conConnStr.State = ConnectionState.Open Then conConnStr.Close()
        End Try

        Return intAffectedRows

    End Function
#End Region

#Region "Select"


    ''' <summary>
    ''' No explicit Open is needed, because Fill opens the closed connection, reads, and closes it
    ''' again before returning.
    ''' </summary>
    Public Shared Function dsGetCategory(ByVal tempCat_id As Integer) As DataSet

        Dim strConnStr As String = ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString
        Dim conConnStr As New SqlClient.SqlConnection(strConnStr)
        Dim adpCat As New SqlClient.SqlDataAdapter("NewsLetterSystem_TemplateCategoryDB_GetCategory ", conConnStr)
        adpCat.SelectCommand.CommandType = CommandType.StoredProcedure

        Dim paramID As New SqlParameter("@cat_id", SqlDbType.Int)
        paramID.Value = tempCat_id
        adpCat.SelectCommand.Parameters.Add(paramID)

        Dim dsCat As New DataSet
        adpCat.Fill(dsCat)

        Return dsCat


    End Function

    Public Shared Function dsGetChildren(ByVal tempCat_id As Integer) As DataSet

        Dim strConnStr As String = ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString
        Dim conConnStr As New SqlClient.SqlConnection(strConnStr)
        Dim adpCat As New SqlClient.SqlDataAdapter("NewsLetterSystem_TemplateCategoryDB_GetChildren ", conConnStr)
        adpCat.SelectCommand.CommandType = CommandType.StoredProcedure

        Dim paramID As New SqlParameter("@cat_id", SqlDbType.Int)
        paramID.Value = tempCat_id
        adpCat.SelectCommand.Parameters.Add(paramID)

        Dim dsCat As New DataSet
        adpCat.Fill(dsCat)

        Return dsCat

    End Function

    Public Shared Function dsGetAllChildren(ByVal tempCat_id As Integer) As DataSet

        Dim strConnStr As String = ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString
        Dim conConnStr As New SqlClient.SqlConnection(strConnStr)
        Dim adpCat As New SqlClient.SqlDataAdapter("NewsLetterSystem_TemplateCategoryDB_GetAllChildren ", conConnStr)
        adpCat.SelectCommand.CommandType = CommandType.StoredProcedure

        Dim paramID As New SqlParameter("@cat_id", SqlDbType.Int)
        paramID.Value = tempCat_id
        adpCat.SelectCommand.Parameters.Add(paramID)

        Dim dsCat As New DataSet
        adpCat.Fill(dsCat)

        Return dsCat

    End Function

#End Region

End Class
End Namespace
