' On load, the page only checks access. It requires a signed-in user, looks up the campaign named
' by the "campid" request parameter, and sends the visitor to the login page unless that campaign
' exists and its user_id equals the current user's ID.
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports System.Web.Security

Public Class Campaign_Report_CampaignRawDetail
    Inherits System.Web.UI.Page

    Protected WithEvents RawReportNav1 As DesktopModules_Spread_RawReportNav

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return Context.Profile
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return Context.ApplicationInstance
        End Get
    End Property


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim user As System.Security.Principal.IIdentity = HttpContext.Current.User.Identity
        ' An empty identity name marks an anonymous request. Response.End stops the request there,
        ' so the lookups below never run for it.
        If user.Name Is Nothing Or user.Name = "" Then
            FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If

        ' This ID is used only in the ownership comparison below.
        Dim intUserID As Integer = Spread.Manager.UserM.intGetUserID(user.Name)

        Dim dsCampaignID As DataSet = Spread.Manager.EmailCampaignM.dsGetCampaign(Request.Params("campid"))

        ' A null result, no tables, or zero rows is handled like a campaign owned by someone else:
        ' the visitor is redirected to login.
        If Not dsCampaignID Is Nothing AndAlso dsCampaignID.Tables.Count > 0 AndAlso _
                dsCampaignID.Tables(0).Rows.Count > 0 Then
            'if this email doesn't belong to the current user, redirect to login page
            If dsCampaignID.Tables(0).Rows(0).Item("user_id") <> intUserID Then
                FormsAuthentication.RedirectToLoginPage()
                Response.End()
            End If
        Else
            FormsAuthentication.RedirectToLoginPage()
            Response.End()
        End If
    End Sub
End Class
