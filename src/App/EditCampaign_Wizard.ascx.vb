''' <summary>
''' Declares three child user controls WithEvents so their events can be handled with Handles
''' clauses, and gives typed access to the current request's profile and application object.
''' </summary>
Public Class DesktopModules_Spread_EditCampaign_Wizard
    Inherits System.Web.UI.UserControl

    '''<summary>
    '''AddCampaign_Content1 control.
    '''</summary>
    Protected WithEvents AddCampaign_Content1 As Global.Spread.Web.AddCampaign_Content

    '''<summary>
    '''EditCampaign_Who1 control.
    '''</summary>
    Protected WithEvents EditCampaign_Who1 As Global.EditCampaign_Who

    '''<summary>
    '''AddCampaign_When1 control.
    '''</summary>
    Protected WithEvents AddCampaign_When1 As Global.Spread.Web.AddCampaign_When

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            ' CType throws InvalidCastException when the context profile is not a DefaultProfile.
            Return CType(Me.Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            ' The same kind of cast fails unless the running application object is of type
            ' global_asax.
            Return CType(Me.Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

End Class
