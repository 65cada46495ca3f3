Imports System.Reflection
Imports System.Threading
Imports VelviDor.Anteprima
Imports VelviDor.CommandBar.modCommandBar
Imports XtremeCommandBars

''' <summary>
''' xUnit runs tests of one collection one after another, so these tests do not race on
''' Application.OpenForms, the registry value, the clipboard or the PDF folder.
''' </summary>
<Collection("Anteprima")>
Public Class AnteprimaTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds one instance per test, so each test gets its own randomly named temporary
    ''' folder; Dispose deletes it.
    ''' </summary>
    Private ReadOnly mCartella As String = Path.Combine(Path.GetTempPath(), "ant_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Set by Apri and disposed in Dispose. Campo and the properties built on it read its private
    ''' fields.
    ''' </summary>
    Private mForm As frmDocumento

    ''' <summary>Writes the Windows name into Mono's registry through the stand-in of stubs/.</summary>
    Private Shared Sub ImpostaWindows(ByVal Nome As String)
        ' Waits for the helper process to exit, so the registry value is in place before any code
        ' under test reads it.
        Using p = Diagnostics.Process.Start("mono", String.Format("""{0}"" ""{1}""", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WindowsRegistry.exe"), Nome))
            p.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' Runs once before the first test of the class, so the form always starts from a known Windows
    ''' name.
    ''' </summary>
    Shared Sub New()
        ImpostaWindows("Windows 7 Professional")
    End Sub

    ''' <summary>A document's header in the documents folder and, unless Pagine is Nothing, its pages' folder.</summary>
    Private Function Documento(ByVal Pagine As String()) As String
        ' The header is rewritten on every call, so a test that opens a second document reuses the
        ' same D1.ini.
        Directory.CreateDirectory(mCartella)
        Dim strIntestazione = Path.Combine(mCartella, "D1.ini")
        File.WriteAllText(strIntestazione, "[Proprieta]" & vbLf & "Id=D1" & vbLf & "Descrizione=Documento uno" & vbLf)
        ' Nothing skips the pages folder entirely. An empty array still creates the folder with no
        ' pages, which A4 needs for the files it receives.
        If Pagine IsNot Nothing Then
            Directory.CreateDirectory(Path.Combine(mCartella, "D1"))
            For i = 0 To Pagine.Length - 1
                ' File names are 1-based and six digits wide: index 0 becomes "000001.vds".
                File.WriteAllText(Path.Combine(mCartella, "D1", (i + 1).ToString("000000") & ".vds"), Pagine(i))
            Next
        End If
        ' Apri passes this header path to DsDocAnteprima.
        Return strIntestazione
    End Function

    Private Shared Function Pagina(ByVal Testo As String) As String
        ' A one-page body with the same header line as DieciPagine and a single text line, so
        ' Disegnata's Single() finds exactly one item.
        Return "VDS 11906 16838" & vbLf & "T 1440 1440 400 " & Testo & vbLf
    End Function

    ''' <summary>Ten pages, enough for the disk's listing order to show: page i says "pagina i", i inches down.</summary>
    Private Shared Function DieciPagine() As String()
        ' Page i's second number is 1440 * i, so page 3 has 4320. The pages therefore differ in
        ' position as well as text, which A6 relies on.
        Return Enumerable.Range(1, 10).Select(Function(i) "VDS 11906 16838" & vbLf & "T 1440 " & 1440 * i & " 400 pagina " & i & vbLf).ToArray()
    End Function

    ''' <summary>The text of the page drawn.</summary>
    Private Function Disegnata() As String
        ' Reads the private _items list of the drawing control. Single() throws unless the page
        ' drawn holds exactly one text item, so this fits only pages built by Pagina or
        ' DieciPagine.
        Return CType(GetType(BTIS.MetaDraw.MetaDraw).GetField("_items", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Disegno), List(Of BTIS.MetaDraw.MetaDraw.TextItem)).Single().Text
    End Function

    ''' <summary>A1: the preview opened as its users open it, pumped until the pages are listed.</summary>
    Private Sub Apri(ByVal Intestazione As String)
        ' The document object is built from the header path alone; the pages are found from it
        ' when the form loads.
        mForm = New frmDocumento(False) With {.Documento = New GalneLioDocumenti.DsDocAnteprima(Intestazione)}
        mForm.Show()
        ' Loading runs from the form's _tmrCaricaDocumento timer, which can only tick while
        ' messages are pumped; hence the wait below.
        mForm.CaricaDocumento()
        ' Loading counts as finished once the timer is no longer enabled. Apri ignores Attendi's
        ' result, so after 10 s without that it goes on regardless.
        Attendi(Function() Not Campo(Of Windows.Forms.Timer)("_tmrCaricaDocumento").Enabled)
    End Sub

    ''' <summary>
    ''' Polls for up to 10 seconds, calling DoEvents each round so forms and timers on this thread
    ''' make progress.
    ''' </summary>
    Private Shared Function Attendi(ByVal Condizione As Func(Of Boolean)) As Boolean
        Dim sw = Diagnostics.Stopwatch.StartNew()
        While Not Condizione() AndAlso sw.ElapsedMilliseconds < 10000
            Application.DoEvents()
            Thread.Sleep(5)
        End While
        ' Evaluates the condition once more after the loop, so a condition that becomes true right
        ' at the deadline still reports True.
        Return Condizione()
    End Function

    Private Function Campo(Of T)(ByVal Nome As String) As T
        ' GetField returns Nothing for an unknown name, so a misspelt field fails here with a
        ' NullReferenceException.
        Return CType(GetType(frmDocumento).GetField(Nome, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(mForm), T)
    End Function

    Private ReadOnly Property Barra As AxXtremeCommandBars.AxCommandBars
        Get
            Return Campo(Of AxXtremeCommandBars.AxCommandBars)("_xcbMain")
        End Get
    End Property

    Private ReadOnly Property Lista As AxXtremeSuiteControls.AxListView
        Get
            ' The page list belongs to the thumbnails child form held in mfrmMiniature, not to
            ' frmDocumento itself.
            Return CType(Campo(Of frmMiniature)("mfrmMiniature").Controls("lvwPagine"), AxXtremeSuiteControls.AxListView)
        End Get
    End Property

    Private ReadOnly Property Disegno As BTIS.MetaDraw.MetaDraw
        Get
            Return Campo(Of BTIS.MetaDraw.MetaDraw)("_MetaDrawPro")
        End Get
    End Property

    Private Function Comando(ByVal Id As enmToolsID, Optional ByVal Tipo As XTPControlType = XTPControlType.xtpControlButton) As CommandBarControl
        ' The control type is part of the search, so edit and combo boxes are only found when Tipo
        ' is passed.
        Return Barra.FindControl(Tipo, Id, False, True)
    End Function

    Private Function Zoom(ByVal Id As enmToolsID) As String
        ' Returns the zoom combo box text after the command runs, which is the zoom the form ended
        ' up applying.
        Comando(Id).Execute()
        Return Comando(enmToolsID.tid_Zoom_Value, XTPControlType.xtpControlComboBox).Text
    End Function

    Private Function ZoomDigitato(ByVal Testo As String) As String
        Dim Casella = Comando(enmToolsID.tid_Zoom_Value, XTPControlType.xtpControlComboBox)
        Casella.Text = Testo
        ' Returns the text after the form has handled it, so rejected input reads back as the
        ' previous value (see A3).
        Casella.Execute()
        Return Casella.Text
    End Function

    <Fact>
    Public Sub A1_DocumentoDiDieciPagine()
        Apri(Documento(DieciPagine()))
        Assert.Equal("Documento uno", mForm.Text)
        ' Item tags hold file paths, and the order expected is by page name 000001 to 000010
        ' whatever order the disk lists them in.
        Assert.Equal(Enumerable.Range(1, 10).Select(Function(i) i.ToString("000000") & ".vds"), Lista.ListItems.Cast(Of XtremeSuiteControls.ListViewItem)().Select(Function(i) Path.GetFileName(i.Tag.ToString())))
        ' List indices are 1-based: the first page is index 1.
        Assert.Equal(1, Lista.SelectedItem.Index)
        Assert.Equal("pagina 1", Disegnata())
        ' OrigWidth takes the page width from the first number of the page header line.
        Assert.Equal(11906.0, Disegno.OrigWidth)
        Assert.Equal("Pagina 1 di 10", Comando(enmToolsID.tid_Pagina_Corrente, XTPControlType.xtpControlEdit).Text)
        Assert.Equal("Pronto", mForm.Controls.OfType(Of StatusStrip)().Single().Items(0).Text)
        Assert.True(Comando(enmToolsID.tid_File_Stampa).Enabled)
        Assert.True(Barra.ActiveMenuBar.FindControl(XTPControlType.xtpControlButton, enmToolsID.tid_File_Pdf, False, True).Enabled)
        ' On the first page Previous is disabled while Last stays enabled.
        Assert.False(Comando(enmToolsID.tid_Pagina_Precedente).Enabled)
        Assert.True(Comando(enmToolsID.tid_Pagina_Ultima).Enabled)
    End Sub

    <Fact>
    Public Sub A1_CartellaMancante_PaginaIllegibile()
        ' A header with no pages folder gives an empty list and disabled printing. The form is
        ' disposed here because Apri replaces mForm without disposing the old one.
        Apri(Documento(Nothing))
        Assert.Equal(0, Lista.ListItems.Count)
        Assert.False(Comando(enmToolsID.tid_File_Stampa).Enabled)
        mForm.Dispose()

        Using p As New Pilota
            ' Pilota closes any MessageBoxForm as it appears, and Aperti records that one did
            ' appear for the unreadable page.
            p.Quando("MessageBoxForm", Sub(f) f.Close())
            Apri(Documento({"non una pagina"}))
            Assert.Contains("MessageBoxForm", p.Aperti)
        End Using
        ' The view stays empty, with the size it was configured with.
        Assert.Equal(37200.0, Disegno.OrigWidth)
        ' The unreadable page is still listed, once.
        Assert.Equal(1, Lista.ListItems.Count)
    End Sub

    ' A2: next and previous stop at the ends; first, last, a typed page number and a typed word.
    <Fact>
    Public Sub A2_Navigazione()
        Apri(Documento(DieciPagine()))
        Dim Pagine As New List(Of String)
        ' Traced from page 1: Next goes to 2, Previous to 1, Previous again stays at 1, Last goes
        ' to 10, Next stays at 10, First goes back to 1.
        For Each Id In {enmToolsID.tid_Pagina_Successiva, enmToolsID.tid_Pagina_Precedente, enmToolsID.tid_Pagina_Precedente,
                        enmToolsID.tid_Pagina_Ultima, enmToolsID.tid_Pagina_Successiva, enmToolsID.tid_Pagina_Prima}
            Comando(Id).Execute()
            Pagine.Add(Lista.SelectedItem.Index & " " & Disegnata())
        Next
        Dim Casella = Comando(enmToolsID.tid_Pagina_Corrente, XTPControlType.xtpControlEdit)
        ' "7" jumps to page 7. "tre" is not a number, so the page stays at 7 and the box is
        ' rewritten as "Pagina 7 di 10".
        For Each Testo In {"7", "tre"}
            Casella.Text = Testo
            Casella.Execute()
            Pagine.Add(Lista.SelectedItem.Index & " " & Disegnata())
        Next
        Assert.Equal({"2 pagina 2", "1 pagina 1", "1 pagina 1", "10 pagina 10", "10 pagina 10", "1 pagina 1", "7 pagina 7", "7 pagina 7"}, Pagine)
        Assert.Equal("Pagina 7 di 10", Casella.Text)
    End Sub

    ' A3: the fit modes for a 400 x 300 view of an A4 page, the typed value's rules and the floor.
    <Fact>
    Public Sub A3_Zoom()
        Apri(Documento(DieciPagine()))
        ' The settings open the window fitted; the box shows the zoom applied to the loaded page.
        Assert.Equal(CInt(Disegno.ZoomFactor * 100) & "%", Comando(enmToolsID.tid_Zoom_Value, XTPControlType.xtpControlComboBox).Text)
        ' Resizing alone does not change the zoom; only the fit commands below recompute it from
        ' the new size.
        Disegno.Size = New Drawing.Size(400, 300)
        ' Room 5685 x 4440 twips for 11906 x 16838: the height limits the window fit.
        Assert.Equal("26%", Zoom(enmToolsID.tid_Zoom_AdattaFinestra))
        ' 5685 / 11906 is about 0.477, which shows as 48%. The window fit is the smaller of that
        ' and 4440 / 16838 (about 0.264), hence 26%.
        Assert.Equal("48%", Zoom(enmToolsID.tid_Zoom_AdattaLargezza))
        Assert.Equal("26%", Zoom(enmToolsID.tid_Zoom_AdattaAltezza))
        Assert.Equal("100%", Zoom(enmToolsID.tid_Zoom_DimensioneReale))
        ' Actual size is shown as a checked command while the zoom is exactly that mode.
        Assert.True(Comando(enmToolsID.tid_Zoom_DimensioneReale).Checked)
        Assert.Equal("150%", ZoomDigitato("150%"))
        Assert.Equal(1.5, Disegno.ZoomFactor, 3)
        ' A typed value clears the actual-size check even though the command was not run.
        Assert.False(Comando(enmToolsID.tid_Zoom_DimensioneReale).Checked)
        ' Non-numeric text and values over the range (1601, 99999) are rejected, and the box falls
        ' back to 150%.
        Assert.Equal("150%", ZoomDigitato("abc"))
        Assert.Equal("150%", ZoomDigitato("1601"))
        Assert.Equal("150%", ZoomDigitato("99999"))
        ' Traced: Zoom In from 150% gives 160%; a typed "5" without a percent sign is accepted;
        ' Zoom Out from 5% stops at 1%; Zoom In from 1% gives 10%.
        Assert.Equal("160%", Zoom(enmToolsID.tid_Zoom_In))
        Assert.Equal("5%", ZoomDigitato("5"))
        Assert.Equal("1%", Zoom(enmToolsID.tid_Zoom_Out))
        Assert.Equal("10%", Zoom(enmToolsID.tid_Zoom_In))
    End Sub

    ' A4: pages arriving while the window receives them; closing only hides it.
    <Fact>
    Public Sub A4_Ricezione()
        ' An empty array creates the pages folder with no pages, so received bytes have somewhere
        ' to be written.
        Apri(Documento({}))
        mForm.InRicezione = True
        ' Bytes are written as the next numbered files, 000001.vds then 000002.vds, and listed
        ' under those names.
        mForm.NuovoFileVettoriale(Text.Encoding.ASCII.GetBytes(Pagina("uno")))
        mForm.NuovoFileVettoriale(Text.Encoding.ASCII.GetBytes(Pagina("due")))
        Dim strTerza = Path.Combine(mCartella, "D1", "Pagina_000003.vds")
        File.WriteAllText(strTerza, Pagina("tre"))
        ' A path is listed under its own file name. Passing the same path twice lists it only
        ' once.
        mForm.NuovoFileVettoriale(strTerza)
        mForm.NuovoFileVettoriale(strTerza)
        ' A file that does not exist adds nothing to the list.
        mForm.NuovoFileVettoriale(Path.Combine(mCartella, "D1", "Pagina_XXXXXX.vds"))
        ' Bytes of a .dpg page continue the numbering as 000004.dpg but are not added to the page
        ' list, which keeps three items.
        mForm.NuovoFilePagina(New Byte() {1, 2, 3})

        Assert.Equal({"000001.vds", "000002.vds", "Pagina_000003.vds"}, Lista.ListItems.Cast(Of XtremeSuiteControls.ListViewItem)().Select(Function(i) Path.GetFileName(i.Tag.ToString())))
        Assert.Equal(Pagina("due"), File.ReadAllText(Path.Combine(mCartella, "D1", "000002.vds")))
        Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(Path.Combine(mCartella, "D1", "000004.dpg")))
        ' The selection stays on the first page while pages arrive, and the counter reports the
        ' three listed.
        Assert.Equal(1, Lista.SelectedItem.Index)
        Assert.Equal("Pagina 1 di 3", Comando(enmToolsID.tid_Pagina_Corrente, XTPControlType.xtpControlEdit).Text)

        ' While receiving, Close only hides the form, so it can go on taking pages.
        mForm.Close()
        Assert.False(mForm.Visible)
        Assert.False(mForm.IsDisposed)
        ' Printing stays disabled while InRicezione is True and is enabled again once it is
        ' cleared.
        Assert.False(Comando(enmToolsID.tid_File_Stampa).Enabled)
        mForm.InRicezione = False
        Assert.True(Comando(enmToolsID.tid_File_Stampa).Enabled)
    End Sub

    ' A5: Print... with pages 2 to 4 prints those pages (the CUPS queue writes them to ~/PDF).
    <Fact>
    Public Sub A5_StampaDialogoIntervallo()
        Apri(Documento(DieciPagine()))
        ' The snapshot taken before printing lets the wait below count only files that appear
        ' afterwards.
        Dim CartellaPdf = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
        Directory.CreateDirectory(CartellaPdf)
        Dim Prima = Directory.GetFiles(CartellaPdf)
        Using p As New Pilota
            p.Quando("DialogForm", Sub(f)
                                       ' In Mono's print dialog the radio buttons and text boxes
                                       ' sit one level down inside container controls, so the
                                       ' children of each top-level control are flattened. The
                                       ' first text box is the From page and the second the To
                                       ' page.
                                       Dim Controlli = f.Controls.Cast(Of Control)().SelectMany(Function(g) g.Controls.Cast(Of Control)()).ToList()
                                       Controlli.OfType(Of RadioButton)().Single(Function(r) r.Text = "Pa&ges").Checked = True
                                       Controlli.OfType(Of TextBox)().First().Text = "2"
                                       Controlli.OfType(Of TextBox)().ElementAt(1).Text = "4"
                                       f.AcceptButton.PerformClick()
                                   End Sub)
            Comando(enmToolsID.tid_File_StampaDialogo).Execute()
        End Using
        Dim Nuovi As String() = Nothing
        Assert.True(SpinWait.SpinUntil(Function()
                                           ' Waits up to 20 s for a new PDF; the pause that
                                           ' follows gives the writer time to finish the file
                                           ' before pdftotext reads it.
                                           Nuovi = Directory.GetFiles(CartellaPdf).Except(Prima).ToArray()
                                           Return Nuovi.Length > 0
                                       End Function, 20000))
        Thread.Sleep(1000)
        Using p = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("pdftotext", """" & Nuovi(0) & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' With "-" pdftotext writes to standard output and separates pages with form feeds, so
            ' splitting on line and form feeds, with empty parts dropped, leaves one entry per
            ' printed text line.
            Assert.Equal({"pagina 2", "pagina 3", "pagina 4"}, p.StandardOutput.ReadToEnd().Split({vbLf, vbFormFeed}, StringSplitOptions.RemoveEmptyEntries))
        End Using
    End Sub

    ' A6: Save as PDF takes the legacy tool's route here and writes every page, in order.
    <Fact>
    Public Sub A6_SalvaPdf()
        Apri(Documento(DieciPagine()))
        ' The form title becomes the PDF path: this title yields Anteprima.pdf in the test folder,
        ' which is what pdftoppm reads.
        mForm.Text = Path.Combine(mCartella, "Anteprima")
        Using p As New Pilota
            ' The licence, the options form and the save dialog open one after another, and each
            ' is accepted.
            p.Quando("frmLicenzaPdf", Sub(f) f.AcceptButton.PerformClick())
            p.Quando("frmSalvaPdf", Sub(f) CType(f.Controls.Find("btnOk", True)(0), Button).PerformClick())
            p.Quando("DialogForm", Sub(f) f.AcceptButton.PerformClick())
            Comando(enmToolsID.tid_File_Pdf).Execute()
        End Using
        ' The pages are images: page i's text line is i inches down, so in page order the first
        ' dark row of each page, drawn by pdftoppm, goes down.
        Using p = Diagnostics.Process.Start("pdftoppm", String.Format("-r 20 -gray ""{0}"" ""{1}""", Path.Combine(mCartella, "Anteprima.pdf"), Path.Combine(mCartella, "pg")))
            p.WaitForExit()
        End Using
        Dim Righe = Directory.GetFiles(mCartella, "pg*.pgm").OrderBy(Function(f) f, StringComparer.Ordinal).Select(
            Function(f)
                ' "P5", "<width> <height>", "255", each on a line, then a byte a pixel.
                Dim b = File.ReadAllBytes(f)
                ' Steps past the three header lines, each ended by byte 10, to the first pixel
                ' byte. This assumes the header holds no comment lines.
                Dim Inizio = 0
                For i = 1 To 3
                    Inizio = Array.IndexOf(b, CByte(10), Inizio) + 1
                Next
                ' The width is the first token after "P5" and its line feed, so reading starts at
                ' byte 3.
                Dim Larghezza = CInt(Text.Encoding.ASCII.GetString(b, 3, 8).Split(" "c)(0))
                ' A pixel darker than 160 counts as text. Its offset from the first pixel, divided
                ' by the width, gives its row: with width 165, offset 3300 is row 20.
                Return (Array.FindIndex(b, Inizio, Function(x) x < 160) - Inizio) \ Larghezza
            End Function).ToList()
        Assert.Equal(10, Righe.Count)
        ' Equality with the sorted, distinct rows means each page's text starts strictly lower
        ' than the previous page's.
        Assert.Equal(Righe.OrderBy(Function(r) r).Distinct(), Righe)
    End Sub

    ' A7: a click on a text of the page puts it in the text box; Copy puts it on the clipboard.
    <Fact>
    Public Sub A7_CopiaTesto()
        Apri(Documento({Pagina("Ciao mondo")}))
        ' Actual size makes the pixel-to-twip mapping known, so the click position below lands on
        ' the text.
        Zoom(enmToolsID.tid_Zoom_DimensioneReale)
        ' At 100% a pixel is 15 twips: the text starts at 96, 96.
        GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Disegno, {New MouseEventArgs(MouseButtons.Left, 1, 100, 100, 0)})
        Assert.Equal("Ciao mondo", Comando(enmToolsID.tid_Modifica_Testo, XTPControlType.xtpControlEdit).Text)
        ' Copy takes its text from the text box filled by the click, not from the page.
        Comando(enmToolsID.tid_Modifica_CopiaTesto).Execute()
        Assert.Equal("Ciao mondo", Clipboard.GetText())
    End Sub

    ' A8: the View menu's Pages command opens the Pages pane.
    <Fact>
    Public Sub A8_PannelloPagineDalMenu()
        Apri(Documento({Pagina("uno")}))
        ' The Pages pane starts hidden.
        Assert.False(Lista.Visible)
        Dim Menu = mForm.Controls.OfType(Of MenuStrip)().Single()
        ' The menu text includes the & mnemonic marker, so the match uses the text exactly as
        ' stored.
        Dim Visualizza = Menu.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "&Visualizza")
        Visualizza.DropDownItems.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "Pagine").PerformClick()
        Assert.True(Lista.Visible)
    End Sub

    ' A8: the Properties pane's grid takes text titles, Boolean and colour items, and a list that
    ' starts on its value's localized name.
    <Fact>
    Public Sub A8_GrigliaProprieta()
        Apri(Documento({Pagina("uno")}))
        ' The properties grid belongs to the child form held in mfrmProprieta.
        Dim Griglia = Campo(Of frmProprieta)("mfrmProprieta").Controls("xpgProprieta")
        ' The grid helpers are public shared members of modProperyGrid, called by name because the
        ' test does not reference that module directly.
        Dim Aggiungi = Function(Nome As String, Argomenti As Object()) GetType(frmDocumento).Assembly.GetType("VelviDor.Anteprima.modProperyGrid").InvokeMember(Nome, BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.Static, Nothing, Nothing, Argomenti)
        Aggiungi("AddCategory", {Griglia, "Documento", False})
        Dim Categoria = CType(Aggiungi("AddCategory", {Griglia, "Documento"}), XtremePropertyGrid.PropertyGridItem)
        Aggiungi("AddSubCategory", {Categoria, "Pagina"})
        Aggiungi("AddSubCategory", {Categoria, "Pagina", False})
        Assert.IsType(Of XtremePropertyGrid.PropertyGridItemBool)(Aggiungi("AddPropertyBoolean", {Griglia, enmToolsID.tid_Zoom_In, True}))
        Assert.IsType(Of XtremePropertyGrid.PropertyGridItemColor)(Aggiungi("AddPropertyColor", {Griglia, enmToolsID.tid_Zoom_Out, New XtremePropertyGrid.PropertyGridItemColorEditor}))
        ' The list item's Value is the localized name of the mode passed in, not the enum value
        ' itself.
        Dim Elenco = CType(Aggiungi("AddPropertyList", {Griglia, enmToolsID.tid_Zoom_Value, FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita.zmAdjustWindow}), XtremePropertyGrid.PropertyGridItem)
        Assert.Equal("Adatta alla finestra", Elenco.Value)
    End Sub

    ' A9: the registry's ProductName, classified.
    <Fact>
    Public Sub A9_GetWindowsVersion()
        ' Each call runs the mono helper once to write the registry value, then calls
        ' GetWindowsVersion fresh.
        Dim Leggi = Function(Nome As String) As String
                        ImpostaWindows(Nome)
                        Return GetType(frmDocumento).Assembly.GetType("VelviDor.Anteprima.modWindowVersion").GetMethod("GetWindowsVersion", BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static).Invoke(Nothing, Nothing).ToString()
                    End Function
        Try
            ' The lower-case "windows 7 professional" still gives wv_Seven, so matching ignores
            ' case; a name it does not recognise, such as "Debian", gives wv_Unknow.
            Assert.Equal({"wv_2019Server", "wv_Ten", "wv_Seven", "wv_XP", "wv_Unknow"},
                         {"Windows Server 2019 Standard", "Windows 10 Pro", "windows 7 professional", "Microsoft Windows XP", "Debian"}.Select(Leggi))
        Finally
            ' Restores Windows 7 even when an assertion fails, so later tests see the value the
            ' shared constructor set.
            ImpostaWindows("Windows 7 Professional")
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The ?. covers tests that never opened a form.
        mForm?.Dispose()
        Try
            ' Errors are swallowed, for example when no file was ever written and the folder does
            ' not exist.
            Directory.Delete(mCartella, True)
        Catch
        End Try
    End Sub

End Class
