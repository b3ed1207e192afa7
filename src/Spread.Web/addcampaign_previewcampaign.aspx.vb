Imports Spread.Manager
Imports System.Text
Imports System.Data.SqlClient
Imports System.Math
Imports System.IO
Imports System.Configuration.ConfigurationManager
Imports System.Text.RegularExpressions

Public Class AddCampaign_PreviewCampaign
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Private _intUserID As Integer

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

    Private ReadOnly Property intUserID() As Integer
        Get
            Return UserM.intGetUserID(System.Web.HttpContext.Current.User.Identity.Name)
        End Get
    End Property

    ''' <summary>
    ''' Access needs either the Admins role or the role named by the Spreader_role setting; anyone
    ''' else is sent to the login page. The preview is built only on the first request and not again
    ''' on postbacks.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here

        If Not SpreadSecurity.IsInRole("Admins") And _
           Not SpreadSecurity.IsInRole(AppSettings("Spreader_role").ToString()) Then
            ' Ending the response after the redirect stops the rest of the page, including the
            ' preview, from running for an unauthorised user.
            System.Web.Security.FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If

        If Not IsPostBack Then
            PreviewCampaign()
        End If
    End Sub

    ''' <summary>
    ''' Returns the whole text of the file, or an empty string when the file does not exist, so a
    ''' missing footer file adds nothing to the preview.
    ''' </summary>
    Private Function strGetFileContent(ByVal strPhyicalPath As String) As String

        Dim strContent As String = ""

        If File.Exists(strPhyicalPath) Then

            Dim sReader As New System.IO.StreamReader(strPhyicalPath)
            strContent = sReader.ReadToEnd()
            sReader.Close()
        End If

        Return strContent

    End Function
    ''' <summary>
    ''' Builds an HTML preview from the campaign content held in session plus an optional footer,
    ''' fills merge placeholders with fixed sample values, and writes the result straight to the
    ''' response.
    ''' </summary>
    Private Sub PreviewCampaign()

        Dim sb As New StringBuilder
        Dim strEmailFooter As String = ""

        ' Only users in the Spreader role get a footer; an Admin outside that role sees an empty
        ' footer.
        If SpreadSecurity.IsInRole(AppSettings("Spreader_role").ToString()) Then

            ' Load email footer
            strEmailFooter = strGetFileContent(Request.ServerVariables("APPL_PHYSICAL_PATH") & AppSettings("SpreadEmailFooter").ToString())

            ' Replace logo path
            Dim strLogoFile As String = Request.PhysicalApplicationPath & AppSettings("SpreaderFiles") & intUserID & "\logo.jpg"
            If File.Exists(strLogoFile) Then
                strEmailFooter = Regex.Replace(strEmailFooter, "src=""[^""]*?""", String.Format("src=""http://{0}{1}{2}/logo.jpg""", System.Web.HttpContext.Current.Request.Url.Host & IIf(System.Web.HttpContext.Current.Request.ApplicationPath = "/", "", System.Web.HttpContext.Current.Request.ApplicationPath & "/"), AppSettings("SpreaderFiles"), intUserID))
            End If

        End If


        ' Load campaign content
        With sb
            ' Placeholder replacement below runs over the whole builder, so tokens in both the
            ' content and the footer are substituted.
            .Append("<p>" & Session("CampaignContent") & "</p>")
            .AppendLine("<p>" & strEmailFooter & "</p>")

            ' When no campaign email is in session, [EMAIL_FROM] stays in the output unchanged.
            If Session("CampaignEmail") IsNot Nothing AndAlso Session("CampaignEmail").ToString() <> "" Then
                .Replace("[EMAIL_FROM]", Session("CampaignEmail").ToString())
            End If

            ' The two configured marker strings are turned back into opening and closing style
            ' tags.
            .Replace(AppSettings("SpreadPlaceHolder1").ToString(), "<style>")
            .Replace(AppSettings("SpreadPlaceHolder2").ToString(), "</style>")

            With sb
                ' Fixed sample values let the preview show every merge field filled in.
                .Replace("[EMAIL]", "alex.sample@example.com")
                .Replace("[FIRSTNAME]", "Alex")
                .Replace("[MIDDLENAME]", "J.")
                .Replace("[LASTNAME]", "Sample")
                .Replace("[JOBTITLE]", "Marketing Director")
                .Replace("[COMPANY]", "Global Express Shipping")
                .Replace("[HOMEPHONE]", "+852 12345678")
                .Replace("[ADDRESS1]", "Suite 1, Global Express Shipping Building")
                .Replace("[ADDRESS2]", "Suite 2, Global Express Shipping Building")
                .Replace("[ADDRESS3]", "Suite 3, Global Express Shipping Building")
                .Replace("[CITY]", "Houston")
                .Replace("[STATE]", "TX")
                .Replace("[COUNTRY]", "United States")
                .Replace("[POSTALCODE]", "Postal Code")
                .Replace("[SUBPOSTALCODE]", "Sub Postal Code")
                .Replace("[CUSTOMFIELD1]", "Custom Field 1")
                .Replace("[CUSTOMFIELD2]", "Custom Field 2")
                .Replace("[CUSTOMFIELD3]", "Custom Field 3")

                ' If there is no signature in session, the [SIGNATURE] token is removed rather
                ' than shown.
                .Replace("[SIGNATURE]", CStr(Session("CampaignSignature")))
            End With

        End With

        Response.Write(sb.ToString())

    End Sub
End Class
