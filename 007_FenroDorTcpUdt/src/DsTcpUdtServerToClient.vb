''' <summary>
''' La classe che raccoglie i comandi testuali utilizzati per la comunicazione dal Server al Client
''' </summary>
Public Class DsTcpUdtServerToClient

    ''' <summary>
    ''' Groups the request strings the Server sends to the Client. Each property returns a fixed
    ''' literal starting with "%$QSC_" and the group holds no state. None of these literals ends
    ''' with '=', unlike several strings in the other two groups.
    ''' </summary>
    Public Class DsTcpUdtServerQsc

        Public ReadOnly Property Controllo As String
            Get
                Return "%$QSC_CONTROLLO"
            End Get
        End Property

        Public ReadOnly Property Utente As String
            Get
                Return "%$QSC_UTENTE"
            End Get
        End Property

        Public ReadOnly Property MacAddress As String
            Get
                Return "%$QSC_MACADDRESS"
            End Get
        End Property

        Public ReadOnly Property Licenza As String
            Get
                Return "%$QSC_LICENZA"
            End Get
        End Property

        Public ReadOnly Property Versione As String
            Get
                Return "%$QSC_VERSIONE"
            End Get
        End Property

        Public ReadOnly Property RichiestaInvioFile As String
            Get
                Return "%$QSC_RICHIESTAINVIOFILE"
            End Get
        End Property

        Public ReadOnly Property RichiestaInvioDocumento As String
            Get
                Return "%$QSC_RICHIESTAINVIODOCUMENTO"
            End Get
        End Property

        Public ReadOnly Property InviamiFileLayer As String
            Get
                Return "%$QSC_INVIAMIFILELAYER"
            End Get
        End Property

        Public ReadOnly Property InviamiFileLogo As String
            Get
                Return "%$QSC_INVIAMIFILELOGO"
            End Get
        End Property

        Public ReadOnly Property InfoFronte1DaRicevere As String
            Get
                Return "%$QSC_INFOFRONTE1DARICEVERE"
            End Get
        End Property

        ''' <summary>
        ''' Only code inside this assembly can create this group. Outside callers reach it through
        ''' the Richieste property of a DsTcpUdtServerToClient instance.
        ''' </summary>
        Friend Sub New()
        End Sub

    End Class

    ''' <summary>
    ''' Groups the reply strings the Server sends. All three literals start with "%$ASC_" and end
    ''' with '=', so a receiver comparing them must include that final character.
    ''' </summary>
    Public Class DsTcpUdtServerAsc

        Public ReadOnly Property Versione As String
            Get
                Return "%$ASC_VERSIONE="
            End Get
        End Property

        Public ReadOnly Property InfoFile1 As String
            Get
                Return "%$ASC_INFOFILE1="
            End Get
        End Property

        Public ReadOnly Property InfoDocumento1 As String
            Get
                Return "%$ASC_INFODOCUMENTO1="
            End Get
        End Property

        Friend Sub New()
        End Sub

    End Class

    ''' <summary>
    ''' Groups the informative strings the Server sends, each starting with "%$ISC_". Seven end with
    ''' '=' (NomeServer, VersioneServer, DocumentoVuoto, DocumentoSelezionato,
    ''' VersioneAggiornamentoVelviDor, MessaggioIstantaneo, LicenzeInsufficienti) and the others do
    ''' not, so the exact literal must be used when matching.
    ''' </summary>
    Public Class DsTcpUdtServerIsc

        Public ReadOnly Property NomeServer As String
            Get
                Return "%$ISC_NOMESERVER="
            End Get
        End Property

        Public ReadOnly Property VersioneServer As String
            Get
                Return "%$ISC_VERSIONESERVER="
            End Get
        End Property

        Public ReadOnly Property UtenteAccettato As String
            Get
                Return "%$ISC_UTENTEACCETTATO"
            End Get
        End Property

        Public ReadOnly Property UtenteNonAccettato As String
            Get
                Return "%$ISC_UTENTENONACCETTATO"
            End Get
        End Property

        Public ReadOnly Property TimeOutAutenticazione As String
            Get
                Return "%$ISC_TIMEOUTAUTENTICAZIONE"
            End Get
        End Property

        Public ReadOnly Property GiaConnesso As String
            Get
                Return "%$ISC_GIACONNESSO"
            End Get
        End Property

        Public ReadOnly Property VersioneNonValida As String
            Get
                Return "%$ISC_VERSIONENONVALIDA"
            End Get
        End Property


        Public ReadOnly Property FineInvioFile As String
            Get
                Return "%$ISC_FINEINVIOFILE"
            End Get
        End Property

        Public ReadOnly Property FineInvioDocumento As String
            Get
                Return "%$ISC_FINEINVIODOCUMENTO"
            End Get
        End Property

        Public ReadOnly Property RichiestaSconosciuta As String
            Get
                Return "%$ISC_RICHIESTASCONOSCIUTA"
            End Get
        End Property

        Public ReadOnly Property FineTrasmissione As String
            Get
                Return "%$ISC_FINETRASMISSIONE"
            End Get
        End Property

        Public ReadOnly Property DocumentoVuoto As String
            Get
                Return "%$ISC_DOCUMENTOVUOTO="
            End Get
        End Property

        Public ReadOnly Property DocumentoSelezionato As String
            Get
                Return "%$ISC_DOCUMENTOSELEZIONATO="
            End Get
        End Property

        ''' <summary>
        ''' The returned literal ends in "DCMT=" rather than repeating the property name. Code that
        ''' matches this command must compare against this property's value, not a string built from
        ''' the name.
        ''' </summary>
        Public ReadOnly Property VersioneAggiornamentoVelviDor As String
            Get
                Return "%$ISC_VERSIONEAGGIORNAMENTODCMT="
            End Get
        End Property

        Public ReadOnly Property EseguiAggiornamento As String
            Get
                Return "%$ISC_ESEGUIAGGIORNAMENTO"
            End Get
        End Property

        Public ReadOnly Property MessaggioIstantaneo As String
            Get
                Return "%$ISC_MESSAGGIOISTANTANEO="
            End Get
        End Property

        Public ReadOnly Property LicenzeInsufficienti As String
            Get
                Return "%$ISC_LICENZEINSUFFICIENTI="
            End Get
        End Property

        Public ReadOnly Property Ping As String
            Get
                Return "%$ISC_PING"
            End Get
        End Property

        ''' <summary>
        ''' As with the other groups, this Friend constructor keeps creation inside the assembly.
        ''' The object holds no fields, so the one instance shared through Informa serves every
        ''' caller.
        ''' </summary>
        Friend Sub New()
        End Sub

    End Class

    ''' <summary>
    ''' The constructor creates the three groups once, and this class never reassigns them, so each
    ''' property below returns the same instance on every read.
    ''' </summary>
    Private mobjRichieste As DsTcpUdtServerQsc
    Private mobjRisposte As DsTcpUdtServerAsc
    Private mobjInforma As DsTcpUdtServerIsc

    ''' <summary>
    ''' Richieste, Risposte and Informa expose the QSC, ASC and ISC groups in that order. None of
    ''' the getters allocates a new object.
    ''' </summary>
    Public ReadOnly Property Richieste As DsTcpUdtServerQsc
        Get

            Return mobjRichieste

        End Get
    End Property

    Public ReadOnly Property Risposte As DsTcpUdtServerAsc
        Get

            Return mobjRisposte

        End Get
    End Property

    Public ReadOnly Property Informa As DsTcpUdtServerIsc
        Get

            Return mobjInforma

        End Get
    End Property

    ''' <summary>
    ''' Only code in this assembly, such as the DsTcpUdtComandi constructor, creates this object. It
    ''' builds all three groups before any property can be read.
    ''' </summary>
    Friend Sub New()

        mobjRichieste = New DsTcpUdtServerQsc
        mobjRisposte = New DsTcpUdtServerAsc
        mobjInforma = New DsTcpUdtServerIsc

    End Sub

End Class
