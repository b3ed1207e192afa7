' The tracking site: the links and the open pixel of a mail the engine sent.
Public Class TrackingTests

    <Fact>
    Public Sub LinksOfASentMailRedirectAndAreCounted_ThePixelCountsAnOpen()
        ' The schedule is a random minute offset from a fixed past start, so this campaign is
        ' unlikely to share its schedule with another test's.
        Dim schedule As Date = New Date(2001, 1, 1).AddMinutes(New Random().Next(1, 500000))
        Dim email As String = Db.NewEmail("reader")
        Dim campaignID As Integer = EngineTests.NewCampaign(EngineTests.NewSpreader(1), schedule,
            "<p>[FIRSTNAME]: <a href=""http://example.org/news?id=7"">news</a> <a href=""https://example.org/secure"">secure</a></p>", email)
        EngineTests.Run(schedule)
        Dim mail As MimeKit.MimeMessage = Mailbox.Latest(email)

        Dim b As New Browser()
        ' Only links rewritten to the tracking site's t.aspx are matched. The test expects exactly
        ' two, in body order.
        Dim links = System.Text.RegularExpressions.Regex.Matches(mail.HtmlBody, "href=""(http://127.0.0.1:8082/t.aspx/[^""]*)""")
        Assert.Equal(2, links.Count)
        ' The second link is the https one, and its path carries the https target in this encoded
        ' form.
        Assert.Contains("/httpsgjf34eexample.org/secure", links(1).Groups(1).Value)
        For Each target As String In New String() {"http://example.org/news?id=7", "https://example.org/secure"}
            ' The link index follows the scheme. Each link is HTML-decoded from the mail body
            ' before it is requested.
            b.Send(System.Net.WebUtility.HtmlDecode(links(If(target.StartsWith("https"), 1, 0)).Groups(1).Value), Nothing, False)
            Assert.Equal(302, b.Status)
            ' Each tracking link answers 302, with the original target as its Location.
            Assert.Equal(target, b.Location)
        Next
        Dim report As DataTable = Spread.Data.TrackingDB.dsGetURLTracking(campaignID).Tables(0)
        Assert.Equal(2, report.Rows.Count)
        ' One click was sent per link, so the report's first row totals 1.
        Assert.Equal(1, CInt(report.Rows(0)("total_clicks")))

        ' The open pixel is matched up to the closing quote of its attribute.
        Dim pixel As String = System.Text.RegularExpressions.Regex.Match(mail.HtmlBody, "http://127.0.0.1:8082/OpenTracking.aspx[^""]*").Value
        b.Send(pixel, Nothing, False)
        Assert.Equal(200, b.Status)
        ' Fetching the pixel once stores exactly one open row for the campaign.
        Assert.Equal(1, CInt(Db.Scalar("SELECT COUNT(*) FROM NewsLetterSystem_OpenTracking WHERE campaign_id = @p0", campaignID)))
    End Sub

    <Fact>
    Public Sub AMalformedLinkPassesThroughUnrewritten()
        Dim b As New Browser()
        ' This path lacks the parts a well-formed tracking link has, so no redirect is made and
        ' the request ends in 404.
        b.Send(Browser.Tracking & "t.aspx/subid/x/camid/1/example.org", Nothing, False)
        Assert.Equal(404, b.Status)
    End Sub
End Class
