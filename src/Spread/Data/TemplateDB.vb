' Data-access routines for template records, each of which has a name, source and preview paths, a
' status and a category. There is one insert that returns the new template ID, several lookups
' that return a DataSet or a single column value, and updates that each change one or a few
' fields. Every method builds a connection from the DefConnStr connection string and calls one
' stored procedure, binding arguments by parameter name. Insert and update methods catch any
' exception, return -1 and close the connection in Finally. The lookups have no Try around the
' query, so database errors reach the caller.
Option Explicit On
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration

Namespace Data
Public Class TemplateDB

		Public Shared Function intAddTemplate(ByVal strTemplateName As String, ByVal strSourcePath As String, ByVal strPreviewPath As String, ByVal dDate As Date, ByVal intStatusID As Integer, ByVal categoryID As Integer) As Integer

			Dim dcConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
			Dim dcComm As New SqlCommand("NewsLetterSystem_TemplateDB_AddTemplate", dcConn)
			dcComm.CommandType = CommandType.StoredProcedure

			' This parameter is added first, but stored procedure parameters bind by name, so its
			' position in the collection does not change the call.
			Dim prmTemplateID As New SqlParameter("@TemplateID", SqlDbType.Int)
			prmTemplateID.Direction = ParameterDirection.Output
			dcComm.Parameters.Add(prmTemplateID)

			' No size is given for the NVarChar parameters, so SqlClient sizes each one from the
			' string it carries.
			Dim prmName As New SqlParameter("@Name", SqlDbType.NVarChar)
			prmName.Value = strTemplateName
			dcComm.Parameters.Add(prmName)

			Dim prmSourcePath As New SqlParameter("@SourcePath", SqlDbType.NVarChar)
			prmSourcePath.Value = strSourcePath
			dcComm.Parameters.Add(prmSourcePath)

			Dim prmPreviewPath As New SqlParameter("@PreviewPath", SqlDbType.NVarChar)
			prmPreviewPath.Value = strPreviewPath
			dcComm.Parameters.Add(prmPreviewPath)

			Dim prmDate As New SqlParameter("@CreatedDate", SqlDbType.DateTime)
			prmDate.Value = dDate
			dcComm.Parameters.Add(prmDate)

			Dim prmStatus As New SqlParameter("@StatusID", SqlDbType.Int)
			prmStatus.Value = intStatusID
			dcComm.Parameters.Add(prmStatus)

			Dim prmCategoryID As New SqlParameter("@CategoryID", SqlDbType.Int)
			prmCategoryID.Value = categoryID
			dcComm.Parameters.Add(prmCategoryID)

			Try
				dcConn.Open()
				dcComm.ExecuteNonQuery()
			Catch ex As Exception
				' Exit Function inside Catch still runs Finally, so the connection is closed
				' before -1 is returned.
				intAddTemplate = -1
				Exit Function
			Finally
				If dcConn.State = ConnectionState.Open Then
					dcConn.Close()
				End If
				dcComm = Nothing
				dcConn = Nothing
			End Try
			' This line is outside the Try. If the procedure leaves @TemplateID unset, its value
			' is DBNull and CInt throws InvalidCastException to the caller.
			intAddTemplate = CInt(prmTemplateID.Value)
		End Function

		Public Shared Function dsGetTemplate(ByVal categoryID As Integer) As DataSet

			Dim dcConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
			Dim dcAdapter As New SqlDataAdapter("NewsLetterSystem_TemplateDB_GetTemplate", dcConn)
			dcAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

			Dim prmCatID As New SqlParameter("@Cat_ID", SqlDbType.Int)
			prmCatID.Value = categoryID
			dcAdapter.SelectCommand.Parameters.Add(prmCatID)

			Dim ds As New DataSet
			dcAdapter.Fill(ds)
			Return ds
		End Function

		''' <summary>
		''' This overload is chosen when a String is passed. It looks a template up by name through
		''' the GetTemplateInfo procedure, while the Integer overload below uses GetSingleTemplate.
		''' </summary>
		Public Shared Function dsGetSingleTemplate(ByVal strTemplateName As String) As DataSet

			Dim dcConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
			Dim dcAdapter As New SqlDataAdapter("NewsLetterSystem_TemplateDB_GetTemplateInfo", dcConn)
			dcAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

			Dim prmTemplateName As New SqlParameter("@TemplateName", SqlDbType.NVarChar)
			prmTemplateName.Value = strTemplateName
			dcAdapter.SelectCommand.Parameters.Add(prmTemplateName)

			Dim ds As New DataSet
			dcAdapter.Fill(ds)
			Return ds
		End Function

		''' <summary>
		''' This Integer overload looks the template up by ID, and errors from Fill reach the
		''' caller.
		''' </summary>
		Public Shared Function dsGetSingleTemplate(ByVal intTemplateID As Integer) As DataSet

			Dim dcConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
			Dim dcAdapter As New SqlDataAdapter("NewsLetterSystem_TemplateDB_GetSingleTemplate", dcConn)
			dcAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

			Dim prmTemplateID As New SqlParameter("@TemplateID", SqlDbType.Int)
			prmTemplateID.Value = intTemplateID
			dcAdapter.SelectCommand.Parameters.Add(prmTemplateID)

			Dim ds As New DataSet
			dcAdapter.Fill(ds)
			Return ds
		End Function

		''' <summary>
		''' Returns the named column's value from the rows the procedure gives for the ID. With
		''' several rows the loop keeps the last row's value, and with no rows the result is an
		''' empty string.
		''' </summary>
		Public Shared Function strGetTemplateInfoByID(ByVal intTemplateID As Integer, ByVal strColumn As String) As String
			Dim dcConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
			Dim dcComm As New SqlCommand("NewsLetterSystem_TemplateDB_GetTemplateInfoByID", dcConn)
			dcComm.CommandType = CommandType.StoredProcedure

			Dim prmTemplateID As New SqlParameter("@TemplateID", SqlDbType.NVarChar)
			prmTemplateID.Value = intTemplateID
			dcComm.Parameters.Add(prmTemplateID)

			' The connection opens outside any Try, so a failure here or in ExecuteReader reaches
			' the caller.
			dcConn.Open()
			' CloseConnection ties the connection to the reader, so closing the reader in Finally
			' also closes the connection.
			Dim dcRead As SqlDataReader = dcComm.ExecuteReader(CommandBehavior.CloseConnection)
			Dim strResults As String = ""
			Try
				While dcRead.Read()
					' strColumn must match a column name in the result, or Item throws
					' IndexOutOfRangeException. A NULL value makes CStr throw
					' InvalidCastException.
					strResults = CStr(dcRead.Item(strColumn))
				End While
			Finally
				dcRead.Close()
			End Try
			Return strResults
		End Function

		''' <summary>
		''' Rewrites the name, content URL, preview URL and category in one call. It returns the
		''' rows-affected count, or -1 on any exception.
		''' </summary>
		Public Shared Function intUpdateTemplate(ByVal intTemplateID As Integer, ByVal strTemplateName As String, ByVal strTemplateContentURL As String, ByVal strTemplatePreviewURL As String, ByVal categoryID As Integer) As Integer

			Dim dcConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
			Dim dcComm As New SqlCommand("NewsLetterSystem_TemplateDB_UpdateTemplate", dcConn)
			dcComm.CommandType = CommandType.StoredProcedure

			Dim prmTemplateID As New SqlParameter("@TemplateID", SqlDbType.Int)
			prmTemplateID.Value = intTemplateID
			dcComm.Parameters.Add(prmTemplateID)

			Dim prmTemplateName As New SqlParameter("@TemplateName", SqlDbType.NVarChar)
			prmTemplateName.Value = strTemplateName
			dcComm.Parameters.Add(prmTemplateName)

			Dim prmTemplateContentURL As New SqlParameter("@TemplateContentURL", SqlDbType.VarChar)
			prmTemplateContentURL.Value = strTemplateContentURL
			dcComm.Parameters.Add(prmTemplateContentURL)

			Dim prmTemplatePreviewURL As New SqlParameter("@TemplatePreviewURL", SqlDbType.VarChar)
			prmTemplatePreviewURL.Value = strTemplatePreviewURL
			dcComm.Parameters.Add(prmTemplatePreviewURL)

			Dim prmDate As New SqlParameter("@TemplateCreatedDate", SqlDbType.DateTime)
			' The date sent is the current local time at the call, not a value from the caller, so
			' every update stamps @TemplateCreatedDate with the moment it runs.
			prmDate.Value = DateTime.Now()
			dcComm.Parameters.Add(prmDate)

			Dim prmCategoryID As New SqlParameter("@CategoryID", SqlDbType.Int)
			prmCategoryID.Value = categoryID
			dcComm.Parameters.Add(prmCategoryID)

			Dim intVal As Integer = 0
			Try
				dcConn.Open()
				intVal = dcComm.ExecuteNonQuery()
			Catch ex As Exception
				intUpdateTemplate = -1
				Exit Function
			Finally
				If dcConn.State = ConnectionState.Open Then
					dcConn.Close()
				End If
			End Try
			intUpdateTemplate = intVal
		End Function

		''' <summary>
		''' Renames the template and sends the caller's full date and time; PeakSubscriberDB cuts
		''' its dates to the day, but this method does not. It returns rows affected or -1.
		''' </summary>
		Public Shared Function intUpdateTemplateName(ByVal intTemplateID As Integer, ByVal strName As String, ByVal dDate As Date) As Integer
			Dim intVal As Integer = 0

			Dim dcConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
			Dim dcComm As New SqlCommand("NewsLetterSystem_TemplateDB_UpdateTemplateName", dcConn)
			dcComm.CommandType = CommandType.StoredProcedure

			Dim prmTemplateID As New SqlParameter("@TemplateID", SqlDbType.Int)
			prmTemplateID.Value = intTemplateID
			dcComm.Parameters.Add(prmTemplateID)

			Dim prmName As New SqlParameter("@Name", SqlDbType.NVarChar)
			prmName.Value = strName
			dcComm.Parameters.Add(prmName)

			Dim prmDate As New SqlParameter("@Date", SqlDbType.DateTime)
			prmDate.Value = dDate
			dcComm.Parameters.Add(prmDate)

			intVal = 0
			Try
				dcConn.Open()
				intVal = dcComm.ExecuteNonQuery
			Catch ex As Exception
				intUpdateTemplateName = -1
				Exit Function
			Finally
				' Checked because Open may have thrown before the connection opened.
				If dcConn.State = ConnectionState.Open Then
					dcConn.Close()
				End If
				dcComm = Nothing
				dcConn = Nothing
			End Try
			intUpdateTemplateName = intVal
		End Function

		''' <summary>
		''' Replaces the stored source value for the template. It returns rows affected, or -1 on
		''' any exception.
		''' </summary>
		Public Shared Function intUpdateTemplateSource(ByVal intTemplateID As Integer, ByVal strSource As String, ByVal dDate As Date) As Integer
			Dim intVal As Integer = 0

			Dim dcConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
			Dim dcComm As New SqlCommand("NewsLetterSystem_TemplateDB_UpdateTemplateSource", dcConn)
			dcComm.CommandType = CommandType.StoredProcedure

			Dim prmTemplateID As New SqlParameter("@TemplateID", SqlDbType.Int)
			prmTemplateID.Value = intTemplateID
			dcComm.Parameters.Add(prmTemplateID)

			Dim prmSource As New SqlParameter("@Source", SqlDbType.NVarChar)
			prmSource.Value = strSource
			dcComm.Parameters.Add(prmSource)

			Dim prmDate As New SqlParameter("@Date", SqlDbType.DateTime)
			prmDate.Value = dDate
			dcComm.Parameters.Add(prmDate)

			intVal = 0
			Try
				dcConn.Open()
				intVal = dcComm.ExecuteNonQuery
			Catch ex As Exception
				intUpdateTemplateSource = -1
				Exit Function
			Finally
				If dcConn.State = ConnectionState.Open Then
					dcConn.Close()
				End If
				dcComm = Nothing
				dcConn = Nothing
			End Try
			intUpdateTemplateSource = intVal
		End Function

		''' <summary>
		''' There is no As clause here, so the result is an Object holding the Integer row count or
		''' -1, and callers that need an Integer must convert it.
		''' </summary>
		Public Shared Function intUpdateTemplatePreview(ByVal intTemplateID As Integer, ByVal strPreview As String, ByVal dDate As Date)
			Dim intVal As Integer = 0

			Dim dcConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
			Dim dcComm As New SqlCommand("NewsLetterSystem_TemplateDB_UpdateTemplatePreview", dcConn)
			dcComm.CommandType = CommandType.StoredProcedure

			Dim prmTemplateID As New SqlParameter("@TemplateID", SqlDbType.Int)
			prmTemplateID.Value = intTemplateID
			dcComm.Parameters.Add(prmTemplateID)

			Dim prmPreview As New SqlParameter("@Preview", SqlDbType.NVarChar)
			prmPreview.Value = strPreview
			dcComm.Parameters.Add(prmPreview)

			Dim prmDate As New SqlParameter("@Date", SqlDbType.DateTime)
			prmDate.Value = dDate
			dcComm.Parameters.Add(prmDate)

			intVal = 0
			Try
				dcConn.Open()
				intVal = dcComm.ExecuteNonQuery
			Catch ex As Exception
				intUpdateTemplatePreview = -1
				Exit Function
			Finally
				If dcConn.State = ConnectionState.Open Then
					dcConn.Close()
				End If
				dcComm = Nothing
				dcConn = Nothing
			End Try
			intUpdateTemplatePreview = intVal
		End Function

		''' <summary>
		''' Sets the template's status ID; no date is sent with this change. It returns rows
		''' affected or -1.
		''' </summary>
		Public Shared Function intUpdateTemplateStatus(ByVal intTemplateID As Integer, ByVal intStatusID As Integer) As Integer
			Dim intVal As Integer = 0

			Dim dcConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
			Dim dcComm As New SqlCommand("NewsLetterSystem_TemplateDB_UpdateTemplateStatus", dcConn)
			dcComm.CommandType = CommandType.StoredProcedure

			Dim prmTemplateID As New SqlParameter("@TemplateID", SqlDbType.Int)
			prmTemplateID.Value = intTemplateID
			dcComm.Parameters.Add(prmTemplateID)

			Dim prmStatusID As New SqlParameter("@StatusID", SqlDbType.Int)
			prmStatusID.Value = intStatusID
			dcComm.Parameters.Add(prmStatusID)

			intVal = 0
			Try
				dcConn.Open()
				intVal = dcComm.ExecuteNonQuery
			Catch ex As Exception
				intUpdateTemplateStatus = -1
				Exit Function
			Finally
				If dcConn.State = ConnectionState.Open Then
					dcConn.Close()
				End If
				dcComm = Nothing
				dcConn = Nothing
			End Try
			intUpdateTemplateStatus = intVal
		End Function

		''' <summary>
		''' Moves the template to another category and records the given date. It returns rows
		''' affected or -1.
		''' </summary>
		Public Shared Function intUpdateTemplateCategory(ByVal intTemplateID As Integer, ByVal categoryID As Integer, ByVal dDate As Date) As Integer
			Dim intVal As Integer = 0

			Dim dcConn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
			Dim dcComm As New SqlCommand("NewsLetterSystem_TemplateDB_UpdateTemplateCategory", dcConn)
			dcComm.CommandType = CommandType.StoredProcedure

			Dim prmTemplateID As New SqlParameter("@TemplateID", SqlDbType.Int)
			prmTemplateID.Value = intTemplateID
			dcComm.Parameters.Add(prmTemplateID)

			Dim prmDate As New SqlParameter("@Date", SqlDbType.DateTime)
			prmDate.Value = dDate
			dcComm.Parameters.Add(prmDate)

			Dim prmCategoryID As New SqlParameter("@CategoryID", SqlDbType.Int)
			prmCategoryID.Value = categoryID
			dcComm.Parameters.Add(prmCategoryID)

			intVal = 0
			Try
				dcConn.Open()
				' A result of 0 means the procedure changed no rows, which callers must keep apart
				' from the -1 failure value.
				intVal = dcComm.ExecuteNonQuery
			Catch ex As Exception
				intUpdateTemplateCategory = -1
				Exit Function
			Finally
				If dcConn.State = ConnectionState.Open Then
					dcConn.Close()
				End If
				dcComm = Nothing
				dcConn = Nothing
			End Try
			intUpdateTemplateCategory = intVal
		End Function

End Class
End Namespace
