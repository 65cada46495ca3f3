Imports System.Drawing.Printing
Imports VelviDor.Anteprima

''' <summary>
''' L'avvio del client VelviDor. With a document's header file as its argument it opens that
''' document's preview; with none it connects DcTcp and opens a preview for each document received,
''' handing it the pages as they arrive. The program ends when its last window closes.
''' </summary>
Module modAvvio

    Private ReadOnly mContesto As New ApplicationContext
    Private ReadOnly mFinestre As New Dictionary(Of String, frmDocumento)
    Private mSincro As Control
    Private WithEvents mTcp As VelviDor.TCP.DcTcp

    ''' <summary>PDF through the "Microsoft Print to PDF" printer where it is installed.</summary>
    Private ReadOnly mMsPrintToPdf As Boolean = PrinterSettings.InstalledPrinters.Cast(Of String)().Contains("Microsoft Print to PDF")

    Public Sub Main(ByVal Args As String())
        Application.EnableVisualStyles()
        mSincro = New Control
        mSincro.CreateControl()

        If Args.Length > 0 Then
            Apri(Args(0)).CaricaDocumento()
        Else
            mTcp = New VelviDor.TCP.DcTcp
            mTcp.Connetti()
        End If

        Application.Run(mContesto)
        mTcp?.Dispose()
    End Sub

    Private Function Apri(ByVal FileIntestazione As String) As frmDocumento
        Dim Finestra As New frmDocumento(mMsPrintToPdf) With {.Documento = New GalneLioDocumenti.DsDocAnteprima(FileIntestazione)}
        Dim strId As String = Finestra.Documento.Proprieta.Id
        SyncLock mFinestre
            mFinestre(strId) = Finestra
        End SyncLock
        AddHandler Finestra.FormClosed, Sub()
                                            SyncLock mFinestre
                                                mFinestre.Remove(strId)
                                                If mFinestre.Count = 0 Then mContesto.ExitThread()
                                            End SyncLock
                                        End Sub
        Finestra.Show()
        Return Finestra
    End Function

    Private Function Finestra(ByVal IdDocumento As String) As frmDocumento
        SyncLock mFinestre
            Finestra = If(mFinestre.ContainsKey(IdDocumento), mFinestre(IdDocumento), Nothing)
        End SyncLock
    End Function

    ''' <summary>The header is in the documents folder of 010's settings.</summary>
    Private Sub mTcp_InizioRicezioneDocumento(ByVal IdDocumento As String, ByVal NomeFileIntestazione As String) Handles mTcp.InizioRicezioneDocumento
        Dim strDocumenti As String = New GalneLioFileIni.DsFileIni().ReadIniString(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VelviDorTCP.ini"), "DcSettings", "DirectoryDocumenti", "", 1024)
        mSincro.Invoke(Sub() Apri(IO.Path.Combine(strDocumenti, NomeFileIntestazione)).InRicezione = True)
    End Sub

    Private Sub mTcp_PaginaRicevuta(ByVal IdDocumento As String, ByVal NomeFilePagina As String, ByVal ByteArray() As Byte) Handles mTcp.PaginaRicevuta
        Dim f As frmDocumento = Finestra(IdDocumento)
        If f Is Nothing Then Return
        If NomeFilePagina.EndsWith(".vds", StringComparison.OrdinalIgnoreCase) Then
            f.NuovoFileVettoriale(ByteArray)
        ElseIf NomeFilePagina.EndsWith(".dpg", StringComparison.OrdinalIgnoreCase) Then
            f.NuovoFilePagina(ByteArray)
        End If
    End Sub

    ''' <summary>A duplicate's pages are already in its folder: they are loaded from there.</summary>
    Private Sub mTcp_FineRicezioneDocumento(ByVal IdDocumento As String, ByVal DocumentoDuplicato As Boolean, ByVal DocumentoVuoto As Boolean) Handles mTcp.FineRicezioneDocumento
        Dim f As frmDocumento = Finestra(IdDocumento)
        If f Is Nothing Then Return
        f.BeginInvoke(Sub()
                          f.InRicezione = False
                          If DocumentoDuplicato Then f.CaricaDocumento()
                      End Sub)
    End Sub

End Module
