Option Strict On
Option Explicit On


Partial Public Class DesktopModules_Spread_CampaignTrackingDetail

    '''<summary>
    '''RawReportNav1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RawReportNav1 As Global.DesktopModules_Spread_RawReportNav

    '''<summary>
    '''CampaignTracking_Detail1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CampaignTracking_Detail1 As Global.DesktopModules_Spread_CampaignTracking_Detail
End Class
