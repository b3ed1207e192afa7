' Reads and writes a user's peak subscriber figure and counts that user's subscribers by status.
' Each method calls one stored procedure over a new connection built from the DefConnStr
' connection string. The add, update and count methods open that connection inside Try, turn any
' exception into a return of -1, and close it in Finally. The DataSet readers leave opening and
' closing to SqlDataAdapter.Fill and let exceptions reach the caller. Nothing is kept between
' calls, so the methods can run in any order.
Option Explicit On
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration

Namespace Data
Public Class PeakSubscriberDB

		Private Const intActive As Integer = 1
		Private Const intTrial As Integer = 4

		''' <summary>
		''' Returns the row count that ExecuteNonQuery reports for the insert procedure, or -1 if
		''' opening the connection or running the procedure throws.
		''' </summary>
		Public Shared Function intAddPeakSubscriber(ByVal intUserID As Integer, ByVal intPeak As Integer, ByVal dDate As Date) As Integer
			Dim intVal As Integer = 0

			Dim dcConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
			Dim dcComm As New SqlCommand("NewsLetterSystem_PeakSubscriberDB_AddPeakSubscriber", dcConn)
			dcComm.CommandType = CommandType.StoredProcedure

			Dim prmUserID As New SqlParameter("@UserID", SqlDbType.Int)
			prmUserID.Value = intUserID
			dcComm.Parameters.Add(prmUserID)

			Dim prmPeak As New SqlParameter("@Peak", SqlDbType.Int)
			prmPeak.Value = intPeak
			dcComm.Parameters.Add(prmPeak)

			Dim prmDate As New SqlParameter("@Date", SqlDbType.DateTime)
			' Only the calendar date reaches the procedure; the time of day is dropped.
			prmDate.Value = dDate.Date
			dcComm.Parameters.Add(prmDate)

			intVal = 0
			Try
				dcConn.Open()
				intVal = dcComm.ExecuteNonQuery
			Catch ex As Exception
				' Exit Function inside Catch still runs the Finally block, so the connection is
				' closed before -1 is returned.
				intAddPeakSubscriber = -1
				Exit Function
			Finally
				' The state check covers the case where Open itself threw and there is nothing to
				' close.
				If dcConn.State = ConnectionState.Open Then
					dcConn.Close()
				End If
				dcComm = Nothing
				dcConn = Nothing
			End Try
			intAddPeakSubscriber = intVal

		End Function

		''' <summary>
		''' Fill opens the closed connection, runs the procedure and closes it again. The DataSet
		''' gets one table per result set, and any SQL error reaches the caller because there is no
		''' Try here.
		''' </summary>
		Public Shared Function dsGetPeak(ByVal intUserID As Integer) As DataSet

			Dim dcConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
			Dim dcAdapter As New SqlDataAdapter("NewsLetterSystem_PeakSubscriberDB_GetPeak", dcConn)
			dcAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

			Dim prmUserID As New SqlParameter("@UserID", SqlDbType.Int)
			prmUserID.Value = intUserID
			dcAdapter.SelectCommand.Parameters.Add(prmUserID)

			Dim ds As New DataSet
			dcAdapter.Fill(ds)
			Return ds
		End Function

		''' <summary>
		''' Same flow as dsGetPeak against the latest-peak procedure, and errors reach the caller
		''' the same way.
		''' </summary>
		Public Shared Function dsGetLatestPeak(ByVal intUserID As Integer) As DataSet
			Dim dcConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
			Dim dcAdapter As New SqlDataAdapter("NewsLetterSystem_PeakSubscriberDB_GetLastestPeak", dcConn)
			dcAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

			Dim prmUserID As New SqlParameter("@UserID", SqlDbType.Int)
			prmUserID.Value = intUserID
			dcAdapter.SelectCommand.Parameters.Add(prmUserID)

			Dim ds As New DataSet
			dcAdapter.Fill(ds)
			Return ds
		End Function

		''' <summary>
		''' Same flow as dsGetPeak against the previous-peak procedure.
		''' </summary>
		Public Shared Function dsGetPreviousPeak(ByVal intUserID As Integer) As DataSet
			Dim dcConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
			Dim dcAdapter As New SqlDataAdapter("NewsLetterSystem_PeakSubscriberDB_GetPreviousPeak", dcConn)
			dcAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

			Dim prmUserID As New SqlParameter("@UserID", SqlDbType.Int)
			prmUserID.Value = intUserID
			dcAdapter.SelectCommand.Parameters.Add(prmUserID)

			Dim ds As New DataSet
			dcAdapter.Fill(ds)
			Return ds
		End Function

		''' <summary>
		''' Writes the user's peak value and date through the update procedure. It returns the
		''' rows-affected count or -1, as intAddPeakSubscriber does.
		''' </summary>
		Public Shared Function intUpdateLatestPeak(ByVal intUserID As Integer, ByVal intPeak As Integer, dDate As Date) As Integer
			Dim intVal As Integer = 0

			Dim dcConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
			Dim dcComm As New SqlCommand("NewsLetterSystem_PeakSubscriberDB_UpdatePeakSubscriber", dcConn)
			dcComm.CommandType = CommandType.StoredProcedure

			Dim prmUserID As New SqlParameter("@UserID", SqlDbType.Int)
			prmUserID.Value = intUserID
			dcComm.Parameters.Add(prmUserID)

			Dim prmPeak As New SqlParameter("@Peak", SqlDbType.Int)
			prmPeak.Value = intPeak
			dcComm.Parameters.Add(prmPeak)

			Dim prmDate As New SqlParameter("@Date", SqlDbType.DateTime)
			prmDate.Value = dDate.Date
			dcComm.Parameters.Add(prmDate)

			intVal = 0
			Try
				dcConn.Open()
				intVal = dcComm.ExecuteNonQuery
			Catch ex As Exception
				intUpdateLatestPeak = -1
				Exit Function
			Finally
				If dcConn.State = ConnectionState.Open Then
					dcConn.Close()
				End If
				dcComm = Nothing
				dcConn = Nothing
			End Try
			intUpdateLatestPeak = intVal
		End Function

		Public Shared Function intGetSubscriberCount(ByVal intUserID As Integer, ByVal intSubscriberStatusID As Integer) As Integer

			Dim dcConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
			Dim dcComm As New SqlCommand("NewsLetterSystem_PeakSubscriberDB_GetSubscriberCount", dcConn)
			dcComm.CommandType = CommandType.StoredProcedure

			Dim prmUserID As New SqlParameter("@UserID", SqlDbType.Int)
			prmUserID.Value = intUserID
			dcComm.Parameters.Add(prmUserID)

			Dim prmStatusID As New SqlParameter("@StatusID", SqlDbType.Int)
			prmStatusID.Value = intSubscriberStatusID
			dcComm.Parameters.Add(prmStatusID)

			' An output parameter is given no Value here; SqlClient fills it when ExecuteNonQuery
			' completes.
			Dim prmCount As New SqlParameter("@Count", SqlDbType.Int)
			prmCount.Direction = ParameterDirection.Output
			dcComm.Parameters.Add(prmCount)

			Try
				dcConn.Open()
				dcComm.ExecuteNonQuery()
			Catch ex As Exception
				intGetSubscriberCount = -1
				Exit Function
			Finally
				If dcConn.State = ConnectionState.Open Then
					dcConn.Close()
				End If
			End Try
			' This runs after the connection is closed, which works because the output value is
			' already held in the parameter. The line is outside the Try, so a DBNull count makes
			' CInt throw InvalidCastException to the caller instead of returning -1.
			intGetSubscriberCount = CInt(prmCount.Value)
		End Function

End Class
End Namespace
