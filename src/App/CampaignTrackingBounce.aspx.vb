Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls


Partial Class DesktopModules_Spread_CampaignTrackingBounce
    Inherits System.Web.UI.Page

End Class
