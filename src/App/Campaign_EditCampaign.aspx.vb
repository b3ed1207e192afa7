''' <summary>
''' ASP.NET page class whose only member is one wizard control field.
''' </summary>
Public Class Campaign_EditCampaign
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' WithEvents allows Handles clauses to bind this control's events.
    ''' </summary>
    Protected WithEvents EditCampaign_Wizard1 As DesktopModules_Spread_EditCampaign_Wizard

End Class
