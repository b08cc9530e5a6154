Option Strict On
Option Explicit On

Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>The last folder a PDF, XML or ZIP was loaded from.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LoadFolder() As String
            Get
                Return CType(Me("LoadFolder"), String)
            End Get
            Set(ByVal value As String)
                Me("LoadFolder") = value
            End Set
        End Property

        ''' <summary>The last folder a PDF, XML or ZIP was saved to.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property OutPutFolder() As String
            Get
                Return CType(Me("OutPutFolder"), String)
            End Get
            Set(ByVal value As String)
                Me("OutPutFolder") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.JalroMex.NET.My.MySettings
            Get
                Return Global.JalroMex.NET.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
