Partial Class DesktopModules_Spread_ConfirmOptIn
    Inherits System.Web.UI.Page
End Class
