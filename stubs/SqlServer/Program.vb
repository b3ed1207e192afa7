' Stands in for SQL Server: a TDS 7.4 endpoint that hands every connection on to MariaDB through
' MySqlConnector, rewriting the T-SQL the code sends just enough for MariaDB.
' Usage: SqlServer [--mariadb "Server=127.0.0.1;Port=3306;User ID=spread;Password=spread"]
' (or env SQLSERVER_MARIADB); it listens on 127.0.0.1:1433.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    Sub Main(args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Const port = 1433
        Session.MariaDb = If(Environment.GetEnvironmentVariable("SQLSERVER_MARIADB"), "Server=127.0.0.1;Port=3306;User ID=spread;Password=spread")
        For i = 0 To args.Length - 2
            If args(i) = "--mariadb" Then Session.MariaDb = args(i + 1)
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim c = listener.AcceptTcpClient()
            c.NoDelay = True
            Dim t As New Thread(Sub() Call New Session(c).Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub
End Module
