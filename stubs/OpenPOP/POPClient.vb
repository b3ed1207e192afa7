' Stands in for the OpenPOP library's POP3 client (OpenPOP.POP3.POPClient), with only the members
' the helper calls. It hands on to MailKit's Pop3Client. Message numbers are 1-based.
Imports MailKit.Net.Pop3
Imports MailKit.Security

Namespace OpenPOP.POP3
    Public Class POPClient
        Private ReadOnly client As New Pop3Client()

        Public Sub Connect(ByVal host As String, ByVal port As Integer)
            client.Connect(host, port, SecureSocketOptions.None)
        End Sub

        Public Sub Authenticate(ByVal user As String, ByVal password As String)
            client.Authenticate(user, password)
        End Sub

        ' QUIT, which commits the deletions; does nothing when not connected.
        Public Sub Disconnect()
            If client.IsConnected Then client.Disconnect(True)
        End Sub

        Public Function GetMessageCount() As Integer
            Return client.Count
        End Function

        Public Function GetMessageUIDs() As ArrayList
            Return New ArrayList(client.GetMessageUids().ToArray())
        End Function

        Public Function GetMessageUID(ByVal index As Integer) As String
            Return client.GetMessageUid(index - 1)
        End Function

        Public Function GetMessage(ByVal index As Integer, ByVal headersOnly As Boolean) As OpenPOP.MIMEParser.Message
            Using stream As IO.Stream = client.GetStream(index - 1, headersOnly)
                Return New OpenPOP.MIMEParser.Message(stream)
            End Using
        End Function

        Public Sub DeleteMessage(ByVal index As Integer)
            client.DeleteMessage(index - 1)
        End Sub
    End Class
End Namespace
