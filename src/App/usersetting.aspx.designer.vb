Option Strict On
Option Explicit On


Partial Public Class MyAccount_UserSetting

    '''<summary>
    '''UserOptionBanner1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserOptionBanner1 As DesktopModules_Spread_UserOptionBanner

    '''<summary>
    '''UserSetting1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UserSetting1 As DesktopModules_Spread_User_Setting
End Class
