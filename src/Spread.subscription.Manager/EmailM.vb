Imports Spread.Data
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Net.Mail
Imports Spread
Imports System.Net
Imports System
Imports System.Configuration
Imports System.IO
Imports System.Web
''' <summary>
''' Shared mail helpers: intSendEmail sends through the SMTP server named in configuration, and the
''' two Subs build a body from a template file plus footer, fill placeholders from the user's row
''' and pass it to intSendEmail.
''' </summary>
Public Class EmailM


    Const intActive As Integer = 1
    Const intTrial As Integer = 4



    ''' <summary>
    ''' intError doubles as the failure result of intSendEmail, which returns 1 on success.
    ''' </summary>
    Const intError As Integer = -1
    Const intDeleted As Integer = 0
    Const intSent As Integer = 1
    Const intDraft As Integer = 2
    Const intPause As Integer = 3
    Const intSending As Integer = 4
    Const intWaiting As Integer = 5





    ''' <summary>
    ''' Sends one UTF-8 HTML mail. Any exception, such as a bad address, a missing setting or an
    ''' SMTP failure, is caught and turned into -1, so callers learn of failure only from the
    ''' result.
    ''' </summary>
    Public Shared Function intSendEmail(ByVal strFromName As String, ByVal strMailFrom As String, ByVal strMailTo As String, _
            ByVal strSubject As String, ByVal strBody As String, ByVal userID As Integer) As Integer


        Try


            Dim eFrom As MailAddress
            Dim eTo As MailAddress
            Dim msg As MailMessage

            eFrom = New MailAddress(strMailFrom, strFromName, System.Text.Encoding.UTF8)
            eTo = New MailAddress(strMailTo)

            msg = New MailMessage(eFrom, eTo)
            Dim strReturnPath As String
            strReturnPath = ConfigurationManager.AppSettings("Return-Path")
            ' The user ID goes just before the @ of the configured Return-Path, so for user 42 the
            ' local part gains the suffix 42. A value without @ makes IndexOf return -1, Insert
            ' throws, and the result is -1.
            strReturnPath = strReturnPath.Insert(strReturnPath.IndexOf("@"), CStr(userID))
            msg.Sender = New MailAddress(strReturnPath)


            msg.Body = strBody
            msg.BodyEncoding = System.Text.Encoding.UTF8
            msg.IsBodyHtml = True
            msg.Subject = strSubject
            msg.SubjectEncoding = System.Text.Encoding.UTF8


            Dim strMailServer As String
            Dim strSmtpUser As String
            Dim strSmtpPwd As String
            Dim intSmtpPort As Integer

            strMailServer = ConfigurationManager.AppSettings("SMTPServer").ToString()
            strSmtpUser = ConfigurationManager.AppSettings("SMTPUser")
            strSmtpPwd = ConfigurationManager.AppSettings("SMTPPassword")
            ' A missing setting makes CInt give 0, and setting Port to 0 throws, which also ends
            ' in -1.
            intSmtpPort = CInt(ConfigurationManager.AppSettings("SMTPPort"))

            Dim sc As New SmtpClient(strMailServer)

            sc.Credentials = New NetworkCredential(strSmtpUser, strSmtpPwd)
            sc.Port = intSmtpPort


            sc.Send(msg)

        Catch ex As Exception

            Return intError

        End Try

        Return 1

    End Function
    Shared Function IsValidEmail(ByVal strEmail As String) As Boolean
        ' Anchored pattern: the local part and each domain label start and end with a letter or
        ' digit, with hyphens, dots or word characters between, and the last label is 2 to 9
        ' letters; characters such as + are rejected.
        Return Regex.IsMatch(strEmail, "^([0-9a-zA-Z]([-.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$")

    End Function

    ''' <summary>
    ''' Returns an empty string when the file does not exist, otherwise the whole file.
    ''' </summary>
    Shared Function strGetFileContent(ByVal strPhyicalPath As String) As String
        Dim strContent As String = ""
        If File.Exists(strPhyicalPath) Then
            Dim objReader As StreamReader
            objReader = New StreamReader(strPhyicalPath)
            strContent = objReader.ReadToEnd()
            objReader.Close()

        End If
        Return strContent
    End Function

    ''' <summary>
    ''' The body is the template file followed by the admin footer. The sender comes from the user's
    ''' row (the last row if several), and both [Name] in the body and the subject's ending use the
    ''' company name when present, else the user's Name.
    ''' </summary>
    Public Shared Sub sendThankYouEmail(ByVal intUserID As Integer, ByVal strEmail As String)
        '    - [UNSUBSCRIBE] - To be replaced with the link to the Unsubscribe page 
        '    - [VERIFY] - To be replaced with the trial period verification link 
        '    - [NAME] - Name of the subscriber (posted at the time of subscription) To be replaced with the name of the subscriber. 

        Dim strCompany As String = ""
        Dim strSender As String = ""
        Dim strSenderEmail As String = ""
        Dim strSubject As String = "Thank you for your subscription to "

        Dim strBody As String = strGetFileContent(HttpContext.Current.Request.PhysicalApplicationPath & ConfigurationManager.AppSettings("SpreadThankYouEmail").ToString())

        Dim strFooter As String = strGetFileContent(HttpContext.Current.Request.PhysicalApplicationPath & ConfigurationManager.AppSettings("SpreadEmailFooterAdmin").ToString())
        ' The subscriptionSite setting is joined directly to the page name, so it must end with a
        ' slash.
        Dim strUnsubscribeUrl As String = "http://" & ConfigurationManager.AppSettings("subscriptionSite") & "Unsubscribe.aspx"

        Try

            Dim dt As DataTable
            dt = UserM.dsGetUser(intUserID).Tables(0)

            For Each dr As DataRow In dt.Rows
                ' A NULL company leaves strCompany empty, which selects the user's Name below.
                If Not dr("company_name") Is DBNull.Value Then
                    strCompany = dr("company_name")

                End If

                strSenderEmail = dr("Email")

                strSender = dr("Name")
            Next
            Dim sBuilderBody As New Text.StringBuilder

            With sBuilderBody
                .AppendLine(strBody)
                .AppendLine(strFooter)

                If strCompany <> "" Then
                    .Replace("[Name]", strCompany)
                    strSubject = strSubject & strCompany & "!"
                Else
                    .Replace("[Name]", strSender)
                    strSubject = strSubject & strSender & "!"
                End If


                ' Here sub is the value SubscriberDB.intCheckSubscriberExist returns for this user
                ' and e-mail, and campid is -1.
                .Replace("[UNSUBSCRIBE]", _
                String.Format("<a href=""{0}?sub={2}&user={1}&campid=-1&type=c"">Unsubscribe</a>", _
                strUnsubscribeUrl, intUserID, SubscriberDB.intCheckSubscriberExist(intUserID, strEmail)))


            End With

            ' The -1 that intSendEmail may return is not passed on, while any exception raised
            ' while building the mail is rethrown.
            intSendEmail(strSender, strSenderEmail, strEmail, strSubject, sBuilderBody.ToString, intUserID)


        Catch ex As Exception
            Throw ex

        End Try

    End Sub

    Public Shared Sub sendConfirmEmail(ByVal intUserID As Integer, ByVal intSubscriberID As Integer, ByVal strEmail As String)
        '    - [UNSUBSCRIBE] - To be replaced with the link to the Unsubscribe page 
        '    - [VERIFY] - To be replaced with the trial period verification link 
        '    - [NAME] - Name of the subscriber (posted at the time of subscription) To be replaced with the name of the subscriber. 

        Dim strCompany As String = ""
        Dim strSender As String = ""
        Dim strSenderEmail As String = ""
        ' The link carries both IDs scaled and in hex: user 10 gives 7 times 10 = 70, written 46;
        ' subscriber 5 gives 15, written F.
        Dim strecHuserId As String = Hex(intUserID * 7)
        Dim strechr As String = Hex(intSubscriberID * 3)

        Dim strSubject As String = "Please confirm subscrption to [Name]'s newsletter[Company]! (Action required)"

        Dim strBody As String = strGetFileContent(HttpContext.Current.Request.PhysicalApplicationPath & ConfigurationManager.AppSettings("SpreadConfirmEmail").ToString())

        Dim strFooter As String = strGetFileContent(HttpContext.Current.Request.PhysicalApplicationPath & ConfigurationManager.AppSettings("SpreadEmailFooterAdmin").ToString())
        Dim strUrl As String = "http://" & ConfigurationManager.AppSettings("subscriptionSite") & "ConfirmOptIn.aspx?a=" & strecHuserId & "&b=" & strechr



        Dim strUnsubscribeUrl As String = "http://" & ConfigurationManager.AppSettings("subscriptionSite") & "Unsubscribe.aspx"

        Try

            Dim dt As DataTable
            dt = UserM.dsGetUser(intUserID).Tables(0)

            For Each dr As DataRow In dt.Rows
                If Not dr("company_name") Is DBNull.Value Then
                    strCompany = dr("company_name")

                End If

                strSenderEmail = dr("Email")
                strSender = dr("Name")
            Next

            strSubject = strSubject.Replace("[Name]", strSender)
            ' The subject uses the user's Name and adds " of " plus the company only when there is
            ' one: for name N and company C it reads "...to N's newsletter of C!".
            strSubject = strSubject.Replace("[Company]", IIf(strCompany = "", "", " of " & strCompany))


            Dim sBuilderBody As New Text.StringBuilder

            With sBuilderBody
                .AppendLine(strBody)
                .AppendLine(strFooter)

                ' [url] in the template or footer becomes the confirm link built above.
                .Replace("[url]", strUrl)


                ' Unlike the subject, the body's [Name] prefers the company name.
                If strCompany <> "" Then
                    .Replace("[Name]", strCompany)

                Else
                    .Replace("[Name]", strSender)

                End If


                ' Here sub is the subscriber ID passed in.
                .Replace("[UNSUBSCRIBE]", _
                String.Format("<a href=""{0}?sub={2}&user={1}&campid=-1&type=c"">Unsubscribe</a>", _
                strUnsubscribeUrl, intUserID, intSubscriberID))


            End With

            intSendEmail(strSender, strSenderEmail, strEmail, strSubject, sBuilderBody.ToString, intUserID)


        Catch ex As Exception
            Throw ex

        End Try

    End Sub

End Class
