Imports System.Data
Imports Spread.Data

Namespace Manager

''' <summary>
''' Every method here is a shared pass-through that hands its arguments, in the same order, to the
''' matching Spread.Data.CategoryDB method and returns its result untouched, so no validation,
''' defaulting or error handling happens at this layer.
''' </summary>
Public Class CategoryM

    ''' <summary>
    ''' The new category's parent ID and status go down exactly as given; the Integer result is
    ''' whatever CategoryDB.intAddCategory reports.
    ''' </summary>
    Public Shared Function intAddCategory(ByVal strCategoryName As String, ByVal intCategoryParentID As Integer, ByVal intUserID As Integer, ByVal strDescription As String, ByVal intStatusID As Integer) As Integer


        Return Spread.Data.CategoryDB.intAddCategory(strCategoryName, intCategoryParentID, intUserID, strDescription, intStatusID)

    End Function

    'returns all Category base on the given User
    Public Shared Function dsGetCategory(ByVal intUserID As Integer) As DataSet

        Return Spread.Data.CategoryDB.dsGetCategory(intUserID)

    End Function

    'returns all Category base on the given User and Status
    Public Shared Function dsGetCategory(ByVal intUserID As Integer, ByVal intStatusID As Integer) As DataSet

        Return Spread.Data.CategoryDB.dsGetCategory(intUserID, intStatusID)

    End Function

    ''' <summary>
    ''' Looks a category up by its own ID, whereas the two-argument overload below finds it by user
    ''' ID and name; the compiler picks the overload from the argument types.
    ''' </summary>
    Public Shared Function dsGetSingleCategory(ByVal intCategoryID As Integer) As DataSet

        Return Spread.Data.CategoryDB.dsGetSingleCategory(intCategoryID)

    End Function

    Public Shared Function dsGetSingleCategory(ByVal intUserID As Integer, ByVal strCategoryName As String) As DataSet

        Return Spread.Data.CategoryDB.dsGetSingleCategory(intUserID, strCategoryName)

    End Function

    ''' <summary>
    ''' Counts subscribers of one category without a status filter; the overload below narrows the
    ''' count to a single status ID.
    ''' </summary>
    Public Shared Function intGetSubscriberCount(ByVal intCategoryID As Integer) As Integer

        Return Spread.Data.CategoryDB.intGetSubscriberCount(intCategoryID)

    End Function

    Public Shared Function intGetSubscriberCount(ByVal intCategoryID As Integer, ByVal intStatusID As Integer) As Integer

        Return Spread.Data.CategoryDB.intGetSubscriberCount(intCategoryID, intStatusID)

    End Function

    ''' <summary>
    ''' Keyed by user ID rather than category ID; the total comes entirely from
    ''' CategoryDB.intGetTotalSubscription.
    ''' </summary>
    Public Shared Function intGetTotalSubscription(ByVal intUserID As Integer) As Integer

        Return Spread.Data.CategoryDB.intGetTotalSubscription(intUserID)

    End Function

    Public Shared Function intUpdateCategoryName(ByVal intCategoryID As Integer, ByVal strNewName As String) As Integer

        Return Spread.Data.CategoryDB.intUpdateCategoryName(intCategoryID, strNewName)

    End Function

    Public Shared Function intUpdateCategoryDescription(ByVal intCategoryID As Integer, ByVal strDescription As String) As Integer

        Return Spread.Data.CategoryDB.intUpdateCategoryDescription(intCategoryID, strDescription)

    End Function

    Public Shared Function intUpdateCategoryStatus(ByVal intCategoryID As Integer, ByVal intStatusID As Integer) As Integer

        Return Spread.Data.CategoryDB.intUpdateCategoryStatus(intCategoryID, intStatusID)

    End Function

    ''' <summary>
    ''' The date is supplied by the caller and not stamped here, so callers wanting the current time
    ''' must pass DateTime.Now themselves.
    ''' </summary>
    Public Shared Function intUpdateCategorySubscriberStatus(ByVal intCategoryID As Integer, ByVal intSubscriberID As Integer, ByVal dDate As DateTime, ByVal intStatusID As Integer) As Integer

        Return Spread.Data.CategoryDB.intUpdateCategorySubscriberStatus(intCategoryID, intSubscriberID, dDate, intStatusID)

    End Function

    ''' <summary>
    ''' As above, the added date is taken from the caller unchanged.
    ''' </summary>
    Public Shared Function intAddSubscriber(ByVal intCategoryID As Integer, ByVal intSubscriberID As Integer, ByVal dAddedDate As DateTime, ByVal intStatusID As Integer) As Integer

        Return Spread.Data.CategoryDB.intAddSubscriber(intCategoryID, intSubscriberID, dAddedDate, intStatusID)

    End Function

    Public Shared Function dsGetSubscriber(ByVal intCategoryID As Integer) As DataSet

        Return Spread.Data.CategoryDB.dsGetSubscriber(intCategoryID)

    End Function

    ''' <summary>
    ''' Selects by both category ID and subscriber ID instead of by category alone.
    ''' </summary>
    Public Shared Function dsGetSubscriber(ByVal intCategoryID As Integer, ByVal intSubscriberID As Integer) As DataSet

        Return Spread.Data.CategoryDB.dsGetSubscriber(intCategoryID, intSubscriberID)

    End Function
   
End Class

End Namespace
