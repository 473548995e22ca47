Namespace My

    ''' <summary>DBBase's settings: the data web service's URL, set from sysParams(7) before each call.</summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' Synchronized wraps the single shared instance, so reads and writes through Default are
        ''' serialized across threads.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("http://127.0.0.1:8080/WebService.asmx")>
        Public Property DBBase_localhost_WebService() As String
            Get
                ' The value is looked up under the property's name; when no user value exists, the
                ' DefaultSettingValue URL is returned.
                Return CType(Me("DBBase_localhost_WebService"), String)
            End Get
            Set(ByVal value As String)
                ' The new URL holds in memory only until Save persists it for the user.
                Me("DBBase_localhost_WebService") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.DBBase.My.MySettings
            Get
                ' This module-level shortcut is what the proxy constructor reads as My.Settings.
                Return Global.DBBase.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
