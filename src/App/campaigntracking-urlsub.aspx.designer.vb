Option Strict On
Option Explicit On

Partial Public Class DesktopModules_Spread_CampaignTrackingURLSub

    '''<summary>
    '''CampaignTracking_URLSub1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CampaignTracking_URLSub1 As Global.DesktopModules_Spread_CampaignTracking_URLSub
End Class
