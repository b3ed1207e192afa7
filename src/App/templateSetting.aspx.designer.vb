Option Strict On
Option Explicit On


Partial Public Class templateSetting

    '''<summary>
    '''TemplateSettingNavMenu1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TemplateSettingNavMenu1 As Global.admin_Spread_templateSettingNavMenu

    '''<summary>
    '''TemplateSettings1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TemplateSettings1 As Global.admin_Spread_TemplateSettings
End Class
