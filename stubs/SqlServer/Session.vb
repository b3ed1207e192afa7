' One TDS client connection, handed on to one MariaDB connection.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySqlConnector

''' <summary>An error to report with a SQL Server number.</summary>
Friend Class SqlFail
    Inherits Exception
    Public ReadOnly Number As Integer
    Public Sub New(number As Integer, msg As String)
        MyBase.New(msg)
        Me.Number = number
    End Sub
End Class

Friend Class TdsParam
    Public Name As String
    Public IsOutput As Boolean
    Public IsDefault As Boolean
    Public Type As TdsType
    Public Value As Object
    Public Ordinal As Integer
End Class

Friend Class Session
    Public Shared MariaDb As String
    Public Shared DefaultDb As String = "spread"
    Private Shared ReadOnly ProcCache As New ConcurrentDictionary(Of String, List(Of String()))
    Private Shared TempSeq As Integer

    Private ReadOnly client As TcpClient
    Private ReadOnly net As NetworkStream
    Private packetSize As Integer = 4096
    Private packetId As Byte = 1
    Private my As MySqlConnection
    Private loginDb As String
    Private curDb As String
    Private ReadOnly temps As New List(Of String)
    Private lastTable As String = "?"
    Private ReadOnly inbox As New BlockingCollection(Of Tuple(Of Byte, Byte, Byte()))
    Private running As MySqlCommand

    Public Sub New(c As TcpClient)
        client = c
        net = c.GetStream()
    End Sub

#Region "Packets"
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim hdr(7) As Byte
        Dim firstStatus As Integer = -1
        Do
            If Not ReadFull(hdr, 8) Then Return Nothing
            type = hdr(0)
            If firstStatus < 0 Then firstStatus = hdr(1)
            Dim len = (CInt(hdr(2)) << 8) Or hdr(3)
            If len > 8 Then
                Dim body(len - 9) As Byte
                If Not ReadFull(body, len - 8) Then Return Nothing
                ms.Write(body, 0, body.Length)
            End If
            If (hdr(1) And 1) <> 0 Then Exit Do
        Loop
        status = CByte(firstStatus)
        Return ms.ToArray()
    End Function

    Private Function ReadFull(b As Byte(), n As Integer) As Boolean
        Dim got = 0
        While got < n
            Dim k = net.Read(b, got, n - got)
            If k <= 0 Then Return False
            got += k
        End While
        Return True
    End Function

    Private Sub Send(type As Byte, payload As Byte())
        Dim max = packetSize - 8
        Dim off = 0
        Do
            Dim n = Math.Min(max, payload.Length - off)
            Dim last = off + n >= payload.Length
            Dim pk(n + 7) As Byte
            pk(0) = type : pk(1) = If(last, CByte(1), CByte(0))
            pk(2) = CByte((n + 8) >> 8) : pk(3) = CByte((n + 8) And &HFF)
            ' Every packet carries SPID 52, whereas SQL Server gives each connection its own
            ' session id here.
            pk(4) = 0 : pk(5) = 52 : pk(6) = packetId : pk(7) = 0
            packetId = CByte((packetId + 1) And &HFF)
            Array.Copy(payload, off, pk, 8, n)
            net.Write(pk, 0, pk.Length)
            off += n
            If last Then Exit Do
        Loop
    End Sub
#End Region

    Public Sub Run()
        Try
            Dim type, status As Byte
            Dim msg = ReadMessage(type, status)
            If msg Is Nothing Then Return
            If type = 18 Then
                SendPrelogin()
                msg = ReadMessage(type, status)
            End If
            If msg Is Nothing OrElse type <> 16 OrElse Not Login(msg) Then Return
            ' A reader thread queues requests, so that an attention can cancel the running query.
            Dim reader As New Threading.Thread(AddressOf ReadLoop) With {.IsBackground = True}
            reader.Start()
            Do
                Dim item As Tuple(Of Byte, Byte, Byte()) = Nothing
                If Not inbox.TryTake(item, Threading.Timeout.Infinite) Then Exit Do
                type = item.Item1 : status = item.Item2 : msg = item.Item3
                If type = 6 Then
                    Dim ack As New TdsWriter
                    ack.Done(TdsWriter.TOK_DONE, TdsWriter.DONE_ATTN, 0)
                    Send(4, ack.Finish())
                    Continue Do
                End If
                Dim w As New TdsWriter
                If (status And &H18) <> 0 Then ResetSession(w)
                Select Case type
                    Case 1 : RunBatch(msg, w)
                    Case 3 : RunRpcs(msg, w)
                    ' A transaction manager request only gets a bare DONE; SQL Server would begin,
                    ' commit or roll back a transaction and report it with an environment change.
                    Case 14 : w.Done(TdsWriter.TOK_DONE, 0, 0)
                    Case Else
                        w.ErrorToken(50000, 1, 16, "Request type " & type & " is not supported by the stand-in.", "")
                        w.Done(TdsWriter.TOK_DONE, TdsWriter.DONE_ERROR, 0)
                End Select
                ' An attention that came meanwhile: drop the answer, acknowledge the attention.
                Dim nx As Tuple(Of Byte, Byte, Byte()) = Nothing
                If inbox.TryTake(nx) Then
                    If nx.Item1 <> 6 Then Exit Do
                    w = New TdsWriter
                    w.Done(TdsWriter.TOK_DONE, TdsWriter.DONE_ATTN, 0)
                End If
                Send(4, w.Finish())
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As Exception
            Console.Error.WriteLine("session: " & ex.ToString())
        Finally
            Try
                my?.Dispose()
            Catch
            End Try
            client.Close()
        End Try
    End Sub

    Private Sub ReadLoop()
        Try
            Do
                Dim type, status As Byte
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                If type = 6 Then
                    Try
                        running?.Cancel()
                    Catch
                    End Try
                End If
                inbox.Add(Tuple.Create(type, status, msg))
            Loop
        Catch
        End Try
        inbox.CompleteAdding()
    End Sub

#Region "Login"
    Private Sub SendPrelogin()
        ' VERSION, ENCRYPTION (NOT_SUP), INSTOPT, THREADID, MARS
        Dim opts = {New Byte() {11, 0, 8, &H34, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim w As New TdsWriter
        Dim off = opts.Length * 5 + 1
        For i = 0 To opts.Length - 1
            w.U8(CByte(i)) : w.U8(CByte(off >> 8)) : w.U8(CByte(off And &HFF)) : w.U8(0) : w.U8(CByte(opts(i).Length))
            off += opts(i).Length
        Next
        w.U8(&HFF)
        For Each o In opts
            w.Raw(o)
        Next
        Send(4, w.ToArray())
    End Sub

    Private Function Login(msg As Byte()) As Boolean
        Dim str = Function(at As Integer) As String
                      Dim o = BitConverter.ToUInt16(msg, at), n = BitConverter.ToUInt16(msg, at + 2)
                      Return Encoding.Unicode.GetString(msg, o, n * 2)
                  End Function
        Dim tdsVer = msg.Skip(4).Take(4).Reverse().ToArray()
        Dim want = BitConverter.ToInt32(msg, 8)
        If want >= 512 Then packetSize = Math.Min(want, 32767)
        Dim ext = (msg(27) And &H10) <> 0
        Dim db = str(68)
        If db = "" Then db = DefaultDb
        loginDb = db
        Dim w As New TdsWriter
        Try
            my = New MySqlConnection(MariaDb & ";Database=" & If(IsSystemDb(db), "", db) &
                                     ";AllowUserVariables=true;Pooling=false;ConvertZeroDateTime=true;DefaultCommandTimeout=0;CharacterSet=utf8mb4")
            my.Open()
        Catch ex As Exception
            w.ErrorToken(4060, 1, 11, "Cannot open database """ & db & """ requested by the login. The login failed. (" & ex.Message & ")", "")
            w.Done(TdsWriter.TOK_DONE, TdsWriter.DONE_ERROR, 0)
            Send(4, w.Finish())
            Return False
        End Try
        curDb = If(IsSystemDb(db), Nothing, db)
        w.EnvChange(1, db, "master")
        w.EnvChangeBytes(7, TdsType.DefaultCollation, Array.Empty(Of Byte)())
        w.EnvChange(4, packetSize.ToString(), "4096")
        Dim ack As New TdsWriter
        ack.U8(1) : ack.Raw(tdsVer) : ack.BVarChar("Microsoft SQL Server") : ack.Raw({11, 0, 8, &H34})
        Dim ab = ack.ToArray()
        w.U8(&HAD) : w.U16(ab.Length) : w.Raw(ab)
        If ext Then w.U8(&HAE) : w.U8(&HFF)
        w.Done(TdsWriter.TOK_DONE, 0, 0)
        Send(4, w.Finish())
        Return True
    End Function

    Private Shared Function IsSystemDb(db As String) As Boolean
        Return {"master", "tempdb", "model", "msdb"}.Contains(db.ToLowerInvariant())
    End Function

    ''' <summary>
    ''' Only temporary tables and the login database are restored here; SQL Server's connection
    ''' reset also clears SET options and the rest of the session state.
    ''' </summary>
    Private Sub ResetSession(w As TdsWriter)
        DropTemps()
        If curDb <> loginDb AndAlso Not IsSystemDb(loginDb) Then
            my.ChangeDatabase(loginDb) : curDb = loginDb
        End If
        w.EnvChangeBytes(18, Array.Empty(Of Byte)(), Array.Empty(Of Byte)())
    End Sub
#End Region

#Region "Requests"
    Private Sub RunBatch(msg As Byte(), w As TdsWriter)
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim text = Encoding.Unicode.GetString(msg, r.Pos, msg.Length - r.Pos)
        Try
            RunText(text, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), w, TdsWriter.TOK_DONE)
            w.Done(TdsWriter.TOK_DONE, 0, 0)
        Catch ex As Exception
            Fail(w, ex, TdsWriter.TOK_DONE)
        Finally
            DropTemps()
        End Try
    End Sub

    Private Sub RunRpcs(msg As Byte(), w As TdsWriter)
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Do
            Dim name As String
            Dim nlen = r.U16()
            If nlen = &HFFFF Then
                Dim id = r.U16()
                name = If(id = 10, "sp_executesql", "#proc" & id)
            Else
                name = r.UStr(nlen)
            End If
            r.U16() ' option flags
            Dim ps As New List(Of TdsParam)
            Try
                While Not r.AtEnd AndAlso r.Buf(r.Pos) < &H80
                    Dim p As New TdsParam With {.Name = r.BVarChar(), .Ordinal = ps.Count}
                    Dim st = r.U8()
                    p.IsOutput = (st And 1) <> 0 : p.IsDefault = (st And 2) <> 0
                    p.Type = TdsType.Read(r)
                    p.Value = p.Type.ReadValue(r)
                    If p.IsDefault Then p.Value = Nothing
                    ps.Add(p)
                End While
            Catch ex As Exception
                Fail(w, ex, TdsWriter.TOK_DONEPROC)
                Return
            End Try
            Try
                If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                    ExecuteSql(ps, w)
                Else
                    Dim args = ps.Select(Function(p) New ProcArg With {.Name = If(p.Name = "", Nothing, p.Name), .Value = p.Value, .Param = p}).ToList()
                    ExecProc(name, args, w)
                End If
            Catch ex As Exception
                Fail(w, ex, TdsWriter.TOK_DONEPROC)
            Finally
                DropTemps()
            End Try
            If r.AtEnd Then Exit Do
            r.U8() ' batch separator
        Loop While Not r.AtEnd
    End Sub

    Private Sub ExecuteSql(ps As List(Of TdsParam), w As TdsWriter)
        Dim text = If(ps.Count > 0, TdsType.ToText(ps(0).Value), "")
        Dim vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim outs = ps.Skip(2).Where(Function(p) p.IsOutput).ToList()
        For Each p In ps.Skip(2)
            If Not p.IsOutput Then vars(p.Name) = p.Value
        Next
        ' Output parameters live in session variables of the same name.
        For Each p In outs
            Exec("SET " & p.Name & " = @__v", New Dictionary(Of String, Object) From {{"@__v", p.Value}})
        Next
        RunText(text, vars, w, TdsWriter.TOK_DONEINPROC)
        Dim vals = If(outs.Count > 0, ReadVars(outs.Select(Function(p) p.Name)), Nothing)
        WriteReturnStatus(w)
        For i = 0 To outs.Count - 1
            WriteReturnValue(w, outs(i), vals(i))
        Next
        w.Done(TdsWriter.TOK_DONEPROC, 0, TdsWriter.CMD_EXEC)
    End Sub

    Private Sub Fail(w As TdsWriter, ex As Exception, tok As Byte)
        ' Any error that is neither a SqlFail nor a MariaDB error MapError knows keeps number
        ' 50000 and the original message, where SQL Server would raise its own error number.
        Dim num = 50000
        Dim text = ex.Message
        Dim fe = TryCast(ex, SqlFail)
        Dim me_ = TryCast(ex, MySqlException)
        If fe IsNot Nothing Then
            num = fe.Number
        ElseIf me_ IsNot Nothing Then
            MapError(me_, num, text)
        Else
            Console.Error.WriteLine("error: " & ex.ToString())
        End If
        w.ErrorToken(num, 1, 16, text, "")
        w.Done(tok, TdsWriter.DONE_ERROR, 0)
    End Sub

    Private Sub MapError(ex As MySqlException, ByRef num As Integer, ByRef text As String)
        Dim m As Match
        Select Case ex.Number
            Case 1062
                m = Regex.Match(ex.Message, "Duplicate entry '(.*)' for key '(?:.*\.)?([^']*)'")
                Dim key = If(m.Success, m.Groups(2).Value, "PRIMARY")
                Dim value = If(m.Success, m.Groups(1).Value, "")
                num = 2627
                If key.Equals("PRIMARY", StringComparison.OrdinalIgnoreCase) Then
                    text = $"Violation of PRIMARY KEY constraint 'PK_{lastTable}'. Cannot insert duplicate key in object 'dbo.{lastTable}'. The duplicate key value is ({value})."
                Else
                    text = $"Violation of UNIQUE KEY constraint '{key}'. Cannot insert duplicate key in object 'dbo.{lastTable}'. The duplicate key value is ({value})."
                End If
            Case 1054
                m = Regex.Match(ex.Message, "Unknown column '(?:[^']*\.)?([^'.]*)'")
                num = 207 : text = $"Invalid column name '{If(m.Success, m.Groups(1).Value, "?")}'."
            Case 1146
                m = Regex.Match(ex.Message, "Table '(?:[^']*\.)?([^'.]*)' doesn't exist")
                num = 208 : text = $"Invalid object name '{If(m.Success, m.Groups(1).Value, "?")}'."
            Case 1305
                m = Regex.Match(ex.Message, "PROCEDURE (?:\S*\.)?(\S+) does not exist")
                If m.Success Then num = 2812 : text = $"Could not find stored procedure '{m.Groups(1).Value}'."
            Case 1048
                m = Regex.Match(ex.Message, "Column '([^']*)' cannot be null")
                num = 515 : text = $"Cannot insert the value NULL into column '{m.Groups(1).Value}', table '{lastTable}'; column does not allow nulls. INSERT fails."
            Case 1451, 1452
                num = 547 : text = "The statement conflicted with the FOREIGN KEY constraint. " & ex.Message
            Case 1406
                num = 8152 : text = "String or binary data would be truncated. " & ex.Message
            Case 1064
                num = 102 : text = "Incorrect syntax: " & ex.Message
        End Select
    End Sub
#End Region

#Region "Text"
    Private Sub RunText(text As String, vars As Dictionary(Of String, Object), w As TdsWriter, tok As Byte)
        RunStmts(TSql.Parse(text), vars, w, tok)
    End Sub

    Private Sub RunStmts(stmts As List(Of Stmt), vars As Dictionary(Of String, Object), w As TdsWriter, tok As Byte)
        For Each s In stmts
            If s.Toks Is Nothing Then
                Dim cond = Scalar("SELECT CASE WHEN " & TSql.Emit(s.Cond) & " THEN 1 ELSE 0 END", vars)
                RunStmts(If(Convert.ToInt32(cond) = 1, s.ThenS, s.ElseS), vars, w, tok)
                Continue For
            End If
            Dim a = TSql.ToAction(s.Toks, AddressOf OpenRowset)
            Select Case a.Kind
                Case "skip"
                Case "use"
                    If Not IsSystemDb(a.Name) Then
                        my.ChangeDatabase(a.Name)
                        w.EnvChange(1, a.Name, If(curDb, "master"))
                        curDb = a.Name
                    End If
                Case "exec"
                    RunExec(a, vars, w)
                Case Else
                    Dim m = Regex.Match(a.Sql, "^\s*(?:insert\s+into|update|delete\s+from|create\s+table)\s+`?(\w+)", RegexOptions.IgnoreCase)
                    If m.Success Then lastTable = m.Groups(1).Value
                    RunMy(a.Sql, vars, w, tok, a.Counted, a.CurCmd)
            End Select
        Next
    End Sub

    Private Sub RunExec(a As Act, vars As Dictionary(Of String, Object), w As TdsWriter)
        Dim args As New List(Of ProcArg)
        For Each kv In a.Args
            args.Add(New ProcArg With {.Name = kv.Key, .Value = EvalArg(kv.Value, vars)})
        Next
        Dim name = CleanName(a.Name).ToLowerInvariant()
        Select Case name
            ' The file name arguments are ignored and no data files are attached, unlike SQL
            ' Server, which attaches the named files.
            Case "sp_attach_db", "sp_detach_db"   ' attach makes the database, detach forgets it
                Dim db = TdsType.ToText(If(args.FirstOrDefault(Function(x) x.Name Is Nothing OrElse x.Name.Equals("@dbname", StringComparison.OrdinalIgnoreCase))?.Value, ""))
                If db <> "" Then Exec(If(name = "sp_attach_db", "CREATE DATABASE IF NOT EXISTS `", "DROP DATABASE IF EXISTS `") & db.Replace("`", "``") & "`", Nothing)
            ' These login, user and role procedures are accepted and do nothing, while SQL Server
            ' would create or drop the logins, users and role members.
            Case "sp_grantlogin", "sp_grantdbaccess", "sp_addrolemember", "sp_addlogin", "sp_adduser", "sp_droplogin"
            Case Else
                ExecProc(a.Name, args, w)
        End Select
    End Sub

    Private Function EvalArg(toks As List(Of Tok), vars As Dictionary(Of String, Object)) As Object
        If toks.Count = 1 Then
            Dim t = toks(0)
            Select Case t.K
                Case "s"c : Return t.T
                Case "v"c
                    If vars.ContainsKey(t.T) Then Return vars(t.T)
                Case "w"c
                    If t.Is("NULL") Then Return Nothing
                    If t.Is("DEFAULT") Then Return Nothing
                    Return t.T
            End Select
        End If
        Dim v = Scalar("SELECT " & TSql.Emit(toks), vars)
        Return If(v Is DBNull.Value, Nothing, v)
    End Function

    Private Function Scalar(sql As String, vars As Dictionary(Of String, Object)) As Object
        Using cmd = NewCmd(sql, vars)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Sub Exec(sql As String, vars As Dictionary(Of String, Object))
        Using cmd = NewCmd(sql, vars)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function NewCmd(sql As String, vars As Dictionary(Of String, Object)) As MySqlCommand
        Dim cmd As New MySqlCommand(sql, my) With {.CommandTimeout = 0}
        If vars IsNot Nothing Then
            For Each kv In vars
                Dim n = If(kv.Key.StartsWith("@"), kv.Key, "@" & kv.Key)
                cmd.Parameters.AddWithValue(n, If(kv.Value, DBNull.Value))
            Next
        End If
        Return cmd
    End Function

    ''' <summary>Runs MariaDB SQL; sends its result sets and, for counted statements, the row count.</summary>
    Private Function RunMy(sql As String, vars As Dictionary(Of String, Object), w As TdsWriter, tok As Byte, counted As Boolean, curCmd As Integer) As Integer
        Dim affected As Integer
        Using cmd = NewCmd(sql, vars)
            running = cmd
            Using rd = cmd.ExecuteReader()
                Do
                    If rd.FieldCount > 0 Then WriteResult(rd, w, tok)
                Loop While rd.NextResult()
                affected = rd.RecordsAffected
            End Using
            running = Nothing
        End Using
        If counted Then w.Done(tok, 0, curCmd, Math.Max(affected, 0))
        Return affected
    End Function
