Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' The plug-in's settings, read from the host program's configuration file
    ''' (applicationSettings/GarlaRen.My.MySettings).
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' One shared instance, wrapped by Synchronized so that access to its settings is
        ''' thread-safe; Default and My.Settings both hand out this same object.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>
        ''' Name of the host's data source that the loader opens.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("TORRANOR")>
        Public ReadOnly Property DataSource() As String
            Get
                ' The indexer yields Object: the value from the configuration section, or the
                ' DefaultSettingValue "TORRANOR" when the configuration file gives none.
                Return CType(Me("DataSource"), String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' HideModuleName lets callers write My.Settings without naming this module.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.GarlaRen.My.MySettings
            Get
                Return Global.GarlaRen.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
