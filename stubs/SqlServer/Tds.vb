' TDS packets, tokens and value encoding (the subset that Mono's System.Data.SqlClient uses).
Imports System.IO
Imports System.Numerics
Imports System.Text

''' <summary>A TYPE_INFO as sent or received.</summary>
Friend Class TdsType
    Public Id As Byte
    Public Len As Integer          ' max length / fixed length
    Public Prec As Byte
    Public Scale As Byte
    Public Collation As Byte() = DefaultCollation

    Public Shared ReadOnly DefaultCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Public Shared ReadOnly Latin1 As Encoding = Encoding.Latin1

    Public Shared Function Make(id As Byte, len As Integer) As TdsType
        Return New TdsType With {.Id = id, .Len = len}
    End Function

    ' Fixed-length types and their sizes.
    Private Shared Function FixedLen(id As Byte) As Integer
        Select Case id
            Case &H1F : Return 0
            Case &H30, &H32 : Return 1
            Case &H34 : Return 2
            Case &H38, &H3B, &H3A, &H7A : Return 4
            Case &H7F, &H3E, &H3D, &H3C : Return 8
        End Select
        Return -1
    End Function

    Private ReadOnly Property IsByteLen As Boolean
        Get
            Select Case Id
                Case &H26, &H68, &H6D, &H6F, &H6E, &H24, &H6A, &H6C, &H37, &H3F, &H28, &H29, &H2A, &H2B : Return True
            End Select
            Return False
        End Get
    End Property

    Private ReadOnly Property IsUShortLen As Boolean
        Get
            Return Id = &HA7 OrElse Id = &HAF OrElse Id = &HE7 OrElse Id = &HEF OrElse Id = &HA5 OrElse Id = &HAD
        End Get
    End Property

    Private ReadOnly Property HasCollation As Boolean
        Get
            Return Id = &HA7 OrElse Id = &HAF OrElse Id = &HE7 OrElse Id = &HEF OrElse Id = &H23 OrElse Id = &H63
        End Get
    End Property

    Private ReadOnly Property IsLong As Boolean
        Get
            Return Id = &H23 OrElse Id = &H63 OrElse Id = &H22
        End Get
    End Property

    Public ReadOnly Property IsPlp As Boolean
        Get
            Return IsUShortLen AndAlso Len = &HFFFF
        End Get
    End Property

    Public Shared Function Read(r As TdsReader) As TdsType
        Dim t As New TdsType With {.Id = r.U8()}
        Dim f = FixedLen(t.Id)
        If f >= 0 Then
            t.Len = f
        ElseIf t.Id = &H28 Then
            t.Len = 3
        ElseIf t.Id = &H29 OrElse t.Id = &H2A OrElse t.Id = &H2B Then
            t.Scale = r.U8()
        ElseIf t.IsByteLen Then
            t.Len = r.U8()
            If t.Id = &H6A OrElse t.Id = &H6C OrElse t.Id = &H37 OrElse t.Id = &H3F Then
                t.Prec = r.U8() : t.Scale = r.U8()
            End If
        ElseIf t.IsUShortLen Then
            t.Len = r.U16()
        ElseIf t.IsLong Then
            t.Len = r.I32()
        Else
            Throw New NotSupportedException("TDS type 0x" & t.Id.ToString("X2") & " is not supported by this stand-in")
        End If
        If t.HasCollation Then t.Collation = r.Bytes(5)
        Return t
    End Function

    Public Sub Write(w As TdsWriter)
        w.U8(Id)
        If FixedLen(Id) >= 0 OrElse Id = &H28 Then
        ElseIf Id = &H29 OrElse Id = &H2A OrElse Id = &H2B Then
            w.U8(Scale)
        ElseIf IsByteLen Then
            w.U8(CByte(Len))
            If Id = &H6A OrElse Id = &H6C OrElse Id = &H37 OrElse Id = &H3F Then w.U8(Prec) : w.U8(Scale)
        ElseIf IsUShortLen Then
            w.U16(Len)
        ElseIf IsLong Then
            w.I32(Len)
        End If
        If HasCollation Then w.Raw(Collation)
    End Sub

    ''' <summary>Reads a value of this type; Nothing = NULL.</summary>
    Public Function ReadValue(r As TdsReader) As Object
        Dim n As Integer
        Dim data As Byte()
        If FixedLen(Id) >= 0 Then
            n = FixedLen(Id)
        ElseIf IsByteLen Then
            n = r.U8()
        ElseIf IsPlp Then
            Dim total = r.U64()
            If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
            Dim ms As New MemoryStream
            Do
                Dim chunk = CInt(r.U32())
                If chunk = 0 Then Exit Do
                ms.Write(r.Bytes(chunk), 0, chunk)
            Loop
            Return Decode(ms.ToArray())
        ElseIf IsUShortLen Then
            n = r.U16()
            If n = &HFFFF Then Return Nothing
        ElseIf IsLong Then
            n = r.I32()
            If n = -1 Then Return Nothing
        End If
        If n = 0 AndAlso Not IsUShortLen AndAlso Not IsLong Then Return Nothing
        data = r.Bytes(n)
        Return Decode(data)
    End Function

    Private Function Decode(b As Byte()) As Object
        Select Case Id
            Case &H30, &H32, &H34, &H38, &H7F, &H26
                Select Case b.Length
                    Case 1 : Return CInt(b(0))
                    Case 2 : Return CInt(BitConverter.ToInt16(b, 0))
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H68 : Return b(0) <> 0
            Case &H3B, &H3E, &H6D
                If b.Length = 4 Then Return CDbl(BitConverter.ToSingle(b, 0))
                Return BitConverter.ToDouble(b, 0)
            Case &H3D, &H3A, &H6F
                If b.Length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Dim days = BitConverter.ToInt32(b, 0)
                Dim ticks = BitConverter.ToUInt32(b, 4)
                Return New DateTime(1900, 1, 1).AddDays(days).AddTicks(CLng(Math.Round(ticks * 100000L / 3.0)))
            Case &H3C, &H7A, &H6E
                If b.Length = 4 Then Return BitConverter.ToInt32(b, 0) / 10000D
                Dim v = (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)
                Return v / 10000D
            Case &H6A, &H6C, &H37, &H3F
                Dim mag = New BigInteger(b.Skip(1).Concat({CByte(0)}).ToArray())
                Dim d = CType(mag, Decimal) / CDec(Math.Pow(10, Scale))
                Return If(b(0) = 0, -d, d)
            Case &H24 : Return New Guid(b)
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(b)
            ' Varchar text is decoded as Latin1 here, and Encode writes it as Latin1 too, whatever
            ' the collation bytes say; SQL Server takes the code page from the column's collation
            ' instead.
            Case &HA7, &HAF, &H23 : Return Latin1.GetString(b)
            Case &H28
                Return New DateTime(1, 1, 1).AddDays(b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16))
            Case &H2A
                Dim tl = b.Length - 3
                Dim t As Long = 0
                For i = tl - 1 To 0 Step -1 : t = (t << 8) Or b(i) : Next
                Dim dd = b(tl) Or (CInt(b(tl + 1)) << 8) Or (CInt(b(tl + 2)) << 16)
                Return New DateTime(1, 1, 1).AddDays(dd).AddTicks(t * CLng(Math.Pow(10, 7 - Scale)))
        End Select
        Return b
    End Function

    ''' <summary>Writes a value in this type; Nothing/DBNull = NULL.</summary>
    Public Sub WriteValue(w As TdsWriter, v As Object)
        If v Is DBNull.Value Then v = Nothing
        If v IsNot Nothing AndAlso (Id = &H3D OrElse Id = &H6F OrElse Id = &H3A) Then
            ' A date before 1753 is quietly sent as NULL here; SQL Server would instead reject
            ' such a datetime value with an out-of-range error.
            If Convert.ToDateTime(v, Globalization.CultureInfo.InvariantCulture) < New DateTime(1753, 1, 1) Then v = Nothing
        End If
        If IsPlp Then
            If v Is Nothing Then w.U64(&HFFFFFFFFFFFFFFFFUL) : Return
            Dim b = Encode(v)
            w.U64(CULng(b.Length))
            If b.Length > 0 Then w.U32(CUInt(b.Length)) : w.Raw(b)
            w.U32(0)
            Return
        End If
        If IsUShortLen Then
            If v Is Nothing Then w.U16(&HFFFF) : Return
            Dim b = Encode(v)
            If b.Length > Len Then Array.Resize(b, Len)
            w.U16(b.Length) : w.Raw(b)
            Return
        End If
        If IsLong Then
            If v Is Nothing Then w.I32(-1) : Return
            Dim b = Encode(v)
            w.I32(b.Length) : w.Raw(b)
            Return
        End If
        If v Is Nothing Then
            If FixedLen(Id) > 0 Then Throw New InvalidOperationException("NULL in a fixed-length type")
            w.U8(0) : Return
        End If
        Dim d = Encode(v)
        If IsByteLen Then w.U8(CByte(d.Length))
        w.Raw(d)
    End Sub

    Private Function Encode(v As Object) As Byte()
        Dim inv = Globalization.CultureInfo.InvariantCulture
        Select Case Id
            Case &H30 : Return {CByte(Convert.ToInt64(v))}
            Case &H34 : Return BitConverter.GetBytes(Convert.ToInt16(v))
            Case &H38 : Return BitConverter.GetBytes(Convert.ToInt32(v))
            Case &H7F : Return BitConverter.GetBytes(Convert.ToInt64(v))
            Case &H26
                Select Case Len
                    Case 1 : Return {CByte(Convert.ToInt64(v))}
                    Case 2 : Return BitConverter.GetBytes(Convert.ToInt16(v))
                    Case 4 : Return BitConverter.GetBytes(Convert.ToInt32(v))
                    Case Else : Return BitConverter.GetBytes(Convert.ToInt64(v))
                End Select
            Case &H32, &H68 : Return {If(ToBool(v), CByte(1), CByte(0))}
            Case &H3B : Return BitConverter.GetBytes(Convert.ToSingle(v, inv))
            Case &H3E : Return BitConverter.GetBytes(Convert.ToDouble(v, inv))
            Case &H6D
                If Len = 4 Then Return BitConverter.GetBytes(Convert.ToSingle(v, inv))
                Return BitConverter.GetBytes(Convert.ToDouble(v, inv))
            Case &H3D, &H6F, &H3A
                Dim dt = Convert.ToDateTime(v, inv)
                If Len = 4 OrElse Id = &H3A Then
                    Dim mins = CInt(Math.Round(dt.TimeOfDay.TotalMinutes))
                    Return BitConverter.GetBytes(CUShort((dt.Date - New DateTime(1900, 1, 1)).Days)).Concat(BitConverter.GetBytes(CUShort(mins))).ToArray()
                End If
                Dim days = (dt.Date - New DateTime(1900, 1, 1)).Days
                Dim ticks = CLng(Math.Round(dt.TimeOfDay.Ticks * 3.0 / 100000))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                Return BitConverter.GetBytes(days).Concat(BitConverter.GetBytes(CUInt(ticks))).ToArray()
            Case &H3C, &H7A, &H6E
                Dim m = CLng(Math.Round(Convert.ToDecimal(v, inv) * 10000D))
                If Len = 4 OrElse Id = &H7A Then Return BitConverter.GetBytes(CInt(m))
                Return BitConverter.GetBytes(CInt(m >> 32)).Concat(BitConverter.GetBytes(CUInt(m And &HFFFFFFFFL))).ToArray()
            Case &H6A, &H6C, &H37, &H3F
                Dim d = Math.Round(Convert.ToDecimal(v, inv), Scale)
                Dim mag = BigInteger.Abs(New BigInteger(d * CDec(Math.Pow(10, Scale))))
                Dim bytes = mag.ToByteArray()
                Dim body(Len - 2) As Byte
                Array.Copy(bytes, body, Math.Min(bytes.Length, body.Length))
                Return {If(d < 0, CByte(0), CByte(1))}.Concat(body).ToArray()
            Case &H24 : Return If(TypeOf v Is Guid, DirectCast(v, Guid), Guid.Parse(v.ToString())).ToByteArray()
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetBytes(ToText(v))
            Case &HA7, &HAF, &H23 : Return Latin1.GetBytes(ToText(v))
            Case &HA5, &HAD, &H22
                If TypeOf v Is Byte() Then Return DirectCast(v, Byte())
                Return Encoding.UTF8.GetBytes(ToText(v))
        End Select
        Throw New NotSupportedException("cannot send TDS type 0x" & Id.ToString("X2"))
    End Function

    Private Shared Function ToBool(v As Object) As Boolean
        If TypeOf v Is Boolean Then Return CBool(v)
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim()
            If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return True
            If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return False
        End If
        Return Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture) <> 0
    End Function

    Public Shared Function ToText(v As Object) As String
        Dim inv = Globalization.CultureInfo.InvariantCulture
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", inv)
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(DirectCast(v, Byte()))
        Return Convert.ToString(v, inv)
    End Function
End Class

''' <summary>Reads little-endian fields from a message body.</summary>
Friend Class TdsReader
    Public ReadOnly Buf As Byte()
    Public Pos As Integer
    Public Sub New(b As Byte(), Optional p As Integer = 0)
        Buf = b : Pos = p
    End Sub
    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= Buf.Length
        End Get
    End Property
    Public Function U8() As Byte
        Pos += 1 : Return Buf(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2 : Return BitConverter.ToUInt16(Buf, Pos - 2)
    End Function
    Public Function I32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(Buf, Pos - 4)
    End Function
    Public Function U32() As UInteger
        Pos += 4 : Return BitConverter.ToUInt32(Buf, Pos - 4)
    End Function
    Public Function U64() As ULong
        Pos += 8 : Return BitConverter.ToUInt64(Buf, Pos - 8)
    End Function
    Public Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(Buf, Pos, b, 0, n)
        Pos += n
        Return b
    End Function
    Public Function UStr(chars As Integer) As String
        Pos += chars * 2 : Return Encoding.Unicode.GetString(Buf, Pos - chars * 2, chars * 2)
    End Function
    Public Function BVarChar() As String
        Return UStr(U8())
    End Function
    Public Function USVarChar() As String
        Return UStr(U16())
    End Function
    ''' <summary>Skips ALL_HEADERS (TDS 7.2+).</summary>
    Public Sub SkipAllHeaders()
        If Buf.Length >= 4 Then
            Dim total = BitConverter.ToInt32(Buf, Pos)
            If total >= 4 AndAlso total <= Buf.Length - Pos Then Pos += total
        End If
    End Sub
End Class

''' <summary>Builds a token stream; tracks the last DONE so its MORE bit can be cleared.</summary>
Friend Class TdsWriter
    Private ReadOnly ms As New MemoryStream
    Private lastDone As Integer = -1

    Public Sub U8(b As Byte)
        ms.WriteByte(b)
    End Sub
    Public Sub U16(v As Integer)
        Raw(BitConverter.GetBytes(CUShort(v And &HFFFF)))
    End Sub
    Public Sub I32(v As Integer)
        Raw(BitConverter.GetBytes(v))
    End Sub
    Public Sub U32(v As UInteger)
        Raw(BitConverter.GetBytes(v))
    End Sub
    Public Sub U64(v As ULong)
        Raw(BitConverter.GetBytes(v))
    End Sub
    Public Sub Raw(b As Byte())
        ms.Write(b, 0, b.Length)
    End Sub
    Public Sub BVarChar(s As String)
        s = If(s, "")
        If s.Length > 255 Then s = s.Substring(0, 255)
        U8(CByte(s.Length)) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub USVarChar(s As String)
        s = If(s, "")
        U16(s.Length) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Const DONE_MORE As Integer = &H1, DONE_ERROR As Integer = &H2, DONE_COUNT As Integer = &H10, DONE_ATTN As Integer = &H20
    Public Const TOK_DONE As Byte = &HFD, TOK_DONEPROC As Byte = &HFE, TOK_DONEINPROC As Byte = &HFF
    Public Const CMD_SELECT As Integer = &HC1, CMD_INSERT As Integer = &HC3, CMD_DELETE As Integer = &HC4, CMD_UPDATE As Integer = &HC5, CMD_EXEC As Integer = &HE0

    ''' <summary>DONE/DONEPROC/DONEINPROC; MORE is set and cleared on the last one by Finish.</summary>
    Public Sub Done(token As Byte, status As Integer, curCmd As Integer, Optional count As Long = -1)
        U8(token)
        lastDone = CInt(ms.Position)
        If count >= 0 Then status = status Or DONE_COUNT
        U16(status Or DONE_MORE) : U16(curCmd) : U64(CULng(Math.Max(count, 0)))
    End Sub

    Public Sub EnvChange(type As Byte, newV As String, oldV As String)
        Dim body As New TdsWriter
        body.U8(type) : body.BVarChar(newV) : body.BVarChar(oldV)
        Dim b = body.ToArray()
        U8(&HE3) : U16(b.Length) : Raw(b)
    End Sub

    Public Sub EnvChangeBytes(type As Byte, newV As Byte(), oldV As Byte())
        U8(&HE3) : U16(3 + newV.Length + oldV.Length)
        U8(type) : U8(CByte(newV.Length)) : Raw(newV) : U8(CByte(oldV.Length)) : Raw(oldV)
    End Sub

    Public Sub ErrorToken(number As Integer, state As Byte, cls As Byte, msg As String, proc As String, Optional token As Byte = &HAA)
        Dim body As New TdsWriter
        body.I32(number) : body.U8(state) : body.U8(cls)
        ' The server name is always SQLSTUB and the line number always 1 here; SQL Server fills in
        ' its own instance name and the line of the batch that raised the error.
        body.USVarChar(msg) : body.BVarChar("SQLSTUB") : body.BVarChar(If(proc, "")) : body.I32(1)
        Dim b = body.ToArray()
        U8(token) : U16(b.Length) : Raw(b)
    End Sub

    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function

    ''' <summary>Clears the MORE bit of the last DONE token and returns the stream.</summary>
    Public Function Finish() As Byte()
        Dim b = ms.ToArray()
        If lastDone >= 0 Then b(lastDone) = CByte(b(lastDone) And Not DONE_MORE)
        Return b
    End Function

    Public ReadOnly Property Length As Long
        Get
            Return ms.Length
        End Get
    End Property
End Class
