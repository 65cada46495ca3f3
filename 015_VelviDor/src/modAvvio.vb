Imports System.Drawing.Printing
Imports VelviDor.Anteprima

''' <summary>
''' L'avvio del client VelviDor. With a document's header file as its argument it opens that
''' document's preview; with none it connects DcTcp and opens a preview for each document received,
''' handing it the pages as they arrive. The program ends when its last window closes, or when the
''' connection is refused or cannot be made while no window is open.
''' </summary>
Module modAvvio

    Private mContesto As ApplicationContext
    ''' <summary>The latest window of each document Id.</summary>
    Private ReadOnly mFinestre As New Dictionary(Of String, frmDocumento)
    Private mintFinestreAperte As Integer
    ''' <summary>Set once the server has accepted the user, or once a refusal has been told.</summary>
    Private mblnConnessioneDecisa As Boolean
    Private mSincro As Control
    Private WithEvents mTcp As VelviDor.TCP.DcTcp

    ''' <summary>PDF through the "Microsoft Print to PDF" printer where it is installed.</summary>
    Private ReadOnly mMsPrintToPdf As Boolean = PrinterSettings.InstalledPrinters.Cast(Of String)().Contains("Microsoft Print to PDF")

    Public Sub Main(ByVal Args As String())
        Application.EnableVisualStyles()
        mContesto = New ApplicationContext
        mblnConnessioneDecisa = False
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
            mintFinestreAperte += 1
        End SyncLock
        AddHandler Finestra.FormClosed, Sub()
                                            SyncLock mFinestre
                                                If mFinestre.ContainsKey(strId) AndAlso mFinestre(strId) Is Finestra Then mFinestre.Remove(strId)
                                                mintFinestreAperte -= 1
                                                If mintFinestreAperte = 0 Then mContesto.ExitThread()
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

    ''' <summary>The documents folder of 010's settings.</summary>
    Private Function CartellaDocumenti() As String
        Return New GalneLioFileIni.DsFileIni().ReadIniString(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VelviDorTCP.ini"), "DcSettings", "DirectoryDocumenti", "", 1024)
    End Function

    ''' <summary>The header is in the documents folder.</summary>
    Private Sub mTcp_InizioRicezioneDocumento(ByVal IdDocumento As String, ByVal NomeFileIntestazione As String) Handles mTcp.InizioRicezioneDocumento
        mSincro.Invoke(Sub() Apri(IO.Path.Combine(CartellaDocumenti(), NomeFileIntestazione)).InRicezione = True)
    End Sub

    ''' <summary>A page of a document with no window (a linked document) is kept where its preview reads it.</summary>
    Private Sub mTcp_PaginaRicevuta(ByVal IdDocumento As String, ByVal NomeFilePagina As String, ByVal ByteArray() As Byte) Handles mTcp.PaginaRicevuta
        Dim f As frmDocumento = Finestra(IdDocumento)
        If f Is Nothing Then
            Dim strCartella As String = IO.Path.Combine(CartellaDocumenti(), IdDocumento)
            IO.Directory.CreateDirectory(strCartella)
            IO.File.WriteAllBytes(IO.Path.Combine(strCartella, NomeFilePagina), ByteArray)
        ElseIf NomeFilePagina.EndsWith(".vds", StringComparison.OrdinalIgnoreCase) Then
            f.NuovoFileVettoriale(ByteArray)
        ElseIf NomeFilePagina.EndsWith(".dpg", StringComparison.OrdinalIgnoreCase) Then
            f.NuovoFilePagina(ByteArray)
        End If
    End Sub

    Private Sub mTcp_StatoConnessione(ByVal Connesso As Boolean, ByVal Errore As Boolean) Handles mTcp.StatoConnessione
        If Connesso Then
            mblnConnessioneDecisa = True
        ElseIf Errore Then
            Rifiuto("Connessione al server non riuscita")
        End If
    End Sub

    Private Sub mTcp_NotificaMessaggio(ByVal Messaggio As String, ByVal Valore As String) Handles mTcp.NotificaMessaggio
        Dim Informa = New FenroDor.TcpUdt.DsTcpUdtComandi().ServerToClient.Informa
        If Messaggio = Informa.UtenteNonAccettato OrElse Messaggio = Informa.LicenzeInsufficienti Then Rifiuto(Messaggio & Valore)
    End Sub

    ''' <summary>Before the server accepts the user and with no window open, tells the user and ends the program.</summary>
    Private Sub Rifiuto(ByVal Messaggio As String)
        mSincro.BeginInvoke(Sub()
                                SyncLock mFinestre
                                    If mblnConnessioneDecisa OrElse mintFinestreAperte > 0 Then Return
                                    mblnConnessioneDecisa = True
                                End SyncLock
                                MessageBox.Show(Messaggio, "VelviDor", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                mContesto.ExitThread()
                            End Sub)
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
