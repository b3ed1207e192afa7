' Stands in for the OpenPOP library's MIME parser (OpenPOP.MIMEParser.Message and Attachment), with
' only the members the helper calls. It hands on to MimeKit.
Imports MimeKit

Namespace OpenPOP.MIMEParser
    Public Class Message
        Private ReadOnly mime As MimeMessage
        Private ReadOnly raw As String

        Friend Sub New(ByVal stream As System.IO.Stream)
            Dim copy As New System.IO.MemoryStream()
            stream.CopyTo(copy)
            raw = System.Text.Encoding.UTF8.GetString(copy.ToArray())
            copy.Position = 0
            mime = MimeMessage.Load(copy)
        End Sub

        Friend Sub New(ByVal message As MimeMessage)
            mime = message
            raw = If(message Is Nothing, "", message.ToString())
        End Sub

        Public ReadOnly Property RawMessage As String
            Get
                Return raw
            End Get
        End Property

        ' The Date header as written, or Nothing.
        Public ReadOnly Property [Date] As String
            Get
                Dim value As String = mime?.Headers(HeaderId.Date)
                Return value?.Trim()
            End Get
        End Property

        Public ReadOnly Property Subject As String
            Get
                Return mime?.Subject
            End Get
        End Property

        Public ReadOnly Property FromEmail As String
            Get
                Return mime?.From.Mailboxes.Select(Function(m) m.Address).FirstOrDefault()
            End Get
        End Property

        ' The decoded text/plain and text/html body parts, in order.
        Public ReadOnly Property MessageBody As ArrayList
            Get
                Return New ArrayList(Leaves().Where(AddressOf IsBody).Select(Function(p) DirectCast(p, TextPart).Text).ToArray())
            End Get
        End Property

        ' Every other part (a message/rfc822 part is not opened).
        Public ReadOnly Property Attachments As ArrayList
            Get
                Return New ArrayList(Leaves().Where(Function(p) Not IsBody(p)).Select(Function(p) New Attachment(p)).ToArray())
            End Get
        End Property

        Private Shared Function IsBody(ByVal part As MimeEntity) As Boolean
            Dim text As TextPart = TryCast(part, TextPart)
            Return text IsNot Nothing AndAlso Not text.IsAttachment AndAlso (text.IsPlain OrElse text.IsHtml)
        End Function

        Private Function Leaves() As IEnumerable(Of MimeEntity)
            Dim found As New List(Of MimeEntity)
            If mime IsNot Nothing AndAlso mime.Body IsNot Nothing Then AddLeaves(mime.Body, found)
            Return found
        End Function

        Private Shared Sub AddLeaves(ByVal entity As MimeEntity, ByVal found As List(Of MimeEntity))
            Dim multi As Multipart = TryCast(entity, Multipart)
            If multi Is Nothing Then
                found.Add(entity)
            Else
                For Each child As MimeEntity In multi
                    AddLeaves(child, found)
                Next
            End If
        End Sub
    End Class

    Public Class Attachment
        Private ReadOnly part As MimeEntity

        Friend Sub New(ByVal part As MimeEntity)
            Me.part = part
        End Sub

        Public ReadOnly Property ContentType As String
            Get
                Return part.ContentType.MimeType
            End Get
        End Property

        ' The embedded message of a message/rfc822 part; any other part gives a message without body.
        Public Function DecodeAsMessage() As Message
            Dim embedded As MessagePart = TryCast(part, MessagePart)
            Return New Message(If(embedded Is Nothing, Nothing, embedded.Message))
        End Function

        ' The decoded content as text (an embedded message as written).
        Public Function DecodeAsText() As String
            If TypeOf part Is TextPart Then Return DirectCast(part, TextPart).Text
            If TypeOf part Is MessagePart Then Return DirectCast(part, MessagePart).Message.ToString()
            Dim content As New System.IO.MemoryStream()
            DirectCast(part, MimePart).Content?.DecodeTo(content)
            Return System.Text.Encoding.UTF8.GetString(content.ToArray())
        End Function
    End Class
End Namespace
