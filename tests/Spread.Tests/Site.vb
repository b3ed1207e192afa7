Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient

' Test helpers: a small browser for the sites on the web host, the SMTP server's mailbox, and
' the database through the SQL Server stand-in. The sites are started by start.sh.
Public Class Browser
    ''' <summary>
    ''' The four sites differ only by port: the admin site on the default port, then subscription,
    ''' tracking and service.
    ''' </summary>
    Public Const Admin As String = "http://127.0.0.1/"
    Public Const Subscription As String = "http://127.0.0.1:8081/"
    Public Const Tracking As String = "http://127.0.0.1:8082/"
    Public Const Service As String = "http://127.0.0.1:8083/"

    ''' <summary>
    ''' Every request shares this container, so session cookies persist across calls; assigning a
    ''' new one starts a new session.
    ''' </summary>
    Public Cookies As New CookieContainer()
    ''' <summary>
    ''' Html, Url, Status and Location describe the last response. PostBack, FieldName and
    ''' FormFields read Html and Url, and the tests read all four.
    ''' </summary>
    Public Html As String = ""
    Public Url As String = ""
    Public Status As Integer
    Public Location As String = ""

    ' GET, following redirects.
    Public Function GetPage(ByVal address As String) As String
        ' Follows up to ten redirects and returns the final body.
        Return Send(address, Nothing, True)
    End Function

    ' Posts the current page's form back: its own fields, then the given ones. A key matches a
    ' field named like it or ending in "$" & key, so "SigninBtn" finds "Signin1$SigninBtn".
    Public Function PostBack(ByVal ParamArray pairs As String()) As String
        ' The post starts from the current page's own fields, so hidden state fields go back with
        ' it.
        Dim fields As Dictionary(Of String, String) = FormFields()
        ' Keys and values alternate; with an odd count the last key is ignored.
        For i As Integer = 0 To pairs.Length - 2 Step 2
            ' Given values overwrite the page's values under the resolved field name.
            fields(FieldName(pairs(i))) = pairs(i + 1)
        Next
        Dim body As New StringBuilder()
        For Each f As KeyValuePair(Of String, String) In fields
            If body.Length > 0 Then body.Append("&")
            ' Keys and values are escaped with EscapeDataString and sent as a form-urlencoded
            ' body.
            body.Append(Uri.EscapeDataString(f.Key)).Append("=").Append(Uri.EscapeDataString(f.Value))
        Next
        ' The first form's action is used; without one the post goes back to the current Url.
        Dim action As Match = Regex.Match(Html, "<form[^>]*action=""([^""]*)""", RegexOptions.IgnoreCase)
        Dim target As String = Url
        If action.Success Then target = New Uri(New Uri(Url), WebUtility.HtmlDecode(action.Groups(1).Value)).ToString()
        ' A redirect after the post is followed as a GET, because Send drops the body after the
        ' first hop.
        Return Send(target, body.ToString(), True)
    End Function

    ' Fires a LinkButton or an AutoPostBack control (__doPostBack target) with the page's fields.
    Public Function PostEvent(ByVal control As String, ByVal argument As String, ByVal ParamArray pairs As String()) As String
        Dim all As New List(Of String)(pairs)
        ' These are added after the caller's pairs, so they win if a pair repeats them, and the
        ' target is resolved to the full control name.
        all.AddRange(New String() {"__EVENTTARGET", FieldName(control), "__EVENTARGUMENT", argument})
        Return PostBack(all.ToArray())
    End Function

    Public Function FieldName(ByVal key As String) As String
        ' Returns the first name equal to the key or ending in "$" & key, so "Grid" finds a name
        ' ending in "$Grid".
        For Each m As Match In Regex.Matches(Html, "name=""([^""]+)""")
            Dim name As String = WebUtility.HtmlDecode(m.Groups(1).Value)
            If name = key OrElse name.EndsWith("$" & key) Then Return name
        Next
        ' LinkButtons have no name attribute, so the target is looked for in __doPostBack calls,
        ' with either HTML-encoded (&#39;) or plain quotes. Only one group matches, so joining the
        ' two gives the name.
        Dim ev As Match = Regex.Match(Html, "__doPostBack\(&#39;([^&]*\$" & Regex.Escape(key) & ")&#39;|__doPostBack\('([^']*\$" & Regex.Escape(key) & ")'")
        If ev.Success Then Return ev.Groups(1).Value & ev.Groups(2).Value
        ' An unknown key is sent as it is.
        Return key
    End Function

    ' The fields a browser would send: inputs (not buttons, checked boxes only), selects, textareas.
    Public Function FormFields() As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim name As String = Attr(m.Value, "name"), type As String = Attr(m.Value, "type").ToLower()
            ' Unnamed inputs and button-like inputs are skipped.
            If name = "" OrElse type = "submit" OrElse type = "button" OrElse type = "image" OrElse type = "file" Then Continue For
            ' Unchecked boxes and radios are not sent; in a radio group the last checked one wins.
            If (type = "checkbox" OrElse type = "radio") AndAlso Not Regex.IsMatch(m.Value, "\bchecked\b", RegexOptions.IgnoreCase) Then Continue For
            ' A checked checkbox without a value sends "on", as browsers do.
            fields(name) = If(type = "checkbox" AndAlso Attr(m.Value, "value") = "", "on", Attr(m.Value, "value"))
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b[^>]*>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim opts As MatchCollection = Regex.Matches(m.Groups(1).Value, "<option\b[^>]*>", RegexOptions.IgnoreCase)
            ' A select with no options sends nothing.
            If opts.Count = 0 Then Continue For
            ' The first option is used by default, and the last option marked selected replaces
            ' it.
            Dim chosen As String = opts(0).Value
            For Each o As Match In opts
                If Regex.IsMatch(o.Value, "\bselected\b", RegexOptions.IgnoreCase) Then chosen = o.Value
            Next
            fields(Attr(m.Value, "name")) = Attr(chosen, "value")
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' Leading CR and LF are trimmed because browsers drop the line break after the opening
            ' textarea tag.
            fields(Attr(m.Value, "name")) = WebUtility.HtmlDecode(m.Groups(2).Value.TrimStart(ChrW(13), ChrW(10)))
        Next
        Return fields
    End Function

    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        ' Only double-quoted values are read; a missing or single-quoted attribute gives "".
        Dim m As Match = Regex.Match(tag, "\b" & name & "=""([^""]*)""", RegexOptions.IgnoreCase)
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), "")
    End Function

    ''' <summary>
    ''' Makes at most ten requests, one per redirect hop, leaving Status, Location, Html and Url
    ''' from the last one.
    ''' </summary>
    Public Function Send(ByVal address As String, ByVal body As String, ByVal follow As Boolean, Optional ByVal contentType As String = "application/x-www-form-urlencoded", Optional ByVal headers As Dictionary(Of String, String) = Nothing) As String
        For hop As Integer = 0 To 9
            Dim request As HttpWebRequest = CType(WebRequest.Create(address), HttpWebRequest)
            request.CookieContainer = Cookies
            ' Redirects are handled by the loop so that Status and Location reflect each hop.
            request.AllowAutoRedirect = False
            request.Timeout = 120000
            If headers IsNot Nothing Then
                For Each h As KeyValuePair(Of String, String) In headers
                    request.Headers(h.Key) = h.Value
                Next
            End If
            ' A request is a POST only when a body is given; later hops use GET because the body
            ' is cleared.
            If body IsNot Nothing Then
                request.Method = "POST"
                request.ContentType = contentType
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
                Using s As Stream = request.GetRequestStream()
                    s.Write(bytes, 0, bytes.Length)
                End Using
            End If
            Dim response As HttpWebResponse
            Try
                response = CType(request.GetResponse(), HttpWebResponse)
            Catch ex As WebException When ex.Response IsNot Nothing
                response = CType(ex.Response, HttpWebResponse)
            End Try
            Status = CInt(response.StatusCode)
            Location = If(response.Headers("Location"), "")
            Using reader As New StreamReader(response.GetResponseStream())
                Html = reader.ReadToEnd()
            End Using
            response.Close()
            Url = address
            ' The loop stops when redirects are not wanted, the status is outside 300–399, or
            ' there is no Location; a 302 with a Location goes round again.
            If Not follow OrElse Status < 300 OrElse Status >= 400 OrElse Location = "" Then Return Html
            ' A relative Location is resolved against the address just requested.
            address = New Uri(New Uri(address), Location).ToString()
            body = Nothing
        Next
        ' Reached only after ten hops, returning the tenth response.
        Return Html
    End Function

    ' Signs up a new trial user through the home page's sign-up form.
    Public Function SignUp(ByVal name As String, ByVal email As String, ByVal password As String) As String
        ' The page is loaded first so PostBack has its form and fields.
        GetPage(Admin & "desktopDefault.aspx")
        Return PostBack("SignupName", name, "SignupEmail", email, "SignupPassword", password, "SignupBtn", "Sign up")
    End Function

    ' Signs in on the admin site.
    Public Shared Function SignedIn(ByVal email As String, ByVal password As String) As Browser
        Dim b As New Browser()
        b.GetPage(Admin & "desktopDefault.aspx")
        ' Each key is resolved by suffix, for example "SigninBtn" to "Signin1$SigninBtn"; the
        ' Browser is returned with its session cookies.
        b.PostBack("email", email, "password", password, "SigninBtn", "Sign in")
        Return b
    End Function
