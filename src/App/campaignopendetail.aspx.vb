Partial Class DesktopModules_Spread_CampaignOpenDetail
    Inherits System.Web.UI.Page
End Class
