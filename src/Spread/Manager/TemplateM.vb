Imports Spread.Data
Namespace Manager
''' <summary>
''' Containes logic to manipulate templates.
''' </summary>
Public Class TemplateM
    ''' <summary>
    ''' Add a template and return a integer
    ''' </summary>
    ''' <param name="strTemplateName"></param>
    ''' <param name="strSourcePath"></param>
    ''' <param name="strPreviewPath"></param>
    ''' <param name="dDate"></param>
    ''' <param name="intStatusID"></param>
    ''' <param name="categoryID"></param>
    ''' <returns></returns>
    ''' <remark>intAddTemplate</remark>
    Public Shared Function intAddTemplate(ByVal strTemplateName As String, ByVal strSourcePath As String, ByVal strPreviewPath As String, ByVal dDate As Date, ByVal intStatusID As Integer, ByVal categoryID As Integer) As Integer
        Return TemplateDB.intAddTemplate(strTemplateName, strSourcePath, strPreviewPath, dDate, intStatusID, categoryID)
    End Function

    ''' <summary>
    ''' Returns DataSet object with all template record 
    ''' </summary>
    ''' <returns></returns>
    ''' <remark>dsGetTemplate</remark>
    Public Shared Function dsGetTemplate(ByVal categoryID As Integer) As DataSet
        Return TemplateDB.dsGetTemplate(categoryID)
    End Function

    ''' <summary>
    ''' Returns DataSet object with a specific template
    ''' </summary>
    ''' <param name="strTemplateName">Template name of the template</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function dsGetSingleTemplate(ByVal strTemplateName As String) As DataSet
        Return TemplateDB.dsGetSingleTemplate(strTemplateName)
    End Function

    ''' <summary>
    ''' Returns DataSet object with a specific template
    ''' </summary>
    ''' <param name="intTemplateID">TemplateID of the template</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function dsGetSingleTemplate(ByVal intTemplateID As Integer) As DataSet
        Return TemplateDB.dsGetSingleTemplate(intTemplateID)
    End Function

    ''' <summary>
    ''' Returns the information of a specific template
    ''' </summary>
    ''' <param name="intTemplateID">TemplateID of the template</param>
    ''' <param name="strColumn">Column name to return value from</param>
    ''' <returns></returns>
    ''' <remark>strGetTemplateInfoByID</remark>
    Public Shared Function strGetTemplateInfoByID(ByVal intTemplateID As Integer, ByVal strColumn As String) As String
        Return TemplateDB.strGetTemplateInfoByID(intTemplateID, strColumn)
    End Function

    ''' <summary>
    ''' Update a specific template's information
    ''' </summary>
    ''' <param name="intTemplateID">TemplateID of the template</param>
    ''' <param name="strTemplateName">Template name of the template</param>
    ''' <param name="strTemplateContentURL">Template content url of the template</param>
    ''' <param name="strTemplatePreviewURL">Template preview url of the template</param>
    ''' <param name="categoryID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function intUpdateTemplate(ByVal intTemplateID As Integer, ByVal strTemplateName As String, ByVal strTemplateContentURL As String, ByVal strTemplatePreviewURL As String, ByVal categoryID As Integer) As Integer
        Return TemplateDB.intUpdateTemplate(intTemplateID, strTemplateName, strTemplateContentURL, strTemplatePreviewURL, categoryID)
    End Function

    ''' <summary>
    ''' Updates a template's name
    ''' </summary>
    ''' <param name="intTemplateID">template id</param>
    ''' <param name="strName">template file path</param>
    ''' <param name="dDate">date modified</param>
    ''' <returns></returns>
    ''' <remark>intUpdateTemplateName</remark>
    Public Shared Function intUpdateTemplateName(ByVal intTemplateID As Integer, ByVal strName As String, ByVal dDate As Date) As integer
        Return TemplateDB.intUpdateTemplateName(intTemplateID, strName, dDate)
    End Function
    ''' <summary>
    ''' Updates a template's source file path
    ''' </summary>
    ''' <param name="intTemplateID">template id</param>
    ''' <param name="strSource">template file path</param>
    ''' <param name="dDate">date modified</param>
    ''' <returns></returns>
    ''' <remark>intUpdateTemplateSource</remark>
    Public Shared Function intUpdateTemplateSource(ByVal intTemplateID As Integer, ByVal strSource As String, ByVal dDate As Date) As integer
        Return TemplateDB.intUpdateTemplateSource(intTemplateID, strSource, dDate)
    End Function
    ''' <summary>
    ''' Updates a template's preview file path
    ''' </summary>
    ''' <param name="intTemplateID">template id</param>
    ''' <param name="strPreview">template preview path</param>
    ''' <param name="dDate">date modified</param>
    ''' <returns></returns>
    ''' <remark>intUpdateTemplatePreview</remark>
    Public Shared Function intUpdateTemplatePreview(ByVal intTemplateID As Integer, ByVal strPreview As String, ByVal dDate As Date)
        Return TemplateDB.intUpdateTemplatePreview(intTemplateID, strPreview, dDate)
    End Function

    ''' <summary>
    ''' Updates a template's status
    ''' </summary>
    ''' <param name="intTemplateID">template id</param>
    ''' <param name="intStatusID">template statusid</param>
    ''' <returns></returns>
    ''' <remark>intUpdateTemplateStatus</remark>
    Public Shared Function intUpdateTemplateStatus(ByVal intTemplateID As Integer, ByVal intStatusID As Integer) As Integer
        Return TemplateDB.intUpdateTemplateStatus(intTemplateID, intStatusID)
    End Function

    ''' <summary>
    ''' Updates the category of the template
    ''' </summary>
    ''' <param name="intTemplateID"></param>
    ''' <param name="categoryID"></param>
    ''' <returns></returns>
    Public Shared Function intUpdateTemplateCategory(ByVal intTemplateID As Integer, ByVal categoryID As Integer, ByVal dDate As DateTime) As Integer
        Return TemplateDB.intUpdateTemplateCategory(intTemplateID, categoryID, ddate)
    End Function
End Class
End Namespace
