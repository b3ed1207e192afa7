Imports Microsoft.VisualBasic

Public Class Verify_Account
    Inherits System.Web.UI.UserControl

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return CType(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Verification runs only on the first request; a postback writes nothing.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            SuccessPage(AddEmail())
        End If
    End Sub


    ''' <summary>
    ''' Returns the verified address, or "" when the check value has odd length, the decoded text
    ''' differs, intVerifyEmail returns -1 or any exception occurs; SuccessPage treats "" as
    ''' failure.
    ''' </summary>
    Private Function AddEmail() As String
        Try
            ' Query value "a" is read as hex. Val can read a hex string as negative, so 65536 is
            ' added first, and assigning the division by 7 to an Integer rounds the quotient.
            Dim nUserID As Integer = Val("&h" & Request.QueryString("a"))

            If nUserID < 0 Then
                nUserID = nUserID + 65536
            End If
            nUserID = nUserID / 7
            Dim strEmail As String = Request.QueryString("email").Trim
            Dim chrCheck() As Char = Request.QueryString("b").Trim
            ' Value "b" must be whole hex pairs, because each pair becomes one character.
            If chrCheck.Length Mod 2 <> 0 Then
                Return ""
            End If
            Dim hex As String = ""
            Dim asc As Object = 0
            Dim i As Object
            For i = 0 To chrCheck.Length - 2 Step 2
                ' Since i steps by 2, the pairs alternate: the first, third and so on subtract 9,
                ' the others add 9. For example, "6E5C" gives 110-9=101 and 92+9=101, so the text
                ' is "ee".
                If i Mod 4 = 0 Then
                    asc = Val("&h" & chrCheck(i) & chrCheck(i + 1)) - 9
                    hex = hex & Chr(asc)
                Else
                    asc = Val("&h" & chrCheck(i) & chrCheck(i + 1)) + 9
                    hex = hex & Chr(asc)
                End If
            Next

            ' The decoded text must match the trimmed "email" parameter exactly.
            If hex = strEmail Then
                ' A result of -1 means the ID and address pair was not accepted.
                Dim nid As Integer = Spread.Manager.UserM.intVerifyEmail(nUserID, hex)
                If nid <> -1 Then
                    Return hex
                End If
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try

    End Function
    Private Sub SuccessPage(ByVal strEmail As String)
        If strEmail <> "" Then
            ' Builds the site root link, adding the application path and a trailing slash only
            ' when the application is not at "/".
            Dim strHTMLLink As String = "http://" & HttpContext.Current.Request.Url.Host & IIf(HttpContext.Current.Request.ApplicationPath = "/", "", HttpContext.Current.Request.ApplicationPath & "/").ToString
            Response.Write("<h1>Email Verification Successful!</h1>")
            ' The address is HTML-encoded because it comes from the query string.
            Response.Write("<p>You have verified the email: <b>" & Server.HtmlEncode(strEmail) & "</b> sucessfully.<br>")
            Response.Write("Please click <a href=""" & strHTMLLink & """><u>Reasonable Spread</u></a> to start spreading." & Environment.NewLine)
        Else
            Response.Write("<h1>Email Verification Failed!</h1>" & Environment.NewLine)
            Response.Write("<h3>For enquiry please contact <a href=""mailto:cs@vendor.example""><u>cs@vendor.example</u></a>.</h3>" & Environment.NewLine)
        End If
    End Sub
End Class
