' On first load, shows a preview image from the configured template folder, chosen by the tempID
' and Preview query values.
Imports System.Web.SessionState

Partial Public Class admin_Spread_ViewImage
    Inherits System.Web.UI.Page
    Implements IRequiresSessionState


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

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsPostBack = False Then
            ' Both query values must be present and non-empty, or the image keeps its markup
            ' default.
            If Not Request.QueryString("tempID") Is Nothing And Request.QueryString("tempID") <> "" Then
                If Not Request.QueryString("Preview") Is Nothing And Request.QueryString("Preview") <> "" Then
                    ' No separator is added after the setting, so Template "Templates/", tempID
                    ' "7" and Preview "a.jpg" give "~/Templates/7/a.jpg".
                    ImgPreview.ImageUrl = "~/" + System.Configuration.ConfigurationManager.AppSettings("Template").ToString + Request.QueryString("tempID") + "/" + Request.QueryString("Preview")
                End If
            End If
        End If
    End Sub

End Class
