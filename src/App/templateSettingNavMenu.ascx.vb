' The menu between the template admin pages; its links are in the markup.
Partial Public Class admin_Spread_templateSettingNavMenu
    Inherits System.Web.UI.UserControl

    Protected WithEvents hlTemplates As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlNewTemplate As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlCategories As Global.System.Web.UI.WebControls.HyperLink

End Class
