Option Strict On
Option Explicit On


Partial Public Class AddCampaign

    '''<summary>
    '''AddCampaign_Create1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AddCampaign_Create1 As Global.Spread.Web.AddCampaign_Create
End Class
