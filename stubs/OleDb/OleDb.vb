' Stands in for System.Data.OleDb with the Jet 4.0 provider, which Mono lacks: these global-namespace
' classes, compiled into App, win over the file's "Imports System.Data.OleDb". They only read the
' header row of a text/CSV file (Data Source = its folder, query "... from <file>") or of an .xls
' sheet (Data Source = the file, query "... from [Sheet1$]", read with ExcelDataReader).
Imports System.IO
Imports System.Text.RegularExpressions

Public Class OleDbException
    Inherits Exception
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class OleDbConnection
    Public ConnectionString As String
    Public Sub New(ByVal connectionString As String)
        Me.ConnectionString = connectionString
    End Sub
    ''' <summary>
    ''' Does nothing in this stub. OleDbConnection.Open connects to the provider and fails there on
    ''' a bad data source, but here such errors surface only in ExecuteReader.
    ''' </summary>
    Public Sub Open()
    End Sub
    Public Sub Close()
    End Sub
    ' A value of the connection string, e.g. "Data Source" or "Extended Properties".
    Friend Function Item(ByVal key As String) As String
        Dim m As Match = Regex.Match(ConnectionString, "(?:^|;)\s*" & key & "\s*=\s*(""[^""]*""|[^;]*)", RegexOptions.IgnoreCase)
        Return m.Groups(1).Value.Trim().Trim(""""c)
    End Function
End Class

Public Class OleDbCommand
    Public CommandText As String
    Public Connection As OleDbConnection
    Public Sub New()
    End Sub
    Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
        Me.CommandText = commandText
        Me.Connection = connection
    End Sub

    Public Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
        ' The select list is ignored, so every header column comes back, unlike Jet, which returns
        ' only the columns named in the query.
        Dim source As String = Regex.Match(CommandText, "\bfrom\s+(.+)$", RegexOptions.IgnoreCase).Groups(1).Value.Trim().Trim("["c, "]"c)
        Dim dataSource As String = Connection.Item("Data Source").Replace("\"c, "/"c)
        Dim header As String()
        If Connection.Item("Extended Properties").StartsWith("Excel", StringComparison.OrdinalIgnoreCase) Then
            header = ExcelHeader(dataSource, source.TrimEnd("$"c))
        Else
            Dim file As String = Path.Combine(dataSource, source)
            If Not IO.File.Exists(file) Then Throw New OleDbException("The Microsoft Jet database engine could not find the object '" & source & "'.")
            Using reader As New StreamReader(file, System.Text.Encoding.Default, True)
                header = If(reader.ReadLine(), "").Split(","c)
            End Using
        End If
        Return New OleDbDataReader(header, Connection, behavior)
    End Function

    Private Shared Function ExcelHeader(ByVal file As String, ByVal sheet As String) As String()
        Using fs As FileStream = IO.File.OpenRead(file), rd As ExcelDataReader.IExcelDataReader = ExcelDataReader.ExcelReaderFactory.CreateReader(fs)
            Do
                If rd.Name.Equals(sheet, StringComparison.OrdinalIgnoreCase) Then
                    While rd.Read()
                        Dim cells(rd.FieldCount - 1) As String
                        For i As Integer = 0 To cells.Length - 1
                            cells(i) = Convert.ToString(rd.GetValue(i))
                        Next
                        If Array.Exists(cells, Function(c) c.Trim() <> "") Then Return cells
                    End While
                    Return New String() {}
                End If
            Loop While rd.NextResult()
        End Using
        Throw New OleDbException("'" & sheet & "$' is not a valid name. Make sure that it does not include invalid characters or punctuation and that it is not too long.")
    End Function
End Class

' The header row only: FieldCount and GetName, as Jet names the columns (blank → F1, F2...).
Public Class OleDbDataReader
    Private ReadOnly names As String()
    Private ReadOnly connection As OleDbConnection
    Private ReadOnly behavior As CommandBehavior

    Friend Sub New(ByVal header As String(), ByVal connection As OleDbConnection, ByVal behavior As CommandBehavior)
        names = New String(header.Length - 1) {}
        For i As Integer = 0 To header.Length - 1
            names(i) = header(i).Trim().Trim(""""c).Trim()
            If names(i) = "" Then names(i) = "F" & (i + 1)
        Next
        Me.connection = connection
        Me.behavior = behavior
    End Sub

    Public ReadOnly Property FieldCount() As Integer
        Get
            Return names.Length
        End Get
    End Property

    Public Function GetName(ByVal i As Integer) As String
        Return names(i)
    End Function

    Public Sub Close()
        If (behavior And CommandBehavior.CloseConnection) <> 0 Then connection.Close()
    End Sub
End Class
