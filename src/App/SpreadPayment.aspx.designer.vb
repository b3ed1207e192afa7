Partial Public Class DesktopModules_Spread_SpreadPayment

    '''<summary>
    '''lbSubscriber control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbSubscriber As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbMonth control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbMonth As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbChange control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbChange As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbPreviousPeak control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbPreviousPeak As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbLatestPeak control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbLatestPeak As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbUpDownGrade control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbUpDownGrade As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''HyperLink1 control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents HyperLink1 As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lbEmail control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbEmail As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''table_UpDownGrade control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents table_UpDownGrade As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''lbPayment control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbPayment As Global.System.Web.UI.WebControls.Label

End Class
