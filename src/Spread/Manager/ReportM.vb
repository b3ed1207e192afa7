' Gives callers simple results for report writes and reads by delegating to ReportDB and
' SubscriberDB. It converts their row counts into Boolean success flags, using a different rule in
' each method. No state is kept between calls.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Spread.Data

Namespace Manager
Public Class ReportM

    ''' <summary>
    ''' Returns True for any non-negative count, so zero affected rows still counts as success.
    ''' </summary>
    Public Shared Function boolInsertUnsubscribeRecord(ByVal subscriber_id As Integer, ByVal type As String, Optional campaign_Id As Integer = -1) As Boolean
        Dim intAffectedRows As Integer = ReportDB.intInsertUnsubscribeRecord(subscriber_id, type, campaign_Id)
        Return intAffectedRows >= 0
    End Function

    ''' <summary>
    ''' Looks up every subscriber row matching the email and records a spam entry for each, summing
    ''' the counts. With two matches each returning 1, the total is 2 and the result is True. When
    ''' the lookup returns Nothing, the loop is skipped and 0 gives True.
    ''' </summary>
    Public Shared Function boolInsertSpamRecord(ByVal subscriber_email As String, ByVal campaign_Id As Integer) As Boolean
        Dim ds As DataSet = SubscriberDB.dsGetSubscriber(subscriber_email)
        Dim intAffectedRows As Integer

        If Not ds Is Nothing Then
            For Each dr As DataRow In ds.Tables(0).Rows
                intAffectedRows = intAffectedRows _
                    + ReportDB.intInsertSpamRecord(CInt(dr("subscriber_id")), campaign_Id)
            Next
        End If

        Return intAffectedRows >= 0
    End Function

    ''' <summary>
    ''' Stricter than the email overload: True only when exactly one row was affected.
    ''' </summary>
    Public Shared Function boolInsertSpamRecord(ByVal subscriber_id As Integer, ByVal campaign_Id As Integer) As Boolean
        Dim intAffectedRows As Integer = ReportDB.intInsertSpamRecord(subscriber_id, campaign_Id)
        Return intAffectedRows = 1
    End Function

    Public Shared Function boolInsertBounceRecord(ByVal uid As String, _
                                                ByVal subscriber_email As String, _
                                                ByVal delivery_status As String, _
                                                ByVal Diagnostic_code As String, _
                                                ByVal arrivalDate As DateTime, _
                                                ByVal campaign_id As Integer) As Boolean

        Dim intAffectedRows As Integer = ReportDB.intInsertBounceRecord(uid, subscriber_email, _
                                                                delivery_status, Diagnostic_code, _
                                                                arrivalDate, campaign_id)
        ' The Integer converts implicitly to Boolean: 0 gives False, and any other count, negative
        ' included, gives True.
        Return intAffectedRows
    End Function

    Public Shared Sub BuildSentReport(Optional campaign_Id As Integer = -1)
        ReportDB.BuildSentReport(campaign_Id)
    End Sub

    Public Shared Function intGetTotalSent(ByVal user_Id As Integer) As Integer
        Return ReportDB.intGetTotalSent(user_Id)
    End Function

    ''' <summary>
    ''' Passes -1 in place of a user id to the same ReportDB call that intGetTotalSent uses.
    ''' </summary>
    Public Shared Function intGetAllTotalSent() As Integer
        Return ReportDB.intGetTotalSent(-1)
    End Function

End Class
End Namespace
