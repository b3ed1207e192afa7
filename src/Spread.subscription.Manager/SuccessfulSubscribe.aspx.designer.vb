Option Strict On
Option Explicit On


Partial Public Class DesktopModules_Spread_SuccessfulSubscribe

    '''<summary>
    '''metaRedirect control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents metaRedirect As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''hlLogo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hlLogo As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lbType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbType As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''pSubscribe control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pSubscribe As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pConfirm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pConfirm As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''hlRedirect control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hlRedirect As Global.System.Web.UI.WebControls.HyperLink
End Class