End Class

Public Class Mailbox
    ' The newest message to the address, waiting up to 20 seconds for it.
    Public Shared Function Latest(ByVal toAddress As String) As MimeKit.MimeMessage
        Dim folder As String = Path.Combine(If(Environment.GetEnvironmentVariable("SPREAD_RUN"), "/tmp/spread-run"), "mail", "new")
        ' 41 tries with 500 ms sleeps between them gives about 20 seconds.
        For i As Integer = 0 To 40
            If Directory.Exists(folder) Then
                Dim found As MimeKit.MimeMessage = Nothing, foundTime As Date = Date.MinValue
                For Each f As String In Directory.GetFiles(folder)
                    Dim m As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(f)
                    ' Matches the To list by case-insensitive substring and keeps the file with
                    ' the latest write time; with >=, a later file of equal time replaces an
                    ' earlier one.
                    If m.To.ToString().ToLower().Contains(toAddress.ToLower()) AndAlso File.GetLastWriteTime(f) >= foundTime Then
                        found = m
                        foundTime = File.GetLastWriteTime(f)
                    End If
                Next
                If found IsNot Nothing Then Return found
            End If
            Threading.Thread.Sleep(500)
        Next
        ' Returns Nothing once the time runs out.
        Return Nothing
    End Function

    Public Shared Function Link(ByVal message As MimeKit.MimeMessage, ByVal part As String) As String
        ' The HTML body is preferred; the text body is searched only when there is no HTML body,
        ' and it matches only if it contains href attributes.
        Dim m As Match = Regex.Match(If(message.HtmlBody, message.TextBody), "href=""([^""]*" & Regex.Escape(part) & "[^""]*)""", RegexOptions.IgnoreCase)
        ' When nothing matches, the failed group's Value is "", so the result is "".
        Return WebUtility.HtmlDecode(m.Groups(1).Value)
    End Function
End Class

Public Class Db
    Public Const ConnStr As String = "Data Source=127.0.0.1,1433;Initial Catalog=spread;User ID=spread;Password=spread"

    Public Shared Function Scalar(ByVal sql As String, ByVal ParamArray values As Object()) As Object
        Using conn As New SqlConnection(ConnStr)
            conn.Open()
            Dim cmd As New SqlCommand(sql, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' A unique e-mail address for one test.
    Public Shared Function NewEmail(ByVal prefix As String) As String
        ' Eight hex characters of a new GUID make the address unique for this test.
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8) & "@test.example.com"
    End Function
End Class
