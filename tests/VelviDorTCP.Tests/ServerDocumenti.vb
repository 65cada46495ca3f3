Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' One client run: the stand-in document server of stubs/ on a free port, fresh folders, the
''' part's settings file written for them, and a DcTcp whose events are recorded.
''' </summary>
Public NotInheritable Class ServerDocumenti
    Implements IDisposable

    ''' <summary>
    ''' Each instance takes its own port and its own temporary folder, so runs don't share server
    ''' endpoints or files.
    ''' </summary>
    Public ReadOnly Porta As Integer = PortaLibera()
    Public ReadOnly Cartella As String = Path.Combine(Path.GetTempPath(), "dctcp_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Eventi also serves as the lock for Pagine.
    ''' </summary>
    Public ReadOnly Eventi As New List(Of String)
    Public ReadOnly Pagine As New List(Of Byte())
    ''' <summary>
    ''' mUscita is filled from the process output thread and read by tests, so every access goes
    ''' through SyncLock.
    ''' </summary>
    Private ReadOnly mUscita As New Text.StringBuilder
    Private mServer As Process
    Private mManuale As TcpClient
    ''' <summary>
    ''' WithEvents means that assigning Client attaches the Handles methods below to that DcTcp.
    ''' </summary>
    Public WithEvents Client As VelviDor.TCP.DcTcp

    ''' <summary>
    ''' The folders are created first, then the ini beside the test binaries is rewritten; a DcTcp
    ''' created afterwards uses these folders and this port.
    ''' </summary>
    Public Sub New(Optional ByVal Utente As String = "anna", Optional ByVal UsaCompressione As Boolean = False)
        For Each strCartella In {"Ricezione", "Documenti", "Corpi"}
            Directory.CreateDirectory(Path.Combine(Cartella, strCartella))
        Next
        Dim strIni = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VelviDorTCP.ini")
        ' A Boolean joined to a string gives "True" or "False", and the lines are joined with
        ' vbLf, which DcTcpTests relies on when it edits the file.
        File.WriteAllText(strIni, String.Join(vbLf, "[DcSettings]",
            "DirectoryRicezione=" & Path.Combine(Cartella, "Ricezione"), "DirectoryDocumenti=" & Path.Combine(Cartella, "Documenti"),
            "DirectoryCorpi=" & Path.Combine(Cartella, "Corpi"), "DirectoryLog=" & Path.Combine(Cartella, "Log"),
            "Utente=" & Utente, "Licenza=L-1", "IndirizzoRemoto=127.0.0.1", "PortaRemota=" & Porta,
            "InviaDocumento=False", "EmulaFronteRetro=True", "UsaCompressione=" & UsaCompressione))
    End Sub

    Public Sub Avvia(ByVal Opzioni As String)
        ' DocumentServer.exe is run from the test binary folder with --port Porta ahead of the
        ' caller's options.
        Dim psi As New ProcessStartInfo("mono", String.Format("""{0}"" --port {1} {2}", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DocumentServer.exe"), Porta, Opzioni)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        mServer = Process.Start(psi)
        ' The handler is attached before BeginOutputReadLine, so no line of output is lost.
        AddHandler mServer.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then SyncLock mUscita : mUscita.AppendLine(e.Data) : End SyncLock
        mServer.BeginOutputReadLine()
        ' Avvia returns once "In ascolto" appears or after Attendi's 20 s, and the result is not
        ' checked.
        Attendi(Function() Uscita.Contains("In ascolto"))
    End Sub

    Public Sub Connetti()
        Client = New VelviDor.TCP.DcTcp
        Client.Connetti()
    End Sub

    ''' <summary>The test plays the server: the client connects to a bare listener on Porta.</summary>
    Public Sub ConnettiAMano()
        ' The listener must be running before Connetti, or the client's attempt finds no one on
        ' Porta.
        Dim l As New TcpListener(IPAddress.Loopback, Porta)
        l.Start()
        Connetti()
        ' Only one connection is accepted, then listening stops.
        mManuale = l.AcceptTcpClient()
        l.Stop()
    End Sub

    ''' <summary>Sends text as the hand-played server, in a read of its own.</summary>
    Public Sub Scrivi(ByVal Testo As String)
        Dim b = Text.Encoding.ASCII.GetBytes(Testo)
        mManuale.GetStream().Write(b, 0, b.Length)
        ' The 300 ms pause is what lets each write reach the client as a separate read.
        Thread.Sleep(300)
    End Sub

    ''' <summary>What the client sends to the hand-played server until it closes the connection; Nothing if it is still open after Millisecondi of silence.</summary>
    Public Function LeggiFinoAllaChiusura(ByVal Millisecondi As Integer) As String
        Dim Flusso = mManuale.GetStream()
        Flusso.ReadTimeout = Millisecondi
        Dim Letto As New Text.StringBuilder
        Dim b(4095) As Byte
        Try
            Do
                Dim n = Flusso.Read(b, 0, b.Length)
                ' Read returns 0 when the client closes its end, and everything gathered so far is
                ' returned.
                If n = 0 Then Return Letto.ToString()
                Letto.Append(Text.Encoding.ASCII.GetString(b, 0, n))
            Loop
        Catch ex As IOException
            ' A ReadTimeout surfaces here as an IOException, which means the connection stayed
            ' open.
            Return Nothing
        End Try
    End Function

    ''' <summary>The server's printout: "&lt; " received, "&gt; " sent.</summary>
    Public ReadOnly Property Uscita As String
        Get
            SyncLock mUscita
                Return mUscita.ToString()
            End SyncLock
        End Get
    End Property

    Public Function Ricevuti() As String()
        ' Splitting on both CR and LF with empty entries removed handles either line ending; only
        ' lines starting with "< " are kept, without that prefix.
        Return Uscita.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(r) r.StartsWith("< ")).Select(Function(r) r.Substring(2)).ToArray()
    End Function

    Public Function Registra(ByVal Evento As String) As String
        SyncLock Eventi
            Eventi.Add(Evento)
        End SyncLock
        Return Evento
    End Function

    ''' <summary>
    ''' The match is exact, so the expected string must reproduce Registra's formatting, Boolean
    ''' text included.
    ''' </summary>
    Public Function HaEvento(ByVal Evento As String) As Boolean
        SyncLock Eventi
            Return Eventi.Contains(Evento)
        End SyncLock
    End Function

    Private Sub Client_StatoConnessione(Connesso As Boolean, Errore As Boolean) Handles Client.StatoConnessione
        Registra(String.Format("StatoConnessione({0}, {1})", Connesso, Errore))
    End Sub

    Private Sub Client_NotificaMessaggio(Messaggio As String, Valore As String) Handles Client.NotificaMessaggio
        Registra(String.Format("NotificaMessaggio({0}, {1})", Messaggio, Valore))
    End Sub

    Private Sub Client_InizioRicezioneDocumento(IdDocumento As String, NomeFileIntestazione As String) Handles Client.InizioRicezioneDocumento
        Registra(String.Format("InizioRicezioneDocumento({0}, {1})", IdDocumento, NomeFileIntestazione))
    End Sub

    Private Sub Client_PaginaRicevuta(IdDocumento As String, NomeFilePagina As String, ByteArray() As Byte) Handles Client.PaginaRicevuta
        ' The page is stored before its event is recorded, so a test that sees the event can
        ' already read the page.
        SyncLock Eventi
            Pagine.Add(ByteArray)
        End SyncLock
        Registra(String.Format("PaginaRicevuta({0}, {1})", IdDocumento, NomeFilePagina))
    End Sub

    Private Sub Client_FineRicezioneDocumento(IdDocumento As String, DocumentoDuplicato As Boolean, DocumentoVuoto As Boolean) Handles Client.FineRicezioneDocumento
        Registra(String.Format("FineRicezioneDocumento({0}, {1}, {2})", IdDocumento, DocumentoDuplicato, DocumentoVuoto))
    End Sub

    ''' <summary>
    ''' The condition is polled every 20 ms and evaluated once more after the deadline, so the
    ''' result reflects the latest state.
    ''' </summary>
    Public Shared Function Attendi(ByVal Condizione As Func(Of Boolean), Optional ByVal Millisecondi As Integer = 20000) As Boolean
        Dim sw = Stopwatch.StartNew()
        While Not Condizione() AndAlso sw.ElapsedMilliseconds < Millisecondi
            Thread.Sleep(20)
        End While
        Return Condizione()
    End Function

    Public Shared Function PortaLibera() As Integer
        ' Port 0 makes the system pick a free port; the listener is stopped at once so the port
        ' can be reused.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        PortaLibera = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Disconnetti is called only while connected; then the client, the hand-played
            ' connection and the server process are closed in that order.
            If Client IsNot Nothing AndAlso Client.Connesso Then Client.Disconnetti()
            Client?.Dispose()
            mManuale?.Close()
            mServer?.Kill()
            mServer?.WaitForExit(5000)
        Catch
        End Try
    End Sub

End Class
