' Defines the steps a TCP connection can be in, covering login, sending and receiving documents
' and files, and idle, and wraps one such step in an object. Other code can read the step and get
' its localized text through the shared localization object. Only code in the same assembly can
' change the step.
Imports System.ComponentModel

Public Class DcTcpAttività

    ''' <summary>
    ''' Values are implicit and sequential from zero in declaration order, so inserting or
    ''' reordering members shifts every later number. Any stored or transmitted integer code would
    ''' then change meaning.
    ''' </summary>
    Public Enum enmDcTcpConnessioneAttivita As Integer
        <Description("dctca_Idle")>
        dctca_Idle
        <Description("dctca_InvioUtente")>
        dctca_InvioUtente
        dctca_InvioMacAddress
        dctca_InvioLicenza
        dctca_InvioVersione
        dctca_InvioConfermaConnessione
        dctca_InoltroRichiestaInvioDocumento
        dctca_AttendoRichiestaInfoDocumento1DaInviare
        dctca_AttendoRichiestaInvioFileIntestazione
        dctca_AttendoConfermaRicezioneFileIntestazione
        dctca_AttendoRichiestaInvioFileCorpo
        dctca_AttendoConfermaRicezioneFileCorpo
        dctca_AttendoRichiestaInvioFileScript
        dctca_AttendoConfermaRicezioneFileScript
        dctca_InoltroRichiestaInvioFile
        dctca_AttendoRichiestaInfoFile1DaInviare
        dctca_AttendoRichiestaInvioFile
        dctca_AttendoConfermaRicezioneFile
        dctca_ChiedoInfoDocumento1DaRicevere        '< ChiedoAlServerSeCèUnDocumentoDaInviare
        dctca_AttendoInfoDocumento1DaRicevere       '< SeAbbiamoUnDocumento AttendoLeInfoDelCorpo
        dctca_ChiedoInfoFile1DaRicevere
        dctca_AttendoInfoFile1DaRicevere
        dctca_RicezioneFileIntestazioneDocumentoInCorso         '< Dalla ricevuta info scrivo IntestazioneXml
        dctca_RicezioneFileCorpoDocumentoInCorso
        dctca_RicezioneFileScriptDocumentoInCorso
        dctca_TrasmissioneInCorso
        dctca_RicezioneInCorso
        dctca_InoltroRichiestaInvioFronte
        dctca_AttendoRichiestaInfoFronte1DaInviare
        dctca_AttendoRichiestaInvioFileLayer
        dctca_AttendoConfermaRicezioneFileLayer
        dctca_AttendoRichiestaInvioFileLogo
        dctca_AttendoConfermaRicezioneFileLogo
    End Enum

    Private menmCodice As enmDcTcpConnessioneAttivita

    Public Function Descrizione() As String
        ' Passes the current step to the global pDsLocalize. That object must be assigned before
        ' this is called.
        Descrizione = pDsLocalize.GetDescription(menmCodice)
    End Function

    ''' <summary>
    ''' The setter is Friend, so callers outside the assembly can only read the step.
    ''' </summary>
    Public Property Codice() As enmDcTcpConnessioneAttivita
        Get
            Codice = menmCodice
        End Get
        Friend Set(ByVal Value As enmDcTcpConnessioneAttivita)
            menmCodice = Value
        End Set
    End Property


End Class
