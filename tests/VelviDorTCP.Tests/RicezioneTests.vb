Imports System.IO
Imports GalneLioFileIni

''' <summary>
''' Same collection as DcTcpTests, so the two classes never overwrite the shared ini at the same
''' time.
''' </summary>
<Collection("DcTcp")>
Public Class RicezioneTests

    ''' <summary>A document folder for the stand-in server: header, body, script and pages.</summary>
    Private Shared Function Documento(ByVal s As ServerDocumenti, ByVal Id As String, ByVal NumeroPagine As Integer) As String
        ' A GUID suffix gives every call its own folder under Invio, so the same Id can be built
        ' more than once; CreateDirectory also makes Invio itself.
        Dim strCartella = Path.Combine(s.Cartella, "Invio", Id & "_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strCartella)
        File.WriteAllText(Path.Combine(strCartella, Id & ".ini"), "[Proprieta]" & vbLf & "Id=" & Id & vbLf & "[Collegati]" & vbLf & "NumeroCollegati=2" & vbLf)
        ' The 20000-character body is checked by size once it lands in Corpi.
        File.WriteAllText(Path.Combine(strCartella, Id & ".corpo"), New String("c"c, 20000))
        File.WriteAllText(Path.Combine(strCartella, Id & ".script"), "script")
        ' NumeroPagine 0 produces a document with a header, body and script but no pages, which is
        ' the empty case.
        For intPagina = 1 To NumeroPagine
            ' Pages are named 000001.vds onward; page 1 holds "pagina 1" plus vbLf, 9 bytes,
            ' repeated 3000 times, so 27000 bytes.
            File.WriteAllText(Path.Combine(strCartella, intPagina.ToString("000000") & ".vds"), String.Concat(Enumerable.Repeat("pagina " & intPagina & vbLf, 3000)))
        Next
        Return strCartella
    End Function

    ' J3, J4: a document with two pages, the same document again (duplicate), a linked document
    ' (received whole after the duplicate), an empty document.
    <Fact>
    Public Sub J3_J4_DocumentoDuplicatoEVuoto()
        Using s As New ServerDocumenti()
            Dim strD1 = Documento(s, "D1", 2)
            ' D1 is queued twice so the second copy is a duplicate, D4 is passed as --collegato,
            ' and D2 has zero pages.
            s.Avvia(String.Format("--utenti anna --documento ""{0}"" --documento ""{0}"" --collegato ""{1}"" --documento ""{2}""", strD1, Documento(s, "D4", 1), Documento(s, "D2", 0)))
            s.Connetti()
            ' D2's end is the last event expected; on failure the message lists every recorded
            ' event.
            Assert.True(ServerDocumenti.Attendi(Function() s.HaEvento("FineRicezioneDocumento(D2, False, True)")), String.Join(vbLf, s.Eventi))

            ' Skip(1) passes over the first recorded event. The duplicate gets a start and an end
            ' but no pages, the linked D4 gets pages and an end with no start, and the empty D2
            ' gets a notification carrying its Id before its end.
            Assert.Equal({"InizioRicezioneDocumento(D1, D1.ini)", "PaginaRicevuta(D1, 000001.vds)", "PaginaRicevuta(D1, 000002.vds)", "FineRicezioneDocumento(D1, False, False)",
                          "InizioRicezioneDocumento(D1, D1.ini)", "FineRicezioneDocumento(D1, True, False)",
                          "PaginaRicevuta(D4, 000001.vds)", "FineRicezioneDocumento(D4, False, False)",
                          "InizioRicezioneDocumento(D2, D2.ini)", "NotificaMessaggio(%$ISC_DOCUMENTOVUOTO=, D2)"}, s.Eventi.Skip(1).Take(10))
            ' Pagine(1) is the second page delivered, D1's page 2, compared byte for byte with the
            ' file sent.
            Assert.Equal(File.ReadAllBytes(Path.Combine(strD1, "000002.vds")), s.Pagine(1))
            Dim strDocumenti = Path.Combine(s.Cartella, "Documenti")
            ' Once received, D1's header must hold the Documenti folder as Percorso1 under
            ' Collegati.
            Assert.Equal(strDocumenti, New DsFileIni().ReadIniString(Path.Combine(strDocumenti, "D1.ini"), "Collegati", "Percorso1", "", 255))
            Assert.True(Directory.Exists(Path.Combine(strDocumenti, "D1")))
            Assert.Equal(20000, New FileInfo(Path.Combine(s.Cartella, "Corpi", "D1.corpo")).Length)
            Assert.True(File.Exists(Path.Combine(s.Cartella, "Corpi", "D1.script")))
            ' The duplicate's header stays in the reception folder.
            Assert.True(File.Exists(Path.Combine(s.Cartella, "Ricezione", "D1.ini")))
        End Using
    End Sub

    ' J4: compressed pages arrive gunzipped; a cancel sends AnnullaOperazione and still acknowledges.
    <Fact>
    Public Sub J4_PagineCompresse_Annulla()
        ' UsaCompressione:=True goes into the ini, so the client asks the server for compressed
        ' pages.
        Using s As New ServerDocumenti(UsaCompressione:=True)
            Dim strD3 = Documento(s, "D3", 3)
            s.Avvia(String.Format("--utenti anna --documento ""{0}""", strD3))
            s.Connetti()
            ' The handler is added after Connetti and sets the cancel flag on the first page
            ' received, so later pages are not expected.
            AddHandler s.Client.PaginaRicevuta, Sub(i, n, b) s.Client.AnnullaRicezioneDcumento = True
            Assert.True(ServerDocumenti.Attendi(Function() s.HaEvento("FineRicezioneDocumento(D3, False, False)")), String.Join(vbLf, s.Eventi))

            ' Only the first of the three pages arrives, and its bytes equal the file on disk.
            Assert.Equal(File.ReadAllBytes(Path.Combine(strD3, "000001.vds")), s.Pagine.Single())
            Assert.Contains("|1F8B", s.Uscita)
            Dim r = s.Ricevuti()
            ' The acknowledgement must come right after the cancel message in the server's
            ' printout.
            Dim intAnnulla = Array.IndexOf(r, "%$ICS_ANNULLAOPERAZIONE")
            Assert.Equal("%$ICS_FILERICEVUTOCORRETTAMENTE", r(intAnnulla + 1))
        End Using
    End Sub

    ' J3: a file name that leads outside the reception folder is refused and the connection ends.
    <Fact>
    Public Sub J3_NomeFuoriDallaCartellaRifiutato()
        Using s As New ServerDocumenti()
            s.ConnettiAMano()
            s.Scrivi("%$QSC_RICHIESTAINVIODOCUMENTO[%$&]")
            ' The header name "..\fuori.ini" climbs out of Cartella\Ricezione, so it would resolve
            ' to Cartella\fuori.ini, the path checked below.
            s.Scrivi("%$ASC_INFODOCUMENTO1=D9|..\fuori.ini|5||0||0|0[%$&]")
            ' Five bytes match the size 5 declared in the header.
            s.Scrivi("12345")
            Assert.True(ServerDocumenti.Attendi(Function() s.HaEvento("StatoConnessione(False, True)")))
            Assert.False(File.Exists(Path.Combine(s.Cartella, "fuori.ini")))
        End Using
    End Sub

End Class
