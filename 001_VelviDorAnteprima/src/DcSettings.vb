Namespace My

    ''' <summary>
    ''' The preview window's settings: read, at each use, from the [DcSettings] section of
    ''' VelviDorAnteprima.ini in the program's folder.
    ''' </summary>
    Friend Module ApplicationSettings

        Public ReadOnly DcSettings As New DcSettingsIni

    End Module

    Friend Class DcSettingsIni

        Private ReadOnly mstrFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VelviDorAnteprima.ini")

        Private Function Leggi(ByVal Chiave As String) As String
            Return New GalneLioFileIni.DsFileIni().ReadIniString(mstrFile, "DcSettings", Chiave, "", 1024)
        End Function

        Public ReadOnly Property FinestraDocumentoZoomModalita As FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita
            Get
                Return CType(Val(Leggi("FinestraDocumentoZoomModalita")), FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita)
            End Get
        End Property

        ''' <summary>The window's width, in percent of the screen's working area.</summary>
        Public ReadOnly Property FinestraDocumentoLarghezza As Integer
            Get
                Return CInt(Val(Leggi("FinestraDocumentoLarghezza")))
            End Get
        End Property

        Public ReadOnly Property FinestraDocumentoAltezza As Integer
            Get
                Return CInt(Val(Leggi("FinestraDocumentoAltezza")))
            End Get
        End Property

        Public ReadOnly Property UI_VisualTheme As Integer
            Get
                Return CInt(Val(Leggi("UI_VisualTheme")))
            End Get
        End Property

        Public ReadOnly Property UI_IconSize As Integer
            Get
                Return CInt(Val(Leggi("UI_IconSize")))
            End Get
        End Property

        Public ReadOnly Property UI_ShowTextBelowIcons As Boolean
            Get
                Return Leggi("UI_ShowTextBelowIcons") = "True"
            End Get
        End Property

    End Class

End Namespace
