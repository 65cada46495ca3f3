Imports System.Reflection
Imports System.Threading
Imports VelviDor.Anteprima
Imports VelviDor.CommandBar.modCommandBar
Imports XtremeCommandBars

<Collection("Anteprima")>
Public Class AnteprimaTests
    Implements IDisposable

    Private ReadOnly mCartella As String = Path.Combine(Path.GetTempPath(), "ant_" & Guid.NewGuid().ToString("N"))
    Private mForm As frmDocumento

    ''' <summary>Writes the Windows name into Mono's registry through the stand-in of stubs/.</summary>
    Private Shared Sub ImpostaWindows(ByVal Nome As String)
        Using p = Diagnostics.Process.Start("mono", String.Format("""{0}"" ""{1}""", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WindowsRegistry.exe"), Nome))
            p.WaitForExit()
        End Using
    End Sub

    Shared Sub New()
        ImpostaWindows("Windows 7 Professional")
    End Sub

    ''' <summary>A document's header in the documents folder and, unless Pagine is Nothing, its pages' folder.</summary>
    Private Function Documento(ByVal Pagine As String()) As String
        Directory.CreateDirectory(mCartella)
        Dim strIntestazione = Path.Combine(mCartella, "D1.ini")
        File.WriteAllText(strIntestazione, "[Proprieta]" & vbLf & "Id=D1" & vbLf & "Descrizione=Documento uno" & vbLf)
        If Pagine IsNot Nothing Then
            Directory.CreateDirectory(Path.Combine(mCartella, "D1"))
            For i = 0 To Pagine.Length - 1
                File.WriteAllText(Path.Combine(mCartella, "D1", (i + 1).ToString("000000") & ".vds"), Pagine(i))
            Next
        End If
        Return strIntestazione
    End Function

    Private Shared Function Pagina(ByVal Testo As String) As String
        Return "VDS 11906 16838" & vbLf & "T 1440 1440 400 " & Testo & vbLf
    End Function

    ''' <summary>A1: the preview opened as its users open it, pumped until the pages are listed.</summary>
    Private Sub Apri(ByVal Intestazione As String)
        mForm = New frmDocumento(False) With {.Documento = New GalneLioDocumenti.DsDocAnteprima(Intestazione)}
        mForm.Show()
        mForm.CaricaDocumento()
        Attendi(Function() Not Campo(Of Windows.Forms.Timer)("_tmrCaricaDocumento").Enabled)
    End Sub

    Private Shared Function Attendi(ByVal Condizione As Func(Of Boolean)) As Boolean
        Dim sw = Diagnostics.Stopwatch.StartNew()
        While Not Condizione() AndAlso sw.ElapsedMilliseconds < 10000
            Application.DoEvents()
            Thread.Sleep(5)
        End While
        Return Condizione()
    End Function

    Private Function Campo(Of T)(ByVal Nome As String) As T
        Return CType(GetType(frmDocumento).GetField(Nome, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(mForm), T)
    End Function

    Private ReadOnly Property Barra As AxXtremeCommandBars.AxCommandBars
        Get
            Return Campo(Of AxXtremeCommandBars.AxCommandBars)("_xcbMain")
        End Get
    End Property

    Private ReadOnly Property Lista As AxXtremeSuiteControls.AxListView
        Get
            Return CType(Campo(Of frmMiniature)("mfrmMiniature").Controls("lvwPagine"), AxXtremeSuiteControls.AxListView)
        End Get
    End Property

    Private ReadOnly Property Disegno As BTIS.MetaDraw.MetaDraw
        Get
            Return Campo(Of BTIS.MetaDraw.MetaDraw)("_MetaDrawPro")
        End Get
    End Property

    Private Function Comando(ByVal Id As enmToolsID, Optional ByVal Tipo As XTPControlType = XTPControlType.xtpControlButton) As CommandBarControl
        Return Barra.FindControl(Tipo, Id, False, True)
    End Function

    Private Function Zoom(ByVal Id As enmToolsID) As String
        Comando(Id).Execute()
        Return Comando(enmToolsID.tid_Zoom_Value, XTPControlType.xtpControlComboBox).Text
    End Function

    Private Function ZoomDigitato(ByVal Testo As String) As String
        Dim Casella = Comando(enmToolsID.tid_Zoom_Value, XTPControlType.xtpControlComboBox)
        Casella.Text = Testo
        Casella.Execute()
        Return Casella.Text
    End Function

    <Fact>
    Public Sub A1_DocumentoDiTrePagine()
        Apri(Documento({Pagina("uno"), Pagina("due"), Pagina("tre")}))
        Assert.Equal("Documento uno", mForm.Text)
        Assert.Equal(3, Lista.ListItems.Count)
        Assert.Equal(1, Lista.SelectedItem.Index)
        Assert.EndsWith("000001.vds", Lista.ListItems(1).Tag.ToString())
        Assert.Equal(11906.0, Disegno.OrigWidth)
        Assert.Equal("Pagina 1 di 3", Comando(enmToolsID.tid_Pagina_Corrente, XTPControlType.xtpControlEdit).Text)
        Assert.Equal("Pronto", mForm.Controls.OfType(Of StatusStrip)().Single().Items(0).Text)
        Assert.True(Comando(enmToolsID.tid_File_Stampa).Enabled)
        Assert.True(Barra.ActiveMenuBar.FindControl(XTPControlType.xtpControlButton, enmToolsID.tid_File_Pdf, False, True).Enabled)
        Assert.False(Comando(enmToolsID.tid_Pagina_Precedente).Enabled)
        Assert.True(Comando(enmToolsID.tid_Pagina_Ultima).Enabled)
    End Sub

    <Fact>
    Public Sub A1_CartellaMancante_PaginaIllegibile()
        Apri(Documento(Nothing))
        Assert.Equal(0, Lista.ListItems.Count)
        Assert.False(Comando(enmToolsID.tid_File_Stampa).Enabled)
        mForm.Dispose()

        Using p As New Pilota
            p.Quando("MessageBoxForm", Sub(f) f.Close())
            Apri(Documento({"non una pagina"}))
            Assert.Contains("MessageBoxForm", p.Aperti)
        End Using
        ' The view stays empty, with the size it was configured with.
        Assert.Equal(37200.0, Disegno.OrigWidth)
        Assert.Equal(1, Lista.ListItems.Count)
    End Sub

    ' A2: next and previous stop at the ends; first, last and a typed page number.
    <Fact>
    Public Sub A2_Navigazione()
        Apri(Documento({Pagina("uno"), Pagina("due"), Pagina("tre")}))
        Dim Pagine As New List(Of Integer)
        For Each Id In {enmToolsID.tid_Pagina_Successiva, enmToolsID.tid_Pagina_Successiva, enmToolsID.tid_Pagina_Successiva,
                        enmToolsID.tid_Pagina_Prima, enmToolsID.tid_Pagina_Precedente, enmToolsID.tid_Pagina_Ultima}
            Comando(Id).Execute()
            Pagine.Add(Lista.SelectedItem.Index)
        Next
        Dim Casella = Comando(enmToolsID.tid_Pagina_Corrente, XTPControlType.xtpControlEdit)
        Casella.Text = "2"
        Casella.Execute()
        Pagine.Add(Lista.SelectedItem.Index)
        Assert.Equal({2, 3, 3, 1, 1, 3, 2}, Pagine)
        Assert.Equal("Pagina 2 di 3", Casella.Text)
    End Sub

    ' A3: the fit modes for a 400 x 300 view of an A4 page, the typed value's rules and the floor.
    <Fact>
    Public Sub A3_Zoom()
        Apri(Documento({Pagina("uno")}))
        Disegno.Size = New Drawing.Size(400, 300)
        ' Room 5685 x 4440 twips for 11906 x 16838: the height limits the window fit.
        Assert.Equal("26%", Zoom(enmToolsID.tid_Zoom_AdattaFinestra))
        Assert.Equal("48%", Zoom(enmToolsID.tid_Zoom_AdattaLargezza))
        Assert.Equal("26%", Zoom(enmToolsID.tid_Zoom_AdattaAltezza))
        Assert.Equal("100%", Zoom(enmToolsID.tid_Zoom_DimensioneReale))
        Assert.True(Comando(enmToolsID.tid_Zoom_DimensioneReale).Checked)
        Assert.Equal("150%", ZoomDigitato("150%"))
        Assert.Equal(1.5, Disegno.ZoomFactor, 3)
        Assert.False(Comando(enmToolsID.tid_Zoom_DimensioneReale).Checked)
        Assert.Equal("150%", ZoomDigitato("abc"))
        Assert.Equal("150%", ZoomDigitato("1601"))
        Assert.Equal("150%", ZoomDigitato("99999"))
        Assert.Equal("160%", Zoom(enmToolsID.tid_Zoom_In))
        Assert.Equal("5%", ZoomDigitato("5"))
        Assert.Equal("1%", Zoom(enmToolsID.tid_Zoom_Out))
        Assert.Equal("10%", Zoom(enmToolsID.tid_Zoom_In))
    End Sub

    ' A4: pages arriving while the window receives them; closing only hides it.
    <Fact>
    Public Sub A4_Ricezione()
        Apri(Documento({}))
        mForm.InRicezione = True
        mForm.NuovoFileVettoriale(Text.Encoding.ASCII.GetBytes(Pagina("uno")))
        mForm.NuovoFileVettoriale(Text.Encoding.ASCII.GetBytes(Pagina("due")))
        Dim strTerza = Path.Combine(mCartella, "D1", "Pagina_000003.vds")
        File.WriteAllText(strTerza, Pagina("tre"))
        mForm.NuovoFileVettoriale(strTerza)
        mForm.NuovoFileVettoriale(strTerza)
        mForm.NuovoFileVettoriale(Path.Combine(mCartella, "D1", "Pagina_XXXXXX.vds"))
        mForm.NuovoFilePagina(New Byte() {1, 2, 3})

        Assert.Equal({"000001.vds", "000002.vds", "Pagina_000003.vds"}, Lista.ListItems.Cast(Of XtremeSuiteControls.ListViewItem)().Select(Function(i) Path.GetFileName(i.Tag.ToString())))
        Assert.Equal(Pagina("due"), File.ReadAllText(Path.Combine(mCartella, "D1", "000002.vds")))
        Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(Path.Combine(mCartella, "D1", "000004.dpg")))
        Assert.Equal(1, Lista.SelectedItem.Index)
        Assert.Equal("Pagina 1 di 3", Comando(enmToolsID.tid_Pagina_Corrente, XTPControlType.xtpControlEdit).Text)

        mForm.Close()
        Assert.False(mForm.Visible)
        Assert.False(mForm.IsDisposed)
        Assert.False(Comando(enmToolsID.tid_File_Stampa).Enabled)
        mForm.InRicezione = False
        Assert.True(Comando(enmToolsID.tid_File_Stampa).Enabled)
    End Sub

    ' A5: Print... with pages 2 to 3 prints those two pages (the CUPS queue writes them to ~/PDF).
    <Fact>
    Public Sub A5_StampaDialogoIntervallo()
        Apri(Documento({Pagina("uno"), Pagina("due"), Pagina("tre")}))
        Dim CartellaPdf = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
        Directory.CreateDirectory(CartellaPdf)
        Dim Prima = Directory.GetFiles(CartellaPdf)
        Using p As New Pilota
            p.Quando("DialogForm", Sub(f)
                                       Dim Controlli = f.Controls.Cast(Of Control)().SelectMany(Function(g) g.Controls.Cast(Of Control)()).ToList()
                                       Controlli.OfType(Of RadioButton)().Single(Function(r) r.Text = "Pa&ges").Checked = True
                                       Controlli.OfType(Of TextBox)().First().Text = "2"
                                       f.AcceptButton.PerformClick()
                                   End Sub)
            Comando(enmToolsID.tid_File_StampaDialogo).Execute()
        End Using
        Dim Nuovi As String() = Nothing
        Assert.True(SpinWait.SpinUntil(Function()
                                           Nuovi = Directory.GetFiles(CartellaPdf).Except(Prima).ToArray()
                                           Return Nuovi.Length > 0
                                       End Function, 20000))
        Thread.Sleep(1000)
        Using pdf = PdfSharp.Pdf.IO.PdfReader.Open(Nuovi(0), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            Assert.Equal(2, pdf.PageCount)
        End Using
    End Sub

    ' A6: Save as PDF takes the legacy tool's route here and writes every page.
    <Fact>
    Public Sub A6_SalvaPdf()
        Apri(Documento({Pagina("uno"), Pagina("due"), Pagina("tre")}))
        mForm.Text = Path.Combine(mCartella, "Anteprima")
        Using p As New Pilota
            p.Quando("frmLicenzaPdf", Sub(f) f.AcceptButton.PerformClick())
            p.Quando("frmSalvaPdf", Sub(f) CType(f.Controls.Find("btnOk", True)(0), Button).PerformClick())
            p.Quando("DialogForm", Sub(f) f.AcceptButton.PerformClick())
            Comando(enmToolsID.tid_File_Pdf).Execute()
        End Using
        Using pdf = PdfSharp.Pdf.IO.PdfReader.Open(Path.Combine(mCartella, "Anteprima.pdf"), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            Assert.Equal(3, pdf.PageCount)
        End Using
    End Sub

    ' A7: a click on a text of the page puts it in the text box; Copy puts it on the clipboard.
    <Fact>
    Public Sub A7_CopiaTesto()
        Apri(Documento({Pagina("Ciao mondo")}))
        Zoom(enmToolsID.tid_Zoom_DimensioneReale)
        ' At 100% a pixel is 15 twips: the text starts at 96, 96.
        GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Disegno, {New MouseEventArgs(MouseButtons.Left, 1, 100, 100, 0)})
        Assert.Equal("Ciao mondo", Comando(enmToolsID.tid_Modifica_Testo, XTPControlType.xtpControlEdit).Text)
        Comando(enmToolsID.tid_Modifica_CopiaTesto).Execute()
        Assert.Equal("Ciao mondo", Clipboard.GetText())
    End Sub

    ' A8: the View menu's Pages command opens the Pages pane.
    <Fact>
    Public Sub A8_PannelloPagineDalMenu()
        Apri(Documento({Pagina("uno")}))
        Assert.False(Lista.Visible)
        Dim Menu = mForm.Controls.OfType(Of MenuStrip)().Single()
        Dim Visualizza = Menu.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "&Visualizza")
        Visualizza.DropDownItems.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "Pagine").PerformClick()
        Assert.True(Lista.Visible)
    End Sub

    ' A9: the registry's ProductName, classified.
    <Fact>
    Public Sub A9_GetWindowsVersion()
        Dim Leggi = Function(Nome As String) As String
                        ImpostaWindows(Nome)
                        Return GetType(frmDocumento).Assembly.GetType("VelviDor.Anteprima.modWindowVersion").GetMethod("GetWindowsVersion", BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static).Invoke(Nothing, Nothing).ToString()
                    End Function
        Try
            Assert.Equal({"wv_2019Server", "wv_Ten", "wv_Seven", "wv_XP", "wv_Unknow"},
                         {"Windows Server 2019 Standard", "Windows 10 Pro", "windows 7 professional", "Microsoft Windows XP", "Debian"}.Select(Leggi))
        Finally
            ImpostaWindows("Windows 7 Professional")
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mForm?.Dispose()
        Try
            Directory.Delete(mCartella, True)
        Catch
        End Try
    End Sub

End Class
