Option Strict On
Option Explicit On


Public Class DesktopModules_Spread_UserOptionBanner
    Inherits System.Web.UI.UserControl

    '''<summary>
    '''hlinkInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hlinkInfo As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''hlinkPassword control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hlinkPassword As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''hlinkVerifyEmail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hlinkVerifyEmail As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''hlinkDoubleOptIn control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hlinkDoubleOptIn As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''hlinkSetting control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hlinkSetting As Global.System.Web.UI.WebControls.HyperLink
End Class
