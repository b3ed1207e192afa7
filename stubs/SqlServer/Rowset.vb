' Reads the files an OPENROWSET names: delimited text with a header row, or an .xls sheet.
Imports System.IO
Imports System.Text
Imports ExcelDataReader

Friend Module Rowset
    ''' <summary>
    ''' Always splits on commas and keeps every cell as a string, with no schema.ini lookup, whereas
    ''' the Jet text driver reads schema.ini and guesses column types from the rows.
    ''' </summary>
    Public Function ReadCsv(path As String) As List(Of String())
        Dim text = File.ReadAllText(path)
        Dim rows As New List(Of String())
        Dim row As New List(Of String)
        Dim cell As New StringBuilder
        Dim quoted = False, inQuotes = False
        Dim endCell = Sub()
                          row.Add(If(quoted, cell.ToString(), cell.ToString().Trim()))
                          cell.Clear() : quoted = False
                      End Sub
        Dim endRow = Sub()
                         endCell()
                         If row.Count > 1 OrElse row(0) <> "" Then rows.Add(row.ToArray())
                         row = New List(Of String)
                     End Sub
        Dim i = 0
        While i < text.Length
            Dim c = text(i)
            If inQuotes Then
                If c = """"c Then
                    If i + 1 < text.Length AndAlso text(i + 1) = """"c Then
                        cell.Append(c) : i += 1
                    Else
                        inQuotes = False
                    End If
                Else
                    cell.Append(c)
                End If
            ElseIf c = """"c AndAlso cell.ToString().Trim() = "" Then
                inQuotes = True : quoted = True : cell.Clear()
            ElseIf c = ","c Then
                endCell()
            ElseIf c = ControlChars.Cr OrElse c = ControlChars.Lf Then
                If c = ControlChars.Cr AndAlso i + 1 < text.Length AndAlso text(i + 1) = ControlChars.Lf Then i += 1
                endRow()
            Else
                cell.Append(c)
            End If
            i += 1
        End While
        endRow()
        Return rows
    End Function

    Public Function ReadExcel(path As String, sheet As String) As List(Of String())
        Dim rows As New List(Of String())
        Using fs = File.OpenRead(path), rd = ExcelReaderFactory.CreateReader(fs)
            Do
                If rd.Name.Equals(sheet, StringComparison.OrdinalIgnoreCase) Then
                    While rd.Read()
                        Dim r(rd.FieldCount - 1) As String
                        For c = 0 To r.Length - 1
                            Dim v = rd.GetValue(c)
                            r(c) = If(v Is Nothing, Nothing, TdsType.ToText(v))
                        Next
                        If r.Any(Function(x) Not String.IsNullOrWhiteSpace(x)) Then rows.Add(r)
                    End While
                    Return rows
                End If
            Loop While rd.NextResult()
        End Using
        Throw New SqlFail(7357, $"'{sheet}$' is not a valid name. Make sure that it does not include invalid characters or punctuation and that it is not too long.")
    End Function
End Module
