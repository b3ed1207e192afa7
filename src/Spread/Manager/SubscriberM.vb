Imports System.Data
Imports Spread.Data

Namespace Manager

''' <summary>
''' Holds only Shared methods and no state. Most of them hand their arguments unchanged, in the same
''' order, to the SubscriberDB method of the same name and return its result. intGetSubscriberID,
''' intGetSubscriberStatusID, intGetCountryID and isEmailExist instead call a DataSet method of this
''' class and read the rows of its first table.
''' </summary>
Public Class SubscriberM

    ''' <summary>
    ''' The 21 arguments are passed by position, so a field added or moved here must be added or
    ''' moved at the same place in SubscriberDB's overload too. Two swapped String parameters would
    ''' still compile and reach SubscriberDB in the wrong places.
    ''' </summary>
    Public Shared Function intAddSubscriber(ByVal strSubscriberEmail As String, ByVal intStatusID As Integer, ByVal dDate As DateTime, ByVal intUserID As Integer, ByVal strFirstName As String, ByVal strMiddleName As String, ByVal strLastName As String, ByVal strJobTitle As String, ByVal strCompanyName As String, ByVal strHomePhone As String, ByVal strAddress1 As String, ByVal strAddress2 As String, ByVal strAddress3 As String, ByVal strCity As String, ByVal strState As String, ByVal intCountryID As Integer, ByVal strPostalCode As String, ByVal strSubPostCode As String, ByVal strCustomField1 As String, ByVal strCustomField2 As String, ByVal strCustomField3 As String) As Integer

        Return Spread.Data.SubscriberDB.intAddSubscriber(strSubscriberEmail, intStatusID, dDate, intUserID, strFirstName, strMiddleName, strLastName, strJobTitle, strCompanyName, strHomePhone, strAddress1, strAddress2, strAddress3, strCity, strState, intCountryID, strPostalCode, strSubPostCode, strCustomField1, strCustomField2, strCustomField3)

    End Function

    ''' <summary>
    ''' Short overload for callers that have only an email, a status and the owning user. What the
    ''' profile fields get is decided by SubscriberDB's three-argument overload.
    ''' </summary>
    Public Shared Function intAddSubscriber(ByVal strSubscriberEmail As String, ByVal intStatusID As Integer, ByVal intUserID As Integer) As Integer

        Return Spread.Data.SubscriberDB.intAddSubscriber(strSubscriberEmail, intStatusID, intUserID)

    End Function

    ''' <summary>
    ''' Takes the owning user's ID, not a subscriber ID; dsGetSingleSubscriber below is the one
    ''' keyed by subscriber.
    ''' </summary>
    Public Shared Function dsGetSubscriber(ByVal intUserID As Integer) As DataSet

        Return Spread.Data.SubscriberDB.dsGetSubscriber(intUserID)

    End Function

    Public Shared Function dsGetSingleSubscriber(ByVal intSubscriberID As Integer) As DataSet

        Return Spread.Data.SubscriberDB.dsGetSingleSubscriber(intSubscriberID)

    End Function

    ''' <summary>
    ''' The caller owns the returned SqlDataReader and must close it. While it stays open, it keeps
    ''' its connection busy.
    ''' </summary>
    Public Shared Function drGetSubscriber(ByVal intUserID As Integer) As SqlClient.SqlDataReader

        Return Spread.Data.SubscriberDB.drGetSubscriber(intUserID)

    End Function

    ''' <summary>
    ''' The overload is picked by the type of the second argument: an Integer here is a status ID,
    ''' while a String goes to the email overload further down.
    ''' </summary>
    Public Shared Function drGetSubscriber(ByVal intUserID As Integer, ByVal intStatusID As Integer) As SqlClient.SqlDataReader

        Return Spread.Data.SubscriberDB.drGetSubscriber(intUserID, intStatusID)

    End Function

    Public Shared Function dsGetSubscriber(ByVal intUserID As Integer, ByVal strSubscriberEmail As String) As DataSet

        Return Spread.Data.SubscriberDB.dsGetSubscriber(intUserID, strSubscriberEmail)

    End Function

    Public Shared Function dsGetTotalSubscriber(ByVal intUserID As Integer) As DataSet

        Return Spread.Data.SubscriberDB.dsGetTotalSubscriber(intUserID)

    End Function

    Public Shared Function drGetSubscriber(ByVal intUserID As Integer, ByVal strSubscriberEmail As String) As SqlClient.SqlDataReader

        Return Spread.Data.SubscriberDB.drGetSubscriber(intUserID, strSubscriberEmail)

    End Function

    Public Shared Function drGetSingleSubscriber(ByVal intSubscriberID As Integer) As SqlClient.SqlDataReader

        Return Spread.Data.SubscriberDB.drGetSingleSubscriber(intSubscriberID)

    End Function
  
    ''' <summary>
    ''' Takes the subscriber first and the status second. Both parameters are Integer, so swapped
    ''' arguments compile without any error.
    ''' </summary>
    Public Shared Function intUpdateSubscriberStatus(ByVal intSubscriberID As Integer, ByVal intStatusID As Integer) As Integer

        Return Spread.Data.SubscriberDB.intUpdateSubscriberStatus(intSubscriberID, intStatusID)

    End Function

    Public Shared Function intUpdateSubscriberInfo(ByVal intSubscriberID As Integer, ByVal strFirstName As String, ByVal strMiddleName As String, ByVal strLastName As String, ByVal strJobTitle As String, ByVal strCompanyName As String, ByVal strHomePhone As String, ByVal strAddress1 As String, ByVal strAddress2 As String, ByVal strAddress3 As String, ByVal strCity As String, ByVal strState As String, ByVal intCountryID As Integer, ByVal strPostalCode As String, ByVal strSubPostCode As String, ByVal strCustomField1 As String, ByVal strCustomField2 As String, ByVal strCustomField3 As String) As Integer

        Return Spread.Data.SubscriberDB.intUpdateSubscriberInfo(intSubscriberID, strFirstName, strMiddleName, strLastName, strJobTitle, strCompanyName, strHomePhone, strAddress1, strAddress2, strAddress3, strCity, strState, intCountryID, strPostalCode, strSubPostCode, strCustomField1, strCustomField2, strCustomField3)

    End Function

    ''' <summary>
    ''' Same as the 18-argument overload above, without the three custom fields; what happens to
    ''' those is decided by SubscriberDB's 15-argument overload.
    ''' </summary>
    Public Shared Function intUpdateSubscriberInfo(ByVal intSubscriberID As Integer, ByVal strFirstName As String, ByVal strMiddleName As String, ByVal strLastName As String, ByVal strJobTitle As String, ByVal strCompanyName As String, ByVal strHomePhone As String, ByVal strAddress1 As String, ByVal strAddress2 As String, ByVal strAddress3 As String, ByVal strCity As String, ByVal strState As String, ByVal intCountryID As Integer, ByVal strPostalCode As String, ByVal strSubPostCode As String) As Integer

        Return Spread.Data.SubscriberDB.intUpdateSubscriberInfo(intSubscriberID, strFirstName, strMiddleName, strLastName, strJobTitle, strCompanyName, strHomePhone, strAddress1, strAddress2, strAddress3, strCity, strState, intCountryID, strPostalCode, strSubPostCode)

    End Function

    ''' <summary>
    ''' This and each single-field updater below forward one value for one subscriber and return
    ''' SubscriberDB's Integer unchanged.
    ''' </summary>
    Public Shared Function intUpdateSubscriberEmail(ByVal intSubscriberID As Integer, ByVal strEmail As String) As Integer

        Return Spread.Data.SubscriberDB.intUpdateSubscriberEmail(intSubscriberID, strEmail)

    End Function

    Public Shared Function intUpdateSubscriberFirstName(ByVal intSubscriberID As Integer, ByVal strFirstName As String) As Integer

        Return Spread.Data.SubscriberDB.intUpdateSubscriberFirstName(intSubscriberID, strFirstName)

    End Function

    Public Shared Function intUpdateSubscriberLastName(ByVal intSubscriberID As Integer, ByVal strLastName As String) As Integer

        Return Spread.Data.SubscriberDB.intUpdateSubscriberLastName(intSubscriberID, strLastName)

    End Function

    Public Shared Function intUpdateSubscriberMiddleName(ByVal intSubscriberID As Integer, ByVal strMiddleName As String) As Integer

        Return Spread.Data.SubscriberDB.intUpdateSubscriberMiddleName(intSubscriberID, strMiddleName)

    End Function

    Public Shared Function intUpdateSubscriberJobTitle(ByVal intSubscriberID As Integer, ByVal strJobTitle As String) As Integer

        Return Spread.Data.SubscriberDB.intUpdateSubscriberJobTitle(intSubscriberID, strJobTitle)

    End Function

    Public Shared Function intUpdateSubscriberCompanyName(ByVal intSubscriberID As Integer, ByVal strCompanyName As String) As Integer

        Return Spread.Data.SubscriberDB.intUpdateSubscriberCompanyName(intSubscriberID, strCompanyName)

    End Function

    Public Shared Function intUpdateSubscriberHomePhone(ByVal intSubscriberID As Integer, ByVal strHomePhone As String) As Integer

        Return Spread.Data.SubscriberDB.intUpdateSubscriberHomePhone(intSubscriberID, strHomePhone)

    End Function

    Public Shared Function intUpdateSubscriberAddress1(ByVal intSubscriberID As Integer, ByVal strAddress1 As String) As Integer

        Return Spread.Data.SubscriberDB.intUpdateSubscriberAddress1(intSubscriberID, strAddress1)

    End Function

    Public Shared Function intUpdateSubscriberAddress2(ByVal intSubscriberID As Integer, ByVal strAddress2 As String) As Integer

        Return Spread.Data.SubscriberDB.intUpdateSubscriberAddress2(intSubscriberID, strAddress2)

    End Function

    Public Shared Function intUpdateSubscriberAddress3(ByVal intSubscriberID As Integer, ByVal strAddress3 As String) As Integer

        Return Spread.Data.SubscriberDB.intUpdateSubscriberAddress3(intSubscriberID, strAddress3)

    End Function

    Public Shared Function intUpdateSubscriberCity(ByVal intSubscriberID As Integer, ByVal strCity As String) As Integer

        Return Spread.Data.SubscriberDB.intUpdateSubscriberCity(intSubscriberID, strCity)

    End Function

    ''' <summary>
    ''' Returns the subscriber_id of the last row matching this user and email, or 0 when there is
    ''' none. With rows 12 and 40, the loop overwrites 12 and returns 40.
    ''' </summary>
    Public Shared Function intGetSubscriberID(ByVal intUserID As Integer, ByVal strSubscriberEmail As String) As Integer

        Dim dsSubscriber As DataSet = Manager.SubscriberM.dsGetSubscriber(intUserID, strSubscriberEmail)
        ' Only the first table is read. A DataSet with no table at all makes Tables(0) throw
        ' rather than yield 0.
        Dim dtSubscriber As DataTable = dsSubscriber.Tables(0)
        Dim drSubscriber As DataRow
        ' Here 0 means not found, while intGetSubscriberStatusID and intGetCountryID use -1, so
        ' callers must test for the value this method uses.
        Dim intID As Integer = 0
        For Each drSubscriber In dtSubscriber.Rows
            ' The Object cell is converted to Integer implicitly, so a DBNull subscriber_id throws
            ' InvalidCastException.
            intID = drSubscriber.Item("subscriber_id")
        Next

        Return intID

    End Function

    ''' <summary>
    ''' Returns status_id from the last row for this subscriber, or -1 when no row comes back.
    ''' </summary>
    Public Shared Function intGetSubscriberStatusID(ByVal intSubscriberID As Integer) As Integer

        Dim dsSubscriber As DataSet = Manager.SubscriberM.dsGetSingleSubscriber(intSubscriberID)
        Dim dtSubscriber As DataTable = dsSubscriber.Tables(0)
        Dim drSubscriber As DataRow
        Dim intStatusID As Integer = -1
        For Each drSubscriber In dtSubscriber.Rows
            intStatusID = drSubscriber.Item("status_id")
        Next

        Return intStatusID


    End Function

    'check whether a subscriber exist or not
    Public Shared Function intCheckSubscriberExist(ByVal intUserID As Integer, ByVal strSubscriberEmail As String) As Integer

        ' Passes SubscriberDB's Integer through as it is. Unlike isEmailExist, it takes no
        ' subscriber ID and converts nothing to Boolean.
        Return Spread.Data.SubscriberDB.intCheckSubscriberExist(intUserID, strSubscriberEmail)

    End Function

    Public Shared Function dsGetCategory(ByVal intSubscriberID As Integer) As DataSet

        Return Spread.Data.SubscriberDB.dsGetCategory(intSubscriberID)

    End Function

    ''' <summary>
    ''' Private; only intGetCountryID calls it.
    ''' </summary>
    Private Shared Function dsGetCountry(ByVal strCountry As String) As DataSet

        Return Spread.Data.SubscriberDB.dsGetCountry(strCountry)

    End Function

    ''' <summary>
    ''' Looks up a country ID by name. It gives -1 when no row comes back and the last row's
    ''' country_id when several do.
    ''' </summary>
    Public Shared Function intGetCountryID(ByVal strCountry As String) As Integer

        Dim dsCountry As DataSet = Manager.SubscriberM.dsGetCountry(strCountry)
        Dim dtCountry As DataTable = dsCountry.Tables(0)
        Dim drCountry As DataRow
        Dim intId As Integer = -1
        For Each drCountry In dtCountry.Rows
            intId = drCountry.Item("country_id")
        Next

        Return intId

    End Function

    Public Shared Function dsEmailExist(ByVal intSubscriberID As Integer, ByVal strEmail As String, ByVal intUserID As Integer) As DataSet

        Return Spread.Data.SubscriberDB.dsEmailExist(intSubscriberID, strEmail, intUserID)

    End Function

    ''' <summary>
    ''' Returns True as soon as the first table has a row and False when it has none. The loop body
    ''' runs at most once, so only whether a row exists matters, not its contents.
    ''' </summary>
    Public Shared Function isEmailExist(ByVal intSubscriberID As Integer, ByVal strEmail As String, ByVal intUserID As Integer) As Boolean

        Dim dsEmail As DataSet = Manager.SubscriberM.dsEmailExist(intSubscriberID, strEmail, intUserID)
        Dim dtEmail As DataTable = dsEmail.Tables(0)
        Dim drSubscriber As DataRow
        For Each drSubscriber In dtEmail.Rows
            Return True
        Next

        Return False

    End Function

    ''' <summary>
    ''' The argument order is user then subscriber, the reverse of the other subscriber updaters
    ''' here.
    ''' </summary>
    Public Shared Function intUpdatePendingSubscriber(ByVal intUserID As Integer, ByVal intSubscriberID As Integer) As Integer

        Return Spread.Data.SubscriberDB.intUpdatePendingSubscriber(intUserID, intSubscriberID)

    End Function
   
End Class

End Namespace
