Namespace My

    ''' <summary>
    ''' Die Benutzereinstellungen des Launchers (My.Settings).
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>
        ''' Zeigt frmAccessViolation bei Zugriffsfehlern auf die Gruppen-Dateien; "Nicht mehr Anzeigen" schaltet es ab.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property ShowAccessViolationError() As Boolean
            Get
                Return CType(Me("ShowAccessViolationError"), Boolean)
            End Get
            Set(value As Boolean)
                Me("ShowAccessViolationError") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.GEOmapper_Start.My.MySettings
            Get
                Return Global.GEOmapper_Start.My.MySettings.Default
            End Get
        End Property
    End Module

End Namespace
