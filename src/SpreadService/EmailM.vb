''' <summary>
''' Builds and sends the HTML email that asks a subscriber to confirm. sendConfirmEmail looks up the
''' owning user through userM and fills the subject and the template files named in appSettings with
''' the owner's or company's name, a ConfirmOptIn link and an Unsubscribe link, then hands the text
''' to intSendEmail. intSendEmail sends it from the owner's address through the SMTP server set in
''' appSettings. strGetFileContent returns an empty string for a missing file, so a wrong template
''' path leaves that part of the mail blank instead of failing. Template paths are resolved under
''' the current request's application folder, so sendConfirmEmail needs an HttpContext.
''' </summary>
Public Class emailM
    Friend Shared Sub sendConfirmEmail(ByVal intUserID As Integer, ByVal intSubscriberID As Integer, ByVal strEmail As String)
        Dim strCompanyName, strOwnerEmail, strOWnerName As String
        strCompanyName = ""
        strOwnerEmail = ""
        strOWnerName = ""
        ' Both IDs are scaled and written in hex for the confirmation link. For example, user 10
        ' gives Hex(70) = "46" and subscriber 5 gives Hex(15) = "F", so decoding a and b means
        ' dividing by 7 and 3. A user ID above 306783378 overflows the multiplication.
        Dim strUserID As String = Hex(intUserID * 7)
        Dim strSubID As String = Hex(intSubscriberID * 3)
        Dim strSubject As String = "Please confirm subscrption to [Name]'s newsletter[Company]! (Action required)"
        Dim strContent As String = strGetFileContent(System.Web.HttpContext.Current.Request.PhysicalApplicationPath & System.Configuration.ConfigurationManager.AppSettings.Item("SpreadConfirmEmail").ToString())
        Dim strFooter As String = strGetFileContent(System.Web.HttpContext.Current.Request.PhysicalApplicationPath & System.Configuration.ConfigurationManager.AppSettings.Item("SpreadEmailFooterAdmin").ToString())

        Dim strConfirmationLink As String = "http://" & System.Configuration.ConfigurationManager.AppSettings.Item("subscriptionSite").ToString() & "ConfirmOptIn.aspx?a=" & strUserID & "&b=" & strSubID
        Dim strUnsubscribeLink As String = "http://" & System.Configuration.ConfigurationManager.AppSettings.Item("subscriptionSite").ToString() & "Unsubscribe.aspx"
        Dim dt As DataTable

        Try
            ' With several user rows, the last one wins. With none, the owner email stays empty
            ' and creating the From address in intSendEmail throws.
            dt = userM.dsGetUser(intUserID).Tables(0)
            Dim row As DataRow

            For Each row In dt.Rows
                If row("company_name") IsNot DBNull.Value Then
                    strCompanyName = row.Item("company_name")
                End If

                strOwnerEmail = row.Item("Email")

                strOWnerName = row.Item("Name")
            Next

            strSubject = strSubject.Replace("[Name]", strOWnerName)
            strSubject = strSubject.Replace("[Company]", IIf(strCompanyName = "", "", " of " & strCompanyName))

            Dim sbc As New System.Text.StringBuilder()
            With sbc
                .AppendLine(strContent)
                .AppendLine(strFooter)
                .Replace("[url]", strConfirmationLink)
                If strCompanyName <> "" Then
                    .Replace("[Name]", strCompanyName)
                Else
                    .Replace("[Name]", strOWnerName)
                End If
                ' In the Unsubscribe link the IDs appear in decimal, unlike the hex-encoded
                ' confirmation link; {2} is the subscriber and {1} the user.
                .Replace("[UNSUBSCRIBE]", String.Format("<a href=""{0}?sub={2}&user={1}&campid=-1&type=c"">Unsubscribe</a>", strUnsubscribeLink, intUserID, intSubscriberID))
            End With


            intSendEmail(strOWnerName, strOwnerEmail, strEmail, strSubject, sbc.ToString, intUserID)


        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Friend Shared Sub intSendEmail(ByVal strFromName As String, ByVal strMailFrom As String, ByVal strMailTo As String, ByVal strSubject As String, ByVal strBody As String, ByVal userID As Integer)
        'Send Email
        Dim MailFrom As New System.Net.Mail.MailAddress(strMailFrom, strFromName, System.Text.Encoding.UTF8)
        Dim MailTo As New System.Net.Mail.MailAddress(strMailTo)
        Dim reply As New System.Net.Mail.MailMessage(MailFrom, MailTo)
        Dim returnPath As String = System.Configuration.ConfigurationManager.AppSettings.Item("Return-Path")
        ' The user ID is put just before the @, so for user 42 the local part gains the suffix 42.
        ' A setting without an @ makes IndexOf return -1 and Insert throw.
        returnPath = returnPath.Insert(returnPath.IndexOf("@"), userID)
        reply.Sender = New System.Net.Mail.MailAddress(returnPath)

        reply.Body = strBody
        reply.BodyEncoding = System.Text.Encoding.UTF8
        reply.IsBodyHtml = True
        reply.Subject = strSubject
        reply.SubjectEncoding = System.Text.Encoding.UTF8

        Dim host, username, password As String
        Dim port As Integer
        host = System.Configuration.ConfigurationManager.AppSettings.Item("SMTPServer").ToString()
        username = System.Configuration.ConfigurationManager.AppSettings.Item("SMTPUser")
        password = System.Configuration.ConfigurationManager.AppSettings.Item("SMTPPassword")
        ' The port string is converted implicitly, so a non-numeric setting throws
        ' InvalidCastException.
        port = System.Configuration.ConfigurationManager.AppSettings.Item("SMTPPort")

        Dim smtpData As New System.Net.Mail.SmtpClient(host)
        smtpData.Credentials = New System.Net.NetworkCredential(username, _
                                                                                password)
        smtpData.Port = port
        smtpData.Send(reply)
    End Sub

    Friend Shared Function strGetFileContent(ByVal strPhyicalPath As String) As String
        Dim objReader As System.IO.StreamReader
        Dim strFileContent As String = ""

        If System.IO.File.Exists(strPhyicalPath) Then
            objReader = New System.IO.StreamReader(strPhyicalPath)
            strFileContent = objReader.ReadToEnd()
            objReader.Close()
        End If
        Return strFileContent
    End Function

End Class
