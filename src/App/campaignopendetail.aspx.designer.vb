Option Strict On
Option Explicit On

Partial Public Class DesktopModules_Spread_CampaignOpenDetail

    '''<summary>
    '''RawReportNav1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RawReportNav1 As Global.DesktopModules_Spread_RawReportNav

    '''<summary>
    '''CampaignOpen_Detail1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CampaignOpen_Detail1 As Global.DesktopModules_Spread_CampaignOpen_Detail
End Class
