Imports System.Text.RegularExpressions

Namespace Util
''' <summary>
''' Utility class for reading and manipulating HTML page
''' </summary>
''' <remarks></remarks>
Public Class RegexUtil

    ' extract content of wanted HTML tag using ID attribute of the tag
    Public Shared Function ExtractHTMLContent(ByVal tagType As String, ByVal tagId As String, ByVal src As String, Optional ByRef StartIndex As Integer = -1, Optional ByRef EndIndex As Integer = -1) As String
        ' tagType and tagId go into the pattern unescaped, so they are read as regex syntax.
        ' Without Singleline, '.' stops at line breaks. The tag name, the id attribute and at
        ' least one more character must sit on one line that ends in a newline, e.g. "<div
        ' class='x' id='main'>\n". The id must be inside the tag that the match starts with.
        Dim pattern As String = "\<" & tagType & "[^>\n]+id=[""']" & tagId & "[""'](.+\n)"
        Dim mc As Match = Regex.Match(src, pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        ' A StartIndex of 0 or more passed in by the caller is kept when nothing matches, and it
        ' is still used as the start.
        If mc.Success Then StartIndex = mc.Index
        If StartIndex > -1 Then
            ' EndIndex ends on the '>' of the matching close tag. For "<div id='a'>\nx</div>", the
            ' start is 0, the close tag's '<' is at 14 and its '>' at 19, so all 20 characters are
            ' returned.
            EndIndex = getEndTagIndex(tagType, src, StartIndex + 1)
            Return src.Substring(StartIndex, EndIndex - StartIndex + 1)
        End If

        ' With no match and StartIndex still -1, the source comes back unchanged.
        Return src
    End Function

    ' find ending tag of a start tag, given the start index
    Private Shared Function getEndTagIndex(ByVal tagType As String, ByVal src As String, Optional ByRef StartIndex As Integer = 0) As Integer
        ' Returns -1 when no '>' follows the close tag.
        Dim startCaret As Integer = skipInner(tagType, StartIndex, src)
        Return src.IndexOf(">", startCaret + 1)
    End Function

    ' remove html element and all its content
    Public Shared Function RemoveHTMLContent(ByVal tagType As String, ByVal src As String, Optional ByRef StartIndex As Integer = -1, Optional ByRef EndIndex As Integer = -1) As String
        ' Each pass searches the shortened text again from the beginning, because every removal
        ' shifts all later indices.
        Dim pattern As String = "\<" & tagType & ".+(.+\n)"
        Dim mc As Match = Regex.Match(src, pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        Do While mc.Success
            StartIndex = mc.Index
            EndIndex = getEndTagIndex(tagType, src, StartIndex + 1)
            If EndIndex > StartIndex Then
                src = src.Remove(StartIndex, EndIndex - StartIndex + 1)
            Else
                ' No '>' closes the element (truncated HTML): the same match would come back.
                Exit Do
            End If
            mc = Regex.Match(src, pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        Loop

        pattern = "\<" & tagType & ".+(.+\n)>"
        mc = Regex.Match(src, pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        Do While mc.Success
            StartIndex = mc.Index
            EndIndex = getEndTagIndex(tagType, src, StartIndex + 1)
            If EndIndex > StartIndex Then
                src = src.Remove(StartIndex, EndIndex - StartIndex + 1)
            Else
                Exit Do
            End If
            mc = Regex.Match(src, pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        Loop

        Return src
    End Function

    ' find matching end tag of a start tag. Start search from the given start index
    Private Shared Function skipInner(ByVal tagType As String, ByVal startIndex As Integer, ByVal src As String) As Integer
        ' The search starts one past the opening '<', so that tag is not counted. Each nested
        ' opening tag adds one and each close tag subtracts one. The first close that brings the
        ' count to -1 belongs to the starting element.
        Dim tagFound As Integer = 0
        Dim i As Integer = 0
        ' Only whole tag names count: "tr" does not count "<track".
        Dim pattern As String = "<[/]*" & tagType & "\b"
        Dim r As New Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        Dim mc As MatchCollection = r.Matches(src, startIndex)

        For i = 0 To mc.Count - 1
            Dim m As Match = mc(i)
            If m.Value.Contains("/") Then
                tagFound -= 1
            Else
                tagFound += 1
            End If
            If tagFound = -1 Then Exit For
        Next

        If tagFound = -1 Then
            Return mc(i).Index
        Else
            ' This is reached when the element has no matching close tag. The exception passes
            ' through ExtractHTMLContent and RemoveHTMLContent to their callers.
            Throw New Exception("HTML SRC ERROR")
        End If
    End Function
End Class
End Namespace
