Imports Spread.Data
Imports System.Net.Mail
Imports Spread
Imports System
Public Class SubscriberM

    ''' <summary>
    ''' These numeric status IDs are what the intStatusID parameters in these classes carry; the
    ''' values 2, 5 and 6 have no name here. Inexistent (-1) matches what intGetSubscriberStatusID
    ''' returns when no subscriber row is found.
    ''' </summary>
    Public Enum SubscriberStatus
        Inexistent = -1
        Deleted = 0
        Active = 1
        Unsubscribe = 3
        Trial = 4
        PermanentlyDeleted = 7
        Unconfirmed = 8
        Undeliverable = 9
        SpamReporter = 10
    End Enum

    ''' <summary>
    ''' The status is a SubscriberStatus value passed as a plain integer, and the returned integer
    ''' comes back from SubscriberDB unchanged.
    ''' </summary>
    Public Shared Function intAddSubscriber(ByVal strSubscriberEmail As String, ByVal intStatusID As Integer, ByVal intUserID As Integer) As Integer

        Return SubscriberDB.intAddSubscriber(strSubscriberEmail, intStatusID, intUserID)

    End Function

    Public Shared Function dsGetSubscriber(ByVal intUserID As Integer, ByVal strSubscriberEmail As String) As DataSet
        Return SubscriberDB.dsGetSubscriber(intUserID, strSubscriberEmail)
    End Function

    ''' <summary>
    ''' Pairs with intGetSubscriberStatusID: read the status with that method and change it with
    ''' this one, both keyed by subscriber ID.
    ''' </summary>
    Public Shared Function intUpdateSubscriberStatus(ByVal intSubscriberID As Integer, ByVal intStatusID As Integer) As Integer


        Return SubscriberDB.intUpdateSubscriberStatus(intSubscriberID, intStatusID)

    End Function

    ''' <summary>
    ''' Reads status_id from the last row returned for the subscriber. An empty result leaves the
    ''' initial -1 in place, which is SubscriberStatus.Inexistent.
    ''' </summary>
    Public Shared Function intGetSubscriberStatusID(ByVal intSubscriberID As Integer) As Integer


        Dim dt As DataTable
        Dim ds As DataSet
        ds = dsGetSingleSubscriber(intSubscriberID)
        Dim dr As DataRow
        dt = ds.Tables(0)
        Dim intStatusID As Integer
        intStatusID = -1
        For Each dr In dt.Rows
            intStatusID = CType(dr.Item("status_id"), Integer)
        Next

        Return intStatusID

    End Function

    Public Shared Function dsGetSingleSubscriber(ByVal intSubscriberID As Integer) As DataSet

        Return SubscriberDB.dsGetSingleSubscriber(intSubscriberID)


    End Function
    ''' <summary>
    ''' All the contact fields are sent together in this order in one call; which of them are
    ''' actually stored is decided by SubscriberDB.
    ''' </summary>
    Public Shared Function intUpdateSubscriberInfo(ByVal intSubscriberID As Integer, _
    ByVal strFirstName As String, _
    ByVal strMiddleName As String, _
    ByVal strLastName As String, _
    ByVal strJobTitle As String, _
    ByVal strCompanyName As String, _
    ByVal strHomePhone As String, _
    ByVal strAddress1 As String, _
    ByVal strAddress2 As String, _
    ByVal strAddress3 As String, _
    ByVal strCity As String, _
    ByVal strState As String, _
    ByVal intCountryID As Integer, _
    ByVal strPostalCode As String, _
    ByVal strSubPostCode As String) As Integer

        Return SubscriberDB.intUpdateSubscriberInfo(intSubscriberID, _
        strFirstName, strMiddleName, strLastName, strJobTitle, strCompanyName, strHomePhone, _
        strAddress1, strAddress2, strAddress3, _
        strCity, strState, intCountryID, strPostalCode, strSubPostCode)

    End Function

    Public Shared Function intUpdatePendingSubscriber(ByVal intUserID As Integer, ByVal intSubscriberID As Integer) As Integer
        Return SubscriberDB.intUpdatePendingSubscriber(intUserID, intSubscriberID)

    End Function

    ''' <summary>
    ''' The ID comes from SubscriberDB.intCheckSubscriberExist for the given user and email, and
    ''' that method decides what is returned for an unknown email.
    ''' </summary>
    Public Shared Function intGetSubscriberID(ByVal intUserID As Integer, ByVal strEmail As String) As Integer
        Return SubscriberDB.intCheckSubscriberExist(intUserID, strEmail)
    End Function

    ''' <summary>
    ''' The boolean from SubscriberDB.boolSubscriberConfirmHeader is returned as it is.
    ''' </summary>
    Public Shared Function boolConfirmInHeader(ByVal intSubscriberID As Integer) As Boolean
        Return SubscriberDB.boolSubscriberConfirmHeader(intSubscriberID)
    End Function

End Class
