' Acts as a TCP client for a text protocol whose messages end with a separator, and receives
' documents and pages from the server, reporting all progress through events. Connetti starts an
' asynchronous connect, and CallBackConnection then starts a read loop. In that loop each
' completed read goes to ElaboraComando before the next read is posted. The state in mAttivita
' decides whether a read is parsed as ASCII commands or stored as raw file bytes. Document files
' land in the receive folder, and NuovoDocumento moves them on once the header arrives. Two
' timers, coordinated through LockTimer, send pings and close a connection that falls silent.
Option Explicit On

''' <summary>
''' Handlers of the events below run on the threads that complete socket operations or timer ticks,
''' not necessarily on the thread that called Connetti; Dispose stops the timers and closes the
''' socket.
''' </summary>
Public Class DcTcp
    Implements IDisposable
    ''' <summary>
    ''' Raised as (False, True) after a connect, read or send failure, and as (False, False) when
    ''' the server closes the stream. After a disconnect completes, and again once the server
    ''' accepts the user, it carries the socket's current Connected value with False.
    ''' </summary>
    Public Event StatoConnessione(ByVal Connesso As Boolean, ByVal Errore As Boolean)
    ''' <summary>
    ''' Carries raw byte totals, unlike the KbRicevuti and KbInviati getters, which report
    ''' kilobytes; it fires on every change of either total.
    ''' </summary>
    Public Event AggiornamentoTraffico(ByVal ByteRicevuti As UInt32, ByVal ByteInviati As UInt32)
    ''' <summary>
    ''' Used for server notices the class does not act on fully itself, with the command tag and its
    ''' value; for the two rejection notices the value is empty.
    ''' </summary>
    Public Event NotificaMessaggio(ByVal Messaggio As String, ByVal Valore As String)

    ''' <summary>
    ''' Raised by NuovoDocumento only for a single document, both new and duplicate, after the Id is
    ''' read from the header in the documents folder; linked documents never raise it.
    ''' </summary>
    Public Event InizioRicezioneDocumento(ByVal IdDocumento As String, ByVal NomeFileIntestazione As String)
    ''' <summary>
    ''' Carries the whole page, already decompressed when its magic number marks a zip; not raised
    ''' while the document is flagged as a duplicate.
    ''' </summary>
    Public Event PaginaRicevuta(ByVal IdDocumento As String, ByVal NomeFilePagina As String, ByVal ByteArray() As Byte)
    ''' <summary>
    ''' The two flags are the ones gathered since the last RichiestaInvioDocumento, which resets
    ''' them.
    ''' </summary>
    Public Event FineRicezioneDocumento(ByVal IdDocumento As String, ByVal DocumentoDuplicato As Boolean, ByVal DocumentoVuoto As Boolean)

    ''' <summary>
    ''' Upper bound of the read buffer: the array below has 8192 elements (0 to 8191), and each
    ''' BeginRead asks for at most 8191 bytes.
    ''' </summary>
    Private Const mcstREAD_BUFFER_SIZE As Integer = 1024 * 8 - 1
    Private mTcp As System.Net.Sockets.TcpClient
    ''' <summary>
    ''' Current protocol state; ElaboraComando branches on its Codice to choose between raw file
    ''' handling and text parsing, and both timer handlers act only in the Idle state.
    ''' </summary>
    Private mAttivita As DcTcpAttività
    ''' <summary>
    ''' Serialises starts and stops of tmrPing and tmrPingTimeout between the socket callbacks and
    ''' the timer handlers, which run on different threads.
    ''' </summary>
    Private LockTimer As New Object()


    ''' <summary>
    ''' Reused by every BeginRead; its contents stay valid for ElaboraComando because the next read
    ''' is posted only after processing returns.
    ''' </summary>
    Private mbytReadBuffer(mcstREAD_BUFFER_SIZE) As Byte

    ''' <summary>
    ''' Holds the trailing fragment of a text read that did not end with the separator; it is put in
    ''' front of the next text read and cleared on each new connection.
    ''' </summary>
    Private mstrIncompleteBuffer As String = Nothing
    Private mstrData As String = Nothing

    ''' <summary>
    ''' Raw byte totals behind the traffic event; the Kb properties divide them by 1024.
    ''' </summary>
    Private muintByteRicevuti As UInt32 = 0
    Private muintByteInviati As UInt32 = 0

    ''' <summary>
    ''' Describes the single file being collected in memory (size, name, magic number and the stream
    ''' mMS); filled from the InfoFile1 reply.
    ''' </summary>
    Private mInfoFile1 As FenroDor.TcpUdt.DsTcpUdtInfoFile1
    ''' <summary>
    ''' Describes the current document: names and sizes of script, body and header, Id, linked flag
    ''' and target folder, plus Buffer for the info reply being assembled.
    ''' </summary>
    Private mInfoDocumento1 As FenroDor.TcpUdt.DsTcpUdtInfoDocumento1

    ''' <summary>
    ''' Set by NuovoDocumento when a single document's header already exists in the documents
    ''' folder; while set, page bytes are not stored and PaginaRicevuta is skipped.
    ''' </summary>
    Private mblnDocumentoDuplicato As Boolean = False
    Private mblnDocumentoVuoto As Boolean = False
    ''' <summary>
    ''' Set when a page cannot be decompressed or a PaginaRicevuta handler throws, or through
    ''' AnnullaRicezioneDcumento; each page completed afterwards then sends AnnullaOperazione.
    ''' Cleared at the end of a document and at the next document request.
    ''' </summary>
    Private mblnAnnullaRicezioneDocumento As Boolean = False

    Private mstrNomeServer As String = Nothing
    Private mstrVersioneServer As String = Nothing

    Private mstrIndirizzoRemoto As String
    Public ReadOnly Property IndirizzoRemoto() As String
        Get
            Return mstrIndirizzoRemoto
        End Get
    End Property

    Private mintPortaRemota As Integer
    Public ReadOnly Property PortaRemota() As Integer
        Get
            Return mintPortaRemota
        End Get
    End Property

    ''' <summary>
    ''' Completion of the BeginConnect started in Connetti. On success it drops any text left from a
    ''' previous connection and posts the first read; from then on CallBackDataArrival posts each
    ''' further read itself. A socket that did not connect, or an exception from EndConnect, stops
    ''' both timers and reports a failed connection.
    ''' </summary>
    Private Sub CallBackConnection(ByVal ar As IAsyncResult)
        Dim s As System.Net.Sockets.Socket = mTcp.Client

        Try
            If s.Connected Then
                s.EndConnect(ar)

                mstrData = Nothing
                mstrIncompleteBuffer = Nothing

                mTcp.GetStream.BeginRead(mbytReadBuffer, 0, mcstREAD_BUFFER_SIZE, AddressOf CallBackDataArrival, Nothing)

            Else
                ' Connessione non eseguita
                SyncLock LockTimer
                    tmrPing.Stop()
                    tmrPingTimeout.Stop()
                End SyncLock

                GeneraEventoStatoConnessione(Connesso:=False, Errore:=True)

            End If

        Catch
            ' The socket is closed only if it still reports connected; the failure is reported
            ' either way.
            If mTcp.Client.Connected Then
                mTcp.Client.Close()
            End If

            SyncLock LockTimer
                tmrPing.Stop()
                tmrPingTimeout.Stop()
            End SyncLock

            GeneraEventoStatoConnessione(Connesso:=False, Errore:=True)

        End Try

    End Sub

    ''' <summary>
    ''' Read-loop callback. Each completion is processed fully before the next BeginRead, so
    ''' ElaboraComando never runs twice at once for this client. If the client is already
    ''' disconnected when the read completes, nothing is reported and no new read is posted, which
    ''' ends the loop.
    ''' </summary>
    Private Sub CallBackDataArrival(ByVal ar As IAsyncResult)
        If mTcp IsNot Nothing AndAlso mTcp.Connected Then
            Try
                ' EndRead rethrows any socket error from the read; the outer Catch reports it as a
                ' failed connection.
                Dim intBytesRead As Integer = mTcp.GetStream.EndRead(ar)


                ' A zero-byte read means the server closed its side, so it is reported without the
                ' error flag.
                If intBytesRead > 0 Then
                    Try
                        ' The setter takes the new byte total, not kilobytes. Example: 1000 bytes
                        ' so far plus a read of 536 stores 1536 and raises
                        ' AggiornamentoTraffico(1536, sent total).
                        KbRicevuti = muintByteRicevuti + intBytesRead

                        ElaboraComando(intBytesRead)

                        mTcp.GetStream.BeginRead(mbytReadBuffer, 0, mcstREAD_BUFFER_SIZE, AddressOf CallBackDataArrival, Nothing)

                    Catch
                        ' Any exception from processing, including the IOException from
                        ' VerificaPercorso and file errors, lands here: the socket is disconnected
                        ' for reuse and a failure reported, but only if it was still connected.
                        If mTcp.Client.Connected Then
                            mTcp.Client.Disconnect(True)

                            SyncLock LockTimer
                                tmrPing.Stop()
                                tmrPingTimeout.Stop()
                            End SyncLock

                            GeneraEventoStatoConnessione(Connesso:=False, Errore:=True)
                        End If

                    End Try

                Else
                    ' Connessione chiusa dall'altro capo della connessione
                    SyncLock LockTimer
                        tmrPing.Stop()
                        tmrPingTimeout.Stop()
                    End SyncLock


                    GeneraEventoStatoConnessione(Connesso:=False, Errore:=False)

                End If

            Catch ex As Exception

                SyncLock LockTimer
                    tmrPing.Stop()
                    tmrPingTimeout.Stop()
                End SyncLock


                GeneraEventoStatoConnessione(Connesso:=False, Errore:=True)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Completion of the disconnect started by DisconnettiAsync; the socket comes back in UserToken
    ''' and its current Connected value is reported without the error flag.
    ''' </summary>
    Private Sub CallBackDisconnection(ByVal Sender As Object, ByVal e As System.Net.Sockets.SocketAsyncEventArgs)
        GeneraEventoStatoConnessione(CType(e.UserToken, System.Net.Sockets.Socket).Connected, False)
    End Sub

    ''' <summary>
    ''' Processes one read. In the four file-receiving states the bytes are content of the current
    ''' file and are counted against its declared size; in any other state they are decoded as
    ''' ASCII, joined to the pending fragment, split on the separator and dispatched by command tag.
    ''' Replies to the server are sent from within this call, so the next read is posted only after
    ''' they go out.
    ''' </summary>
    Private Sub ElaboraComando(ByVal BytesRead As Integer)
        ' Bytes received so far of the file in progress. Being Static it survives between reads
        ' and connections; it is reset to zero when a file completes and when a new info reply
        ' arrives.
        Static lngRecordRicevutiDelFileCorrente As Integer = 0

        Dim strData() As String
        Dim strComando As String
        Dim strValore As String
        Dim strRisposta As String

        ' Single file collected in memory, requested with InviamiFile after an InfoFile1 reply.
        If mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneInCorso Then
            If mblnDocumentoDuplicato = False Then
                mInfoFile1.mMS.Write(mbytReadBuffer, 0, BytesRead)
            End If

            lngRecordRicevutiDelFileCorrente += BytesRead

            ' Uses >= so a read that goes past the declared size still completes the file.
            ' Example: Dimensione 20000 with reads of 8191, 8191 and 3618 completes on the third
            ' read, when the counter reaches 20000.
            If lngRecordRicevutiDelFileCorrente >= mInfoFile1.Dimensione Then
                lngRecordRicevutiDelFileCorrente = 0

                Dim tbytFileContent() As Byte = mInfoFile1.mMS.ToArray

                If mblnDocumentoDuplicato = False Then
                    Try
                        ' A failure in IsZip, Decompress or any PaginaRicevuta handler only marks
                        ' the document as cancelled; it does not end the connection.
                        If IsZip(mInfoFile1.MagicNumber) Then
                            tbytFileContent = Decompress(tbytFileContent)
                        End If

                        RaiseEvent PaginaRicevuta(mInfoDocumento1.IdDocumento, mInfoFile1.Nome, tbytFileContent)

                    Catch
                        mblnAnnullaRicezioneDocumento = True
                    End Try
                End If

                ' When cancelled, the server is told to abort and the file is still acknowledged
                ' right after, in that order.
                If mblnAnnullaRicezioneDocumento Then
                    InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.AnnullaOperazione)
                End If

                InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.FileRicevutoCorrettamente)

                ' Back to Idle, where the next read is parsed as commands and pings may be sent.
                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_Idle

            End If

        ElseIf mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneFileScriptDocumentoInCorso Then
            ' Script file. The first read of a file (counter 0) creates or truncates it and later
            ' reads append; each read opens and closes the file, so nothing stays open between
            ' reads.
            Dim fs As New IO.FileStream(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryRicezione, mInfoDocumento1.NomeScript), IIf(lngRecordRicevutiDelFileCorrente > 0, IO.FileMode.Append, IO.FileMode.Create), IO.FileAccess.Write)

            fs.Write(mbytReadBuffer, 0, BytesRead)
            fs.Close()

            lngRecordRicevutiDelFileCorrente += BytesRead

            ' Requires the exact declared size before the file is acknowledged.
            If lngRecordRicevutiDelFileCorrente = mInfoDocumento1.DimensioneScript Then
                lngRecordRicevutiDelFileCorrente = 0

                InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.FileRicevutoCorrettamente)

                ' In VB a Nothing string equals an empty one, so an empty body name counts as no
                ' body and the header is requested instead.
                If mInfoDocumento1.NomeCorpo <> Nothing Then
                    mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneFileCorpoDocumentoInCorso
                    InviaMessaggio(pDsComandiTCP.ClientToServer.Richieste.InviamiCorpo)
                Else
                    mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneFileIntestazioneDocumentoInCorso
                    InviaMessaggio(pDsComandiTCP.ClientToServer.Richieste.InviamiIntestazione)
                End If

            End If

        ElseIf mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneFileCorpoDocumentoInCorso Then
            ' Body file, written the same way as the script; after it the header is requested.
            Dim fs As New IO.FileStream(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryRicezione, mInfoDocumento1.NomeCorpo), IIf(lngRecordRicevutiDelFileCorrente > 0, IO.FileMode.Append, IO.FileMode.Create), IO.FileAccess.Write)

            fs.Write(mbytReadBuffer, 0, BytesRead)
            fs.Close()

            lngRecordRicevutiDelFileCorrente += BytesRead

            If lngRecordRicevutiDelFileCorrente = mInfoDocumento1.DimensioneCorpo Then
                lngRecordRicevutiDelFileCorrente = 0

                InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.FileRicevutoCorrettamente)

                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneFileIntestazioneDocumentoInCorso
                InviaMessaggio(pDsComandiTCP.ClientToServer.Richieste.InviamiIntestazione)
            End If

        ElseIf mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneFileIntestazioneDocumentoInCorso Then
            ' Only this branch creates the receive folder before writing.
            If Not IO.Directory.Exists(My.ApplicationSettings.DcSettings.DirectoryRicezione) Then
                IO.Directory.CreateDirectory(My.ApplicationSettings.DcSettings.DirectoryRicezione)
            End If

            Dim fs As New IO.FileStream(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryRicezione, mInfoDocumento1.NomeIntestazione), IIf(lngRecordRicevutiDelFileCorrente > 0, IO.FileMode.Append, IO.FileMode.Create), IO.FileAccess.Write)

            fs.Write(mbytReadBuffer, 0, BytesRead)
            fs.Close()

            lngRecordRicevutiDelFileCorrente += BytesRead

            ' The header is the last file of a document, after script and body, so when it
            ' completes NuovoDocumento can move all of them; the acknowledgement is sent only
            ' after the move.
            If lngRecordRicevutiDelFileCorrente = mInfoDocumento1.DimensioneIntestazione Then
                lngRecordRicevutiDelFileCorrente = 0

                NuovoDocumento()

                InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.FileRicevutoCorrettamente)

                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_Idle
            End If

        Else
            ' ASCII decoding maps each byte to one character; bytes above 127 become '?'.
            strRisposta = System.Text.Encoding.ASCII.GetString(mbytReadBuffer, 0, BytesRead)

            ' A fragment kept from the previous read goes in front, so a message split across two
            ' reads is rebuilt before splitting.
            mstrData = mstrIncompleteBuffer & strRisposta
            mstrIncompleteBuffer = Nothing

            pDsLog.EventoLog(String.Format("DataArrived> mstrData: {0}", mstrData), 0)

            ' Example: a text made of two complete messages and the start of a third splits into
            ' three parts; the first two are handled and the third is stored in
            ' mstrIncompleteBuffer. A read that ends exactly on the separator leaves an empty last
            ' part, which is skipped, so no fragment remains.
            strData = mstrData.Split(New String() {pcstSeparatoreMessaggi}, StringSplitOptions.None)

            For intContatorComando As Integer = 0 To strData.Length - 1
                ' Empty parts, from adjacent separators or a trailing one, are skipped, since an
                ' empty string equals Nothing in VB.
                If strData(intContatorComando) <> Nothing Then
                    If intContatorComando < UBound(strData) Then
                        'Sono sicuro che il componente non è l'ultimo dell'array
                        'quindi il suo contenuto è completo:
                        'lo elaboro.
                        strData(intContatorComando) &= pcstSeparatoreMessaggi

                        If mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_AttendoInfoDocumento1DaRicevere Then
                            ' Complete messages are appended to Buffer until the accumulated text
                            ' carries the InfoDocumento1 tag; in this state no other command, ping
                            ' included, is dispatched.
                            mInfoDocumento1.Buffer &= strData(intContatorComando)

                            If TagComando(mInfoDocumento1.Buffer) = pDsComandiTCP.ServerToClient.Risposte.InfoDocumento1 Then
                                strValore = TagValore(mInfoDocumento1.Buffer)

                                mInfoDocumento1.ConvertiDaStringa(strValore)

                                mInfoDocumento1.Buffer = Nothing

                                lngRecordRicevutiDelFileCorrente = 0

                                ' File order is script, body, header; script and body are skipped
                                ' when their names are empty, while the header is requested in
                                ' every case.
                                If mInfoDocumento1.NomeScript <> Nothing Then
                                    mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneFileScriptDocumentoInCorso
                                    InviaMessaggio(pDsComandiTCP.ClientToServer.Richieste.InviamiScript)
                                Else
                                    If mInfoDocumento1.NomeCorpo <> Nothing Then
                                        mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneFileCorpoDocumentoInCorso
                                        InviaMessaggio(pDsComandiTCP.ClientToServer.Richieste.InviamiCorpo)
                                    Else
                                        mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneFileIntestazioneDocumentoInCorso
                                        InviaMessaggio(pDsComandiTCP.ClientToServer.Richieste.InviamiIntestazione)
                                    End If
                                End If

                            End If

                        ElseIf mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_AttendoInfoFile1DaRicevere Then
                            ' In this state a message with any other tag is ignored.
                            If TagComando(strData(intContatorComando)) = pDsComandiTCP.ServerToClient.Risposte.InfoFile1 Then
                                strValore = TagValore(strData(intContatorComando))

                                mInfoFile1.ConvertiDaStringa(strValore)

                                lngRecordRicevutiDelFileCorrente = 0

                                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_RicezioneInCorso

                                ' The state changes before InviamiFile is sent, so the reply bytes
                                ' are already treated as file content when they arrive.
                                InviaMessaggio(pDsComandiTCP.ClientToServer.Richieste.InviamiFile)

                            End If

                        Else
                            strComando = TagComando(strData(intContatorComando))

                            If strComando = pDsComandiTCP.ServerToClient.Informa.Ping Then
                                'Se ricevo un ping dal server ripristino il tmrPingTimeout
                                'L'intervento del tmrPingTimeout è molto importante perchè 
                                'permette di capire se l'utente ha eliminato la connessione
                                'di rete oppure ha sottomano l'user key che serve a inviare
                                'disconnessioni al server

                                SyncLock LockTimer
                                    ' Stop then Start restarts tmrPing's 30-second interval, so
                                    ' the next client ping comes 30 seconds after the server's
                                    ' ping, and any pending timeout is cancelled.
                                    tmrPingTimeout.Stop()
                                    tmrPing.Stop()
                                    tmrPing.Start()
                                End SyncLock

                            ElseIf strComando = pDsComandiTCP.ServerToClient.Informa.FineInvioDocumento Then
                                Dim strIdDocumento As String = String.Empty

                                If (Not mInfoDocumento1 Is Nothing) Then
                                    strIdDocumento = mInfoDocumento1.IdDocumento
                                End If

                                RaiseEvent FineRicezioneDocumento(strIdDocumento, mblnDocumentoDuplicato, mblnDocumentoVuoto)

                                mblnAnnullaRicezioneDocumento = False

                                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_Idle

                            ElseIf strComando = pDsComandiTCP.ServerToClient.Richieste.Utente Then
                                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_InvioUtente
                                ' The Utente setting is sent when set; otherwise the machine name
                                ' and user name, joined by a space.
                                Dim Utente As String = My.ApplicationSettings.DcSettings.Utente
                                If Utente = String.Empty Then
                                    Utente = Environment.MachineName & " " & Environment.UserName
                                End If
                                InviaMessaggio(pDsComandiTCP.ClientToServer.Risposte.Utente & Utente)

                            ElseIf strComando = pDsComandiTCP.ServerToClient.Richieste.MacAddress Then
                                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_InvioMacAddress
                                InviaMessaggio(pDsComandiTCP.ClientToServer.Risposte.MacAddress & MacAddress(LocalIp))

                            ElseIf strComando = pDsComandiTCP.ServerToClient.Richieste.Licenza Then
                                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_InvioLicenza
                                InviaMessaggio(pDsComandiTCP.ClientToServer.Risposte.Licenza & My.ApplicationSettings.DcSettings.Licenza.ToString)

                            ElseIf strComando = pDsComandiTCP.ServerToClient.Richieste.Versione Then
                                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_InvioVersione
                                InviaMessaggio(pDsComandiTCP.ClientToServer.Risposte.Versione & pcstVersioneServerTCP)

                            ElseIf strComando = pDsComandiTCP.ServerToClient.Informa.LicenzeInsufficienti Then
                                ' The client disconnects first, then passes the notice on through
                                ' NotificaMessaggio with an empty value.
                                If mTcp.Client.Connected Then
                                    DisconnettiAsync()
                                End If

                                RaiseEvent NotificaMessaggio(strComando, String.Empty)

                            ElseIf strComando = pDsComandiTCP.ServerToClient.Informa.UtenteNonAccettato Then
                                If mTcp.Client.Connected Then
                                    DisconnettiAsync()
                                End If

                                RaiseEvent NotificaMessaggio(strComando, String.Empty)

                            ElseIf strComando = pDsComandiTCP.ServerToClient.Informa.UtenteAccettato Then
                                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_InvioConfermaConnessione
                                InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.VersioneClient & My.Application.Info.Version.ToString())
                                ' CInt of a Boolean gives -1 for True and 0 for False, so each
                                ' option is sent as -1 or 0 after its tag.
                                InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.InviaDocumento & CInt(My.ApplicationSettings.DcSettings.InviaDocumento).ToString())
                                InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.EmulaFronteRetro & CInt(My.ApplicationSettings.DcSettings.EmulaFronteRetro).ToString())
                                InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.UsaCompressione & CInt(My.ApplicationSettings.DcSettings.UsaCompressione).ToString())
                                InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.ConfermoConnessione)

                                ' The connection is reported as established only after the server
                                ' accepts the user and the client settings have been sent.
                                GeneraEventoStatoConnessione(Connesso:=mTcp.Client.Connected, Errore:=False)

                                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_Idle

                                ' Client pinging begins here; Connetti and every failure path stop
                                ' it, and a server ping restarts it.
                                tmrPing.Start()

                            ElseIf strComando = pDsComandiTCP.ServerToClient.Informa.NomeServer Then
                                mstrNomeServer = TagValore(strData(intContatorComando))

                            ElseIf strComando = pDsComandiTCP.ServerToClient.Informa.VersioneServer Then
                                ' Kept as text; tmrPing_Elapsed compares it to choose the ping
                                ' mode.
                                mstrVersioneServer = TagValore(strData(intContatorComando))

                            ElseIf strComando = pDsComandiTCP.ServerToClient.Richieste.RichiestaInvioDocumento Then
                                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_ChiedoInfoDocumento1DaRicevere
                                ' Per-document state is reset before InfoDocumento1 is
                                ' requested. A linked document never sets the duplicate flag
                                ' itself, so it must not inherit it from the one before.
                                mInfoDocumento1.Buffer = Nothing
                                mblnAnnullaRicezioneDocumento = False
                                mblnDocumentoVuoto = False
                                mblnDocumentoDuplicato = False

                                InviaMessaggio(pDsComandiTCP.ClientToServer.Richieste.InfoDocumento1DaRicevere)

                                ' The wait state is set after the request is sent; the Chiedo
                                ' state set above lasts only while InviaMessaggio runs.
                                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_AttendoInfoDocumento1DaRicevere

                            ElseIf strComando = pDsComandiTCP.ServerToClient.Richieste.RichiestaInvioFile Then
                                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_ChiedoInfoFile1DaRicevere

                                InviaMessaggio(pDsComandiTCP.ClientToServer.Richieste.InfoFile1DaRicevere)

                                mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_AttendoInfoFile1DaRicevere

                            ElseIf strComando = pDsComandiTCP.ServerToClient.Informa.DocumentoVuoto Then
                                ' Only recorded here; reported later in FineRicezioneDocumento.
                                mblnDocumentoVuoto = True

                                RaiseEvent NotificaMessaggio(strComando, TagValore(strData(intContatorComando)))

                            Else
                                ' Any other tag is forwarded with its value unchanged.
                                RaiseEvent NotificaMessaggio(strComando, TagValore(strData(intContatorComando)))

                            End If

                        End If

                    Else
                        'Ho ricevuto un buffer incompleto.

                        mstrIncompleteBuffer = strData(intContatorComando)

                    End If

                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Sends one message followed by the separator. The writer uses StreamWriter's default UTF-8
    ''' encoding and is flushed but not disposed, because disposing it would close the network
    ''' stream. A send failure stops both timers and is reported as a failed connection; it is not
    ''' rethrown to the caller.
    ''' </summary>
    Private Sub InviaMessaggio(ByVal data As String)
        Try
            Dim sw As New IO.StreamWriter(mTcp.GetStream)
            sw.Write(data & pcstSeparatoreMessaggi)
            sw.Flush()

            ' The sent total grows by the character count of the message and the separator.
            KbInviati = muintByteInviati + data.Length + pcstSeparatoreMessaggi.Length

        Catch
            SyncLock LockTimer
                tmrPing.Stop()
                tmrPingTimeout.Stop()
            End SyncLock

            GeneraEventoStatoConnessione(Connesso:=False, Errore:=True)

        End Try

    End Sub

    ''' <summary>
    ''' The getter divides with floating-point '/' and converts back to UInt32, which rounds halves
    ''' to even: 1536 bytes gives 1.5 and reports 2, while 2560 gives 2.5 and reports 2.
    ''' </summary>
    Public Property KbRicevuti() As UInt32
        Get
            Return muintByteRicevuti / 1024
        End Get
        Private Set(ByVal value As UInt32)
            muintByteRicevuti = value
            RaiseEvent AggiornamentoTraffico(muintByteRicevuti, muintByteInviati)
        End Set
    End Property

    ''' <summary>
    ''' Same rounding as KbRicevuti; the private setter again takes a byte total and raises the
    ''' traffic event.
    ''' </summary>
    Public Property KbInviati() As UInt32
        Get
            Return muintByteInviati / 1024
        End Get
        Private Set(ByVal value As UInt32)
            muintByteInviati = value
            RaiseEvent AggiornamentoTraffico(muintByteRicevuti, muintByteInviati)
        End Set
    End Property

    ''' <summary>
    ''' Created in the constructor with 30- and 60-second intervals and left stopped; WithEvents
    ''' ties them to the Elapsed handlers below, and both repeat until stopped.
    ''' </summary>
    Friend WithEvents tmrPing As System.Timers.Timer
    Friend WithEvents tmrPingTimeout As System.Timers.Timer

    ''' <summary>
    ''' Replaces the TcpClient with a new one, so every call starts a fresh connection, and stops
    ''' pinging until the server accepts. Exceptions raised while starting the connect, such as an
    ''' unresolvable address, are reported at once as a failed connection.
    ''' </summary>
    Public Sub Connetti()
        mTcp = New System.Net.Sockets.TcpClient

        pDsLog.EventoLog("Connetti> Connessione in corso...", 3)

        SyncLock LockTimer
            'Connessione in corso
            tmrPing.Stop()
            tmrPingTimeout.Stop()
        End SyncLock


        Try
            mstrIndirizzoRemoto = My.ApplicationSettings.DcSettings.IndirizzoRemoto
            mintPortaRemota = My.ApplicationSettings.DcSettings.PortaRemota

            ' Blocks the caller for at most 20 seconds; the wait ends as soon as the attempt
            ' finishes, whatever its result. A timeout is only logged, and the outcome is reported
            ' by CallBackConnection.
            If Not mTcp.BeginConnect(mstrIndirizzoRemoto, mintPortaRemota, AddressOf CallBackConnection, Nothing).AsyncWaitHandle.WaitOne(20000, False) Then
                pDsLog.EventoLog("Connetti_WaitOne> TimeOut", 2)
            End If

        Catch ex As Exception
            pDsLog.EventoLog("Connetti_Exception> " & ex.Message, 2)

            SyncLock LockTimer
                tmrPing.Stop()
                tmrPingTimeout.Stop()
            End SyncLock


            GeneraEventoStatoConnessione(Connesso:=False, Errore:=True)

        End Try

    End Sub

    ''' <summary>
    ''' Every connection-state change goes through here, so it is logged before the event is raised.
    ''' </summary>
    Private Sub GeneraEventoStatoConnessione(ByVal Connesso As Boolean, ByVal Errore As Boolean)
        pDsLog.EventoLog(String.Format("GeneraEventoStatoConnessione> Connesso:{0} Errore:{1}", Connesso, Errore), 3)
        RaiseEvent StatoConnessione(Connesso, Errore)
    End Sub

    ''' <summary>
    ''' Says goodbye to the server before disconnecting; does nothing when the socket is not
    ''' connected.
    ''' </summary>
    Public Function Disconnetti() As Boolean
        If mTcp.Client.Connected Then
            InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.Arrivederci)

            DisconnettiAsync()

        End If

    End Function

    ''' <summary>
    ''' Starts an asynchronous disconnect with DisconnectReuseSocket set, passing the socket in
    ''' UserToken so the callback can read its state.
    ''' </summary>
    Private Function DisconnettiAsync() As Boolean
        Dim AsyncDisconnect As New System.Net.Sockets.SocketAsyncEventArgs

        AsyncDisconnect.UserToken = mTcp.Client
        AsyncDisconnect.DisconnectReuseSocket = True

        AddHandler AsyncDisconnect.Completed, AddressOf CallBackDisconnection

        ' A disconnect that completes at once raises no Completed, so it is reported here.
        If Not mTcp.Client.DisconnectAsync(AsyncDisconnect) Then CallBackDisconnection(mTcp.Client, AsyncDisconnect)

    End Function

    Public ReadOnly Property Porta() As String
        Get
            Return TcpIPUTILs.RemoteAddressInfoFromTCPClient(mTcp).Port
        End Get
    End Property

    ''' <summary>
    ''' Socket.Connected reflects the last completed operation, so it can stay True after the server
    ''' has gone away until a read or send fails.
    ''' </summary>
    Public ReadOnly Property Connesso() As Boolean
        Get
            Return mTcp.Client.Connected
        End Get
    End Property

    Public ReadOnly Property NomeServer() As String
        Get
            Return mstrNomeServer
        End Get
    End Property

    Public ReadOnly Property VersioneServer() As String
        Get
            Return mstrVersioneServer
        End Get
    End Property

    ''' <summary>
    ''' Setting can only turn the flag on: value Or current keeps True once set, so assigning False
    ''' has no effect. The class clears it itself at the end of each document and at the next
    ''' document request.
    ''' </summary>
    Public Property AnnullaRicezioneDcumento() As Boolean
        Get
            Return mblnAnnullaRicezioneDocumento
        End Get
        Set(ByVal value As Boolean)
            mblnAnnullaRicezioneDocumento = value Or mblnAnnullaRicezioneDocumento

        End Set
    End Property

    ''' <summary>
    ''' Creates the log, command and localisation objects used across the class, an unconnected
    ''' TcpClient that Connetti replaces, and the two timers, left stopped.
    ''' </summary>
    Public Sub New()
        pDsLog = New FenroDor.Log.DsLog(My.ApplicationSettings.DcSettings.DirectoryLog, "VelviDorTcp")
        pDsComandiTCP = New FenroDor.TcpUdt.DsTcpUdtComandi
        pDsLocalize = New FenroDor.Localize.DsLocalize

        mTcp = New System.Net.Sockets.TcpClient

        mAttivita = New DcTcpAttività

        mInfoFile1 = New FenroDor.TcpUdt.DsTcpUdtInfoFile1
        mInfoDocumento1 = New FenroDor.TcpUdt.DsTcpUdtInfoDocumento1

        pDsLog.EventoLog("VelviDorTcp> Inizializzato", 0)

        'Setup timer
        tmrPing = New System.Timers.Timer(30000)
        tmrPingTimeout = New System.Timers.Timer(60000)

        ' Empties the receive folder so each run starts without leftover files; files that are
        ' locked or not accessible are left in place. Only the top level is listed, and a missing
        ' folder makes EnumerateFiles throw.
        For Each strPathFileDaCancellare As String In IO.Directory.EnumerateFiles(My.ApplicationSettings.DcSettings.DirectoryRicezione)
            Try
                IO.File.Delete(strPathFileDaCancellare)

            Catch ex As IO.IOException
                ' doNothing

            Catch ex As UnauthorizedAccessException
                ' doNothing
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Called when a document's header is complete. A linked document moves body and script into
    ''' the bodies folder and the header into the documents folder, but only when that header is not
    ''' already there. A single document is first checked for a duplicate; a new one is moved the
    ''' same way, then its header is read as an INI file to prepare the document folder and linked
    ''' paths.
    ''' </summary>
    Private Sub NuovoDocumento()
        Dim strPathIntestazione As String
        Dim strDistinta As String

        'Se è un documento collegato copio corpi e schemi nella cartella corretta
        If mInfoDocumento1.Collegato Then
            ' Nothing is moved when the header is missing from the receive folder or already in
            ' the documents folder; the files then stay in the receive folder.
            If System.IO.File.Exists(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryRicezione, mInfoDocumento1.NomeIntestazione)) Then
                If Not IO.File.Exists(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryDocumenti, mInfoDocumento1.NomeIntestazione)) Then
                    If System.IO.File.Exists(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryRicezione, mInfoDocumento1.NomeCorpo)) Then
                        ' Body and script each move only if absent from the bodies folder, where
                        ' scripts go as well; an existing copy there is kept and the received one
                        ' stays behind.
                        If Not IO.File.Exists(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryCorpi, mInfoDocumento1.NomeCorpo)) Then
                            System.IO.File.Move(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryRicezione, mInfoDocumento1.NomeCorpo), PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryCorpi, mInfoDocumento1.NomeCorpo))
                        End If
                    End If
                    If System.IO.File.Exists(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryRicezione, mInfoDocumento1.NomeScript)) Then
                        If Not IO.File.Exists(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryCorpi, mInfoDocumento1.NomeScript)) Then
                            System.IO.File.Move(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryRicezione, mInfoDocumento1.NomeScript), PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryCorpi, mInfoDocumento1.NomeScript))
                        End If
                    End If
                    System.IO.File.Move(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryRicezione, mInfoDocumento1.NomeIntestazione), PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryDocumenti, mInfoDocumento1.NomeIntestazione))
                End If
            End If


        Else
            'Se è un documento singolo
            If System.IO.File.Exists(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryRicezione, mInfoDocumento1.NomeIntestazione)) Then
                strPathIntestazione = CombinaInCartella(My.ApplicationSettings.DcSettings.DirectoryDocumenti, mInfoDocumento1.NomeIntestazione)

                Dim dsfINI As New GalneLioFileIni.DsFileIni

                ' A header with the same name already in the documents folder marks the whole
                ' document as a duplicate: nothing is moved, and pages received while the flag is
                ' set are discarded.
                mblnDocumentoDuplicato = System.IO.File.Exists(strPathIntestazione)

                If Not mblnDocumentoDuplicato Then
                    If System.IO.File.Exists(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryRicezione, mInfoDocumento1.NomeCorpo)) Then
                        If Not IO.File.Exists(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryCorpi, mInfoDocumento1.NomeCorpo)) Then
                            System.IO.File.Move(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryRicezione, mInfoDocumento1.NomeCorpo), PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryCorpi, mInfoDocumento1.NomeCorpo))
                        End If
                    End If
                    If System.IO.File.Exists(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryRicezione, mInfoDocumento1.NomeScript)) Then
                        If Not IO.File.Exists(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryCorpi, mInfoDocumento1.NomeScript)) Then
                            System.IO.File.Move(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryRicezione, mInfoDocumento1.NomeScript), PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryCorpi, mInfoDocumento1.NomeScript))
                        End If
                    End If
                    System.IO.File.Move(PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryRicezione, mInfoDocumento1.NomeIntestazione), PercorsoInCartella(My.ApplicationSettings.DcSettings.DirectoryDocumenti, mInfoDocumento1.NomeIntestazione))

                    Dim intNumeroCollegati As Integer
                    ' The INI file is read after the move, from its new place; a missing
                    ' NumeroCollegati gives 0 and so no linked paths.
                    intNumeroCollegati = dsfINI.ReadIniNumber(strPathIntestazione, "Collegati", "NumeroCollegati", 0)

                    With mInfoDocumento1
                        .IdDocumento = dsfINI.ReadIniString(strPathIntestazione, "Proprieta", "Id", "", 255)
                        ' Each document gets a folder named by its Id under the documents folder.
                        ' With an empty Id the path is the documents folder itself, which
                        ' VerificaPercorso accepts.
                        .DirectoryDocumento = CombinaInCartella(My.ApplicationSettings.DcSettings.DirectoryDocumenti, .IdDocumento)

                        If Not IO.Directory.Exists(.DirectoryDocumento) Then
                            IO.Directory.CreateDirectory(.DirectoryDocumento)
                        End If

                        ' Writes one Percorso key per linked document, each set to the documents
                        ' folder. Example: NumeroCollegati 2 writes Percorso0 and Percorso1.
                        For intContatoreDistinte As Integer = 0 To intNumeroCollegati - 1
                            strDistinta = My.ApplicationSettings.DcSettings.DirectoryDocumenti
                            dsfINI.WriteIniString(strPathIntestazione, "Collegati", "Percorso" & intContatoreDistinte.ToString, strDistinta)
                        Next

                        RaiseEvent InizioRicezioneDocumento(.IdDocumento, .NomeIntestazione)

                    End With


                Else
                    'Per poter generare l'evento di inizio ricezione documento duplicato abbiamo bisogno
                    'almeno del nome del file di intestazione quindi è importante che richiedo l'invio 
                    'dell'intestazione anche se i documenti sono duplicati
                    With mInfoDocumento1
                        ' For a duplicate the Id comes from the header already in the documents
                        ' folder, not the received one, which stays in the receive folder.
                        .IdDocumento = dsfINI.ReadIniString(strPathIntestazione, "Proprieta", "Id", "", 255)
                        .DirectoryDocumento = CombinaInCartella(My.ApplicationSettings.DcSettings.DirectoryDocumenti, .IdDocumento)

                        RaiseEvent InizioRicezioneDocumento(.IdDocumento, .NomeIntestazione)

                    End With

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Joins with a literal backslash and rejects names that resolve outside the folder. Example:
    ''' folder C:\R with name ..\x resolves to C:\x, which does not start with C:\R\, so an
    ''' IOException is thrown.
    ''' </summary>
    Private Shared Function PercorsoInCartella(ByVal cartella As String, ByVal nome As String) As String
        Return VerificaPercorso(cartella & "\", cartella & "\" & nome)
    End Function

    ''' <summary>
    ''' Like PercorsoInCartella but built with Path.Combine; an empty folder is checked against the
    ''' current directory. A rooted name replaces the folder in Path.Combine and is then rejected
    ''' unless it lies inside it.
    ''' </summary>
    Private Shared Function CombinaInCartella(ByVal cartella As String, ByVal nome As String) As String
        Return VerificaPercorso(If(String.IsNullOrEmpty(cartella), ".", cartella), IO.Path.Combine(cartella, nome))
    End Function

    ''' <summary>
    ''' Both paths are made absolute with GetFullPath, and a separator is added to each before the
    ''' prefix test. Thus C:\R2\f is not taken as inside C:\R, while the folder itself still passes.
    ''' The comparison ignores case, and the path is returned as given, not in its normalised form.
    ''' </summary>
    Private Shared Function VerificaPercorso(ByVal cartella As String, ByVal percorso As String) As String
        Dim strBase As String = IO.Path.GetFullPath(cartella)
        If Not strBase.EndsWith(IO.Path.DirectorySeparatorChar) Then
            strBase &= IO.Path.DirectorySeparatorChar
        End If
        If Not (IO.Path.GetFullPath(percorso) & IO.Path.DirectorySeparatorChar).StartsWith(strBase, StringComparison.OrdinalIgnoreCase) Then
            Throw New IO.IOException("Percorso fuori dalla cartella prevista: " & percorso)
        End If
        Return percorso
    End Function

    ''' <summary>
    ''' Fires every 30 seconds while enabled. Elapsed can still arrive after Stop, so the Enabled
    ''' check under the lock drops such late ticks. A ping is sent only in Idle, so no ping
    ''' interrupts a transfer.
    ''' </summary>
    Private Sub tmrPing_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrPing.Elapsed
        SyncLock LockTimer
            If tmrPing.Enabled Then
                'Il tmrPing deve essere disabilitato all'inizio della connessione
                'e abilitato quando è accettata la connessione dal server
                'Quando viene ricevuta ed elaborata una risposta dal server il tmrPing viene ripristinato
                'In questo modo si può evitare che il client mandi dei ping non necessari quando già c'è
                'traffico con il server (ricezione file per esempio). Si disabilita comunque il tmrPingTimeout
                'quando il timer di invio ping va in timeout perchè il client deve inviare comunque un ping.
                'La risposta del server eliminerà il tmrPingTimeout

                tmrPingTimeout.Stop()

                If mTcp.Connected Then
                    If mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_Idle Then
                        Try
                            InviaMessaggio(pDsComandiTCP.ClientToServer.Informa.Ping)

                            ' Server versions are compared as strings; with zero-padded fields
                            ' this orders them numerically, e.g. 0001.0010.0000 is above
                            ' 0001.0009.0023. Newer servers switch to one ping plus a 60-second
                            ' wait for the server's ping, which restarts tmrPing; older or unknown
                            ' versions keep tmrPing repeating and arm no timeout.
                            If Not String.IsNullOrWhiteSpace(mstrVersioneServer) Then
                                If mstrVersioneServer.CompareTo("0001.0009.0023") > 0 Then
                                    'Il timer di pingTimeout verrà eliminto dalla risposta del server
                                    tmrPingTimeout.Start()
                                    'Disabilito il ping fino alla successiva ricezione del ping dal server
                                    tmrPing.Stop()
                                End If
                            End If

                        Catch
                            DisconnettiAsync()

                        End Try

                    End If

                Else
                    'Il client non è connesso
                    tmrPing.Stop()
                    pDsLog.EventoLog("tmrPing> Non connesso", 1)

                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Fires when no server ping has arrived within 60 seconds of the client's ping. The client is
    ''' closed only in Idle; in any other state the timeout just lapses, since it is stopped above.
    ''' </summary>
    Private Sub tmrPingTimeout_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrPingTimeout.Elapsed
        SyncLock LockTimer
            If tmrPingTimeout.Enabled Then
                'Il tmrPing deve essere disabilitato all'inizio della connessione
                'e abilitato quando è accettata la connessione dal server
                'Il tmrPingTimeout viene ripristinato se viene ricevuto un ping dal server
                'In caso contrario genera un evento di time out che deve chiudere la connessione

                tmrPingTimeout.Stop()

                If mTcp.Connected Then
                    If mAttivita.Codice = DcTcpAttività.enmDcTcpConnessioneAttivita.dctca_Idle Then
                        pDsLog.EventoLog("tmrPingTimeout> Il server non ha risposto al messaggio di ping", 1)

                        Try
                            mTcp.Close()
                            pDsLog.EventoLog("tmrPingTimeout> Connessione chiusa", 1)

                        Catch ex As Exception
                            pDsLog.EventoLog("tmrPingTimeout_Exception> " & ex.Message, 2)

                        End Try
                    End If
                Else
                    'Il client non è connesso
                    pDsLog.EventoLog("tmrPingTimeout> Non connesso", 1)
                End If
            End If
        End SyncLock
    End Sub


#Region "IDisposable Support"
    ''' <summary>
    ''' Set by the first Dispose call so later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                tmrPing.Dispose()
                tmrPingTimeout.Dispose()
                ' Stops the timers and closes the client; the log created by the constructor is
                ' disposed as well.
                If mTcp IsNot Nothing Then mTcp.Close()
                If Not pDsLog Is Nothing Then
                    pDsLog.Dispose()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
