Imports System.Web.UI

Partial Class AddCampaign
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

#Region "Properties"
    ''' <summary>
    ''' Gives typed access to the current request's profile; CType throws InvalidCastException if
    ''' the configured profile is not a DefaultProfile.
    ''' </summary>
    Protected ReadOnly Property Profile As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    ''' <summary>
    ''' Casts the running HttpApplication to the Global.asax type so its members can be reached
    ''' directly.
    ''' </summary>
    Protected ReadOnly Property ApplicationInstance As ASP.global_asax
        Get
            Return CType(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property
#End Region

End Class
