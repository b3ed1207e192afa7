Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

' Subscription lists and their subscribers on the admin site (Management/Subscription/), as a new
' spreader uses them.
Public Class SubscriptionListTests
    Private Const Pages As String = Browser.Admin & "Management/Subscription/"

    <Fact>
    Public Sub ManageLists_FilterMakeInvisibleDeleteActivateAndRename()
        Dim user As Integer
        ' user receives the new spreader's UserID through the ByRef parameter; it is needed later
        ' to add lists straight through the manager.
        Dim b As Browser = NewSpreader(user)
        NewList(b, "Alpha")
        NewList(b, "Beta")
        b.GetPage(Pages & "SubscriptionMgt.aspx")
        Assert.Contains(">Active<", Row(b.Html, "Alpha"))
        ' PostBack takes name and value pairs: Alpha's check box is ticked and Invisible pressed,
        ' and the grid comes back in b.Html so the status cell can be read at once.
        b.PostBack(RowBox(b.Html, "Alpha"), "on", "bInvisible", "Invisible")
        Assert.Contains(">Invisible<", Row(b.Html, "Alpha"))
        b.PostBack(RowBox(b.Html, "Beta"), "on", "bDeleteSubscription", "Delete")
        ' Row gives "" when no row holds the text, so this proves a deleted list leaves the
        ' default view.
        Assert.Equal("", Row(b.Html, "Beta"))

        ' PostEvent raises the drop-down's change event and swaps the grid to the deleted lists;
        ' Alpha is invisible, not deleted, so it is absent there.
        b.PostEvent("ddlSubscription", "", "ddlSubscription", "View Deleted Subscriptions")
        Assert.Contains(">Deleted<", Row(b.Html, "Beta"))
        Assert.Equal("", Row(b.Html, "Alpha"))
        ' Beta is activated from the deleted view, then the view is switched back to the active
        ' lists so its new status can be read in the grid that now holds it.
        b.PostBack(RowBox(b.Html, "Beta"), "on", "bActiveSubscription", "Active")
        b.PostEvent("ddlSubscription", "", "ddlSubscription", "View Active Subscriptions")
        Assert.Contains(">Active<", Row(b.Html, "Beta"))
        Assert.Equal("", Row(b.Html, "Alpha"))

        ' Pressing Rename with no box ticked must keep the grid and show the one-list-only
        ' message.
        b.PostBack("bRename", "Rename")
        Assert.Contains("* Select 1 subscription only.", b.Html)
        b.PostBack(RowBox(b.Html, "Beta"), "on", "bRename", "Rename")
        ' Renaming goes to an edit page marked by mode=ed in its address; Finish there returns to
        ' the grid under the new name.
        Assert.Contains("mode=ed", b.Url)
        b.PostBack("tbSubscriptionName", "Gamma", "bNext", "Finish")
        Assert.Contains("SubscriptionMgt.aspx", b.Url)
        Assert.Contains(">Active<", Row(b.Html, "Gamma"))
        ' With 20 lists on a page the lower toolbar shows; its Rename edits the list the same way.
        For i As Integer = 1 To 19
            ' The 19 extra lists are added through the manager without pages; with Gamma they make
            ' 20 active lists, Alpha staying out of this view as shown above.
            Spread.Manager.CategoryM.intAddCategory("More" & i, 0, user, "", 1)
        Next
        ' The page size is raised to 50 so that Gamma's row, with its check box, is on the grid
        ' page that is read.
        b.PostEvent("ddlRecord", "", "ddlRecord", "50")
        ' bRename2 is the lower toolbar's Rename; it leads to the same edit page, which the next
        ' postback fills in.
        b.PostBack(RowBox(b.Html, "Gamma"), "on", "bRename2", "Rename")
        b.PostBack("tbSubscriptionName", "Delta", "bNext", "Finish")
        Assert.Contains("SubscriptionMgt.aspx", b.Url)
        Assert.Contains(">Active<", Row(b.Html, "Delta"))
    End Sub

    ''' <summary>
    ''' One list is made and a second with the same name is refused; the first is then renamed by
    ''' opening AddSubscription.aspx with its category_id, and given a description.
    ''' </summary>
    <Fact>
    Public Sub CreateRenameAndDescribeAList_ANameAlreadyTakenIsRefused()
        Dim user As Integer
        Dim b As Browser = NewSpreader(user)
        Dim id As Integer = NewList(b, "Customers")
        ' NewList leaves the browser on the detail page it was sent to, so that page's URL and
        ' heading are checked directly.
        Assert.Contains("SubscriptionDetail.aspx?category_id=" & id, b.Url)
        Assert.Contains(">Customers<", b.Html)

        b.GetPage(Pages & "AddSubscription.aspx")
        b.PostBack("tbSubscriptionName", "Customers", "bNext", "Next")
        Assert.Contains("* This name has already been used.", b.Html)
        ' The refused name must not have added a row: the spreader still owns exactly one list.
        Assert.Equal(1, Spread.Manager.CategoryM.dsGetCategory(user).Tables(0).Rows.Count)

        ' With category_id the same page edits that list instead of making a new one, and Next
        ' returns to its detail page.
        b.GetPage(Pages & "AddSubscription.aspx?category_id=" & id)
        b.PostBack("tbSubscriptionName", "Clients", "bNext", "Next")
        Assert.Contains("SubscriptionDetail.aspx?category_id=" & id, b.Url)
        Assert.Contains(">Clients<", b.Html)

        b.GetPage(Pages & "SubscriptionDescription.aspx?category_id=" & id)
        b.PostBack("tbDescription", "News every month", "bSave", "Save")
        Assert.Contains("The subscription is updated successfully.", b.Html)
        ' The description is read back from the data layer, not the page, to show it was stored.
        Assert.Equal("News every month", Spread.Manager.CategoryM.dsGetSingleCategory(id).Tables(0).Rows(0)("description"))
    End Sub

    <Fact>
    Public Sub ListDetail_ShowsTheSubscribersAndRemovesTheCheckedOnes_OnlyToTheOwner()
        Dim b As Browser = NewSpreader()
        Dim id As Integer = NewList(b, "Readers")
        ' An empty file name with no bytes posts only the text box; the two addresses are one per
        ' line.
        Upload(b, id, "ann@example.com" & vbCrLf & "bob@example.com", "", New Byte() {})
        b.GetPage(Pages & "SubscriptionDetail.aspx?category_id=" & id)
        ' On the detail page lbCount holds the bare number of subscribers on the list.
        Assert.Equal("2", Span(b.Html, "lbCount"))
        Assert.Contains("UploadSubscribers.aspx?category_id=" & id, b.Html)
        Assert.Contains("SubscriptionDescription.aspx?category_id=" & id, b.Html)
        Assert.Contains("AddSubscription.aspx?category_id=" & id, b.Html)

        ' Ticking Bob's row and pressing Remove reloads the detail page, where the count drops to
        ' 1 and Bob's row is gone while Ann's address stays.
        b.PostBack(RowBox(b.Html, "bob@example.com"), "on", "bRemove", "Remove from the list")
        Assert.Equal("1", Span(b.Html, "lbCount"))
        Assert.Equal("", Row(b.Html, "bob@example.com"))
        Assert.Contains(">ann@example.com<", b.Html)

        ' A second spreader, signed in on its own, must not see the first one's subscribers; the
        ' page sends it to desktopDefault.aspx without Ann's address.
        Dim other As Browser = NewSpreader()
        other.GetPage(Pages & "SubscriptionDetail.aspx?category_id=" & id)
        Assert.DoesNotContain("ann@example.com", other.Html)
        Assert.Contains("desktopDefault.aspx", other.Url)
    End Sub

    <Fact>
    Public Sub SubscriberDetail_SavesChanges_AndRefusesAnAddressAnotherSubscriberHas()
        Dim b As Browser = NewSpreader()
        Dim id As Integer = NewList(b, "Readers")
        Upload(b, id, "ann@example.com" & vbCrLf & "bob@example.com", "", New Byte() {})
        b.GetPage(Pages & "SubscriptionDetail.aspx?category_id=" & id)
        ' Group 1 is the href of Ann's link as the page writes it; the anchor text must be exactly
        ' her address.
        Dim link As String = Regex.Match(b.Html, "href=""([^""]*SubscriberDetail.aspx\?sub_id=(\d+))"">ann@example.com<").Groups(1).Value
        ' The link ends in sub_id= and digits, and the text after its first "=" is taken, so a "="
        ' earlier in the href would make CInt fail.
        Dim subID As Integer = CInt(link.Substring(link.IndexOf("=") + 1))
        ' The href may be relative, so it is resolved against the detail page's own URL.
        b.GetPage(New Uri(New Uri(b.Url), link).ToString())
        Assert.Equal("Active", Span(b.Html, "lbStatus"))

        ' Giving Ann the address Bob already has must be refused with the duplicate message.
        b.PostBack("tbEmail", "bob@example.com", "bSave", "Save")
        Assert.Contains("* Another subscriber already has this e-mail address.", b.Html)
        ' Several fields go in one postback; the values are then read back from the data layer in
        ' the same order as the expected array.
        b.PostBack("tbEmail", "ann2@example.com", "tbFirstName", "Ann", "tbCity", "Oslo", "ddlCountry", "84", "tbCustomField1", "vip", "bSave", "Save")
        Assert.Contains("The subscriber is saved.", b.Html)
        Dim row As DataRow = Spread.Manager.SubscriberM.dsGetSingleSubscriber(subID).Tables(0).Rows(0)
        Assert.Equal(New Object() {"ann2@example.com", "Ann", "Oslo", 84, "vip"},
                     New Object() {row("subscriber_email"), row("first_name"), row("city"), row("country_id"), row("custom_field1")})

        ' Another spreader opening this subscriber by id is sent to desktopDefault.aspx without
        ' seeing the new address.
        Dim other As Browser = NewSpreader()
        other.GetPage(Pages & "SubscriberDetail.aspx?sub_id=" & subID)
        Assert.DoesNotContain("ann2@example.com", other.Html)
        Assert.Contains("desktopDefault.aspx", other.Url)
    End Sub

    <Fact>
    Public Sub UploadText_CountsNewExistingUnsubscribedAndInvalidAddresses()
        Dim user As Integer
        Dim b As Browser = NewSpreader(user)
        Dim first As Integer = NewList(b, "First")
        Upload(b, first, "ann@example.com" & vbCrLf & "bob@example.com", "", New Byte() {})
        ' After an upload, lbCount holds a summary message rather than a number; two fresh
        ' addresses give the plural form.
        Assert.Equal("2 new subscribers are added.<br>", Span(b.Html, "lbCount"))
        Dim bob As Integer = Spread.Manager.SubscriberM.intGetSubscriberID(user, "bob@example.com")
        ' Bob's status is set through the manager to the value that the next upload reports as
        ' unsubscribed.
        Spread.Manager.SubscriberM.intUpdateSubscriberStatus(bob, 3)

        Dim second As Integer = NewList(b, "Second")
        ' The second list gets Bob, already a subscriber of this spreader, Cid, who is new, and a
        ' line that is no address.
        Upload(b, second, "bob@example.com" & vbCrLf & "cid@example.com" & vbCrLf & "not-an-address", "", New Byte() {})
        ' Cid counts as new and Bob as existing, each in the singular form; Bob's unsubscribed
        ' state is reported separately in lbUnsubscribedEmail.
        Assert.Equal("1 new subscriber is added.<br>1 existing subscriber is added and updated.", Span(b.Html, "lbCount"))
        Assert.Equal("<br>The added subscriber is unsubscribed.", Span(b.Html, "lbUnsubscribedEmail"))
        Assert.StartsWith("1 invalid emails was listed above", Span(b.Html, "lbInvalidEmail"))
        ' Invalid lines are given back in the page's textarea.
        Assert.Contains("not-an-address", Regex.Match(b.Html, "<textarea.*?</textarea>", RegexOptions.Singleline).Value)
        Dim members As DataTable = Spread.Manager.CategoryM.dsGetSubscriber(second).Tables(0)
        ' Bob is linked to the second list despite his status, and the invalid line is not; the
        ' addresses are sorted so the data set's order does not matter.
        Assert.Equal(New String() {"bob@example.com", "cid@example.com"}, members.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("subscriber_email"))).OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub UploadCsvFile_ImportsItsColumns_AndOtherFilesAreRefused()
        Dim user As Integer
        Dim b As Browser = NewSpreader(user)
        Dim id As Integer = NewList(b, "Csv")
        ' The header names the columns by title; the third line quotes every field, puts a comma
        ' inside Dora's last name and leaves her country empty.
        Dim csv As String = "Email Address,First Name,Last Name,Country,City" & vbCrLf &
                            "carl@example.com,Carl,Smith,Germany,Berlin" & vbCrLf &
                            """dora@example.com"",""Dora"",""Jones, Jr"",,Paris" & vbCrLf
        Upload(b, id, "", "list.csv", Encoding.UTF8.GetBytes(csv))
        Assert.Equal("2 new subscribers are added.<br>", Span(b.Html, "lbCount"))
        Dim carl As DataRow = Spread.Manager.SubscriberM.dsGetSubscriber(user, "carl@example.com").Tables(0).Rows(0)
        ' Carl's country text is stored in the country column as it stands.
        Assert.Equal(New Object() {"Carl", "Smith", "Berlin", "Germany"}, New Object() {carl("first_name"), carl("last_name"), carl("city"), carl("country")})
        Dim dora As DataRow = Spread.Manager.SubscriberM.dsGetSubscriber(user, "dora@example.com").Tables(0).Rows(0)
        ' Quotes are stripped and the quoted comma kept; the empty country leaves country_id at 0.
        Assert.Equal(New Object() {"Jones, Jr", 0}, New Object() {dora("last_name"), dora("country_id")})

        ' The file's extension decides: a .doc is refused whatever its bytes.
        Upload(b, id, "", "list.doc", New Byte() {1, 2, 3})
        Assert.Equal("* The file format must be .txt, .csv or .xls", Span(b.Html, "lbInvalidEmail"))
        ' A .csv whose header row lacks the expected titles is refused as a whole with the headers
        ' message.
        Upload(b, id, "", "list.csv", Encoding.UTF8.GetBytes("name,city" & vbCrLf & "x,y" & vbCrLf))
        Assert.Equal("* Please fill in proper headers in import file. Import is Aborted.", Span(b.Html, "lbInvalidEmail"))
    End Sub

    <Fact>
    Public Sub UploadXlsFile_ImportsSheet1()
        Dim user As Integer
        Dim b As Browser = NewSpreader(user)
        Dim id As Integer = NewList(b, "Xls")
        ' The first row holds the headers in lower case, unlike the CSV test, and the two rows
        ' after it are the subscribers.
        Dim rows As String()() = {New String() {"email address", "first name"}, New String() {"xena@example.com", "Xena"}, New String() {"yves@example.com", "Yves"}}
        Upload(b, id, "", "list.xls", Xls("Sheet1", rows))
        Assert.Equal("2 new subscribers are added.<br>", Span(b.Html, "lbCount"))
        Assert.Equal("Xena", Spread.Manager.SubscriberM.dsGetSubscriber(user, "xena@example.com").Tables(0).Rows(0)("first_name"))
        ' The count read through the manager shows both are linked to this list.
        Assert.Equal(2, Spread.Manager.CategoryM.intGetSubscriberCount(id))

        ' The same rows under another sheet name fail: the import looks the sheet up by the name
        ' Sheet1 and reports that 'Sheet1$' is not a valid name.
        Upload(b, id, "", "other.xls", Xls("Data", rows))
        Assert.Contains("'Sheet1$' is not a valid name.", Span(b.Html, "lbInvalidEmail"))
    End Sub

    <Fact>
    Public Sub SignUpForm_IsMadeForTheCheckedList_AndSignsVisitorsUpOnTheSubscriptionSite()
        Dim user As Integer
        Dim b As Browser = NewSpreader(user)
        Dim id As Integer = NewList(b, "Website")
        b.GetPage(Pages & "SubscribePage.aspx")
        b.PostBack("bCreate", "Make the form")
        ' Without a ticked list no form is made.
        Assert.Equal("Please select a subscription.", Span(b.Html, "lbError"))
        ' The form is written HTML-encoded into the tbHtmlContent textarea, so it is decoded
        ' before its fields are checked.
        b.PostBack(RowBox(b.Html, "Website"), "on", "tbReturnAddress", "www.example.com/thanks.html", "bCreate", "Make the form")
        Dim form As String = WebUtility.HtmlDecode(Regex.Match(b.Html, "<textarea[^>]*tbHtmlContent[^>]*>(.*?)</textarea>", RegexOptions.Singleline).Groups(1).Value)
        ' The form posts to the subscription site and carries the spreader's user id and the
        ' list's id as hidden fields.
        Assert.Contains("action=""" & Browser.Subscription & "SubscribeForm.aspx""", form)
        Assert.Contains("name=""user"" value=""" & user & """", form)
        Assert.Contains("name=""target"" value=""" & id & """", form)

        ' A visitor fills in the form (method get) on the spreader's website.
        Dim query As New StringBuilder()
        ' Each hidden input becomes name=value& with the value escaped, so only spread_email needs
        ' appending at the end.
        For Each m As Match In Regex.Matches(form, "<input type=""hidden"" name=""(\w+)"" value=""([^""]*)""")
            query.Append(m.Groups(1).Value).Append("=").Append(Uri.EscapeDataString(m.Groups(2).Value)).Append("&")
        Next
        ' A fresh Browser has no cookies, as an anonymous visitor would; the subscriber count
        ' afterwards shows the form's fields were enough.
        Call New Browser().GetPage(Browser.Subscription & "SubscribeForm.aspx?" & query.ToString() & "spread_email=visitor@example.com")
        Assert.Equal(1, Spread.Manager.CategoryM.intGetSubscriberCount(id))
    End Sub

    <Fact>
    Public Sub OldSignUpAddress_IsForwardedWithItsQueryToTheSubscriptionSite()
        Dim b As New Browser()
        ' The last argument False leaves the 302 unfollowed, so Status and Location are those of
        ' the old address itself.
        b.Send(Browser.Admin & "DesktopModules/Spread/subscribeform.aspx?user=3&target=4&spread_email=a%40example.com", Nothing, False)
        Assert.Equal(302, b.Status)
        ' "@" is turned back into %40 before comparing, so the check holds whether the Location
        ' header keeps the escape or decodes it; the new file name starts in lower case.
        Assert.Equal(Browser.Subscription & "subscribeForm.aspx?user=3&target=4&spread_email=a%40example.com", b.Location.Replace("@", "%40"))
    End Sub

    ' A new trial spreader, signed up on the home page and signed in.
    Private Shared Function NewSpreader(Optional ByRef userID As Integer = 0) As Browser
        ' The spreader is found again by this address below, so it must not belong to an earlier
        ' user.
        Dim email As String = Db.NewEmail("lists")
        Dim b As New Browser()
        ' The sign-up browser is dropped; a second browser is returned, signed in with the same
        ' address and password.
        b.SignUp("List Keeper", email, "pw")
        ' Callers that leave userID out pass nothing back, as Optional ByRef then writes to a
        ' temporary.
        userID = CInt(Db.Scalar("SELECT UserID FROM Users WHERE Email = @p0", email))
        Return Browser.SignedIn(email, "pw")
    End Function

    ' Creates a list on AddSubscription.aspx (which goes on to the list's detail) and gives its id.
    Private Shared Function NewList(ByVal b As Browser, ByVal name As String) As Integer
        ' The id is read from the detail page URL the post ends on; if the name is refused that
        ' URL has no category_id and CInt of "" throws, so each name must be new for the spreader.
        b.GetPage(Pages & "AddSubscription.aspx")
        b.PostBack("tbSubscriptionName", name, "bNext", "Next")
        Return CInt(Regex.Match(b.Url, "category_id=(\d+)").Groups(1).Value)
    End Function

    ' Adds subscribers on UploadSubscribers.aspx from the text box or a file, posting the form as a
    ' browser does (multipart, the file part sent even when empty).
    Private Shared Sub Upload(ByVal b As Browser, ByVal list As Integer, ByVal text As String, ByVal fileName As String, ByVal content As Byte())
        ' The page is loaded first so FormFields holds its current hidden fields, which the post
        ' sends back.
        b.GetPage(Pages & "UploadSubscribers.aspx?category_id=" & list)
        Dim fields As Dictionary(Of String, String) = b.FormFields()
        ' FieldName turns the control id into the posted field name; the text box and Add button
        ' override the values read from the page.
        fields(b.FieldName("tbSubscriber")) = text
        fields(b.FieldName("bAdd")) = "Add"
        ' A Guid in the boundary keeps it from occurring inside the text or the file bytes.
        Dim boundary As String = "----spread" & Guid.NewGuid().ToString("N")
        Dim body As New MemoryStream()
        ' put writes UTF-8 text; the file bytes are written raw below so binary content passes
        ' unchanged.
        Dim put As Action(Of String) = Sub(s As String)
                                           Dim bytes As Byte() = Encoding.UTF8.GetBytes(s)
                                           body.Write(bytes, 0, bytes.Length)
                                       End Sub
        For Each f As KeyValuePair(Of String, String) In fields
            ' One part per form field, each value ending in CRLF before the next boundary.
            put("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & f.Key & """" & vbCrLf & vbCrLf & f.Value & vbCrLf)
        Next
        ' The file part is written even with an empty file name and zero bytes, as a browser sends
        ' an empty file input.
        put("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & b.FieldName("FileUploadSubscriber") & """; filename=""" & fileName & """" & vbCrLf &
            "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
        body.Write(content, 0, content.Length)
        ' CRLF ends the file content, then the closing boundary carries its trailing "--".
        put(vbCrLf & "--" & boundary & "--" & vbCrLf)
        ' The post goes to b.Url, the upload page just loaded, with the browser's cookies so the
        ' signed-in session carries over.
        Dim request As HttpWebRequest = CType(WebRequest.Create(b.Url), HttpWebRequest)
        request.CookieContainer = b.Cookies
        request.Method = "POST"
        request.ContentType = "multipart/form-data; boundary=" & boundary
        ' 120 seconds, in milliseconds, for the import to answer.
        request.Timeout = 120000
        Using s As Stream = request.GetRequestStream()
            body.WriteTo(s)
        End Using
        ' Only b.Html is set from the response; b.Url keeps the upload page's address, and an
        ' error status makes GetResponse throw, ending the test.
        Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            b.Html = reader.ReadToEnd()
        End Using
    End Sub

    ' The text of the span whose id ends in the given control id.
    Private Shared Function Span(ByVal html As String, ByVal id As String) As String
        ' ASP.NET prefixes control ids with those of their containers, so the id is matched as a
        ' suffix; the lazy Singleline group takes the first matching span's text across lines, and
        ' no match gives "".
        Return Regex.Match(html, "<span id=""[^""]*" & id & """[^>]*>(.*?)</span>", RegexOptions.Singleline).Groups(1).Value
    End Function

    ' The grid row (tr) holding a cell or link with exactly this text, or "".
    Private Shared Function Row(ByVal html As String, ByVal cell As String) As String
        ' Each match runs from a bare <tr> to the nearest </tr> with no other <tr> in between, so
        ' a row whose tag has attributes is skipped and nested tables give their innermost rows.
        For Each m As Match In Regex.Matches(html, "<tr>((?:(?!<tr>).)*?)</tr>", RegexOptions.Singleline)
            ' The text must fill an element exactly, between > and <, so "Beta" does not match a
            ' cell "Beta 2".
            If m.Value.Contains(">" & cell & "<") Then Return m.Value
        Next
        Return ""
    End Function

    ' The name of the checkbox in that row.
    Private Shared Function RowBox(ByVal html As String, ByVal cell As String) As String
        ' The check box's name attribute must come before its type attribute; the name is
        ' HTML-decoded so it can be posted as a field name, and "" comes back when row or box is
        ' missing.
        Return WebUtility.HtmlDecode(Regex.Match(Row(html, cell), "<input name=""([^""]+)""[^>]*type=""checkbox""").Groups(1).Value)
    End Function

    ' A small .xls as Excel 97 keeps it: one sheet of text cells (BIFF8 records) in the Workbook
    ' stream of a compound file (header, one FAT sector, one directory sector, the stream).
    Private Shared Function Xls(ByVal sheetName As String, ByVal rows As String()()) As Byte()
        ' The Workbook stream is built first in book, then wrapped in a compound file in f.
        Dim book As New MemoryStream()
        Dim w As New BinaryWriter(book)
        ' Each record is its type, the data length, then the data; both numbers are 16-bit
        ' little-endian.
        Dim record As Action(Of Integer, Byte()) = Sub(type As Integer, data As Byte())
                                                       w.Write(CUShort(type)) : w.Write(CUShort(data.Length)) : w.Write(data)
                                                   End Sub
        ' bof yields 16 bytes of data: &H600, the given kind, then 12 zero bytes.
        Dim bof As Func(Of Integer, Byte()) = Function(kind As Integer) Le(CUShort(&H600), CUShort(kind), New Byte(11) {})
        Dim name As Byte() = Encoding.ASCII.GetBytes(sheetName)
        ' Workbook globals: BOF, BOUNDSHEET (offset of the sheet's BOF), EOF.
        record(&H809, bof(5))
        ' The sheet's BOF offset counts from the stream's start: the globals BOF is 4+16 = 20
        ' bytes, this record 4+8+name length, the EOF 4; for "Sheet1" that is 20+12+6+4 = 42.
        record(&H85, Le(CUInt(20 + 12 + name.Length + 4), CUShort(0), CByte(name.Length), CByte(0), name))
        record(&HA, New Byte() {})
        ' The sheet: BOF, DIMENSIONS, a LABEL per cell, EOF.
        record(&H809, bof(&H10))
        ' Row count and the widest row's cell count bound the used range; the test's three rows of
        ' two cells give 3 and 2; rows.Max throws on an empty array, so at least one row is
        ' needed.
        record(&H200, Le(0UI, CUInt(rows.Length), CUShort(0), CUShort(rows.Max(Function(row) row.Length)), CUShort(0)))
        For r As Integer = 0 To rows.Length - 1
            For c As Integer = 0 To rows(r).Length - 1
                ' Code page 28591 gives one byte per character, so the byte count written as
                ' length equals the character count.
                Dim text As Byte() = Encoding.GetEncoding(28591).GetBytes(rows(r)(c))
                ' Row, column, 0, the text length and a 0 flag byte, then the text.
                record(&H204, Le(CUShort(r), CUShort(c), CUShort(0), CUShort(text.Length), CByte(0), text))
            Next
        Next
        record(&HA, New Byte() {})
        ' At least 4096 bytes, so that the stream is not kept in the mini stream.
        Dim stream As Byte() = book.ToArray()
        ' The stream is padded to whole 512-byte sectors and to at least 4096 bytes: 700 bytes
        ' round to 1024, then rise to 4096, giving 8 sectors.
        Array.Resize(stream, Math.Max(4096, (stream.Length + 511) \ 512 * 512))
        ' The stream fills sectors 2 onward, after the FAT at 0 and the directory at 1.
        Dim sectors As Integer = stream.Length \ 512
        Const EndOfChain As UInteger = &HFFFFFFFEUI, Free As UInteger = &HFFFFFFFFUI
        Dim f As New MemoryStream()
        Dim o As New BinaryWriter(f)
        ' The header written here and in the next four statements comes to 8+16+10+6, then 40,
        ' then 432 bytes: 512 in all, one sector.
        o.Write(New Byte() {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1}) : o.Write(New Byte(15) {})
        For Each v As UShort In New UShort() {&H3E, 3, &HFFFE, 9, 6} : o.Write(v) : Next
        o.Write(New Byte(5) {})
        ' directory sectors 0, FAT sectors 1, directory at sector 1, mini cutoff 4096, no mini FAT, no DIFAT, FAT at sector 0
        For Each v As UInteger In New UInteger() {0, 1, 1, 0, 4096, EndOfChain, 0, EndOfChain, 0, 0} : o.Write(v) : Next
        For i As Integer = 1 To 108 : o.Write(Free) : Next
        ' FAT: sector 0 the FAT, 1 the directory, 2.. the stream.
        o.Write(&HFFFFFFFDUI) : o.Write(EndOfChain)
        ' Entry i points to i+1, so the stream's chain runs from sector 2 to sectors+1: with 8
        ' sectors, entries 2 to 8 point to 3 to 9.
        For i As Integer = 2 To sectors : o.Write(CUInt(i + 1)) : Next
        ' Entry sectors+1 closes the chain.
        o.Write(EndOfChain)
        ' The rest up to entry 127 is free, so streams of up to 126 sectors fit this single FAT
        ' sector.
        For i As Integer = sectors + 2 To 127 : o.Write(Free) : Next
        Dim entry As Action(Of String, Integer, UInteger, UInteger, Integer) =
            Sub(entryName As String, type As Integer, child As UInteger, start As UInteger, size As Integer)
                ' Names are UTF-16 with a closing null; unused entries write no name at all.
                Dim n As Byte() = If(entryName = "", New Byte() {}, Encoding.Unicode.GetBytes(entryName & ChrW(0)))
                ' The name is padded to 64 bytes; the length after it counts bytes including the
                ' null, 22 for "Root Entry".
                o.Write(n) : o.Write(New Byte(63 - n.Length) {})
                ' After the type comes one byte that is 0 for unused entries and 1 otherwise.
                o.Write(CUShort(n.Length)) : o.Write(CByte(type)) : o.Write(CByte(If(type = 0, 0, 1)))
                ' No left or right sibling; the child is as given.
                o.Write(Free) : o.Write(Free) : o.Write(child)
                ' Each entry totals 128 bytes, ending with start sector, size and a zero.
                o.Write(New Byte(35) {}) : o.Write(start) : o.Write(CUInt(size)) : o.Write(0UI)
            End Sub
        ' The root's only child is entry 1, the Workbook, and the root has no stream of its own.
        entry("Root Entry", 5, 1UI, EndOfChain, 0)
        entry("Workbook", 2, Free, 2UI, stream.Length)
        ' Two unused entries fill the directory sector to four entries, 512 bytes.
        entry("", 0, Free, 0UI, 0)
        entry("", 0, Free, 0UI, 0)
        ' The stream follows at once, starting at sector 2 as the FAT chain says.
        o.Write(stream)
        Return f.ToArray()
    End Function

    ' The values' little-endian bytes, one after the other.
    Private Shared Function Le(ByVal ParamArray values As Object()) As Byte()
        ' BinaryWriter writes little-endian; values of any other type, Integer included, are
        ' skipped without notice, so every number must first be cast to UShort, UInteger or Byte.
        Dim m As New MemoryStream()
        Dim w As New BinaryWriter(m)
        For Each v As Object In values
            If TypeOf v Is UShort Then w.Write(CUShort(v))
            If TypeOf v Is UInteger Then w.Write(CUInt(v))
            If TypeOf v Is Byte Then w.Write(CByte(v))
            If TypeOf v Is Byte() Then w.Write(CType(v, Byte()))
        Next
        Return m.ToArray()
    End Function
End Class
