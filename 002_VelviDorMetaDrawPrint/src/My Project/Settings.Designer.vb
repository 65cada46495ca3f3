Option Strict On
Option Explicit On

Namespace My

    ''' <summary>The user's PDF preferences, saved by frmSalvaPdf on OK.</summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("2")>
        Public Property Dpi() As Integer
            Get
                Return CType(Me("Dpi"), Integer)
            End Get
            Set
                Me("Dpi") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("1")>
        Public Property Compressione() As Integer
            Get
                Return CType(Me("Compressione"), Integer)
            End Get
            Set
                Me("Compressione") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property TipoConversione() As Integer
            Get
                Return CType(Me("TipoConversione"), Integer)
            End Get
            Set
                Me("TipoConversione") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Autore() As String
            Get
                Return CType(Me("Autore"), String)
            End Get
            Set
                Me("Autore") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property VisualizzaPdf() As Boolean
            Get
                Return CType(Me("VisualizzaPdf"), Boolean)
            End Get
            Set
                Me("VisualizzaPdf") = Value
            End Set
        End Property

    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.VelviDor.MetaDrawPrint.My.MySettings
            Get
                Return Global.VelviDor.MetaDrawPrint.My.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
