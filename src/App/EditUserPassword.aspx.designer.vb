Option Strict On
Option Explicit On


Partial Public Class EditUserPassword

    '''<summary>
    '''UserOptionBanner1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserOptionBanner1 As Global.DesktopModules_Spread_UserOptionBanner

    '''<summary>
    '''EditUser_Password1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EditUser_Password1 As Global.EditUser_Password

End Class
