Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

' The admin's e-mail templates and template categories, through the admin site.
Public Class TemplateTests
    ' An 8x4 red PNG: the preview image the thumbnail is made from.
    Private Shared ReadOnly Png As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAgAAAAECAIAAAA8r+mnAAAAEklEQVR4nGP4z8CAFWEXJUsCAFpeH+EeQoQoAAAAAElFTkSuQmCC")

    <Fact>
    Public Sub Categories_AnAdminAddsACategoryAndASubCategory_AndDeletesIt()
        ' Each name carries eight hex characters of a new GUID, so reruns against the same
        ' database do not collide on category names.
        Dim top As String = Unique("Cat"), child As String = Unique("Sub")
        Dim b As Browser = Browser.SignedIn("admin@spread.local", "admin")
        b.GetPage(Browser.Admin & "Admin/EditTempCat.aspx")
        b.PostBack("TBadd", top, "BNadd", "Add")
        Dim topID As Integer = CategoryID(top)
        ' A category added on the page without a tempcat_id in its query string is top level, and
        ' that is stored as parent_id 0.
        Assert.Equal(0, CInt(Db.Scalar("SELECT parent_id FROM NewsLetterSystem_TemplateCategory WHERE tempcat_id = @p0", topID)))

        ' The category's own page: the trail names it, and a new category goes under it.
        b.GetPage(Browser.Admin & "Admin/EditTempCat.aspx?tempcat_id=" & topID)
        ' The match runs lazily from the "netvigationBar" element to its first closing div, so
        ' only the trail is searched for the category's link text.
        Assert.Contains(">" & top & "</a>", Regex.Match(b.Html, "netvigationBar"">(.*?)</div>", RegexOptions.Singleline).Value)
        ' This posts on the page opened with tempcat_id, so the new category's parent is set to
        ' topID.
        b.PostBack("TBadd", child, "BNadd", "Add")
        Dim childID As Integer = CategoryID(child)
        Assert.Equal(topID, CInt(Db.Scalar("SELECT parent_id FROM NewsLetterSystem_TemplateCategory WHERE tempcat_id = @p0", childID)))
        ' The parent's page lists the child as a link that carries its own tempcat_id.
        Assert.Contains("tempcat_id=" & childID & """>" & child & "<", b.Html)

        ' Deleting the top category takes the sub-category with it.
        b.GetPage(Browser.Admin & "Admin/EditTempCat.aspx")
        ' The fragment runs lazily from the top category's link to the end of its table row, so
        ' the delete button found next belongs to that row only.
        Dim row As String = Regex.Match(b.Html, "tempcat_id=" & topID & """>.*?</tr>", RegexOptions.Singleline).Value
        ' The button's full name includes its naming-container prefix, so it is taken from the row
        ' rather than built by hand.
        b.PostBack(Regex.Match(row, "name=""([^""]*bDeleteCat)""").Groups(1).Value, "Delete")
        Assert.DoesNotContain("tempcat_id=" & topID & """>", b.Html)
        ' Both ids must be gone, so deleting the parent also removes the child row.
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM NewsLetterSystem_TemplateCategory WHERE tempcat_id IN (@p0, @p1)", topID, childID)))
    End Sub

    <Fact>
    Public Sub Template_AnAdminAddsOneWithItsFiles_ThenEditsTheSourceAndDeletesAFile()
        Dim cat As String = NewCategory(), name As String = Unique("Tpl")
        Dim b As Browser = Browser.SignedIn("admin@spread.local", "admin")
        b.GetPage(Browser.Admin & "Admin/EditTemplate.aspx")
        ChooseCategory(b, cat)
        ' Three file inputs are filled: the source, the preview image and one extra file. Every
        ' other file input on the form is posted empty.
        PostFiles(b, Files("fileSource", "news.html", Encoding.UTF8.GetBytes("<p>Hello</p>"), "filePreview", "preview.png", Png,
                           "FileUpload1", "logo.txt", Encoding.UTF8.GetBytes("logo")),
                  "tbTemplateName", name, "bSave", "Save template")
        ' The template's name is unique, so it finds the new row's id.
        Dim id As Integer = CInt(Db.Scalar("SELECT template_id FROM NewsLetterSystem_Template WHERE template_name = @p0", name))
        ' After the save redirect, the browser is on the edit page for the new id.
        Assert.EndsWith("/Admin/EditTemplate.aspx?TemplateID=" & id, b.Url)
        Assert.Equal(CategoryID(cat), CInt(Db.Scalar("SELECT category_id FROM NewsLetterSystem_Template WHERE template_id = @p0", id)))
        ' A new Browser has no admin cookies, so this checks that the stored source is served to
        ' anyone, byte for byte.
        Assert.Equal("<p>Hello</p>", New Browser().GetPage(Browser.Admin & "Template/" & id & "/news.html"))
        ' The editor shows the source HTML-encoded, so the page is decoded before the search.
        Assert.Contains("<p>Hello</p>", WebUtility.HtmlDecode(b.Html))
        ' The thumbnail keeps the preview's shape: its longer side is 200.
        Using thumb As New MemoryStream(New WebClient().DownloadData(Browser.Admin & "Template/" & id & "/thumbnail.jpg"))
            Dim bytes As Byte() = thumb.ToArray()
            ' The bytes are read as a PNG: 0x89 is the first byte of its signature, and bytes 16
            ' to 23 are the IHDR width and height, each big-endian.
            Assert.Equal(&H89, CInt(bytes(0)))
            ' The preview is 8x4. Scaling the longer side to 200 gives a width of 200 and a height
            ' of 200 * 4 / 8 = 100.
            Assert.Equal(200, (CInt(bytes(16)) << 24) Or (CInt(bytes(17)) << 16) Or (CInt(bytes(18)) << 8) Or bytes(19))
            Assert.Equal(100, (CInt(bytes(20)) << 24) Or (CInt(bytes(21)) << 16) Or (CInt(bytes(22)) << 8) Or bytes(23))
        End Using

        ' Edit: the editor's text is written back over the source file.
        PostFiles(b, Files(), "tbTemplate", "<p>Edited</p>", "bSave", "Save template")
        Assert.Contains("The template is updated successfully.", b.Html)
        Assert.Equal("<p>Edited</p>", New Browser().GetPage(Browser.Admin & "Template/" & id & "/news.html"))

        ' A name another template has is refused; the file list stays.
        Dim other As String = CStr(Db.Scalar("SELECT template_name FROM NewsLetterSystem_Template WHERE template_id = @p0", NewTemplate(-1)))
        PostFiles(b, Files(), "tbTemplateName", other, "bSave", "Save template")
        Assert.Contains("Template Name already exists.", b.Html)
        Assert.Equal(name, CStr(Db.Scalar("SELECT template_name FROM NewsLetterSystem_Template WHERE template_id = @p0", id)))
        ' After the refused save, the page still lists logo.txt.
        Assert.Contains(">logo.txt<", b.Html)

        ' Deleting the checked file removes it from the list, the database and the disk.
        Dim fileID As Integer = CInt(Db.Scalar("SELECT file_id FROM NewsLetterSystem_TemplateFile WHERE template_id = @p0 AND file_name = 'logo.txt'", id))
        ' A checked checkbox posts its value, so the template file's id is sent under the checkbox
        ' name found for that value.
        b.PostBack(CheckBoxName(b, "cbFile", fileID), fileID.ToString(), "bDelete", "Delete checked files")
        Assert.DoesNotContain(">logo.txt<", b.Html)
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM NewsLetterSystem_TemplateFile WHERE file_id = @p0", fileID)))
        ' A new Browser without cookies checks that the file is no longer served.
        Dim gone As New Browser()
        gone.GetPage(Browser.Admin & "Template/" & id & "/logo.txt")
        Assert.Equal(404, gone.Status)
    End Sub

    <Fact>
    Public Sub Template_SavingWithNoCategoryChosenIsRefused_AndAPrivateOneGoesToItsUser()
        Dim name As String = Unique("NoCat")
        Dim b As Browser = Browser.SignedIn("admin@spread.local", "admin")
        b.GetPage(Browser.Admin & "Admin/EditTemplate.aspx")
        ' No tree leaf is chosen before saving, so the page refuses it and no row is stored.
        PostFiles(b, Files("fileSource", "a.html", Encoding.UTF8.GetBytes("a"), "filePreview", "p.png", Png), "tbTemplateName", name, "bSave", "Save template")
        Assert.Contains("Please select ONE category.", b.Html)
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM NewsLetterSystem_Template WHERE template_name = @p0", name)))

        ' Private to the admin (UserID 1): stored as category -1.
        b.PostEvent("CBPrivate", "", "CBPrivate", "on")
        ' allUsers picks the owner (UserID 1). A private template's category_id is the negated
        ' user id.
        PostFiles(b, Files("fileSource", "a.html", Encoding.UTF8.GetBytes("a"), "filePreview", "p.png", Png), "tbTemplateName", name, "allUsers", "1", "bSave", "Save template")
        Assert.Equal(-1, CInt(Db.Scalar("SELECT category_id FROM NewsLetterSystem_Template WHERE template_name = @p0", name)))
    End Sub

    <Fact>
    Public Sub TemplateList_ShowsACategorysTemplates_AndDeletesAndRestoresThem()
        Dim cat As String = NewCategory()
        Dim id As Integer = NewTemplate(CategoryID(cat))
        Dim b As Browser = Browser.SignedIn("admin@spread.local", "admin")
        b.GetPage(Browser.Admin & "templateSetting.aspx")
        ' This clicks the category's node in the settings tree, which lists that category's
        ' templates with links and thumbnails.
        b.PostEvent("Tree", NodeArgument(b, "TemplateSettings1$Tree", cat))
        Assert.Contains("TemplateID=" & id & """", b.Html)
        Assert.Contains("Template/" & id & "/thumbnail.jpg", b.Html)

        ' Deleting here is a status change: the row stays, with status_id set to 0.
        b.PostBack(CheckBoxName(b, "cbTemplate", id), id.ToString(), "bDelete", "Delete")
        Assert.DoesNotContain("TemplateID=" & id & """", b.Html)
        Assert.Equal(0, CInt(Db.Scalar("SELECT status_id FROM NewsLetterSystem_Template WHERE template_id = @p0", id)))
        ' Switching the filter to deleted lists the template again, so its checkbox exists for
        ' "Make active".
        b.PostEvent("ddlFilter", "", "ddlFilter", "deleted")
        b.PostBack(CheckBoxName(b, "cbTemplate", id), id.ToString(), "bActive", "Make active")
        Assert.Equal(1, CInt(Db.Scalar("SELECT status_id FROM NewsLetterSystem_Template WHERE template_id = @p0", id)))

        ' The Private node lists private templates, per user.
        Dim email As String = Db.NewEmail("tplowner")
        SignUp(email)
        Dim userID As Integer = CInt(Db.Scalar("SELECT UserID FROM Users WHERE Email = @p0", email))
        ' A negative value makes the template private to that user.
        Dim own As Integer = NewTemplate(-userID)
        b.GetPage(Browser.Admin & "templateSetting.aspx")
        ' The page is reloaded first, so the Private node is taken from a fresh tree.
        b.PostEvent("Tree", NodeArgument(b, "TemplateSettings1$Tree", "Private"))
        ' Choosing the user in allUsers shows that user's private templates only. The public
        ' template from the category is absent.
        b.PostEvent("allUsers", "", "allUsers", userID.ToString())
        Assert.Contains("TemplateID=" & own & """", b.Html)
        Assert.DoesNotContain("TemplateID=" & id & """", b.Html)
    End Sub

    <Fact>
    Public Sub ViewImage_ShowsATemplatesPreview()
        Dim id As Integer = NewTemplate(-1)
        Dim b As New Browser()
        ' The page is requested by a browser that is not signed in, with the template id and the
        ' preview file name in the query.
        b.GetPage(Browser.Admin & "admin/Spread/ViewImage.aspx?tempID=" & id & "&Preview=p.png")
        Dim src As String = Regex.Match(b.Html, "<img id=""ImgPreview"" src=""([^""]*)""").Groups(1).Value
        Assert.EndsWith("Template/" & id & "/p.png", src)
        ' src is resolved against the page URL. The image downloaded from it must equal the
        ' uploaded PNG bytes.
        Assert.Equal(Png, New WebClient().DownloadData(New Uri(New Uri(b.Url), src)))
    End Sub

    ' --- helpers ---

    Private Shared Function Unique(ByVal prefix As String) As String
        ' "N" formats the GUID as 32 hex digits without hyphens, and the first 8 of them are kept.
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ' A new spreader signed up on the home page, with the password "pw".
    Private Shared Sub SignUp(ByVal email As String)
        Dim s As New Browser()
        s.SignUp("Spreader", email, "pw")
    End Sub

    Private Shared Function CategoryID(ByVal name As String) As Integer
        Return CInt(Db.Scalar("SELECT tempcat_id FROM NewsLetterSystem_TemplateCategory WHERE category_name = @p0", name))
    End Function

    ' A new top-level category (a leaf, so it can be chosen), made on the categories page.
    Private Shared Function NewCategory() As String
        Dim name As String = Unique("Cat")
        Dim b As Browser = Browser.SignedIn("admin@spread.local", "admin")
        b.GetPage(Browser.Admin & "Admin/EditTempCat.aspx")
        ' The categories page is opened without tempcat_id, so the category is top level. With no
        ' children yet, it is a leaf.
        b.PostBack("TBadd", name, "BNadd", "Add")
        Return name
    End Function

    ' A new template in the category (a negative value: private to that user), made on the page.
    Private Shared Function NewTemplate(ByVal category As Integer) As Integer
        Dim name As String = Unique("Tpl")
        Dim b As Browser = Browser.SignedIn("admin@spread.local", "admin")
        b.GetPage(Browser.Admin & "Admin/EditTemplate.aspx")
        ' A negative category means private: the CBPrivate postback sets the owner in allUsers to
        ' -category. For example, -1 gives UserID 1.
        If category < 0 Then
            b.PostEvent("CBPrivate", "", "CBPrivate", "on", "allUsers", CStr(-category))
        Else
            ' The category's name is read back from its id, because the tree is searched by node
            ' text.
            ChooseCategory(b, CStr(Db.Scalar("SELECT category_name FROM NewsLetterSystem_TemplateCategory WHERE tempcat_id = @p0", category)))
        End If
        ' Only the source and the preview are given. Any other file input on the form is sent
        ' empty.
        PostFiles(b, Files("fileSource", "t.html", Encoding.UTF8.GetBytes("<p>t</p>"), "filePreview", "p.png", Png),
                  "tbTemplateName", name, "bSave", "Save template")
        Return CInt(Db.Scalar("SELECT template_id FROM NewsLetterSystem_Template WHERE template_name = @p0", name))
    End Function

    ' Clicks a category leaf in the template page's tree.
    Private Shared Sub ChooseCategory(ByVal b As Browser, ByVal name As String)
        b.PostEvent("Tree", NodeArgument(b, "Edit_Template1$Tree", name))
        ' Choosing a leaf re-renders the tree with one of its node checkboxes checked. That
        ' checked box is what a later save reads as the chosen category.
        Assert.Matches("<input name=""Edit_Template1_Tree_cs_[0-9_]+"" type=""checkbox"" checked=""checked""", b.Html)
    End Sub

    ' The postback argument of the tree node with that text.
    Private Shared Function NodeArgument(ByVal b As Browser, ByVal tree As String, ByVal text As String) As String
        ' The tree's links call __doPostBack with HTML-encoded quotes (&#39;). The node argument
        ' is captured up to the next ampersand, and the link's text must equal the given text
        ' exactly.
        Dim m As Match = Regex.Match(b.Html, "__doPostBack\(&#39;" & Regex.Escape(tree) & "&#39;,&#39;([^&]*)&#39;\)""[^>]*>" & Regex.Escape(text) & "<")
        ' A missing node fails here with its text, rather than posting an empty argument.
        Assert.True(m.Success, "no tree node " & text)
        Return m.Groups(1).Value
    End Function

    Private Shared Function CheckBoxName(ByVal b As Browser, ByVal id As String, ByVal value As Integer) As String
        ' The input's name must end in "$" plus the id, and its value attribute must equal value.
        ' The name is HTML-decoded, because it is posted back as a raw field name. With no match,
        ' the result is an empty string.
        Return WebUtility.HtmlDecode(Regex.Match(b.Html, "<input name=""([^""]*\$" & id & ")""[^>]*value=""" & value & """").Groups(1).Value)
    End Function

    ' Pairs of file input, file name and content.
    Private Shared Function Files(ByVal ParamArray items As Object()) As Dictionary(Of String, KeyValuePair(Of String, Byte()))
        Dim d As New Dictionary(Of String, KeyValuePair(Of String, Byte()))
        ' Items are read in threes. Any trailing one or two items are ignored, and a later triple
        ' for the same input replaces an earlier one.
        For i As Integer = 0 To items.Length - 3 Step 3
            d(CStr(items(i))) = New KeyValuePair(Of String, Byte())(CStr(items(i + 1)), CType(items(i + 2), Byte()))
        Next
        Return d
    End Function

    ' Posts the page's form as multipart/form-data, as a browser does: its fields, the given
    ' pairs, and every file input (empty unless named in files); then follows a redirect.
    Private Shared Sub PostFiles(ByVal b As Browser, ByVal files As Dictionary(Of String, KeyValuePair(Of String, Byte())), ByVal ParamArray pairs As String())
        Dim fields As Dictionary(Of String, String) = b.FormFields()
        ' Names are read in pairs through b.FieldName, so short names reach the form's full field
        ' names. An odd last item is ignored.
        For i As Integer = 0 To pairs.Length - 2 Step 2
            fields(b.FieldName(pairs(i))) = pairs(i + 1)
        Next
        ' The boundary includes a fresh GUID, so it is very unlikely to appear inside an uploaded
        ' file's bytes.
        Dim boundary As String = "----spread" & Guid.NewGuid().ToString("N")
        Dim body As New MemoryStream()
        ' The text parts are written as UTF-8. File contents are written raw, outside this helper.
        Dim write As Action(Of String) = Sub(s As String)
                                             Dim bytes As Byte() = Encoding.UTF8.GetBytes(s)
                                             body.Write(bytes, 0, bytes.Length)
                                         End Sub
        For Each f As KeyValuePair(Of String, String) In fields
            write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & f.Key & """" & vbCrLf & vbCrLf & f.Value & vbCrLf)
        Next
        ' Every file input on the page gets a part, even an empty one, as a browser sends.
        For Each m As Match In Regex.Matches(b.Html, "<input\b[^>]*type=""file""[^>]*>")
            Dim name As String = WebUtility.HtmlDecode(Regex.Match(m.Value, "name=""([^""]*)""").Groups(1).Value)
            Dim file As New KeyValuePair(Of String, Byte())("", New Byte() {})
            For Each f As KeyValuePair(Of String, KeyValuePair(Of String, Byte())) In files
                ' The key matches either the full name or its last segment after "$". If several
                ' keys match, the last one wins.
                If name = f.Key OrElse name.EndsWith("$" & f.Key) Then file = f.Value
            Next
            write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & name & """; filename=""" & file.Key & """" & vbCrLf &
                  "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
            body.Write(file.Value, 0, file.Value.Length)
            write(vbCrLf)
        Next
        ' The closing boundary has a trailing "--", which ends the multipart body.
        write("--" & boundary & "--" & vbCrLf)

        Dim action As String = Regex.Match(b.Html, "<form[^>]*action=""([^""]*)""").Groups(1).Value
        ' The form action can be relative and HTML-encoded, so it is decoded and resolved against
        ' the current page.
        Dim target As String = New Uri(New Uri(b.Url), WebUtility.HtmlDecode(action)).ToString()
        Dim request As HttpWebRequest = CType(WebRequest.Create(target), HttpWebRequest)
        request.CookieContainer = b.Cookies
        ' Redirects are not followed here, so the status and Location can be recorded first. The
        ' follow-up goes through GetPage.
        request.AllowAutoRedirect = False
        request.Timeout = 120000
        request.Method = "POST"
        request.ContentType = "multipart/form-data; boundary=" & boundary
        Using s As Stream = request.GetRequestStream()
            body.WriteTo(s)
        End Using
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        b.Status = CInt(response.StatusCode)
        b.Location = If(response.Headers("Location"), "")
        Using reader As New StreamReader(response.GetResponseStream())
            b.Html = reader.ReadToEnd()
        End Using
        response.Close()
        ' Url is set to the post target first, so a relative Location is resolved against it and
        ' not against the earlier page.
        b.Url = target
        If b.Status >= 300 AndAlso b.Status < 400 AndAlso b.Location <> "" Then b.GetPage(New Uri(New Uri(target), b.Location).ToString())
    End Sub
End Class
