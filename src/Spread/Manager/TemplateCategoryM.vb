Imports Spread.Data
Namespace Manager
''' <summary>
''' Manager class for all functions that use templatecategory table.
''' </summary>
Public Class TemplateCategoryM
    ''' <summary>
    ''' Forwards the id to TemplateCategoryDB unchanged and returns its integer result; this layer
    ''' checks neither range nor existence.
    ''' </summary>
    Public Shared Function intDeleteCategory(ByVal tempCat_id As Integer) As Integer
        Return TemplateCategoryDB.intDeleteCategory(tempCat_id)
    End Function
    ''' <summary>
    ''' Name and parent id go to the data layer exactly as given, so a Nothing or empty name is not
    ''' caught here.
    ''' </summary>
    Public Shared Function intAddCategory(ByVal category_name As String, ByVal parent_id As Integer) As Integer
        Return TemplateCategoryDB.intAddCategory(category_name, parent_id)
    End Function

    Public Shared Function dsGetCategory(ByVal tempCat_id As Integer) As DataSet
        Return TemplateCategoryDB.dsGetCategory(tempCat_id)
    End Function

    Public Shared Function dsGetChildren(ByVal tempCat_id As Integer) As DataSet
        Return TemplateCategoryDB.dsGetChildren(tempCat_id)
    End Function
    ''' <summary>
    ''' Like dsGetChildren, only the id is forwarded, and the data layer's DataSet is returned as
    ''' is.
    ''' </summary>
    Public Shared Function dsGetAllChildren(ByVal tempCat_id As Integer) As DataSet
        Return TemplateCategoryDB.dsGetAllChildren(tempCat_id)
    End Function
End Class
End Namespace
