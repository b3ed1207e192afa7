Imports System.Text.RegularExpressions

' The SQL-side paging grid through its example page (the countries table, 249 rows).
Public Class GridTests

    ''' <summary>
    ''' Takes the second cell of each row whose first cell holds only digits, giving the country
    ''' names in grid order; a name cell with any markup inside it is not matched.
    ''' </summary>
    Private Shared Function Countries(ByVal html As String) As List(Of String)
        Return Regex.Matches(html, "<td>\d+</td><td>([^<]+)</td>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    <Fact>
    Public Sub FirstPage_NextPage_Sort_AndPageSize()
        Dim b As New Browser()
        ' The example page opens on page one with ten rows; 249 rows at ten per page gives the "25
        ' pages" checked below, which is 24 full pages plus one page of 9.
        Dim first As List(Of String) = Countries(b.GetPage(Browser.Admin & "admin/GridExample.aspx"))
        Assert.Equal(10, first.Count)
        Assert.Equal("Afghanistan", first(0))
        Assert.Contains("25 pages", b.Html)
        Assert.Contains("249 records", b.Html)

        ' FieldName turns "ILink2" into the pager link's full control name. The expected first
        ' name is read with OFFSET 10, so the test relies only on the table's order and not on its
        ' contents.
        Dim second As List(Of String) = Countries(b.PostEvent("ILink2", ""))

        Assert.Equal(10, second.Count)
        Assert.Equal(Db.Scalar("SELECT country FROM NewsLetterSystem_Country ORDER BY country LIMIT 1 OFFSET 10"), second(0))

        ' Sorting keeps the page: the second page, ascending then descending.
        b.PostEvent("Grid", "Sort$country")
        ' The first sort post leaves the grid ascending and a second post with the same argument
        ' flips it. The expected row again uses OFFSET 10, which shows the grid stayed on page
        ' two.
        Dim descending As List(Of String) = Countries(b.PostEvent("Grid", "Sort$country"))
        Assert.Equal(Db.Scalar("SELECT country FROM NewsLetterSystem_Country ORDER BY country DESC LIMIT 1 OFFSET 10"), descending(0))

        ' "list0" is both the event target and the field set to 20. At twenty rows per page, 249
        ' rows need 13 pages, because 12 × 20 = 240 leaves 9 rows over.
        Dim twenty As List(Of String) = Countries(b.PostEvent("list0", "", "list0", "20"))
        Assert.Equal(20, twenty.Count)
        Assert.Contains("13 pages", b.Html)
    End Sub

    <Fact>
    Public Sub APostBackInANewSession_StillShowsTheGrid()
        Dim b As New Browser()
        b.GetPage(Browser.Admin & "admin/GridExample.aspx")
        b.Cookies = New Net.CookieContainer()
        ' The new cookie container drops the session, so the pager postback has only what the
        ' posted form carries to rebuild the grid from.
        Assert.Equal(10, Countries(b.PostEvent("ILink2", "")).Count)
    End Sub

    <Fact>
    Public Sub SqlPaging_APageHoldsPageSizeRows()
        Dim paging As New Reasonable.SqlPaging() With {.ConnectionString = Db.ConnStr, .PageSize = 10,
            .CommandText = "SELECT country_id, country FROM NewsLetterSystem_Country ORDER BY country"}
        Dim total As Integer
        ' getPage takes the page number, a flag asking for the row count, and the count by
        ' reference; page 1 holds the first PageSize rows.
        Assert.Equal(10, paging.getPage(1, True, total).Rows.Count)
        Assert.Equal(CInt(Db.Scalar("SELECT COUNT(*) FROM NewsLetterSystem_Country")), total)
        ' Page 2 starts at offset (2 − 1) × 10 = 10, matching the OFFSET in the query; the count
        ' is not checked after this call, which passes False.
        Assert.Equal(Db.Scalar("SELECT country FROM NewsLetterSystem_Country ORDER BY country LIMIT 1 OFFSET 10"), paging.getPage(2, False, total).Rows(0)("country"))
    End Sub
End Class
