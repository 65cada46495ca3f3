''' <summary>
''' La classe che raccoglie i comandi testuali utilizzati per la comunicazione dal Client al Server
''' </summary>
Public Class DsTcpUdtClientToServer

    ''' <summary>
    ''' Requests the client sends to the server. Every value starts with "%$QCS_" and has no "=".
    ''' </summary>
    Public Class DsTcpUdtClientQcs

        Public ReadOnly Property InviamiScript As String
            Get
                Return "%$QCS_INVIAMISCRIPT"
            End Get
        End Property

        Public ReadOnly Property InviamiCorpo As String
            Get
                Return "%$QCS_INVIAMICORPO"
            End Get
        End Property

        Public ReadOnly Property InviamiIntestazione As String
            Get
                Return "%$QCS_INVIAMIINTESTAZIONE"
            End Get
        End Property

        Public ReadOnly Property InviamiFile As String
            Get
                Return "%$QCS_INVIAMIFILE"
            End Get
        End Property

        Public ReadOnly Property InfoDocumento1DaRicevere As String
            Get
                Return "%$QCS_INFODOCUMENTO1DARICEVERE"
            End Get
        End Property

        Public ReadOnly Property InfoFile1DaRicevere As String
            Get
                Return "%$QCS_INFOFILE1DARICEVERE"
            End Get
        End Property

        Friend Sub New()
        End Sub

    End Class

    ''' <summary>
    ''' Client replies to the server's requests. Each value ends with "=" and the data follows it.
    ''' </summary>
    Public Class DsTcpUdtClientAcs

        Public ReadOnly Property Utente As String
            Get
                Return "%$ACS_UTENTE="
            End Get
        End Property

        Public ReadOnly Property MacAddress As String
            Get
                Return "%$ACS_MACADDRESS="
            End Get
        End Property

        Public ReadOnly Property Licenza As String
            Get
                Return "%$ACS_LICENZA="
            End Get
        End Property

        Public ReadOnly Property Versione As String
            Get
                Return "%$ACS_VERSIONE="
            End Get
        End Property

        Friend Sub New()
        End Sub

    End Class

    ''' <summary>
    ''' Notices from the client. Values ending in "=" take data appended after them; the rest are
    ''' sent bare.
    ''' </summary>
    Public Class DsTcpUdtClientIcs

        Public ReadOnly Property AnnullaOperazione As String
            Get
                Return "%$ICS_ANNULLAOPERAZIONE"
            End Get
        End Property

        Public ReadOnly Property FileRicevutoCorrettamente As String
            Get
                Return "%$ICS_FILERICEVUTOCORRETTAMENTE"
            End Get
        End Property

        Public ReadOnly Property VersioneClient As String
            Get
                Return "%$ICS_VERSIONECLIENT="
            End Get
        End Property

        Public ReadOnly Property InviaDocumento As String
            Get
                Return "%$ICS_INVIADOCUMENTO="
            End Get
        End Property

        Public ReadOnly Property EmulaFronteRetro As String
            Get
                Return "%$ICS_EMULAFRONTERETRO="
            End Get
        End Property

        Public ReadOnly Property UsaCompressione As String
            Get
                Return "%$ICS_USACOMPRESSIONE="
            End Get
        End Property

        Public ReadOnly Property ConfermoConnessione As String
            Get
                Return "%$ICS_CONFERMOCONNESSIONE"
            End Get
        End Property

        Public ReadOnly Property Ping As String
            Get
                Return "%$ICS_PING"
            End Get
        End Property

        Public ReadOnly Property Arrivederci As String
            Get
                Return "%$ICS_ARRIVEDERCI"
            End Get
        End Property

        Friend Sub New()
        End Sub

    End Class

    Private mobjRichieste As DsTcpUdtClientQcs
    Private mobjRisposte As DsTcpUdtClientAcs
    Private mobjInforma As DsTcpUdtClientIcs

    Public ReadOnly Property Richieste As DsTcpUdtClientQcs
        Get

            Return mobjRichieste

        End Get
    End Property

    Public ReadOnly Property Risposte As DsTcpUdtClientAcs
        Get

            Return mobjRisposte

        End Get
    End Property

    Public ReadOnly Property Informa As DsTcpUdtClientIcs
        Get

            Return mobjInforma

        End Get
    End Property

    Friend Sub New()

        mobjRichieste = New DsTcpUdtClientQcs
        mobjRisposte = New DsTcpUdtClientAcs
        mobjInforma = New DsTcpUdtClientIcs

    End Sub

End Class
