Imports System.Data
Imports Spread.Data

Namespace Manager

Public Class PeakSubscriberM

    ''' <summary>
    ''' Status IDs compared with the user's status_id; intActive is also the subscriber status used
    ''' when counting.
    ''' </summary>
    Const intActive As Integer = 1
    Const intTrial As Integer = 4
    
    Public Shared Function intAddPeakSubscriber(ByVal intUserID As Integer, ByVal intPeak As Integer, ByVal dDate As DateTime) As Integer

        Return Spread.Data.PeakSubscriberDB.intAddPeakSubscriber(intUserID, intPeak, dDate)

    End Function

    Public Shared Function dsGetPeak(ByVal intUserID As Integer) As DataSet

        Return Spread.Data.PeakSubscriberDB.dsGetPeak(intUserID)

    End Function

    Public Shared Function dsGetLatestPeak(ByVal intUserID As Integer) As DataSet

        Return Spread.Data.PeakSubscriberDB.dsGetLatestPeak(intUserID)

    End Function

    Public Shared Function dsGetPreviousPeak(ByVal intUserID As Integer) As DataSet

        Return Spread.Data.PeakSubscriberDB.dsGetPreviousPeak(intUserID)

    End Function
   
    Public Shared Function intUpdateLatestPeak(ByVal intUserID As Integer, ByVal intPeak As Integer, ByVal dDate As DateTime) As Integer

        Return Spread.Data.PeakSubscriberDB.intUpdateLatestPeak(intUserID, intPeak, dDate)

    End Function

    ''' <summary>
    ''' Records the user's monthly peak of active subscribers and returns the figure written or
    ''' kept; a user whose status is neither intActive nor intTrial gets nothing written and a
    ''' return of 0.
    ''' </summary>
    Public Shared Function intAddPeakRecord(ByVal intUserID As Integer) As Integer

        Dim intCount As Integer = 0 'store total subscriber count
        Dim dsUser As DataSet = UserM.dsGetUser(intUserID)
        Dim dtUser As DataTable = dsUser.Tables(0)
        Dim dDate As DateTime = DateTime.Now
        Dim intStatusID As Integer = 0

        ' If several rows come back only the last one counts; with no rows the status stays 0, so
        ' no peak is written.
        For Each drUser As DataRow In dtUser.Rows
            dDate = drUser.Item("date_registered")
            intStatusID = drUser.Item("status_id")
        Next

        If (intStatusID = intActive Or intStatusID = intTrial) Then
            ' A result of -1 means no peak row exists yet, so the first row is dated at the user's
            ' registration date.
            If intGetLatestPeak(intUserID) < 0 Then
                intCount = intGetSubscriberCount(intUserID, intActive)
                intAddPeakSubscriber(intUserID, intCount, dDate)
            Else
                Dim dsPeak As DataSet = dsGetLatestPeak(intUserID)
                Dim dtPeak As DataTable = dsPeak.Tables(0)
                Dim drPeak As DataRow
                Dim dMonth As DateTime = DateTime.Now
                Dim dNextMonth As DateTime = DateTime.Now
                Dim intPeakSubscriberCount As Integer = 0

                For Each drPeak In dtPeak.Rows
                    dMonth = drPeak.Item("month")
                    intPeakSubscriberCount = drPeak.Item("peak_subscriber")
                Next

                ' The latest row stands as the current month until one month after its date has
                ' passed.
                dNextMonth = dMonth.AddMonths(1)

                intCount = intGetSubscriberCount(intUserID, intActive)

                ' Once that point is past, one new row dated exactly a month on is added, so each
                ' call advances by at most one month even if several have elapsed.
                If dNextMonth < DateTime.Now Then
                    intAddPeakSubscriber(intUserID, intCount, dNextMonth)
                Else
                    ' Within the month the stored peak only rises: with 40 stored and 55 active
                    ' now, 55 is saved; with 30 active, 40 is returned and nothing is written.
                    If intPeakSubscriberCount < intCount Then
                        intUpdateLatestPeak(intUserID, intCount, dMonth)
                    Else
                        intCount = intPeakSubscriberCount
                    End If
                End If

            End If
        End If

        Return intCount

    End Function

    ''' <summary>
    ''' Returns peak_subscriber from the last row of dsGetLatestPeak, or -1 when no row comes back;
    ''' drPeak is declared outside the loop, so it stays Nothing on an empty table.
    ''' </summary>
    Public Shared Function intGetLatestPeak(ByVal intUserID As Integer) As Integer

        Dim intPeakSubscriberCount As Integer
        Dim dsPeak As DataSet = dsGetLatestPeak(intUserID)
        Dim dtPeak As DataTable = dsPeak.Tables(0)
        Dim drPeak As DataRow
        For Each drPeak In dtPeak.Rows
            intPeakSubscriberCount = drPeak.Item("peak_subscriber")
        Next

        If (drPeak Is Nothing) Then
            Return -1
        Else
            Return intPeakSubscriberCount
        End If

    End Function

    ''' <summary>
    ''' Counts by user ID through PeakSubscriberDB, unlike CategoryM's method of the same name,
    ''' which takes a category ID.
    ''' </summary>
    Public Shared Function intGetSubscriberCount(ByVal intUserID As Integer, ByVal intSubscriberStatusID As Integer) As Integer

        Return Spread.Data.PeakSubscriberDB.intGetSubscriberCount(intUserID, intSubscriberStatusID)
       
    End Function
   
End Class

End Namespace
