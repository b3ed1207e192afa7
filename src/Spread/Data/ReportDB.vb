' Runs the campaign-reporting stored procedures on the database named by the "DefConnStr"
' connection string: rebuilding sent reports, recording spam, unsubscribe and bounce events, and
' reading a user's total sent count. Each method opens its own SqlConnection, builds a
' StoredProcedure command with typed parameters, runs it and closes the connection, so no state is
' shared and calls can come in any order. The three insert methods return the ExecuteNonQuery row
' count on success. They return 0 when the server reports a primary-key violation, and -1 after
' writing any other error to the Windows event log.
Option Strict On
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration

Namespace Data
    Public Class ReportDB
        Public Shared Sub BuildSentReport(Optional ByVal campaignId As Integer = -1)
            Dim ConnGM As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim SentCmd As SqlCommand
            Try
                If campaignId = -1 Then
                    SentCmd = New SqlCommand("Spread_Report_BuildAllSent", ConnGM)
                ElseIf campaignId >= 0 Then
                    SentCmd = New SqlCommand("Spread_Report_BuildSent", ConnGM)
                    Dim parId As New SqlClient.SqlParameter("@campaign_id", SqlDbType.Int, 4)
                    parId.Value = campaignId
                    SentCmd.Parameters.Add(parId)
                Else
                    SentCmd = New SqlCommand("Spread_Report_BuildAllSent", ConnGM)
                End If

                ' 180 seconds replaces the 30-second ADO.NET default, so a long rebuild is not cut
                ' off early.
                SentCmd.CommandTimeout = 180
                SentCmd.CommandType = CommandType.StoredProcedure
                Dim rs As Integer = 0
                ConnGM.Open()
                rs = SentCmd.ExecuteNonQuery()
            Catch ex As Exception
                ' Failures are logged as warnings and swallowed, so the caller gets no signal that
                ' the rebuild failed.
                EventLog.WriteEntry(My.Application.Info.AssemblyName, "BuildSentReport: " & ex.Message & vbNewLine & ex.StackTrace, EventLogEntryType.Warning)
            Finally
                ' This check covers the case where Open itself threw, leaving the connection
                ' closed.
                If ConnGM.State = ConnectionState.Open Then
                    ConnGM.Close()
                End If
            End Try

        End Sub

        ''' <summary>
        ''' The Return inside Try still runs the Finally block, so the connection is closed before
        ''' the row count reaches the caller.
        ''' </summary>
        Public Shared Function intInsertSpamRecord(ByVal subscriber_id As Integer, ByVal campaign_Id As Integer) As Integer
            Dim ConnGM As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Try
                Dim cmdInsertSpam As New SqlCommand("Spread_Report_InsertSpam", ConnGM)
                cmdInsertSpam.CommandTimeout = 180
                Dim parCampaignId As New SqlClient.SqlParameter("@campaign_id", SqlDbType.Int, 4)
                parCampaignId.Value = campaign_Id
                cmdInsertSpam.Parameters.Add(parCampaignId)

                Dim parSubscriberId As New SqlClient.SqlParameter("@subscriber_id", SqlDbType.Int, 4)
                parSubscriberId.Value = subscriber_id
                cmdInsertSpam.Parameters.Add(parSubscriberId)

                cmdInsertSpam.CommandType = CommandType.StoredProcedure
                Dim rs As Integer = 0
                ConnGM.Open()
                rs = cmdInsertSpam.ExecuteNonQuery()

                Return rs
            Catch ex As Exception
                ' A duplicate key is found by matching the server's message text. It is treated as
                ' an event already on record and returns 0 without logging. Any other exception is
                ' logged as an Error and returns -1, which lets callers tell a duplicate from a
                ' real failure.
                If ex.Message.Contains("Violation of PRIMARY KEY") = False Then
                    EventLog.WriteEntry(My.Application.Info.AssemblyName, "InsertSpam: " & ex.Message & vbNewLine & ex.StackTrace, EventLogEntryType.Error)
                    Return -1
                Else
                    Return 0
                End If

            Finally
                If ConnGM.State = ConnectionState.Open Then
                    ConnGM.Close()
                End If
            End Try

        End Function

        Public Shared Function intInsertUnsubscribeRecord(ByVal subscriber_id As Integer, type As String, Optional ByVal campaign_Id As Integer = -1) As Integer
            Dim ConnGM As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Try
                Dim cmdInsertUnsubscribe As New SqlCommand("Spread_Report_InsertUnsubscribe", ConnGM)
                cmdInsertUnsubscribe.CommandTimeout = 180
                Dim parCampaignId As New SqlClient.SqlParameter("@campaign_id", SqlDbType.Int, 4)
                parCampaignId.Value = campaign_Id
                cmdInsertUnsubscribe.Parameters.Add(parCampaignId)

                Dim parSubscriberId As New SqlClient.SqlParameter("@subscriber_id", SqlDbType.Int, 4)
                parSubscriberId.Value = subscriber_id
                cmdInsertUnsubscribe.Parameters.Add(parSubscriberId)

                Dim parType As New SqlClient.SqlParameter("@type", SqlDbType.VarChar, 50)
                parType.Value = type
                cmdInsertUnsubscribe.Parameters.Add(parType)

                cmdInsertUnsubscribe.CommandType = CommandType.StoredProcedure
                Dim rs As Integer = 0
                ConnGM.Open()
                rs = cmdInsertUnsubscribe.ExecuteNonQuery()

                Return rs
            Catch ex As Exception
                If ex.Message.Contains("Violation of PRIMARY KEY") = False Then
                    ' Entries from this method carry the same "InsertSpam: " prefix as
                    ' intInsertSpamRecord, so log searches by prefix match both methods.
                    EventLog.WriteEntry(My.Application.Info.AssemblyName, "InsertSpam: " & ex.Message & vbNewLine & ex.StackTrace, EventLogEntryType.Error)
                    Return -1
                Else
                    Return 0
                End If

            Finally
                If ConnGM.State = ConnectionState.Open Then
                    ConnGM.Close()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Writes one bounce notice, keyed by uid, together with the bounced address, delivery
        ''' status, diagnostic text, arrival time and campaign. On success it returns the row count
        ''' from the final Return after the Try block. The Catch branch returns 0 or -1 under the
        ''' same duplicate rule as the other inserts.
        ''' </summary>
        Public Shared Function intInsertBounceRecord(ByVal uid As String, ByVal subscriber_email As String, ByVal delivery_status As String, Diagnostic_code As String, ByVal arrivalDate As Date, campaign_id As Integer) As Integer
            Dim ConnGM As SqlConnection
            Dim rs As Integer = 0
            Dim cmdInsertBounce As SqlCommand
            Try
                ConnGM = New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)

                cmdInsertBounce = New SqlCommand("[Spread_Report_InsertBounce]", ConnGM)
                cmdInsertBounce.CommandType = CommandType.StoredProcedure
                ' 6000 seconds (100 minutes) is far longer than the 180 seconds used by the other
                ' commands in this class.
                cmdInsertBounce.CommandTimeout = 6000

                Dim parUID As New SqlParameter("@UID", SqlDbType.NVarChar, 100)
                parUID.Value = uid
                cmdInsertBounce.Parameters.Add(parUID)

                Dim parEmail As New SqlParameter("@subscriber_email", SqlDbType.VarChar, 250)
                parEmail.Value = subscriber_email
                cmdInsertBounce.Parameters.Add(parEmail)

                Dim parDeliveryStatus As New SqlParameter("@delivery_status", SqlDbType.NVarChar, 5)
                parDeliveryStatus.Value = delivery_status
                cmdInsertBounce.Parameters.Add(parDeliveryStatus)

                Dim parDiagnosticCode As New SqlParameter("@diagnostic_code", SqlDbType.NVarChar, 1000)
                parDiagnosticCode.Value = Diagnostic_code
                cmdInsertBounce.Parameters.Add(parDiagnosticCode)

                ' arrivalDate is sent under the name @chkdate, so the parameter name differs from
                ' the argument name.
                Dim parArrivalDate As New SqlParameter("@chkdate", SqlDbType.DateTime)
                parArrivalDate.Value = arrivalDate
                cmdInsertBounce.Parameters.Add(parArrivalDate)

                Dim parcampaign_id As New SqlParameter("@campaign_id", SqlDbType.Int)
                parcampaign_id.Value = campaign_id
                cmdInsertBounce.Parameters.Add(parcampaign_id)

                ConnGM.Open()
                rs = cmdInsertBounce.ExecuteNonQuery()

            Catch ex As Exception
                If ex.Message.Contains("Violation of PRIMARY KEY") = False Then
                    EventLog.WriteEntry(My.Application.Info.AssemblyName, "InsertBounce: " & ex.Message & vbNewLine & ex.StackTrace, EventLogEntryType.Error)
                    Return -1
                Else
                    Return 0
                End If

            Finally
                If ConnGM.State = ConnectionState.Open Then
                    ConnGM.Close()
                End If
                cmdInsertBounce = Nothing
                ConnGM = Nothing
            End Try
            ' This line is reached only when no exception occurred, so rs holds the
            ' ExecuteNonQuery result.
            Return rs

        End Function

        ''' <summary>
        ''' Unlike the other methods, this one has no Try/Catch, so connection or procedure errors
        ''' propagate straight to the caller. It also runs under the default 30-second command
        ''' timeout.
        ''' </summary>
        Public Shared Function intGetTotalSent(UserId As Integer) As Integer
            Dim ConnGM As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Dim cmdSent As New SqlCommand("Spread_Report_TotalSent", ConnGM)
            Dim parId As New SqlClient.SqlParameter("@UserId", SqlDbType.Int, 4)
            parId.Value = UserId
            cmdSent.Parameters.Add(parId)
            cmdSent.CommandType = CommandType.StoredProcedure
            Dim rs As Integer = 0
            ConnGM.Open()
            ' ExecuteScalar reads the first column of the first row. If the procedure returns no
            ' rows, ExecuteScalar gives Nothing and CInt converts that to 0.
            rs = CInt(cmdSent.ExecuteScalar())
            ConnGM.Close()
            Return rs
        End Function

    End Class

End Namespace
