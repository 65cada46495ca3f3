Namespace My

    ''' <summary>
    ''' The part's settings: read, at each use, from the [DcSettings] section of VelviDorTCP.ini
    ''' in the program's folder. Under Mono the folders must be absolute paths.
    ''' </summary>
    Friend Module ApplicationSettings

        Public ReadOnly DcSettings As New DcSettingsIni

    End Module

    Friend Class DcSettingsIni

        Private ReadOnly mstrFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VelviDorTCP.ini")

        Private Function Leggi(ByVal Chiave As String) As String
            Return New GalneLioFileIni.DsFileIni().ReadIniString(mstrFile, "DcSettings", Chiave, "", 1024)
        End Function

        Public ReadOnly Property DirectoryRicezione As String
            Get
                Return Leggi("DirectoryRicezione")
            End Get
        End Property

        Public ReadOnly Property DirectoryDocumenti As String
            Get
                Return Leggi("DirectoryDocumenti")
            End Get
        End Property

        Public ReadOnly Property DirectoryCorpi As String
            Get
                Return Leggi("DirectoryCorpi")
            End Get
        End Property

        Public ReadOnly Property DirectoryLog As String
            Get
                Return Leggi("DirectoryLog")
            End Get
        End Property

        Public ReadOnly Property Utente As String
            Get
                Return Leggi("Utente")
            End Get
        End Property

        Public ReadOnly Property Licenza As String
            Get
                Return Leggi("Licenza")
            End Get
        End Property

        Public ReadOnly Property IndirizzoRemoto As String
            Get
                Return Leggi("IndirizzoRemoto")
            End Get
        End Property

        Public ReadOnly Property PortaRemota As Integer
            Get
                Return CInt(Val(Leggi("PortaRemota")))
            End Get
        End Property

        Public ReadOnly Property InviaDocumento As Boolean
            Get
                Return Leggi("InviaDocumento") = "True"
            End Get
        End Property

        Public ReadOnly Property EmulaFronteRetro As Boolean
            Get
                Return Leggi("EmulaFronteRetro") = "True"
            End Get
        End Property

        Public ReadOnly Property UsaCompressione As Boolean
            Get
                Return Leggi("UsaCompressione") = "True"
            End Get
        End Property

    End Class

End Namespace
