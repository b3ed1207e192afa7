' Page with read-write session access that holds two user controls as WithEvents fields, so their
' events can be handled.
Imports System.Web.SessionState

Partial Public Class admin_Spread_EditTemplate
    Inherits System.Web.UI.Page
    Implements IRequiresSessionState

    Protected WithEvents TemplateSettingNavMenu1 As admin_Spread_templateSettingNavMenu
    Protected WithEvents Edit_Template1 As admin_Spread_Edit_Template

End Class
