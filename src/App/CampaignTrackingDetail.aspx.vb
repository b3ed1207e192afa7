Partial Class DesktopModules_Spread_CampaignTrackingDetail
    Inherits System.Web.UI.Page

End Class
