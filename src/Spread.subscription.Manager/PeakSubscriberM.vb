Imports Spread.Data
Imports System.Net.Mail
Imports Spread
Imports System
Public Class PeakSubscriberM
    ''' <summary>
    ''' These have the same values as SubscriberM.SubscriberStatus Active and Trial. They are used
    ''' both to check the user row's status_id and as the subscriber status that gets counted.
    ''' </summary>
    Const intActive As Integer = 1
    Const intTrial As Integer = 4

    Public Shared Function intAddPeakSubscriber(ByVal intUserID As Integer, _
    ByVal intPeak As Integer, _
    ByVal dDate As DateTime) As Integer
        Return PeakSubscriberDB.intAddPeakSubscriber(intUserID, intPeak, dDate)

    End Function


    Public Shared Function dsGetPreviousPeak(ByVal intUserID As Integer) As DataSet
        Return PeakSubscriberDB.dsGetPreviousPeak(intUserID)
    End Function

    Public Shared Function intUpdateLatestPeak(ByVal intUserID As Integer, _
    ByVal intPeak As Integer, _
    ByVal dDate As DateTime) As Integer


        Return PeakSubscriberDB.intUpdateLatestPeak(intUserID, intPeak, dDate)
    End Function

    ''' <summary>
    ''' Records or refreshes a user's monthly peak count of active subscribers and returns the peak
    ''' it settles on. It returns 0 when the user's status is neither active nor trial.
    ''' </summary>
    Public Shared Function intAddPeakRecord(ByVal intUserID As Integer) As Integer
        'If there is no record, add. If there is, check day of view: check value

        Dim intPeak, intFirstReg, intFirstRegStatus As Integer
        intPeak = 0

        Dim ds As DataSet
        ds = UserM.dsGetUser(intUserID)
        Dim dt As DataTable
        dt = ds.Tables(0)

        Dim dFirstRegDate As DateTime
        dFirstRegDate = DateTime.Now

        ' If the user query returns several rows, the last one wins. With no rows, the status
        ' stays 0, so the method returns 0 without touching any peak records.
        For Each dr As DataRow In dt.Rows
            dFirstRegDate = dr("date_registered")

            intFirstRegStatus = dr("status_id")

        Next

        If intFirstRegStatus = intActive Or intFirstRegStatus = intTrial Then


            ' A negative value means no peak row exists yet, so the first row is dated with the
            ' user's registration date rather than now.
            If intGetLatestPeak(intUserID) < 0 Then
                intPeak = intGetSubscriberCount(intUserID, intActive)
                intAddPeakSubscriber(intUserID, intPeak, dFirstRegDate)
            Else


                Dim dsPeak As DataSet
                Dim dtPeak As DataTable
                dsPeak = dsGetLatestPeak(intUserID)
                dtPeak = dsPeak.Tables(0)

                Dim dRecordedDate, dNextDate As DateTime
                dRecordedDate = DateTime.Now
                dNextDate = DateTime.Now

                Dim intRecordedPeak As Integer
                intRecordedPeak = 0

                ' Only the last row from dsGetLatestPeak is kept; its month and peak define the
                ' current period.
                For Each dr As DataRow In dtPeak.Rows
                    dRecordedDate = dr("month")
                    intRecordedPeak = dr("peak_subscriber")
                Next

                dNextDate = dRecordedDate.AddMonths(1)

                intPeak = intGetSubscriberCount(intUserID, intActive)

                ' Once the recorded month plus one month has already passed, a new row is added
                ' dated exactly one month after the recorded month, not dated now. Only one month
                ' is advanced per call, so a gap of several months is filled one call at a time.
                If DateTime.Compare(dNextDate, DateTime.Now) < 0 Then

                    intAddPeakSubscriber(intUserID, intPeak, dNextDate)

                Else
                    'record current time but is not the end of the month
                    'check for the insertion date and check the current peak value 
                    If intRecordedPeak < intPeak Then

                        intUpdateLatestPeak(intUserID, intPeak, dRecordedDate)

                    Else
                        intPeak = intRecordedPeak
                    End If

                End If

            End If
        End If
        Return intPeak

    End Function

    ''' <summary>
    ''' Returns peak_subscriber from the last row, or -1 when dsGetLatestPeak has no rows, which
    ''' keeps a stored peak of 0 distinct from having no record. dr is assigned only inside the
    ''' loop, so it is still Nothing afterwards exactly when the table was empty.
    ''' </summary>
    Public Shared Function intGetLatestPeak(ByVal intUserID As Integer) As Integer
        Dim dsPeak As DataSet
        Dim dt As DataTable
        dsPeak = dsGetLatestPeak(intUserID)
        dt = dsPeak.Tables(0)

        Dim dr As DataRow
        Dim intRecordedPeak As Integer
        For Each dr In dt.Rows
            intRecordedPeak = dr("peak_subscriber")
        Next

        If dr Is Nothing Then
            Return -1
        Else
            Return intRecordedPeak
        End If

    End Function

    Public Shared Function intGetSubscriberCount(ByVal intUserID As Integer, ByVal intSubscriberStatusID As Integer) As Integer

        Return PeakSubscriberDB.intGetSubscriberCount(intUserID, intSubscriberStatusID)

    End Function

    Public Shared Function dsGetLatestPeak(ByVal intUserID As Integer) As DataSet


        Return PeakSubscriberDB.dsGetLatestPeak(intUserID)

    End Function
End Class
