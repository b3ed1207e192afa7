Partial Public Class AddCampaignWhen

    '''<summary>
    '''AddCampaign_When1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AddCampaign_When1 As Global.Spread.Web.AddCampaign_When
End Class
