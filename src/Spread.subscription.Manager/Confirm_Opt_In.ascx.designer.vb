Option Strict On
Option Explicit On


Partial Public Class DesktopModules_Spread_Confirm_Opt_In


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
    '''lbEnquiry control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbEnquiry As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''hlEmail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hlEmail As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''hlRedirect control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hlRedirect As Global.System.Web.UI.WebControls.HyperLink
End Class
