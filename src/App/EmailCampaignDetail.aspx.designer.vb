Partial Public Class EmailCampaignDetail

    '''<summary>
    '''EmailCampaignDetail_View1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EmailCampaignDetail_View1 As Global.EmailCampaignDetail_View
End Class
