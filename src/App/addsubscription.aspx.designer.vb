Option Strict On
Option Explicit On

Partial Public Class Management_Subscription_AddSubscription

    '''<summary>
    '''AddSubscription_Create1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AddSubscription_Create1 As Global.AddSubscription_Create

End Class
