' Stands in for IIS: hosts one ASP.NET site folder under Mono, serving http://127.0.0.1:<port>/ through HttpListener.
' Usage: mono WebHost.exe <siteFolder> <port>
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting

Module Program
    Private site As String
    Private host As AspNetHost
    Private ReadOnly hostLock As New Object

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: mono WebHost.exe <siteFolder> <port>")
            Return 2
        End If
        site = Path.GetFullPath(args(0)).TrimEnd("/"c)
        Dim port = Integer.Parse(args(1))
        ' Mono empties the ASP.NET temp folder that all sites share whenever an application starts: keep the others' files.
        Environment.SetEnvironmentVariable("MONO_ASPNET_NODELETE", "1")
        ' The ASP.NET app domain loads AspNetHost from the site's bin/.
        Dim self = GetType(Program).Assembly.Location
        Dim copy = Path.Combine(site, "bin", Path.GetFileName(self))
        Directory.CreateDirectory(Path.GetDirectoryName(copy))
        If Not File.Exists(copy) OrElse File.GetLastWriteTimeUtc(copy) <> File.GetLastWriteTimeUtc(self) Then
            File.Copy(self, copy, True)
            File.SetLastWriteTimeUtc(copy, File.GetLastWriteTimeUtc(self))
        End If
        NewHost(Nothing)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("WebHost: " & site & " listening on http://127.0.0.1:" & port & "/")
        Do
            Dim ctx = listener.GetContext()
            Call New Thread(Sub() Serve(ctx, port)) With {.IsBackground = True}.Start()
        Loop
    End Function

    ' (Re)creates the ASP.NET app domain; ASP.NET unloads it when the site's files change.
    Private Function NewHost(dead As AspNetHost) As AspNetHost
        SyncLock hostLock
            If host Is dead Then host = CType(ApplicationHost.CreateApplicationHost(GetType(AspNetHost), "/", site), AspNetHost)
            Return host
        End SyncLock
    End Function

    Private Sub Serve(ctx As HttpListenerContext, port As Integer)
        Dim res = ctx.Response
        Try
            Dim req = ctx.Request
            Dim raw = req.RawUrl
            Dim q = raw.IndexOf("?"c)
            Dim query = If(q < 0, "", raw.Substring(q + 1))
            Dim pathInfo = ""
            Dim urlPath = If(q < 0, raw, raw.Substring(0, q))
            Dim filePath = FilePathOf(Uri.UnescapeDataString(urlPath), pathInfo)
            Dim body As Byte()
            Using ms As New MemoryStream()
                req.InputStream.CopyTo(ms)
                body = ms.ToArray()
            End Using
            Dim headers = req.Headers.AllKeys.Select(Function(k) New String() {k, req.Headers(k)}).ToArray()
            Dim reply As Reply = Nothing
            Dim h = NewHost(Nothing)
            For attempt = 1 To 2
                Try
                    reply = h.Process(req.HttpMethod, filePath, pathInfo, query, raw, headers, body,
                                      req.RemoteEndPoint.Address.ToString(), req.RemoteEndPoint.Port, port)
                    Exit For
                Catch ex As Exception When attempt = 1 AndAlso (TypeOf ex Is AppDomainUnloadedException OrElse TypeOf ex Is Runtime.Remoting.RemotingException)
                    h = NewHost(h)
                End Try
            Next
            res.StatusCode = reply.Status
            If reply.StatusText <> "" Then res.StatusDescription = reply.StatusText
            For Each hv In reply.Headers
                Select Case hv(0).ToLowerInvariant()
                    Case "content-length", "transfer-encoding", "connection", "keep-alive"
                    Case Else : res.Headers.Add(hv(0), hv(1))
                End Select
            Next
            res.ContentLength64 = reply.Body.Length
            res.OutputStream.Write(reply.Body, 0, reply.Body.Length)
        Catch ex As Exception
            Console.Error.WriteLine("WebHost: " & ctx.Request.RawUrl & ": " & ex.ToString())
            Try
                res.StatusCode = 500
            Catch
            End Try
        Finally
            Try
                res.Close()
            Catch
            End Try
        End Try
    End Sub

    ' Gives each existing folder and file name in urlPath its real case, ignoring case like IIS. Stops at a file:
    ' what follows it (".aspx/more/parts", the path info) goes to rest; so does the rest from a name that matches nothing.
    Function RealPath(root As String, urlPath As String, ByRef rest As String) As String
        Dim parts = urlPath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim dir = root, result = ""
        rest = ""
        For i = 0 To parts.Length - 1
            Dim name = parts(i)
            Dim full = Path.Combine(dir, name)
            If Not File.Exists(full) AndAlso Not Directory.Exists(full) Then
                full = Directory.EnumerateFileSystemEntries(dir).FirstOrDefault(
                    Function(e) String.Equals(Path.GetFileName(e), name, StringComparison.OrdinalIgnoreCase))
                If full Is Nothing Then
                    rest = "/" & String.Join("/", parts, i, parts.Length - i)
                    Return result
                End If
            End If
            result &= "/" & Path.GetFileName(full)
            If File.Exists(full) Then
                If i < parts.Length - 1 Then rest = "/" & String.Join("/", parts, i + 1, parts.Length - i - 1)
                Return result
            End If
            dir = full
        Next
        Return result
    End Function

    ' Splits a request path into the real file path and the path info; a folder gets its default document.
    Private Function FilePathOf(urlPath As String, ByRef pathInfo As String) As String
        Dim rest = ""
        Dim real = RealPath(site, urlPath, rest)
        If File.Exists(site & real) Then
            pathInfo = rest
            Return real
        End If
        If rest <> "" Then Return real & rest
        ' Only these three names are tried, in this order; the default-document list in IIS is
        ' longer and can be changed in web.config.
        For Each doc In {"default.aspx", "default.htm", "index.html"}
            Dim hit = Directory.EnumerateFiles(site & real).FirstOrDefault(
                Function(e) String.Equals(Path.GetFileName(e), doc, StringComparison.OrdinalIgnoreCase))
            If hit IsNot Nothing Then Return real & "/" & Path.GetFileName(hit)
        Next
        Return real & "/"
    End Function
