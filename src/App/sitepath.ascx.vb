' A user control holding a SiteMapPath, with the current request's profile and application
' instance exposed as strongly typed properties.
Imports System.Web.UI

Public Class DesktopModules_Spread_SitePath
    Inherits UserControl

    Protected WithEvents SiteMapPath1 As Global.System.Web.UI.WebControls.SiteMapPath

    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            ' The cast throws InvalidCastException when the request's profile is not a
            ' DefaultProfile.
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property
End Class
