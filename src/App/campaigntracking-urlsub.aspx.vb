Imports System.Web.UI

Partial Class DesktopModules_Spread_CampaignTrackingURLSub
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

End Class
