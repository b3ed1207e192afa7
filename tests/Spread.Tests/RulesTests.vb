Imports Spread.Manager
Imports Spread.Util

' Rules that need no database.
Public Class RulesTests

    <Fact>
    Public Sub IsValidEmail_TakesPlainAddressesAndRefusesBrokenOnes()
        Assert.True(EmailM.IsValidEmail("jane.doe@mail.example.com"))
        ' A domain without a dot, a leading dot in the local part and a one-letter top-level
        ' domain are each refused.
        Assert.False(EmailM.IsValidEmail("jane@localhost"))
        Assert.False(EmailM.IsValidEmail(".jane@example.com"))
        Assert.False(EmailM.IsValidEmail("jane@example.c"))
    End Sub

    <Fact>
    Public Sub ExtractHTMLContent_ReturnsTheElementWithItsNestedTags()
        Dim src As String = "<p>a</p><div class='x' id='main'>" & vbLf & "<div>in</div>x</div><div>after</div>"
        Dim startIndex As Integer = -1, endIndex As Integer = -1
        ' startIndex and endIndex are passed by reference and set by the call; only startIndex is
        ' checked.
        Dim part As String = RegexUtil.ExtractHTMLContent("div", "main", src, startIndex, endIndex)
        Assert.Equal("<div class='x' id='main'>" & vbLf & "<div>in</div>x</div>", part)
        ' 8 is the length of "<p>a</p>", where the element starts.
        Assert.Equal(8, startIndex)
    End Sub

    <Fact>
    Public Sub ExtractHTMLContent_StartsAtTheTagWithTheId_AndCountsWholeTagNamesOnly()
        Dim src As String = "<div class='a'>x</div><div id='main'>" & vbLf & "y</div><div>after</div>"
        ' The earlier div with only a class is skipped; the result starts at the div whose id
        ' matches.
        Assert.Equal("<div id='main'>" & vbLf & "y</div>", RegexUtil.ExtractHTMLContent("div", "main", src))
        src = "<tr id='r'>" & vbLf & "<td><track src='a.vtt'></td></tr><tr><td>next</td></tr>"
        ' <track> begins with "tr" but does not count as a nested row, so the first "</tr>" closes
        ' the element.
        Assert.Equal("<tr id='r'>" & vbLf & "<td><track src='a.vtt'></td></tr>", RegexUtil.ExtractHTMLContent("tr", "r", src))
    End Sub

    <Fact>
    Public Sub RemoveHTMLContent_StopsAtAnElementWithoutItsClosingBracket()
        Dim src As String = "<p>keep</p><div class='x'>" & vbLf & "cut</div"
        ' Running the call on another task with a 10-second wait makes an endless loop fail the
        ' test instead of hanging it.
        Dim removing As Task(Of String) = Task.Run(Function() RegexUtil.RemoveHTMLContent("div", src))
        Assert.True(removing.Wait(10000))
        ' The element lacks the ">" of its closing tag, so nothing is removed and the source comes
        ' back unchanged.
        Assert.Equal(src, removing.Result)
    End Sub

    <Fact>
    Public Sub ExtractHTMLContent_WithoutTheIdGivesTheSourceBack()
        Dim src As String = "<div id='other'>" & vbLf & "x</div>"
        ' With no element carrying the id, the whole source is returned rather than "" or Nothing.
        Assert.Equal(src, RegexUtil.ExtractHTMLContent("div", "main", src))
    End Sub
End Class
