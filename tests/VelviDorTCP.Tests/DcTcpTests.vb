Imports System.IO
Imports FenroDor.TcpUdt

''' <summary>
''' The shared "DcTcp" collection stops these tests from running in parallel with RicezioneTests,
''' because every ServerDocumenti rewrites the same VelviDorTCP.ini beside the test binaries.
''' </summary>
<Collection("DcTcp")>
Public Class DcTcpTests

    ''' <summary>
    ''' Comandi supplies several of the protocol strings these tests wait for or compare, such as
    ''' ConfermoConnessione, Arrivederci, Ping and LicenzeInsufficienti.
    ''' </summary>
    Private Shared ReadOnly Comandi As New DsTcpUdtComandi

    ' J1, J5: the handshake's answers, the client's messages in order once accepted, then Disconnetti.
    <Fact>
    Public Sub J1_HandshakeAccettato_J5_Disconnetti()
        Using s As New ServerDocumenti("anna")
            ' The server name is given as "Srv=1" so that it contains an "=", and the version
            ' 02.00.00 differs from the client's own 01.00.01 checked below.
            s.Avvia("--utenti anna,luca --licenze 1 --nome Srv=1 --versione 02.00.00")
            s.Connetti()
            Assert.True(ServerDocumenti.Attendi(Function() s.HaEvento("StatoConnessione(True, False)")))
            ' Waiting for ConfermoConnessione in the printout means the whole handshake has been
            ' logged before r is read by index.
            Assert.True(ServerDocumenti.Attendi(Function() s.Ricevuti().Contains(Comandi.ClientToServer.Informa.ConfermoConnessione)))

            Dim r = s.Ricevuti()
            Assert.Equal("%$ACS_UTENTE=anna", r(0))
            ' The MAC must be six uppercase hex pairs joined by colons.
            Assert.Matches("^%\$ACS_MACADDRESS=([0-9A-F]{2}:){5}[0-9A-F]{2}$", r(1))
            Dim strMac = r(1).Substring(r(1).IndexOf("=") + 1).ToLower()
            ' The lowercased MAC must match an address file under /sys/class/net, so it has to
            ' belong to one of this machine's interfaces, and the test needs that folder to exist.
            Assert.Contains(strMac, Directory.GetDirectories("/sys/class/net").Select(Function(d) File.ReadAllText(Path.Combine(d, "address")).Trim()))
            ' The client reports its own version, 01.00.01, not the server's 02.00.00.
            Assert.Equal({"%$ACS_LICENZA=L-1", "%$ACS_VERSIONE=01.00.01"}, r.Skip(2).Take(2))
            Assert.StartsWith("%$ICS_VERSIONECLIENT=", r(4))
            ' The flags come from the ini written by ServerDocumenti: InviaDocumento=False gives
            ' 0, EmulaFronteRetro=True gives -1 (a VB True as a number), and UsaCompressione=False
            ' gives 0.
            Assert.Equal({"%$ICS_INVIADOCUMENTO=0", "%$ICS_EMULAFRONTERETRO=-1", "%$ICS_USACOMPRESSIONE=0", "%$ICS_CONFERMOCONNESSIONE"}, r.Skip(5).Take(4))
            ' The value after the first "=" is kept whole.
            Assert.Equal("Srv=1", s.Client.NomeServer)
            Assert.Equal("02.00.00", s.Client.VersioneServer)
            ' Porta is held by the client as text, so it is compared with the port's string form.
            Assert.Equal(s.Porta.ToString(), s.Client.Porta)
            Assert.True(s.Client.Connesso)
            Assert.Equal("In attesa", New VelviDor.TCP.DcTcpAttività().Descrizione())
            ' The log goes to Cartella\Log because the ini sets DirectoryLog there.
            Assert.NotEmpty(Directory.GetFiles(Path.Combine(s.Cartella, "Log"), "VelviDorTcp_*.txt"))

            s.Client.Disconnetti()
            ' Arrivederci must reach the server, and only then is Connesso expected to turn False.
            Assert.True(ServerDocumenti.Attendi(Function() s.Ricevuti().Contains(Comandi.ClientToServer.Informa.Arrivederci)))
            Assert.True(ServerDocumenti.Attendi(Function() Not s.Client.Connesso))
        End Using
    End Sub

    ' J1: without a user setting "<machine> <user>" is sent; a user not accepted is refused.
    <Fact>
    Public Sub J1_UtenteNonAccettato_ConIlNomeDellaMacchina()
        ' An empty Utente writes "Utente=" into the ini, so the client falls back to machine name
        ' and user name.
        Using s As New ServerDocumenti("")
            s.Avvia("--utenti anna --licenze 1")
            s.Connetti()
            ' The refusal's value is empty, so nothing follows the comma in the recorded event.
            Assert.True(ServerDocumenti.Attendi(Function() s.HaEvento("NotificaMessaggio(%$ISC_UTENTENONACCETTATO, )")))
            Assert.Equal("%$ACS_UTENTE=" & Environment.MachineName & " " & Environment.UserName, s.Ricevuti()(0))
            Assert.True(ServerDocumenti.Attendi(Function() Not s.Client.Connesso))
            ' The accepted state must never have been reported for the refused user.
            Assert.False(s.HaEvento("StatoConnessione(True, False)"))
        End Using
    End Sub

    ' J1: a second client while the only seat is taken gets LicenzeInsufficienti.
    <Fact>
    Public Sub J1_LicenzeInsufficienti()
        Using primo As New ServerDocumenti("anna")
            primo.Avvia("--utenti anna --licenze 1")
            primo.Connetti()
            ' The first client must hold the single licence before the second one tries.
            Assert.True(ServerDocumenti.Attendi(Function() primo.HaEvento("StatoConnessione(True, False)")))
            ' A second client in this process needs a log file of its own.
            Dim strIni = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VelviDorTCP.ini")
            ' The replace depends on the ini lines being joined with vbLf and on the DirectoryLog
            ' line not being the last; the first client has already read the original file.
            File.WriteAllText(strIni, File.ReadAllText(strIni).Replace("Log" & vbLf, "Log2" & vbLf))
            ' This client is built directly, not through ServerDocumenti, so its events go only to
            ' the handler below.
            Dim secondo As New VelviDor.TCP.DcTcp
            Dim strNotifica As String = Nothing
            AddHandler secondo.NotificaMessaggio, Sub(m, v) strNotifica = m
            secondo.Connetti()
            Assert.True(ServerDocumenti.Attendi(Function() strNotifica IsNot Nothing))
            Assert.Equal(Comandi.ServerToClient.Informa.LicenzeInsufficienti, strNotifica)
            Assert.True(ServerDocumenti.Attendi(Function() Not secondo.Connesso))
            ' Being refused does not disconnect the client that already holds the seat.
            Assert.True(primo.Client.Connesso)
        End Using
    End Sub

    ''' <summary>
    ''' Avvia is not called, so nothing listens on Porta and the attempt ends with
    ''' StatoConnessione(False, True).
    ''' </summary>
    <Fact>
    Public Sub J1_ServerIrraggiungibile()
        Using s As New ServerDocumenti()
            s.Connetti()
            Assert.True(ServerDocumenti.Attendi(Function() s.HaEvento("StatoConnessione(False, True)")))
            Assert.False(s.Client.Connesso)
        End Using
    End Sub

    ' J2: an idle client pings a silent server after tmrPing; with a server newer than
    ' 0001.0009.0023 and no answer within tmrPingTimeout the connection is closed.
    <Fact>
    Public Sub J2_PingAlServerSilenzioso_PoiChiusura()
        Using s As New ServerDocumenti()
            s.ConnettiAMano()
            For Each strTimer In {"tmrPing", "tmrPingTimeout"}
                ' The timers are non-public instance properties of type Timers.Timer, reached by
                ' reflection and cut to 500 and 1500 ms so the test runs within seconds.
                Dim t = CType(GetType(VelviDor.TCP.DcTcp).GetProperty(strTimer, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(s.Client), Timers.Timer)
                t.Interval = If(strTimer = "tmrPing", 500, 1500)
            Next
            ' Server version 0002.0000.0000 is above the 0001.0009.0023 threshold, and each
            ' message ends with the "[%$&]" terminator.
            s.Scrivi(Comandi.ServerToClient.Informa.VersioneServer & "0002.0000.0000[%$&]" & Comandi.ServerToClient.Informa.UtenteAccettato & "[%$&]")
            Dim sw = Diagnostics.Stopwatch.StartNew()
            Dim strInviato = s.LeggiFinoAllaChiusura(10000)
            Assert.NotNull(strInviato)
            ' The client cannot close before the 1500 ms ping timeout; the 9000 ms ceiling leaves
            ' room for the 500 ms idle wait and scheduling.
            Assert.InRange(sw.ElapsedMilliseconds, 1500, 9000)
            ' The last two messages before closing must be the handshake confirmation and exactly
            ' one Ping.
            Assert.EndsWith(Comandi.ClientToServer.Informa.ConfermoConnessione & "[%$&]" & Comandi.ClientToServer.Informa.Ping & "[%$&]", strInviato)
        End Using
    End Sub

    ' A message split across two reads is joined; KbRicevuti rounds bytes/1024 to even.
    <Fact>
    Public Sub J5_MessaggioSpezzato_KbRicevuti()
        Using s As New ServerDocumenti()
            s.ConnettiAMano()
            ' Worked size: the 26-character prefix plus 1505 "x" plus the 5-character terminator
            ' make 1536 bytes.
            Dim strMessaggio = "%$ISC_MESSAGGIOISTANTANEO=" & New String("x"c, 1536 - 31)
            ' The first 700 characters go out alone; Scrivi's pause makes the client receive them
            ' as an incomplete message.
            s.Scrivi(strMessaggio.Substring(0, 700))
            s.Scrivi(strMessaggio.Substring(700) & "[%$&]")
            ' The event keeps the name with its "=" and passes the text after it as the value.
            Assert.True(ServerDocumenti.Attendi(Function() s.HaEvento("NotificaMessaggio(%$ISC_MESSAGGIOISTANTANEO=, " & New String("x"c, 1536 - 31) & ")")))
            ' 1536 / 1024 = 1.5, which rounds to the even 2.
            Assert.Equal(2UI, s.Client.KbRicevuti)
            s.Scrivi("%$ISC_MESSAGGIOISTANTANEO=" & New String("y"c, 1024 - 31) & "[%$&]")
            Assert.True(ServerDocumenti.Attendi(Function() s.Eventi.Where(Function(e) e.StartsWith("Notifica")).Count() = 2))
            ' The second message is 26 + 993 + 5 = 1024 bytes; the total of 2560 gives 2.5, which
            ' rounds to the even 2, so the counter stays unchanged.
            Assert.Equal(2UI, s.Client.KbRicevuti)
        End Using
    End Sub

End Class
