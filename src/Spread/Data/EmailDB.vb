' Wraps the newsletter stored procedures behind shared functions that each build their own
' connection from the DefConnStr connection string, so callers hold no connection state and may
' call them in any order. Reads go through SqlDataAdapter.Fill, which opens and closes the
' connection itself and returns detached DataSet or DataTable results. Writes open the connection
' explicitly and close it in Finally. The reader functions instead hand an open connection to the
' caller inside the reader. Failure handling differs per method: some rethrow, some log to the
' event log, and some return an empty result, 0 or -1, so callers must check each method's own
' contract.
Option Explicit On 

Imports System
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient

Namespace Data
Public Class EmailDB

    Private Const intActive As Int32 = 1
    Private Const intTrial As Int32 = 4
    Private Const intError As Int32 = -1
    Private Const intDeleted As Int32 = 0
    Private Const intSent As Int32 = 1
    Private Const intDraft As Int32 = 2
    Private Const intPause As Int32 = 3
    Private Const intSending As Int32 = 4
    Private Const intWaiting As Int32 = 5

    ''' <summary>
    ''' Returns the campaigns the procedure reports for dSchedule, with one table per result set.
    ''' The default 30-second command timeout applies, and any error propagates to the caller after
    ''' Finally runs.
    ''' </summary>
    Public Shared Function dsGetActiveCampaign(ByVal dSchedule As DateTime) As DataSet
        ' Each call builds a fresh connection from the DefConnStr entry; if that entry is missing,
        ' reading ConnectionString throws NullReferenceException here, before the Try.
        Dim sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim dataAdapter As New SqlDataAdapter("NewsLetterSystem_EmailDB_GetActiveCampaign", sqlConnection1)

        Try
            dataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

            Dim paramSchedule As New SqlParameter("@Schedule", SqlDbType.DateTime)
            paramSchedule.Value = dSchedule
            dataAdapter.SelectCommand.Parameters.Add(paramSchedule)

            Dim dataSet As New DataSet
            ' Fill opens the closed connection, runs the procedure and closes it again, so this
            ' method needs no explicit Open or Close.
            dataAdapter.Fill(dataSet)

            Return dataSet

        Finally
            dataAdapter = Nothing
            sqlConnection1 = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same contract as dsGetActiveCampaign, but it calls the Prepend procedure and allows 120
    ''' seconds instead of the default 30 before a timeout SqlException is raised.
    ''' </summary>
    Public Shared Function dsGetActivePreplanCampaign(ByVal dSchedule As DateTime) As DataSet
        Dim sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim dataAdapter As New SqlDataAdapter("NewsLetterSystem_EmailDB_GetActivePrependCampaign", sqlConnection1)

        Try
            dataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

            Dim paramSchedule As New SqlParameter("@Schedule", SqlDbType.DateTime)
            paramSchedule.Value = dSchedule
            dataAdapter.SelectCommand.Parameters.Add(paramSchedule)

            ' Set before Fill, so the longer limit applies to this query.
            dataAdapter.SelectCommand.CommandTimeout = 120

            Dim dataSet As New DataSet
            dataAdapter.Fill(dataSet)

            Return dataSet

        Finally
            dataAdapter = Nothing
            sqlConnection1 = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Counterpart of dsGetActivePreplanCampaign for the NonPrepend procedure; it uses the default
    ''' 30-second timeout and lets errors propagate.
    ''' </summary>
    Public Shared Function dsGetActiveNonPreplanCampaign(ByVal dSchedule As DateTime) As DataSet
        Dim sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim dataAdapter As New SqlDataAdapter("NewsLetterSystem_EmailDB_GetActiveNonPrependCampaign", sqlConnection1)

        Try
            dataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

            Dim paramSchedule As New SqlParameter("@Schedule", SqlDbType.DateTime)
            paramSchedule.Value = dSchedule
            dataAdapter.SelectCommand.Parameters.Add(paramSchedule)

            Dim dataSet As New DataSet
            dataAdapter.Fill(dataSet)

            Return dataSet

        Finally
            dataAdapter = Nothing
            sqlConnection1 = Nothing
        End Try

    End Function

    Public Shared Function dsGetActiveSubscriber( _
    ByVal intCampaignID As Integer, _
    ByVal intCampaignCategoryStatusID As Integer, _
    ByVal intCategorySubscriberStatusID As Integer, _
    ByVal intSubscriberStatusID As Integer, _
    ByVal intRegularInterval As Integer, _
    ByVal dDate As Date) As DataSet

        Dim sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim dataAdapter As New SqlDataAdapter("NewsLetterSystem_EmailDB_GetActiveSubscriber", sqlConnection1)
        Dim dataSet As New DataSet
        Try
            dataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

            Dim paramCampaignID As New SqlParameter("@CampaignID", SqlDbType.Int)
            paramCampaignID.Value = intCampaignID
            dataAdapter.SelectCommand.Parameters.Add(paramCampaignID)

            Dim paramCampaignCatStatusID As New SqlParameter("@CampaignCategoryStatusID", SqlDbType.Int)
            paramCampaignCatStatusID.Value = intCampaignCategoryStatusID
            dataAdapter.SelectCommand.Parameters.Add(paramCampaignCatStatusID)

            Dim paramCatSubsStatusID As New SqlParameter("@CategorySubscriberStatusID", SqlDbType.Int)
            paramCatSubsStatusID.Value = intCategorySubscriberStatusID
            dataAdapter.SelectCommand.Parameters.Add(paramCatSubsStatusID)

            Dim paramSubsStatusID As New SqlParameter("@SubscriberStatusID", SqlDbType.Int)
            paramSubsStatusID.Value = intSubscriberStatusID
            dataAdapter.SelectCommand.Parameters.Add(paramSubsStatusID)

            Dim paramRegularInterval As New SqlParameter("@RegularInterval", SqlDbType.Int)
            paramRegularInterval.Value = intRegularInterval
            dataAdapter.SelectCommand.Parameters.Add(paramRegularInterval)

            Dim paramNow As New SqlParameter("@Now", SqlDbType.DateTime)
            paramNow.Value = dDate
            dataAdapter.SelectCommand.Parameters.Add(paramNow)

            dataAdapter.Fill(dataSet)

            Return dataSet

        Catch ex As Exception
        Finally
            dataAdapter = Nothing
            sqlConnection1 = Nothing
        End Try

        ' The Return inside Try still runs Finally first. If Fill throws, the empty Catch absorbs
        ' the exception and execution falls through to here, returning the empty DataSet, or one
        ' holding rows read before the failure. An empty result can therefore mean either no
        ' matching subscribers or a failed query.
        Return dataSet

    End Function

    Public Shared Function dsGetTopNActiveSubscriber( _
    ByVal intCampaignID As Integer, _
    ByVal intCampaignCategoryStatusID As Integer, _
    ByVal intCategorySubscriberStatusID As Integer, _
    ByVal intSubscriberStatusID As Integer, _
    ByVal intRegularInterval As Integer) As DataSet

        Dim sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim dataAdapter As New SqlDataAdapter("NewsLetterSystem_EmailDB_GetTopNActiveSubscriber", sqlConnection1)
        Dim dataSet As New DataSet
        Try
            dataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
            dataAdapter.SelectCommand.CommandTimeout = 240

            Dim paramCampaignID As New SqlParameter("@CampaignID", SqlDbType.Int)
            paramCampaignID.Value = intCampaignID
            dataAdapter.SelectCommand.Parameters.Add(paramCampaignID)

            Dim paramCampaignCatStatusID As New SqlParameter("@CampaignCategoryStatusID", SqlDbType.Int)
            paramCampaignCatStatusID.Value = intCampaignCategoryStatusID
            dataAdapter.SelectCommand.Parameters.Add(paramCampaignCatStatusID)

            Dim paramCatSubsStatusID As New SqlParameter("@CategorySubscriberStatusID", SqlDbType.Int)
            paramCatSubsStatusID.Value = intCategorySubscriberStatusID
            dataAdapter.SelectCommand.Parameters.Add(paramCatSubsStatusID)

            Dim paramSubsStatusID As New SqlParameter("@SubscriberStatusID", SqlDbType.Int)
            paramSubsStatusID.Value = intSubscriberStatusID
            dataAdapter.SelectCommand.Parameters.Add(paramSubsStatusID)

            Dim paramRegularInterval As New SqlParameter("@RegularInterval", SqlDbType.Int)
            paramRegularInterval.Value = intRegularInterval
            dataAdapter.SelectCommand.Parameters.Add(paramRegularInterval)

            dataAdapter.Fill(dataSet)
        Catch ex As Exception
            ' A failed query is not an empty list of subscribers.
            Throw
        Finally
            dataAdapter = Nothing
            sqlConnection1 = Nothing
        End Try

        Return dataSet
    End Function

    ''' <summary>
    ''' Runs the complete-campaign procedure for one campaign and returns the row count from
    ''' ExecuteNonQuery. On failure, the message is written to the event log under the assembly name
    ''' and 0 is returned, because nReturn keeps its default. So 0 means either nothing was affected
    ''' or an error occurred.
    ''' </summary>
    Public Shared Function CampaignComplete(ByVal nCampaignID As Integer) As Integer
        Dim sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim sqlCommand As New SqlCommand("NewsLetterSystem_EmailDB_CompleteCampaign", sqlConnection1)
        Dim nReturn As Integer

        Try
            sqlCommand.CommandType = CommandType.StoredProcedure
            sqlCommand.CommandTimeout = 240

            ' Parameters.Add returns the added parameter, so its Value can be set in the same
            ' statement.
            sqlCommand.Parameters.Add(New SqlParameter("@CampaignID", SqlDbType.Int)).Value = nCampaignID

            ' ExecuteNonQuery needs an open connection, unlike the adapter-based reads, which open
            ' it themselves.
            sqlConnection1.Open()

            nReturn = sqlCommand.ExecuteNonQuery()

        Catch ex As Exception
            EventLog.WriteEntry(My.Application.Info.AssemblyName, "CampaignComplete: " + ex.Message)
        Finally
            ' Closing in Finally returns the connection to the pool whether the command succeeded
            ' or threw.
            If sqlConnection1.State = ConnectionState.Open Then
                sqlConnection1.Close()
            End If

            sqlCommand = Nothing
            sqlConnection1 = Nothing
        End Try

        Return nReturn
    End Function

    ''' <summary>
    ''' Returns a campaign's subscribers as a single DataTable, passing nMaxSubscribers and
    ''' nRegInterval to the procedure unchecked. Errors are logged as Error entries and the empty or
    ''' partly filled table is still returned, so callers cannot rely on an exception to detect
    ''' failure.
    ''' </summary>
    Public Shared Function dsGetCampaignSubscribers(ByVal nCampaignID As Integer, ByVal nMaxSubscribers As Integer, ByVal nRegInterval As Integer) As DataTable
        Dim sqlConnection2 As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim dataAdapter As New SqlDataAdapter("NewsLetterSystem_EmailDB_GetCampaignSubscribers", sqlConnection2)
        Dim dataTable As New DataTable
        Try
            dataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
            dataAdapter.SelectCommand.CommandTimeout = 240

            dataAdapter.SelectCommand.Parameters.Add(New SqlParameter("@CampaignID", SqlDbType.Int)).Value = nCampaignID
            dataAdapter.SelectCommand.Parameters.Add(New SqlParameter("@MaxSubscribers", SqlDbType.Int)).Value = nMaxSubscribers
            dataAdapter.SelectCommand.Parameters.Add(New SqlParameter("@RegInterval", SqlDbType.Int)).Value = nRegInterval

            dataAdapter.Fill(dataTable)

        Catch ex As Exception
            EventLog.WriteEntry(My.Application.Info.AssemblyName, "dsGetCampaignSubscribers: " + ex.Message, EventLogEntryType.Error)
        Finally
            dataAdapter = Nothing
            sqlConnection2 = Nothing
        End Try

        Return dataTable
    End Function

#Region "unused"
    ''' <summary>
    ''' Returns an open reader over the same procedure and parameters as dsGetActiveSubscriber.
    ''' CommandBehavior.CloseConnection ties the connection's lifetime to the reader, so the caller
    ''' owns the reader and must close or dispose it to release the connection. Exceptions from Open
    ''' or ExecuteReader reach the caller unhandled.
    ''' </summary>
    Public Shared Function drGetActiveSubscriber( _
    ByVal intCampaignID As Integer, _
    ByVal intCampaignCategoryStatusID As Integer, _
    ByVal intCategorySubscriberStatusID As Integer, _
    ByVal intSubscriberStatusID As Integer, _
    ByVal intRegularInterval As Integer, _
    ByVal dDate As Date) _
    As SqlDataReader

        Dim sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim sqlCommand As New SqlCommand("NewsLetterSystem_EmailDB_GetActiveSubscriber", sqlConnection1)
        Dim sqlDataReader As SqlDataReader

        sqlCommand.CommandType = CommandType.StoredProcedure

        Dim paramCampaignID As New SqlParameter("@CampaignID", SqlDbType.Int)
        paramCampaignID.Value = intCampaignID
        sqlCommand.Parameters.Add(paramCampaignID)

        Dim paramCampaignCatStatusID As New SqlParameter("@CampaignCategoryStatusID", SqlDbType.Int)
        paramCampaignCatStatusID.Value = intCampaignCategoryStatusID
        sqlCommand.Parameters.Add(paramCampaignCatStatusID)

        Dim paramCatSubsStatusID As New SqlParameter("@CategorySubscriberStatusID", SqlDbType.Int)
        paramCatSubsStatusID.Value = intCategorySubscriberStatusID
        sqlCommand.Parameters.Add(paramCatSubsStatusID)

        Dim paramSubsStatusID As New SqlParameter("@SubscriberStatusID", SqlDbType.Int)
        paramSubsStatusID.Value = intSubscriberStatusID
        sqlCommand.Parameters.Add(paramSubsStatusID)

        Dim paramRegularInterval As New SqlParameter("@RegularInterval", SqlDbType.Int)
        paramRegularInterval.Value = intRegularInterval
        sqlCommand.Parameters.Add(paramRegularInterval)

        Dim paramNow As New SqlParameter("@Now", SqlDbType.DateTime)
        paramNow.Value = dDate
        sqlCommand.Parameters.Add(paramNow)

        sqlConnection1.Open()
        sqlDataReader = sqlCommand.ExecuteReader(CommandBehavior.CloseConnection)

        Return sqlDataReader

    End Function

    Public Shared Function dsGetActiveSubscriberTrial( _
    ByVal intCampaignID As Integer, _
    ByVal intCampaignCategoryStatusID As Integer, _
    ByVal intCategorySubscriberStatusID As Integer, _
    ByVal intSubscriberStatusID As Integer, _
    ByVal intRegularInterval As Integer) As DataSet

        Dim sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim dataAdapter As New SqlDataAdapter("NewsLetterSystem_EmailDB_GetActiveSubscriberTrial", sqlConnection1)
        Dim dataSet As New DataSet
        Try
            dataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

            Dim paramCampaignID As New SqlParameter("@CampaignID", SqlDbType.Int)
            paramCampaignID.Value = intCampaignID
            dataAdapter.SelectCommand.Parameters.Add(paramCampaignID)

            Dim paramCampaignCatStatusID As New SqlParameter("@CampaignCategoryStatusID", SqlDbType.Int)
            paramCampaignCatStatusID.Value = intCampaignCategoryStatusID
            dataAdapter.SelectCommand.Parameters.Add(paramCampaignCatStatusID)

            Dim paramCatSubsStatusID As New SqlParameter("@CategorySubscriberStatusID", SqlDbType.Int)
            paramCatSubsStatusID.Value = intCategorySubscriberStatusID
            dataAdapter.SelectCommand.Parameters.Add(paramCatSubsStatusID)

            Dim paramSubsStatusID As New SqlParameter("@SubscriberStatusID", SqlDbType.Int)
            paramSubsStatusID.Value = intSubscriberStatusID
            dataAdapter.SelectCommand.Parameters.Add(paramSubsStatusID)

            Dim paramRegularInterval As New SqlParameter("@RegularInterval", SqlDbType.Int)
            paramRegularInterval.Value = intRegularInterval
            dataAdapter.SelectCommand.Parameters.Add(paramRegularInterval)

            dataAdapter.Fill(dataSet)
            Return dataSet
        Catch ex As Exception
        Finally
            dataAdapter = Nothing
            sqlConnection1 = Nothing
        End Try

        Return dataSet
    End Function

    ''' <summary>
    ''' Reader variant of the trial query; the same ownership rule as drGetActiveSubscriber applies,
    ''' so the caller must close the reader to free the connection.
    ''' </summary>
    Public Shared Function drGetActiveSubscriberTrial( _
    ByVal intCampaignID As Integer, _
    ByVal intCampaignCategoryStatusID As Integer, _
    ByVal intCategorySubscriberStatusID As Integer, _
    ByVal intSubscriberStatusID As Integer, _
    ByVal intRegularInterval As Integer, _
    ByVal dDate As Date) _
    As SqlDataReader

        Dim sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim sqlCommand As New SqlCommand("NewsLetterSystem_EmailDB_GetActiveSubscriberTrial", sqlConnection1)
        Dim sqlDataReader As SqlDataReader

        sqlCommand.CommandType = CommandType.StoredProcedure

        Dim paramCampaignID As New SqlParameter("@CampaignID", SqlDbType.Int)
        paramCampaignID.Value = intCampaignID
        sqlCommand.Parameters.Add(paramCampaignID)

        Dim paramCampaignCatStatusID As New SqlParameter("@CampaignCategoryStatusID", SqlDbType.Int)
        paramCampaignCatStatusID.Value = intCampaignCategoryStatusID
        sqlCommand.Parameters.Add(paramCampaignCatStatusID)

        Dim paramCatSubsStatusID As New SqlParameter("@CategorySubscriberStatusID", SqlDbType.Int)
        paramCatSubsStatusID.Value = intCategorySubscriberStatusID
        sqlCommand.Parameters.Add(paramCatSubsStatusID)

        Dim paramSubsStatusID As New SqlParameter("@SubscriberStatusID", SqlDbType.Int)
        paramSubsStatusID.Value = intSubscriberStatusID
        sqlCommand.Parameters.Add(paramSubsStatusID)

        Dim paramRegularInterval As New SqlParameter("@RegularInterval", SqlDbType.Int)
        paramRegularInterval.Value = intRegularInterval
        sqlCommand.Parameters.Add(paramRegularInterval)

        Dim paramNow As New SqlParameter("@Now", SqlDbType.DateTime)
        paramNow.Value = dDate
        sqlCommand.Parameters.Add(paramNow)

        sqlConnection1.Open()
        sqlDataReader = sqlCommand.ExecuteReader(CommandBehavior.CloseConnection)

        Return sqlDataReader

    End Function
#End Region
    ''' <summary>
    ''' Sets one subscriber's status for a campaign at dUpdateTime and returns the affected row
    ''' count, or -1 on any exception. The Return in Catch still lets Finally close the connection
    ''' before control leaves.
    ''' </summary>
    Public Shared Function intUpdateSubscriber( _
    ByVal intCampaignID As Integer, _
    ByVal intSubscriberID As Integer, _
    ByVal intStatusID As Integer, _
    ByVal dUpdateTime As DateTime) _
    As Integer

        Dim sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
        Dim sqlCommand As New SqlCommand("NewsLetterSystem_EmailDB_UpdateSubscriber", sqlConnection1)
        Dim nReturn As Integer = 0

        Try
            sqlCommand.CommandType = CommandType.StoredProcedure

            Dim paramCampaignID As New SqlParameter("@CampaignID", SqlDbType.Int)
            paramCampaignID.Value = intCampaignID
            sqlCommand.Parameters.Add(paramCampaignID)

            Dim paramSubscriberID As New SqlParameter("@SubscriberID", SqlDbType.Int)
            paramSubscriberID.Value = intSubscriberID
            sqlCommand.Parameters.Add(paramSubscriberID)

            Dim paramStatusID As New SqlParameter("@StatusID", SqlDbType.Int)
            paramStatusID.Value = intStatusID
            sqlCommand.Parameters.Add(paramStatusID)

            Dim paramUpdateTime As New SqlParameter("@UpdateTime", SqlDbType.DateTime)
            paramUpdateTime.Value = dUpdateTime
            sqlCommand.Parameters.Add(paramUpdateTime)

            sqlConnection1.Open()
            nReturn = sqlCommand.ExecuteNonQuery()

        Catch ex As Exception
            Return -1
        Finally
            If sqlConnection1.State = ConnectionState.Open Then
                sqlConnection1.Close()
            End If

            sqlCommand = Nothing
            sqlConnection1 = Nothing
        End Try

        Return nReturn
    End Function

    ''' <summary>
    ''' Sends the Added rows of dataTable to the insert procedure, filling parameters by source
    ''' column name. The table must therefore have campaign_id, category_id, subscriber_id,
    ''' status_id and sending_status_time columns. Only InsertCommand is set, so a Modified or
    ''' Deleted row makes Update throw; the Catch turns that into a Warning entry in the event log.
    ''' No transaction is used here.
    ''' </summary>
    Public Shared Sub BatchUpdateCampaignCategorySubscriber(ByVal dataTable As DataTable, ByVal batchSize As Integer)

        Try
            Using sqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
                Dim sqlDataAdapter As New SqlDataAdapter
                sqlDataAdapter.InsertCommand = New SqlCommand("NewsLetterSystem_EmailDB_BatchAddCampaignCategorySubscriber", sqlConnection)
                sqlDataAdapter.InsertCommand.CommandType = CommandType.StoredProcedure
                ' The fourth argument names the DataTable column whose current value fills this
                ' parameter for each row. The size argument does not limit fixed-length types such
                ' as Int and DateTime.
                sqlDataAdapter.InsertCommand.Parameters.Add( _
                    "@CampaignID", SqlDbType.Int, Int32.MaxValue, "campaign_id")
                sqlDataAdapter.InsertCommand.Parameters.Add( _
                    "@CategoryID", SqlDbType.Int, Int32.MaxValue, "category_id")
                sqlDataAdapter.InsertCommand.Parameters.Add( _
                    "@SubscriberID", SqlDbType.Int, Int32.MaxValue, "subscriber_id")
                sqlDataAdapter.InsertCommand.Parameters.Add( _
                    "@StatusID", SqlDbType.Int, Int32.MaxValue, "status_id")
                sqlDataAdapter.InsertCommand.Parameters.Add( _
                    "@SendingStatusTime", SqlDbType.DateTime, 4, "sending_status_time")

                ' Batching requires UpdatedRowSource to be None or OutputParameters. With None,
                ' nothing from the procedure is written back into the rows.
                sqlDataAdapter.InsertCommand.UpdatedRowSource = _
                    UpdateRowSource.None

                ' Rows are grouped into round trips of batchSize. For example, 250 Added rows with
                ' batchSize 100 are sent as 100, 100 and 50. A value of 0 lets the adapter use the
                ' largest batch it can, 1 sends rows one at a time, and a negative value throws
                ' here, which the Catch logs.
                sqlDataAdapter.UpdateBatchSize = batchSize
                ' Update opens and closes the connection itself. On success each sent row is
                ' accepted and becomes Unchanged, so calling again with the same table sends
                ' nothing.
                sqlDataAdapter.Update(dataTable)
            End Using

        Catch ex As Exception
            EventLog.WriteEntry(My.Application.Info.AssemblyName, "BatchUpdateCampaignCategorySubscriber: " + ex.Message, EventLogEntryType.Warning)
        End Try

    End Sub

End Class
End Namespace
