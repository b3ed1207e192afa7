Imports Spread.Data
Namespace Manager
''' <summary>
''' Contains logic to manipulate template files.
''' </summary>
Public Class TemplateFileM

    ''' <summary>
    ''' add a template file and return a integer
    ''' </summary>
    ''' <param name="intTemplateID"></param>
    ''' <param name="strFileName"></param>
    ''' <param name="dDate"></param>
    ''' <returns></returns>
    ''' <remark>intAddFile</remark>
    Public Shared Function intAddFile(ByVal intTemplateID As Integer, ByVal strFileName As String, ByVal dDate As Date) As Integer
        Return TemplateFileDB.intAddFile(intTemplateID, strFileName, dDate)
    End Function

    ''' <summary>
    ''' Returns DataSet object with all template files
    ''' </summary>
    ''' <returns></returns>
    ''' <remark>dsGetFile</remark>
    Public Shared Function dsGetFile() As DataSet
        Return TemplateFileDB.dsGetFile()
    End Function

    ''' <summary>
    ''' Returns DataSet obejct with all template files that has the specific template id 
    ''' </summary>
    ''' <param name="intTemplateID">TemplateID of the template</param>
    ''' <returns></returns>
    ''' <remark>dsGetFile</remark>
    Public Shared Function dsGetFile(ByVal intTemplateID As Integer) As DataSet
        Return TemplateFileDB.dsGetFile(intTemplateID)
    End Function

    ''' <summary>
    ''' Returns DataSet obejct with a specific template file
    ''' </summary>
    ''' <param name="intFileID">FileID of the file</param>
    ''' <returns></returns>
    ''' <remark>dsGetSingleFile</remark>
    Public Overloads Shared Function dsGetSingleFile(ByVal intFileID As Integer) As DataSet
        Return TemplateFileDB.dsGetSingleFile(intFileID)
    End Function

    ''' <summary>
    ''' Returns DataSet obejct with a specific template file
    ''' </summary>
    ''' <param name="strFileName">File name of the file</param>
    ''' <returns></returns>
    ''' <remark>dsGetSingleFile</remark>
    Public Overloads Shared Function dsGetSingleFile(ByVal strFileName As String) As DataSet
        Return TemplateFileDB.dsGetSingleFile(strFileName)
    End Function

    ''' <summary>
    ''' Deletes a file with a specific FileID
    ''' </summary>
    ''' <param name="intFileID">FileID of the file</param>
    ''' <returns></returns>
    ''' <remark>intDeleteFile</remark>
    Public Shared Function intDeleteFile(ByVal intFileID As Integer) As Integer
        Return TemplateFileDB.intDeleteFile(intFileID)
    End Function

End Class
End Namespace
