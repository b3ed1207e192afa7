' Static functions add, look up and remove template file records through stored procedures on the
' DefConnStr database. intAddFile inserts a record and hands back its new id through an output
' parameter, and that id is the key that dsGetSingleFile and intDeleteFile accept. The lookups
' return DataSets filled by a data adapter that opens and closes its own connection. The writes
' open and close a fresh connection on each call, and no state is kept between calls.
Imports System.Data.SqlClient
Imports System.Configuration

Namespace Data
Public Class TemplateFileDB

#Region "Insert"
    Public Shared Function intAddFile(ByVal intTemplateID As Integer, ByVal strFileName As String, ByVal dDate As Date) As Integer
        Dim conConnStr As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmdInsertFile As New SqlClient.SqlCommand("NewsLetterSystem_TemplateFileDB_AddFile", conConnStr)
        cmdInsertFile.CommandType = CommandType.StoredProcedure

        ' The output parameter carries no input value. ADO.NET fills its Value only after
        ' ExecuteNonQuery completes, which is why it is read after the Try block.
        Dim paramFileID As New SqlParameter("@FileID", SqlDbType.Int)
        paramFileID.Direction = ParameterDirection.Output
        cmdInsertFile.Parameters.Add(paramFileID)

        Dim paramTemplateID As New SqlParameter("@TemplateID", SqlDbType.Int) : paramTemplateID.Value = intTemplateID : cmdInsertFile.Parameters.Add(paramTemplateID)
        Dim paramFileName As New SqlParameter("@FileName", SqlDbType.NVarChar) : paramFileName.Value = strFileName : cmdInsertFile.Parameters.Add(paramFileName)
        Dim paramDate As New SqlParameter("@Date", SqlDbType.DateTime) : paramDate.Value = dDate : cmdInsertFile.Parameters.Add(paramDate)

        Dim intFileID As Integer
        Try
            conConnStr.Open()
            cmdInsertFile.ExecuteNonQuery()
        Catch ex As Exception
            intFileID = -1
            Return intFileID
        Finally
            If conConnStr.State = ConnectionState.Open Then conConnStr.Close()
            cmdInsertFile = Nothing
            conConnStr = Nothing
        End Try

        ' Reached only when the insert succeeded, and the output value is converted to Integer
        ' implicitly here.
        intFileID = paramFileID.Value

        Return intFileID


    End Function

#End Region

#Region "SELECT"
    ''' <summary>
    ''' This overload takes no filter and adds no parameters, so the procedure alone decides which
    ''' files come back.
    ''' </summary>
    Public Shared Function dsGetFile() As DataSet


        Dim conConnStr As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim adpFile As New SqlClient.SqlDataAdapter("NewsLetterSystem_TemplateFileDB_GetFile", conConnStr)

        Dim dsFile As New DataSet
        adpFile.Fill(dsFile)

        Return dsFile


    End Function

    Public Shared Function dsGetFile(ByVal intTemplateID As Integer) As DataSet

        Dim conConnStr As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim adpFile As New SqlClient.SqlDataAdapter("NewsLetterSystem_TemplateFileDB_GetFileInSingleTemplate", conConnStr)
        adpFile.SelectCommand.CommandType = CommandType.StoredProcedure

        Dim paramTemplateID As New SqlParameter("@TemplateID", SqlDbType.Int)
        paramTemplateID.Value = intTemplateID
        adpFile.SelectCommand.Parameters.Add(paramTemplateID)

        Dim dsFile As New DataSet
        adpFile.Fill(dsFile)

        Return dsFile


    End Function

    Public Shared Function dsGetSingleFile(ByVal intFileID As Integer) As DataSet


        Dim conConnStr As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim adpFile As New SqlClient.SqlDataAdapter("NewsLetterSystem_TemplateFileDB_GetSingleFile", conConnStr)
        adpFile.SelectCommand.CommandType = CommandType.StoredProcedure

        Dim paramFileID As New SqlParameter("@FileID", SqlDbType.Int)
        paramFileID.Value = intFileID
        adpFile.SelectCommand.Parameters.Add(paramFileID)

        Dim dsFile As New DataSet
        adpFile.Fill(dsFile)

        Return dsFile


    End Function

    Public Shared Function dsGetSingleFile(ByVal strFileName As String) As DataSet


        Dim conConnStr As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim adpFile As New SqlClient.SqlDataAdapter("NewsLetterSystem_TemplateFileDB_GetSingleFileByName", conConnStr)
        adpFile.SelectCommand.CommandType = CommandType.StoredProcedure

        Dim paramFileName As New SqlParameter("@FileName", SqlDbType.NVarChar)
        paramFileName.Value = strFileName
        adpFile.SelectCommand.Parameters.Add(paramFileName)

        Dim dsFile As New DataSet
        adpFile.Fill(dsFile)

        Return dsFile


    End Function


#End Region

#Region "DELETE"
    ''' <summary>
    ''' Returns the affected-row count from the delete procedure. Exceptions from Open or
    ''' ExecuteNonQuery reach the caller directly.
    ''' </summary>
    Public Shared Function intDeleteFile(ByVal intFileID As Integer) As Integer

        Dim conConnStr As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim cmdDeleteFile As New SqlClient.SqlCommand("NewsLetterSystem_TemplateFileDB_DeleteFile", conConnStr)
        cmdDeleteFile.CommandType = CommandType.StoredProcedure

        Dim paramFileID As New SqlParameter("@FileID", SqlDbType.Int)
        paramFileID.Value = intFileID
        cmdDeleteFile.Parameters.Add(paramFileID)


        Dim intAffectedRows As Integer = 0
        conConnStr.Open()
        intAffectedRows = cmdDeleteFile.ExecuteNonQuery

        If conConnStr.State = ConnectionState.Open Then conConnStr.Close()
        cmdDeleteFile = Nothing
        conConnStr = Nothing

        Return intAffectedRows

    End Function

#End Region

End Class
End Namespace
