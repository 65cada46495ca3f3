Imports System.Threading
Imports PdfSharp.Pdf.IO
Imports VelviDor.MetaDrawPrint

''' <summary>
''' Drives DcMetaDrawPrint's PDF save through its forms with Pilota answering each window, and its
''' printing through the default CUPS queue checked by the PDF it writes.
''' </summary>
Public Class DcMetaDrawPrintTests

    ''' <summary>
    ''' One fresh folder per test instance, so a Doc.pdf written by one test is never found by
    ''' another.
    ''' </summary>
    Private ReadOnly mCartella As String = Path.Combine(Path.GetTempPath(), "mdp_" & Guid.NewGuid().ToString("N"))

    ''' <summary>N page files of the MetaDraw stand-in's format, A4 portrait.</summary>
    Private Function Pagine(ByVal N As Integer) As String()
        Directory.CreateDirectory(mCartella)
        ' Returns full paths in page order, named 000001.vds and up, each page carrying its own
        ' number in its text.
        Return Enumerable.Range(1, N).Select(Function(i)
                                                 Dim f = Path.Combine(mCartella, i.ToString("000000") & ".vds")
                                                 File.WriteAllText(f, "VDS 11906 16838" & vbLf & "T 1440 1440 400 Pagina " & i & vbLf)
                                                 Return f
                                             End Function).ToArray()
    End Function

    ' B4: licence accepted, options chosen, the PDF written with them.
    <Fact>
    Public Sub B4_SalvaPdf_Legacy_ConLeOpzioni()
        ' DocumentName has no extension; the saved file is that name plus ".pdf", as the open
        ' below expects.
        Dim Stampa As New DcMetaDrawPrint With {.DocumentName = Path.Combine(mCartella, "Doc")}
        Using p As New Pilota
            p.Quando("frmLicenzaPdf", Sub(f) Pilota.Ctl(Of Button)(f, "btnAccetto").PerformClick())
            p.Quando("frmSalvaPdf", Sub(f)
                                        Pilota.Ctl(Of RadioButton)(f, "rdb_Orizzontale").Checked = True
                                        ' Index 2 is A5, as the page size checked below shows.
                                        Pilota.Ctl(Of ComboBox)(f, "cmbDimensionePagina").SelectedIndex = 2
                                        Pilota.Ctl(Of TextBox)(f, "txtTitolo").Text = "Titolo1"
                                        Pilota.Ctl(Of TextBox)(f, "txtAutore").Text = "Anna"
                                        Pilota.Ctl(Of TextBox)(f, "txtOggetto").Text = "Oggetto1"
                                        Pilota.Ctl(Of ComboBox)(f, "cmbDpi").SelectedIndex = 0
                                        Pilota.Ctl(Of Button)(f, "btnOk").PerformClick()
                                    End Sub)
            ' Mono's save dialog: Save, on the name the code proposes.
            p.Quando("DialogForm", Sub(f) f.AcceptButton.PerformClick())
            ' Pilota answers each window as it opens, so this call runs through to the written
            ' PDF.
            Stampa.SalvaPdf_Legacy(Pagine(3))
        End Using
        Using pdf = PdfReader.Open(Path.Combine(mCartella, "Doc.pdf"), PdfDocumentOpenMode.Import)
            Assert.Equal(3, pdf.PageCount)
            ' A5 landscape: 21 x 14.8 cm.
            Assert.Equal(595.3, pdf.Pages(0).Width.Point, 1)
            Assert.Equal(419.5, pdf.Pages(0).Height.Point, 1)
            Assert.Equal("Titolo1", pdf.Info.Title)
            Assert.Equal("Anna", pdf.Info.Author)
            Assert.Equal("Oggetto1", pdf.Info.Subject)
        End Using
    End Sub

    ' B4: Cancel on the licence stops everything.
    <Fact>
    Public Sub B4_LicenzaAnnullata_NienteScritto()
        Dim Stampa As New DcMetaDrawPrint With {.DocumentName = Path.Combine(mCartella, "Doc")}
        Using p As New Pilota
            p.Quando("frmLicenzaPdf", Sub(f) Pilota.Ctl(Of Button)(f, "btnAnnulla").PerformClick())
            Stampa.SalvaPdf_Legacy(Pagine(1))
            ' Only the licence form opened, so cancelling it stops the options form and the save
            ' dialog from ever appearing.
            Assert.Equal({"frmLicenzaPdf"}, p.Aperti)
        End Using
        Assert.False(File.Exists(Path.Combine(mCartella, "Doc.pdf")))
    End Sub

    ''' <summary>Opens frmSalvaPdf, lets Azione work on it, and returns the author it showed on opening.</summary>
    Private Shared Function ApriOpzioni(ByVal Azione As Action(Of Form)) As String
        ' The author is read before Azione runs, so the result is what the form loaded from the
        ' saved preferences, not what Azione typed.
        Dim strAutore As String = Nothing
        Using p As New Pilota, f As New frmSalvaPdf
            p.Quando("frmSalvaPdf", Sub(x)
                                        strAutore = Pilota.Ctl(Of TextBox)(x, "txtAutore").Text
                                        Azione(x)
                                    End Sub)
            ' ShowDialog blocks until Azione closes the form, so strAutore is set by the time it
            ' is returned.
            f.ShowDialog()
        End Using
        Return strAutore
    End Function

    ' B4: the options are kept as preferences only on OK.
    <Fact>
    Public Sub B4_PreferenzeSalvateSoloConOk()
        ' The first opening, cancelled, only captures the starting author.
        Dim strIniziale = ApriOpzioni(Sub(f) Pilota.Ctl(Of Button)(f, "btnAnnulla").PerformClick())
        ApriOpzioni(Sub(f)
                        Pilota.Ctl(Of TextBox)(f, "txtAutore").Text = "Annullato"
                        Pilota.Ctl(Of Button)(f, "btnAnnulla").PerformClick()
                    End Sub)
        ' The third opening still shows the starting author, proving the cancelled "Annullato" was
        ' not kept; its OK then stores "Confermato" and dpi index 3.
        Assert.Equal(strIniziale, ApriOpzioni(Sub(f)
                                                  Pilota.Ctl(Of TextBox)(f, "txtAutore").Text = "Confermato"
                                                  Pilota.Ctl(Of ComboBox)(f, "cmbDpi").SelectedIndex = 3
                                                  Pilota.Ctl(Of Button)(f, "btnOk").PerformClick()
                                              End Sub))
        Dim intDpi As Integer
        ' The fourth opening shows both values kept by the OK and closes without saving anything.
        Assert.Equal("Confermato", ApriOpzioni(Sub(f)
                                                   intDpi = Pilota.Ctl(Of ComboBox)(f, "cmbDpi").SelectedIndex
                                                   f.Close()
                                               End Sub))
        Assert.Equal(3, intDpi)
    End Sub

    ' B4: fixed paper sizes are read-only, the custom size is editable, orientation swaps the sides.
    <Fact>
    Public Sub B4_DimensionePagina()
        Dim Letture As New List(Of String)
        ApriOpzioni(Sub(f)
                        Dim Carta = Pilota.Ctl(Of ComboBox)(f, "cmbDimensionePagina")
                        Dim L = Pilota.Ctl(Of TextBox)(f, "txtLarghezza"), A = Pilota.Ctl(Of TextBox)(f, "txtAltezza")
                        ' Records the paper name, width, height, both read-only flags and the
                        ' height box colour as one line.
                        Dim Leggi = Sub() Letture.Add(String.Join(" ", Carta.Text, L.Text, A.Text, L.ReadOnly, A.ReadOnly, A.BackColor.Name))
                        Leggi()
                        ' Traced: the form starts on A4 portrait 21 x 29.7; landscape plus index 0
                        ' gives A3 with the sides swapped, 42 x 29.7; index 5 is the custom size,
                        ' editable, at 0 x 0.
                        Pilota.Ctl(Of RadioButton)(f, "rdb_Orizzontale").Checked = True
                        Carta.SelectedIndex = 0
                        Leggi()
                        Carta.SelectedIndex = 5
                        Leggi()
                        f.Close()
                    End Sub)
        Assert.Equal({"dslps_A4 21 29.7 True True ButtonFace", "dslps_A3 42 29.7 True True ButtonFace",
                      "dslps_Personalizzato 0 0 False False Window"}, Letture)
    End Sub

    ''' <summary>
    ''' The CUPS PDF queue writes its files into ~/PDF.
    ''' </summary>
    Private Shared ReadOnly CartellaPdf As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")

    ''' <summary>Prints the pages, then waits for the PDF that the CUPS queue writes (Nothing after 20 s).</summary>
    Private Shared Function Stampa(ByVal Files() As String) As String
        Directory.CreateDirectory(CartellaPdf)
        ' The snapshot taken before printing lets only files that appear afterwards count as this
        ' job's output.
        Dim Prima = Directory.GetFiles(CartellaPdf)
        Dim Stampante As New DcMetaDrawPrint With {.DocumentName = "Prova"}
        ' Prints on the default printer, which here is the CUPS PDF queue.
        Stampante.StampaDocumento(Files)
        Dim Nuovi As String() = Nothing
        SpinWait.SpinUntil(Function()
                               Nuovi = Directory.GetFiles(CartellaPdf).Except(Prima).ToArray()
                               Return Nuovi.Length > 0
                           End Function, 20000)
        Thread.Sleep(1000)
        Return Nuovi.FirstOrDefault()
    End Function

    ' B2: the printer dialog offers pages 1..MaximumPage and PrinterSettings keeps the range chosen.
    <Fact>
    Public Sub B2_ShowPrinterDialog_Intervallo()
        ' MaximumPage 5 makes the dialog offer pages 1 to 5, which appear as "1" and "5" in its
        ' two boxes.
        Dim Stampante As New DcMetaDrawPrint With {.MaximumPage = 5}
        Dim Offerte As String() = Nothing
        Using p As New Pilota
            p.Quando("DialogForm", Sub(f)
                                       Dim Controlli = f.Controls.Cast(Of Control)().SelectMany(Function(g) g.Controls.Cast(Of Control)()).ToList()
                                       Dim Da = Controlli.OfType(Of TextBox)().ToList()
                                       ' The boxes' initial texts are saved before they are
                                       ' overwritten with 2 and 3.
                                       Offerte = Da.Select(Function(t) t.Text).ToArray()
                                       Controlli.OfType(Of RadioButton)().Single(Function(r) r.Text = "Pa&ges").Checked = True
                                       Da(0).Text = "2"
                                       Da(1).Text = "3"
                                       f.AcceptButton.PerformClick()
                                   End Sub)
            Assert.Equal(DialogResult.OK, Stampante.ShowPrinterDialog())
        End Using
        Assert.Equal({"1", "5"}, Offerte)
        Assert.Equal(Drawing.Printing.PrintRange.SomePages, Stampante.PrinterSettings.PrintRange)
        ' The range typed in the dialog ends up in PrinterSettings as FromPage 2 and ToPage 3.
        Assert.Equal({2, 3}, {Stampante.PrinterSettings.FromPage, Stampante.PrinterSettings.ToPage})
    End Sub

    ' B1: the pages are printed on the default printer (CUPS' PDF queue here).
    <Fact>
    Public Sub B1_StampaDocumento()
        ' Three page files give three PDF pages.
        Using pdf = PdfReader.Open(Stampa(Pagine(3)), PdfDocumentOpenMode.Import)
            Assert.Equal(3, pdf.PageCount)
        End Using
    End Sub

    ' B1: Abort after the first page stops the job.
    <Fact>
    Public Sub B1_AbortDopoLaPrimaPagina()
        Dim blnAbort As Boolean = False
        Using p As New Pilota
            ' Abort is clicked as soon as the progress window shows the first page done.
            p.Quando("frmAvanzamento", Sub(f)
                                           ' The handler hooks the label's TextChanged, which
                                           ' fires as progress is reported; a bar value of 1 means
                                           ' the first page is done, and only then is Abort
                                           ' clicked.
                                           Dim Barra = Pilota.Ctl(Of ProgressBar)(f, "prgAvanzamento")
                                           AddHandler Pilota.Ctl(Of Label)(f, "lblAvanzamento").TextChanged,
                                               Sub()
                                                   If Barra.Value = 1 Then
                                                       Pilota.Ctl(Of Button)(f, "btnAbort").PerformClick()
                                                       blnAbort = True
                                                   End If
                                               End Sub
                                       End Sub)
            Dim strPdf = Stampa(Pagine(3))
            Assert.True(blnAbort)
            ' After Abort the queue may write no file at all (Nothing) or a PDF with fewer than
            ' the three pages.
            Assert.True(strPdf Is Nothing OrElse PdfReader.Open(strPdf, PdfDocumentOpenMode.Import).PageCount < 3)
        End Using
    End Sub

End Class
