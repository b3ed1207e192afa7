Option Strict On
Option Explicit On


Partial Public Class DesktopModules_Spread_CampaignTracking
    
    '''<summary>
    '''lbSort control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbSort As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lbRow control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbRow As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''gvTracking control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents gvTracking As Global.System.Web.UI.WebControls.GridView
    
    '''<summary>
    '''ddlRecord control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlRecord As Global.System.Web.UI.WebControls.DropDownList
End Class