#End Region

#Region "Procedures"
    Private Class ProcArg
        Public Name As String        ' Nothing = positional
        Public Value As Object
        Public Param As TdsParam     ' RPC parameter (for output)
    End Class

    Private Shared Function CleanName(n As String) As String
        n = n.Replace("[", "").Replace("]", "").Trim()
        Dim k = n.LastIndexOf("."c)
        If k >= 0 Then n = n.Substring(k + 1)
        n = n.Trim()
        ' MariaDB names hold at most 64 characters; the schema cuts longer ones there.
        Return If(n.Length > 64, n.Substring(0, 64), n)
    End Function

    Private Shared Function Bare(n As String) As String
        Return If(n, "").TrimStart("@"c).ToLowerInvariant()
    End Function

    ''' <summary>The routine's parameters in order: (name, mode); Nothing if there is no such procedure.</summary>
    Private Function ProcParams(name As String) As List(Of String())
        Dim key = If(curDb, "").ToLowerInvariant() & "." & name.ToLowerInvariant()
        Dim res As List(Of String()) = Nothing
        If ProcCache.TryGetValue(key, res) Then Return res
        Const q = "SELECT p.PARAMETER_NAME, p.PARAMETER_MODE FROM information_schema.ROUTINES r " &
                  "LEFT JOIN information_schema.PARAMETERS p ON p.SPECIFIC_SCHEMA = r.ROUTINE_SCHEMA AND p.SPECIFIC_NAME = r.ROUTINE_NAME AND p.ROUTINE_TYPE = 'PROCEDURE' " &
                  "WHERE r.ROUTINE_SCHEMA = DATABASE() AND r.ROUTINE_NAME = @n AND r.ROUTINE_TYPE = 'PROCEDURE' ORDER BY p.ORDINAL_POSITION"
        Dim found = False
        res = New List(Of String())
        Using cmd = NewCmd(q, New Dictionary(Of String, Object) From {{"@n", name}})
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    found = True
                    If Not rd.IsDBNull(0) Then res.Add({rd.GetString(0), rd.GetString(1)})
                End While
            End Using
        End Using
        If Not found Then Return Nothing
        ProcCache(key) = res
        Return res
    End Function

    ''' <summary>CALL name(...) binding RPC/EXEC arguments by name; OUT/INOUT through session variables.</summary>
    Private Sub ExecProc(rawName As String, args As List(Of ProcArg), w As TdsWriter)
        Dim name = CleanName(rawName)
        lastTable = name
        Dim decl = ProcParams(name)
        If decl Is Nothing Then Throw New SqlFail(2812, $"Could not find stored procedure '{name}'.")
        For Each a In args
            If a.Name IsNot Nothing AndAlso Not decl.Any(Function(d) Bare(d(0)) = Bare(a.Name)) Then
                Throw New SqlFail(8145, $"{a.Name} is not a parameter for procedure {name}.")
            End If
        Next
        If args.Where(Function(a) a.Name Is Nothing).Count() > decl.Count Then Throw New SqlFail(8144, $"Procedure or function {name} has too many arguments specified.")
        Dim vars As New Dictionary(Of String, Object)
        Dim callArgs As New List(Of String)
        Dim sets As New List(Of String)
        Dim outVars As New List(Of String)
        For i = 0 To decl.Count - 1
            Dim d = decl(i)
            Dim a = args.FirstOrDefault(Function(x) x.Name IsNot Nothing AndAlso Bare(x.Name) = Bare(d(0)))
            If a Is Nothing AndAlso i < args.Count AndAlso args(i).Name Is Nothing Then a = args(i)
            vars("@__p" & i) = a?.Value
            If d(1).Equals("IN", StringComparison.OrdinalIgnoreCase) Then
                callArgs.Add("@__p" & i)
            Else
                sets.Add($"@_o{i} = @__p{i}")
                callArgs.Add("@_o" & i)
                outVars.Add("@_o" & i)
            End If
        Next
        If sets.Count > 0 Then Exec("SET " & String.Join(", ", sets), vars)
        Dim affected = RunMy("CALL `" & name.Replace("`", "``") & "`(" & String.Join(", ", callArgs) & ")", vars, w, TdsWriter.TOK_DONEINPROC, False, 0)
        If affected >= 0 Then w.Done(TdsWriter.TOK_DONEINPROC, 0, TdsWriter.CMD_UPDATE, affected)
        Dim outVals = If(outVars.Count > 0, ReadVars(outVars), Nothing)
        WriteReturnStatus(w)
        For Each a In args.Where(Function(x) x.Param IsNot Nothing AndAlso x.Param.IsOutput).OrderBy(Function(x) x.Param.Ordinal)
            Dim v = a.Value
            Dim di = decl.FindIndex(Function(d) Bare(d(0)) = Bare(a.Name))
            If di >= 0 AndAlso outVars.Contains("@_o" & di) Then v = outVals(outVars.IndexOf("@_o" & di))
            WriteReturnValue(w, a.Param, v)
        Next
        w.Done(TdsWriter.TOK_DONEPROC, 0, TdsWriter.CMD_EXEC)
    End Sub

    Private Function ReadVars(names As IEnumerable(Of String)) As Object()
        Using cmd = NewCmd("SELECT " & String.Join(", ", names), Nothing)
            Using rd = cmd.ExecuteReader()
                rd.Read()
                Dim v(rd.FieldCount - 1) As Object
                For i = 0 To v.Length - 1
                    v(i) = If(rd.IsDBNull(i), Nothing, rd.GetValue(i))
                Next
                Return v
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The return status is always 0, whatever RETURN value the procedure would give in SQL Server.
    ''' </summary>
    Private Sub WriteReturnStatus(w As TdsWriter)
        w.U8(&H79) : w.I32(0)
    End Sub

    Private Sub WriteReturnValue(w As TdsWriter, p As TdsParam, v As Object)
        w.U8(&HAC) : w.U16(p.Ordinal) : w.BVarChar(p.Name) : w.U8(1) : w.I32(0) : w.U16(1)
        p.Type.Write(w)
        p.Type.WriteValue(w, v)
    End Sub
#End Region

#Region "Results"
    Private Sub WriteResult(rd As MySqlDataReader, w As TdsWriter, tok As Byte)
        Dim n = rd.FieldCount
        Dim rows As New List(Of Object())
        While rd.Read()
            Dim v(n - 1) As Object
            For i = 0 To n - 1
                Try
                    v(i) = If(rd.IsDBNull(i), Nothing, rd.GetValue(i))
                Catch ex As InvalidCastException
                    v(i) = Nothing
                End Try
            Next
            rows.Add(v)
        End While
        Dim types(n - 1) As TdsType
        For i = 0 To n - 1
            Dim ft = rd.GetFieldType(i)
            Dim col = i
            Select Case Type.GetTypeCode(ft)
                Case TypeCode.Int32, TypeCode.Int16, TypeCode.Byte, TypeCode.SByte, TypeCode.UInt16
                    ' tinyint, smallint and int columns all go out as 4-byte integers, where SQL
                    ' Server sends each with its own size.
                    types(i) = TdsType.Make(&H26, 4)
                Case TypeCode.Int64, TypeCode.UInt32, TypeCode.UInt64
                    Dim big = rows.Any(Function(r) r(col) IsNot Nothing AndAlso (System.Convert.ToDecimal(r(col)) > Integer.MaxValue OrElse System.Convert.ToDecimal(r(col)) < Integer.MinValue))
                    types(i) = TdsType.Make(&H26, If(big, 8, 4))
                Case TypeCode.Boolean
                    types(i) = TdsType.Make(&H68, 1)
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    ' Real and decimal values go out as 8-byte floats, where SQL Server sends real
                    ' as a 4-byte float and decimal columns as exact decimals.
                    types(i) = TdsType.Make(&H6D, 8)
                Case TypeCode.DateTime
                    types(i) = TdsType.Make(&H6F, 8)
                Case Else
                    If ft Is GetType(Byte()) Then
                        Dim long_ = rows.Any(Function(r) r(col) IsNot Nothing AndAlso DirectCast(r(col), Byte()).Length > 8000)
                        types(i) = TdsType.Make(&HA5, If(long_, &HFFFF, 8000))
                    ElseIf ft Is GetType(DateOnly) Then
                        ' MariaDB DATE values go out as datetime at midnight, whereas SQL Server
                        ' sends a date column with its own date type.
                        types(i) = TdsType.Make(&H6F, 8)
                        For Each r In rows
                            If r(col) IsNot Nothing Then r(col) = DirectCast(r(col), DateOnly).ToDateTime(TimeOnly.MinValue)
                        Next
                    Else
                        For Each r In rows
                            If r(col) IsNot Nothing Then r(col) = TdsType.ToText(r(col))
                        Next
                        Dim long_ = rows.Any(Function(r) r(col) IsNot Nothing AndAlso CStr(r(col)).Length > 4000)
                        types(i) = TdsType.Make(&HE7, If(long_, &HFFFF, 8000))
                    End If
            End Select
        Next
        w.U8(&H81) : w.U16(n)
        For i = 0 To n - 1
            ' Every column gets user type 0 and the nullable flag, whatever the MariaDB column
            ' allows, while SQL Server marks NOT NULL columns as such.
            w.I32(0) : w.U16(1)
            types(i).Write(w)
            w.BVarChar(rd.GetName(i))
        Next
        For Each r In rows
            w.U8(&HD1)
            For i = 0 To n - 1
                types(i).WriteValue(w, r(i))
            Next
        Next
        w.Done(tok, 0, TdsWriter.CMD_SELECT, rows.Count)
    End Sub
#End Region

#Region "OPENROWSET"
    ''' <summary>Reads the text/CSV or .xls file named by a Jet OPENROWSET into a temporary table.</summary>
    Private Function OpenRowset(provider As String, connect As String, query As String) As String
        Dim parts = connect.Split(";"c)
        Dim dbPath = parts.Select(Function(p) p.Trim()).FirstOrDefault(Function(p) p.StartsWith("Database=", StringComparison.OrdinalIgnoreCase))
        dbPath = If(dbPath, "").Substring(If(dbPath Is Nothing, 0, 9)).Replace("\"c, "/"c)
        Dim m = Regex.Match(query, "from\s+(.+)$", RegexOptions.IgnoreCase)
        Dim src = If(m.Success, m.Groups(1).Value.Trim().Trim("["c, "]"c, "`"c), "")
        Dim rows As List(Of String())
        Try
            If parts(0).Trim().StartsWith("Excel", StringComparison.OrdinalIgnoreCase) Then
                rows = Rowset.ReadExcel(dbPath, src.TrimEnd("$"c))
            Else
                rows = Rowset.ReadCsv(Path.Combine(dbPath, src))
            End If
        Catch ex As SqlFail
            Throw
        Catch ex As Exception
            Throw New SqlFail(7303, $"Cannot initialize the data source object of OLE DB provider ""{provider}"": {ex.Message}")
        End Try
        If rows.Count = 0 Then Throw New SqlFail(7399, $"The OLE DB provider ""{provider}"" reported an error: the file has no header row.")
        Dim header = rows(0)
        Dim names As New List(Of String)
        For i = 0 To header.Length - 1
            Dim h = If(header(i), "").Trim()
            If h = "" OrElse names.Contains(h, StringComparer.OrdinalIgnoreCase) Then h = "F" & (i + 1)
            names.Add(h)
        Next
        Dim table = "_ors" & Threading.Interlocked.Increment(TempSeq)
        ' Every column is TEXT, while the Jet and Excel providers would infer numeric or date
        ' types from the data.
        Exec("CREATE TEMPORARY TABLE " & table & " (" & String.Join(", ", names.Select(Function(h) "`" & h.Replace("`", "``") & "` TEXT")) & ")", Nothing)
        temps.Add(table)
        For start = 1 To rows.Count - 1 Step 200
            Dim vals As New Dictionary(Of String, Object)
            Dim tuples As New List(Of String)
            For r = start To Math.Min(start + 199, rows.Count - 1)
                Dim cells As New List(Of String)
                For c = 0 To names.Count - 1
                    Dim v = If(c < rows(r).Length, rows(r)(c), Nothing)
                    v = v?.Trim()
                    vals($"@r{r}c{c}") = If(v = "", Nothing, v)
                    cells.Add($"@r{r}c{c}")
                Next
                tuples.Add("(" & String.Join(", ", cells) & ")")
            Next
            Exec("INSERT INTO " & table & " VALUES " & String.Join(", ", tuples), vals)
        Next
        Return table
    End Function

    Private Sub DropTemps()
        For Each t In temps
            Try
                Exec("DROP TEMPORARY TABLE IF EXISTS " & t, Nothing)
            Catch
            End Try
        Next
        temps.Clear()
    End Sub
#End Region
End Class
