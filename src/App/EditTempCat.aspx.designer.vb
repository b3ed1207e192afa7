Option Strict On
Option Explicit On

Partial Public Class admin_Spread_EditTempCat

    '''<summary>
    '''TemplateSettingNavMenu1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TemplateSettingNavMenu1 As Global.admin_Spread_templateSettingNavMenu

    '''<summary>
    '''Edit_TemplateCat1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Edit_TemplateCat1 As Global.admin_Spread_Edit_TemplateCat

End Class
