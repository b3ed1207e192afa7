Imports Spread.Data
Imports System.Net.Mail
Imports Spread
Imports System
''' <summary>
''' Each method passes its arguments unchanged to the CategoryDB method of the same name and returns
''' that result, so results and failures come from that data layer.
''' </summary>
Public Class CategoryM

#Region "Category Subscribers"
    Public Shared Function intAddSubscriber(ByVal intCategoryID As Integer, ByVal intSubscriberID As Integer, ByVal dAddedDate As DateTime, ByVal intStatusID As Integer) As Integer

        Return CategoryDB.intAddSubscriber(intCategoryID, intSubscriberID, dAddedDate, intStatusID)

    End Function

    ''' <summary>
    ''' Uses the same category and subscriber pair as intAddSubscriber, together with a date and the
    ''' new status ID.
    ''' </summary>
    Public Shared Function intUpdateCategorySubscriberStatus(ByVal intCategoryID As Integer, ByVal intSubscriberID As Integer, ByVal dDate As DateTime, ByVal intStatusID As Integer) As Integer
        Return CategoryDB.intUpdateCategorySubscriberStatus(intCategoryID, intSubscriberID, dDate, intStatusID)
    End Function
#End Region
    Public Shared Function dsGetCategory(ByVal intUserID As Integer) As DataSet
        Return CategoryDB.dsGetCategory(intUserID)
    End Function

    ''' <summary>
    ''' This overload also filters by a status ID; the one-argument form passes only the user ID to
    ''' CategoryDB.
    ''' </summary>
    Public Shared Function dsGetCategory(ByVal intUserID As Integer, ByVal intStatusID As Integer) As DataSet
        Return CategoryDB.dsGetCategory(intUserID, intStatusID)
    End Function

    Public Shared Function dsGetSingleCategory(ByVal intCategoryID As Integer) As DataSet
        Return CategoryDB.dsGetSingleCategory(intCategoryID)

    End Function
End Class
