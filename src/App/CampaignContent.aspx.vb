Imports System.Data
Imports Spread.Manager

Public Class DesktopModules_Spread_CampaignContent
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If String.IsNullOrEmpty(Request.QueryString("campaign_id")) = False Then
            ' CInt throws on a non-numeric campaign_id; when the parameter is missing or empty,
            ' nothing is checked or written.
            Dim campaign_id As Integer = CInt(Request.QueryString("campaign_id"))
            If IsPostBack = False Then
                Dim dtCampaign As DataTable = EmailCampaignM.dsGetCampaign(campaign_id).Tables(0)
                ' An unknown campaign yields no rows, so the page writes nothing and does not
                ' redirect.
                If dtCampaign.Rows.Count > 0 Then
                    ' Only the signed-in owner of the campaign sees its content.
                    If CInt(dtCampaign.Rows(0)("user_id")) <> UserM.intGetUserID(User.Identity.Name) Then
                        Web.Security.FormsAuthentication.RedirectToLoginPage()
                        ' Ending the response here stops the request, so the content below is
                        ' never written for a non-owner.
                        Response.End()
                    End If
                    Response.Write(dtCampaign.Rows(0)("campaign_content"))
                End If
            End If
        End If
    End Sub
End Class
