' My.Settings: the two POP3 mailboxes (application settings in app.config) and the last handled
' message ID of each (user settings, written by SpreadHelperLogic and saved by Program).
Namespace My
    ''' <summary>
    ''' Each property reads or writes the setting whose key is the same string as its name. Renaming
    ''' a property therefore needs the string and the config key renamed with it.
    ''' </summary>
    Friend NotInheritable Class MySettings
        Inherits System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' A single wrapper from Synchronized is shared by Default and My.Settings, so reads and
        ''' writes from several threads go through locked access to the same values.
        ''' </summary>
        Private Shared ReadOnly defaultInstance As MySettings = CType(Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default] As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>
        ''' Application-scoped settings are read-only at run time and come from app.config; Save
        ''' never writes them.
        ''' </summary>
        <System.Configuration.ApplicationScopedSetting()>
        Public ReadOnly Property AbusePop3Host As String
            Get
                Return CStr(Me("AbusePop3Host"))
            End Get
        End Property

        <System.Configuration.ApplicationScopedSetting()>
        Public ReadOnly Property AbusePop3User As String
            Get
                Return CStr(Me("AbusePop3User"))
            End Get
        End Property

        <System.Configuration.ApplicationScopedSetting()>
        Public ReadOnly Property AbusePop3Pass As String
            Get
                Return CStr(Me("AbusePop3Pass"))
            End Get
        End Property

        ''' <summary>
        ''' User-scoped with an empty default: it reads as an empty string until a value is saved. A
        ''' new value stays in memory until My.Settings.Save writes it to the user's settings file.
        ''' </summary>
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
        Public Property AbuseLastMsgID As String
            Get
                Return CStr(Me("AbuseLastMsgID"))
            End Get
            Set(ByVal value As String)
                Me("AbuseLastMsgID") = value
            End Set
        End Property

        <System.Configuration.ApplicationScopedSetting()>
        Public ReadOnly Property ndrPop3Host As String
            Get
                Return CStr(Me("ndrPop3Host"))
            End Get
        End Property

        <System.Configuration.ApplicationScopedSetting()>
        Public ReadOnly Property ndrPop3User As String
            Get
                Return CStr(Me("ndrPop3User"))
            End Get
        End Property

        <System.Configuration.ApplicationScopedSetting()>
        Public ReadOnly Property ndrPop3Pass As String
            Get
                Return CStr(Me("ndrPop3Pass"))
            End Get
        End Property

        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
        Public Property ndrLastMsgID As String
            Get
                Return CStr(Me("ndrLastMsgID"))
            End Get
            Set(ByVal value As String)
                Me("ndrLastMsgID") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' HideModuleName lets callers write My.Settings without naming this module.
    ''' </summary>
    <Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
