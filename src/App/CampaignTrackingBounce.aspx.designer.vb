<Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
Partial Public Class DesktopModules_Spread_CampaignTrackingBounce
    
    '''<summary>
    '''RawReportNav1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RawReportNav1 As Global.DesktopModules_Spread_RawReportNav
    
    '''<summary>
    '''CampaignTracking_Bounce1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CampaignTracking_Bounce1 As Global.DesktopModules_Spread_CampaignTracking_Bounce
End Class