End Module

<Serializable>
Public Class Reply
    Public Status As Integer = 200
    Public StatusText As String = ""
    Public Headers As New List(Of String())
    Public Body As Byte()
End Class

' Lives in the ASP.NET app domain.
Public Class AspNetHost
    Inherits MarshalByRefObject

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Function Process(verb As String, filePath As String, pathInfo As String, query As String, rawUrl As String,
                            headers As String()(), body As Byte(), remoteAddress As String, remotePort As Integer, port As Integer) As Reply
        Dim wr As New Worker(verb, filePath, pathInfo, query, rawUrl, headers, body, remoteAddress, remotePort, port)
        HttpRuntime.ProcessRequest(wr)
        wr.Done.WaitOne()
        wr.Reply.Body = wr.Output.ToArray()
        Return wr.Reply
    End Function
End Class

Friend Class Worker
    Inherits SimpleWorkerRequest

    Public ReadOnly Reply As New Reply
    Public ReadOnly Output As New MemoryStream
    Public ReadOnly Done As New ManualResetEvent(False)
    Private ReadOnly verb, filePath, pathInfo, query, rawUrl, remoteAddress As String
    Private ReadOnly headers As String()(), body As Byte(), remotePort, port As Integer

    Public Sub New(verb As String, filePath As String, pathInfo As String, query As String, rawUrl As String,
                   headers As String()(), body As Byte(), remoteAddress As String, remotePort As Integer, port As Integer)
        MyBase.New(filePath.TrimStart("/"c), query, TextWriter.Null)
        Me.verb = verb : Me.filePath = filePath : Me.pathInfo = pathInfo : Me.query = query : Me.rawUrl = rawUrl
        Me.headers = headers : Me.body = body : Me.remoteAddress = remoteAddress : Me.remotePort = remotePort : Me.port = port
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return verb
    End Function
    Public Overrides Function GetHttpVersion() As String
        ' This always reports HTTP/1.1, whatever version the client used; IIS reports the version
        ' from the actual request line.
        Return "HTTP/1.1"
    End Function
    Public Overrides Function GetUriPath() As String
        Return filePath & pathInfo
    End Function
    Public Overrides Function GetFilePath() As String
        Return filePath
    End Function
    Public Overrides Function GetPathInfo() As String
        Return pathInfo
    End Function
    Public Overrides Function GetFilePathTranslated() As String
        Return MapPath(filePath)
    End Function
    Public Overrides Function GetRawUrl() As String
        Return rawUrl
    End Function
    Public Overrides Function GetQueryString() As String
        Return query
    End Function
    Public Overrides Function GetRemoteAddress() As String
        Return remoteAddress
    End Function
    Public Overrides Function GetRemotePort() As Integer
        Return remotePort
    End Function
    Public Overrides Function GetLocalPort() As Integer
        Return port
    End Function
    Public Overrides Function GetServerName() As String
        Dim h = GetKnownRequestHeader(HeaderHost)
        Return If(String.IsNullOrEmpty(h), "127.0.0.1", h.Split(":"c)(0))
    End Function

    ' Case-insensitive, like IIS on Windows.
    Public Overrides Function MapPath(virtualPath As String) As String
        Dim rest = ""
        Dim root = GetAppPathTranslated().TrimEnd("/"c)
        Dim real = Program.RealPath(root, virtualPath, rest) & rest
        Return root & real & If(virtualPath.EndsWith("/") AndAlso Not real.EndsWith("/"), "/", "")
    End Function

    Private Function Header(name As String) As String
        For Each h In headers
            If String.Equals(h(0), name, StringComparison.OrdinalIgnoreCase) Then Return h(1)
        Next
        Return Nothing
    End Function
    Public Overrides Function GetKnownRequestHeader(index As Integer) As String
        Return Header(GetKnownRequestHeaderName(index))
    End Function
    Public Overrides Function GetUnknownRequestHeader(name As String) As String
        Return Header(name)
    End Function
    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Return headers.Where(Function(h) GetKnownRequestHeaderIndex(h(0)) < 0).ToArray()
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return body
    End Function
    Public Overrides Function GetPreloadedEntityBodyLength() As Integer
        Return body.Length
    End Function
    Public Overrides Function GetTotalEntityBodyLength() As Integer
        Return body.Length
    End Function
    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function
    Public Overrides Function ReadEntityBody(buffer As Byte(), size As Integer) As Integer
        Return 0
    End Function

    Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
        Reply.Status = statusCode
        Reply.StatusText = statusDescription
    End Sub
    Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
        Reply.Headers.Add({GetKnownResponseHeaderName(index), value})
    End Sub
    Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
        Reply.Headers.Add({name, value})
    End Sub
    Public Overrides Sub SendResponseFromMemory(data As Byte(), length As Integer)
        Output.Write(data, 0, length)
    End Sub
    Public Overrides Sub SendResponseFromFile(filename As String, offset As Long, length As Long)
        Using f = File.OpenRead(filename)
            Copy(f, offset, length)
        End Using
    End Sub
    Public Overrides Sub SendResponseFromFile(handle As IntPtr, offset As Long, length As Long)
        Using f As New FileStream(New Microsoft.Win32.SafeHandles.SafeFileHandle(handle, False), FileAccess.Read)
            Copy(f, offset, length)
        End Using
    End Sub
    Private Sub Copy(f As Stream, offset As Long, length As Long)
        f.Seek(offset, SeekOrigin.Begin)
        Dim buf(CInt(length) - 1) As Byte
        Dim n = 0
        Do While n < length
            Dim r = f.Read(buf, n, CInt(length) - n)
            If r <= 0 Then Exit Do
            n += r
        Loop
        Output.Write(buf, 0, n)
    End Sub
    Public Overrides Sub EndOfRequest()
        Done.Set()
    End Sub
End Class
