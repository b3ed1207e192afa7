Imports System.text
Imports System.Web.HttpContext
Imports System.Configuration
Imports Spread.Util
Imports Spread.Data
Imports System.Net.Mail
Namespace Manager
''' <summary>
''' Contains logic to manipulate emails.
''' </summary>
Public Class EmailM

    ''' <summary>
    ''' Doubles as the success return of intSendEmail and as the value that SMTPAuthenticate must
    ''' equal for credentials to be set.
    ''' </summary>
    Const intActive As Integer = 1
    Const intTrial As Integer = 4
    ''' <summary>
    ''' Failure return of intSendEmail. Callers see only this or intActive.
    ''' </summary>
    Const intError As Integer = -1
    Const intDeleted As Integer = 0
    Const intSent As Integer = 1
    Const intDraft As Integer = 2
    Const intPause As Integer = 3
    Const intSending As Integer = 4
    Const intWaiting As Integer = 5

    ''' <summary>
    ''' Send an email with the content given
    ''' </summary>
    ''' <param name="strFromName"></param>
    ''' <param name="strMailFrom"></param>
    ''' <param name="strMailTo"></param>
    ''' <param name="strSubject"></param>
    ''' <param name="strBody"></param>
    ''' <returns></returns>
    ''' <remark>intSendEmail</remark>
    Public Shared Function intSendEmail(ByVal strFromName As String, ByVal strMailFrom As String, ByVal strMailTo As String, ByVal strSubject As String, ByVal strBody As String) As Integer
        ' Any failure here is logged and returned as intError rather than thrown, including a
        ' malformed address in the MailAddress constructor, a missing or non-numeric SMTPPort, and
        ' SMTP errors.
        Try
            Dim fromaddr As New MailAddress(strMailFrom, strFromName)
            Dim toaddr As New MailAddress(strMailTo)
            Dim mailMsg As MailMessage = New MailMessage(fromaddr, toaddr)
            mailMsg.Body = strBody
            mailMsg.Subject = strSubject

            ' Bodies built by verifyEmail and passwordEmail are HTML, so this flag is needed for
            ' them to render.
            mailMsg.IsBodyHtml = True
            Dim SMTPServer As String = ConfigurationManager.AppSettings("SMTPServer")
            Dim SMTPUser As String = ConfigurationManager.AppSettings("SMTPUser")
            Dim SMTPPassword As String = ConfigurationManager.AppSettings("SMTPPassword")
            ' Set SMTP Email ServerPort
            Dim SMTPPort As Integer = ConfigurationManager.AppSettings("SMTPPort")

            Dim SmtpClient As New SmtpClient(SMTPServer)

            ' Credentials are attached only when SMTPAuthenticate exists and compares equal to 1.
            ' Otherwise the client sends without setting them.
            If ConfigurationManager.AppSettings("SMTPAuthenticate") Is Nothing = False Then
                If ConfigurationManager.AppSettings("SMTPAuthenticate") = intActive Then
                    SmtpClient.Credentials = New System.Net.NetworkCredential(SMTPUser, SMTPPassword)
                End If
            End If

            SmtpClient.Port = SMTPPort

            SmtpClient.Send(mailMsg)

        Catch ex As Exception
            ' Writes to the Windows event log under the source "Spread Web".
            EventLog.WriteEntry("Spread Web", "intSendEmail: " & ex.Message() & vbCrLf & ex.StackTrace(), EventLogEntryType.Error)
            Return intError
        End Try

        Return intActive

    End Function

    ''' <summary>
    ''' Send verification email when user sign up or request for a verification email
    ''' </summary>
    ''' <param name="strName"></param>
    ''' <param name="strEmail"></param>
    ''' <param name="intUserID"></param>
    ''' <remark>verifyEmail</remark>
    Public Shared Sub verifyEmail(ByVal intUserID As Integer, ByVal strEmail As String, ByVal strName As String)
        ' hash1 is the hex of the user ID times 7, so user 10 gives 70, written "46". hash2 hexes
        ' each character code, adding 9 at even positions and subtracting 9 at odd ones. For "ab",
        ' 97+9=106 gives "6A" and 98-9=89 gives "59", which makes "6A59".
        Const THING_TO_ADD As Integer = 9
        Const SIZE_OF_HASH1 As Integer = 7
        Const verifyUrl As String = "VerifyAccount.aspx"
        Dim appPath As String = "http://" & Current.Request.Url.Host & IIf(Current.Request.ApplicationPath = "/", "/", Current.Request.ApplicationPath & "/").ToString().Trim()
        Dim strEmailCode As New StringBuilder()
        Dim hash1 As String = Hex(intUserID * SIZE_OF_HASH1)
        Dim i As Object
        Dim hash2 As String = ""
        Dim strEmailArray As Char() = CType(strEmail, Char())
        For i = 0 To strEmailArray.Length - 1
            If i Mod 2 = 0 Then
                hash2 += Hex(Asc(strEmailArray(i)) + THING_TO_ADD)
            Else
                hash2 += Hex(Asc(strEmailArray(i)) - THING_TO_ADD)
            End If
        Next

        With strEmailCode
            .Append("<html>" & System.Environment.NewLine)
            .Append("<head></head>" & System.Environment.NewLine)
            .Append("<body>" & System.Environment.NewLine)
            .Append("Dear " & strName & System.Environment.NewLine)
            .Append("<p>Thank you for using <b>Reasonable Spread</b>. Please click ")
            ' Unlike the password link, this link also carries the plain address as email.
            .Append("<a href=""" & appPath & verifyUrl & "?a=" & hash1 & "&b=" & hash2 & "&email=" & strEmail & """>here</a> ")
            .Append("to verify your email.</p>")
            .Append("Yours Sincerely,<br>")
            .Append("<a href=""" & appPath & """ target=_blank>Reasonable Spread</a>" & System.Environment.NewLine)
            .Append("</body>" & System.Environment.NewLine)
            .Append("</html>")
        End With

        ' The SMTPUser setting doubles as the sender address. The result of intSendEmail is
        ' ignored, so a failed send is not reported to the caller.
        intSendEmail("Reasonable Spread", ConfigurationManager.AppSettings("SMTPUser"), strEmail, "Spread: Welcome and Verify your email", strEmailCode.toString)

    End Sub

    ''' <summary>
    ''' send an email with a url for renewing password
    ''' </summary>
    ''' <param name="strEmail"></param>
    ''' <param name="strName"></param>
    ''' <param name="intUserID"></param>
    ''' <remark>passwordEmail</remark>
    Public Shared Sub passwordEmail(ByVal intUserID As Integer, ByVal strEmail As String, ByVal strName As String)
        ' a and b are derived exactly as in verifyEmail. RenewPassword must undo the same scheme.
        Const THING_TO_ADD As Integer = 9
        Const SIZE_OF_HASH1 As Integer = 7
        Const passwordUrl As String = "admin/RenewPassword.aspx"
        Dim appPath As String = "http://" & Current.Request.Url.Host & IIf(Current.Request.ApplicationPath = "/", "/", Current.Request.ApplicationPath & "/").ToString().Trim()
        Dim strEmailCode As New StringBuilder
        Dim hash1 As String = Hex(intUserID * SIZE_OF_HASH1)
        Dim i As Object
        Dim hash2 As String = ""
        Dim strEmailArray As Char() = CType(strEmail, Char())
        For i = 0 To strEmailArray.Length - 1
            If i Mod 2 = 0 Then
                hash2 += Hex(Asc(strEmailArray(i)) + THING_TO_ADD)
            Else
                hash2 += Hex(Asc(strEmailArray(i)) - THING_TO_ADD)
            End If
        Next

        With strEmailCode
            .Append("<html>" & System.Environment.NewLine)
            .Append("<head></head>" & System.Environment.NewLine)
            .Append("<body>" & System.Environment.NewLine)
            .Append("Dear " & strName & System.Environment.NewLine)
            .Append("<p>This email is sent by <b>Reasonable Spread</b> upon your request of password renewal.<br>")
            .Append("If not, just ignore this email and nothing will happen.</p>")
            .Append("<p>Please click ")
            .Append("<a href=""" & appPath & passwordUrl & "?a=" & hash1 & "&b=" & hash2 & """>here</a> ")
            .Append("to renew your password.</p>")
            .Append("Yours Sincerely,<br>")
            .Append("<a href=""" & appPath & """ target=_blank>Reasonable Spread</a>" & System.Environment.NewLine)
            .Append("</body>" & System.Environment.NewLine)
            .Append("</html>")
        End With

        intSendEmail("Reasonable Spread", ConfigurationManager.AppSettings("SMTPUser").ToString, strEmail, "Spread: Renew your password.", strEmailCode.toString)
    End Sub
    ''' <summary>
    ''' check if an email is well formed
    ''' </summary>
    ''' <param name="strEmail"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsValidEmail(ByVal strEmail As String) As Boolean

        Return System.Text.RegularExpressions.Regex.IsMatch(strEmail, "^([0-9a-zA-Z]([-.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$")

    End Function

End Class
End Namespace
