Option Strict On
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration

Namespace Data
    ''' <summary>
    ''' Looks up SMTP servers through Spread_Server_getServer, either by host address or by group
    ''' number.
    ''' </summary>
    Public Class ServerDB

#Region "SMTPServer"
        Public Shared Function dsGetSMTPServers(ByVal serverAddress As String) As DataSet
            Dim Conn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Try

                Dim daServers As New SqlDataAdapter("Spread_Server_getServer", Conn)
                daServers.SelectCommand.CommandType = CommandType.StoredProcedure
                ' A host address longer than 100 characters is cut to that size before it is sent.
                Dim parHostAddress As New SqlClient.SqlParameter("@Host_address", SqlDbType.NVarChar, 100)
                parHostAddress.Value = serverAddress
                daServers.SelectCommand.Parameters.Add(parHostAddress)

                Dim dsServers = New DataSet()
                ' The connection is opened explicitly, so Fill leaves it open. The Finally block
                ' closes it, including after the Return inside the Try.
                Conn.Open()
                daServers.Fill(dsServers)
                Return dsServers
            Catch ex As Exception
                ' Errors are logged as warnings and swallowed. Control then falls through to
                ' Return Nothing, so callers must check for Nothing instead of catching an
                ' exception.
                EventLog.WriteEntry(My.Application.Info.AssemblyName, "dsGetSMTPServers: " & ex.Message & vbNewLine & ex.StackTrace, EventLogEntryType.Warning)
            Finally
                If Conn.State = ConnectionState.Open Then
                    Conn.Close()
                End If
            End Try
            ' Reached only after a caught exception, because the Try returns on success.
            Return Nothing
        End Function

        ''' <summary>
        ''' Calling with no argument picks this overload, and a String argument picks the host one.
        ''' The default group number of -1 is passed to the procedure as is, not omitted.
        ''' </summary>
        Public Shared Function dsGetSMTPServers(Optional ByVal groupNo As Integer = -1) As DataSet
            Dim Conn As New SqlConnection(ConfigurationManager.ConnectionStrings("DefConnStr").ConnectionString)
            Try

                Dim daServers As New SqlDataAdapter("Spread_Server_getServer", Conn)
                daServers.SelectCommand.CommandType = CommandType.StoredProcedure
                Dim parGroupNo As New SqlClient.SqlParameter("@GroupNo", SqlDbType.Int)
                parGroupNo.Value = groupNo
                daServers.SelectCommand.Parameters.Add(parGroupNo)

                Dim dsServers = New DataSet()
                Conn.Open()
                daServers.Fill(dsServers)
                Return dsServers
            Catch ex As Exception
                ' Both overloads log under the same name, so the entry does not show which lookup
                ' failed.
                EventLog.WriteEntry(My.Application.Info.AssemblyName, "dsGetSMTPServers: " & ex.Message & vbNewLine & ex.StackTrace, EventLogEntryType.Warning)
            Finally
                If Conn.State = ConnectionState.Open Then
                    Conn.Close()
                End If
            End Try
            ' Nothing on any failure, matching the host-address overload.
            Return Nothing
        End Function
#End Region

    End Class
End Namespace
