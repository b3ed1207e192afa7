Option Strict On
Option Explicit On

Partial Public Class DesktopModules_Spread_CampaignTracking_Sent

    '''<summary>
    '''lbSort control.
    '''</summary>
    Protected WithEvents lbSort As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbRow control.
    '''</summary>
    Protected WithEvents lbRow As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbReferer control.
    '''</summary>
    Protected WithEvents lbReferer As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''gvSubscriber control.
    '''</summary>
    Protected WithEvents gvSubscriber As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''ddlRecord control.
    '''</summary>
    Protected WithEvents ddlRecord As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''bPrevious control.
    '''</summary>
    Protected WithEvents bPrevious As Global.System.Web.UI.WebControls.Button
End Class
