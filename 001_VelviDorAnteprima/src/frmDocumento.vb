Option Strict Off
Option Explicit On

Imports VelviDor.MetaDrawPrint
Imports System.IO
Imports XtremeCommandBars.XTPControlType
Imports XtremeCommandBars.XTPButtonStyle

''' <summary>
''' Creates frmProprieta and frmMiniature, hosts them in its docking panes and disposes them when it
''' closes; frmMiniature also gets a back-reference to this form.
''' </summary>
Public Class frmDocumento

    ''' <summary>
    ''' Navigation targets passed to VisualizzaPagina; previous and next are relative to the page
    ''' selected in the thumbnail list.
    ''' </summary>
    Private Enum enmPagina
        pPrima
        pPrecendente
        pSuccessiva
        pUltima
        pSpecificata
    End Enum

    ''' <summary>
    ''' While True, a user close only hides the window (see FormClosing); setting InRicezione back
    ''' to False enables printing by page count.
    ''' </summary>
    Private mblnInRicezione As Boolean
    Private mstrNomeFile As String

    ''' <summary>
    ''' Zoom percentage: in manual mode it is the requested value that AggiornaZoom turns into the
    ''' scale factor, and in fit modes it holds the percentage AggiornaZoom last reported.
    ''' </summary>
    Private mintZoomValore As Integer
    ''' <summary>
    ''' Wheel delta accumulated while the view sits at the top or bottom edge of the page; its sign
    ''' records the direction, and tmrScrollPagina turns the page once it passes the threshold.
    ''' </summary>
    Private mintDeltaScrolling As Integer
    ''' <summary>
    ''' Current zoom mode; zmPrevValue means manual, and any other value makes AggiornaZoom fit the
    ''' picture to the control.
    ''' </summary>
    Private menmZoomModalita As FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita

    ''' <summary>
    ''' Toolbar controls kept so the zoom text, page edit and copy-text box can be written after the
    ''' bars are built; they stay Nothing until InizializzaToolBar runs.
    ''' </summary>
    Private mcbcValoreZoom As XtremeCommandBars.CommandBarComboBox
    Private mcbcPaginaCorrente As XtremeCommandBars.CommandBarEdit
    Private mcbcModificaTesto As XtremeCommandBars.CommandBarEdit

    ''' <summary>
    ''' Status bar panes for the mouse position and for the messages shown by
    ''' AggiornaMessaggioBarra.
    ''' </summary>
    Private msbpPosizioneMouse As XtremeCommandBars.StatusBarPane
    Private msbpMessaggi As XtremeCommandBars.StatusBarPane

    ''' <summary>
    ''' Document being previewed; FormClosed sets it to Nothing, and the loading code checks for
    ''' that to stop after yielding to the message loop.
    ''' </summary>
    Private mobjDocumento As GalneLioDocumenti.DsDocAnteprima

    Private mfrmProprieta As frmProprieta
    Private mfrmMiniature As frmMiniature
    ''' <summary>
    ''' Print helper shared by the print, dialog-print and PDF commands; each of them sets name,
    ''' page count and orientation before using it.
    ''' </summary>
    Private mMetaDrawPrint As New DcMetaDrawPrint

    ''' <summary>
    ''' Set by the constructor; when True the PDF buttons are shown and SalvaPdf uses MsPrintToPdf
    ''' instead of the legacy path.
    ''' </summary>
    Private mMsPrintToPdf As Boolean = False
    ''' <summary>
    ''' True unless pWindowsVersion is one of the listed versions or unknown; the initializer runs
    ''' at construction, before InizializzaToolBar reads it to decide whether the PDF buttons are
    ''' visible.
    ''' </summary>
    Public mPdfTool As Boolean = Not (pWindowsVersion = enumWindowsVersion.wv_2022Server Or
                                      pWindowsVersion = enumWindowsVersion.wv_2019Server Or
                                      pWindowsVersion = enumWindowsVersion.wv_2016Server Or
                                      pWindowsVersion = enumWindowsVersion.wv_Ten Or
                                      pWindowsVersion = enumWindowsVersion.wv_Eleven Or
                                      pWindowsVersion = enumWindowsVersion.wv_Unknow)

    ''' <summary>
    ''' Path of the metafile that ApriImmagine loads; ApriImmagine sets it to an empty string when
    ''' the file is missing or cannot be loaded.
    ''' </summary>
    Friend Property NomeFile As String
        Get
            Return mstrNomeFile
        End Get
        Set(ByVal Value As String)
            mstrNomeFile = Value
        End Set
    End Property

    Friend Sub ApriImmagine()

        ' The wait cursor is set only on the existing-file path and is restored in Finally,
        ' whether the load succeeds or raises.
        If My.Computer.FileSystem.FileExists(mstrNomeFile) Then
            Try
                Me.Cursor = Cursors.WaitCursor
                With MetaDrawPro
                    ' A missing file, or one MetaDraw cannot load as a metafile, leaves an empty
                    ' view and clears NomeFile. Either way the zoom is recomputed for the new
                    ' picture and shown in the zoom box.
                    .LoadPicture(mstrNomeFile,
                                 BTIS.MetaDraw.PictureSource.FromFile,
                                 BTIS.MetaDraw.PictureType.ptMetafile)
                    .PictureChanged = False
                    mintZoomValore = AggiornaZoom()
                End With
            Catch
                MessageBox.Show(pDsLocalize.GetString(FenroDor.Localize.DsLocalize.DsLocalizeCommonError.emxID_NotVldFile),
                                My.Application.Info.Title,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
                With MetaDrawPro
                    NomeFile = String.Empty
                    .Clear()
                    .PictureChanged = False
                    mintZoomValore = AggiornaZoom()
                End With
            Finally
                Me.Cursor = Cursors.Default
            End Try
        Else
            With MetaDrawPro
                NomeFile = String.Empty
                .Clear()
                .PictureChanged = False
                mintZoomValore = AggiornaZoom()
            End With
        End If
        mcbcValoreZoom.Text = mintZoomValore & "%"
    End Sub

    ''' <summary>
    ''' Builds the menu, main toolbar, status bar and the two docking panes from scratch; DeleteAll
    ''' and RemoveAll first clear any earlier content. It must run after the constructor has created
    ''' frmProprieta and frmMiniature, whose window handles the panes host, and before anything
    ''' reads the stored toolbar controls.
    ''' </summary>
    Private Sub InizializzaToolBar()

        ' The command bars and the docking panes both take their icons from ximTB.
        xcbMain.Icons.AddIcons(ximTB.Icons)
        xdpMain.Icons.AddIcons(ximTB.Icons)

        'IMPOSTAZIONI COMMANDBAR
        Dim PanePropietà As XtremeDockingPane.Pane
        Dim PanePagine As XtremeDockingPane.Pane
        With xcbMain
            .DeleteAll()
            .AddMenuBar(pDsLocalize.GetDescription(enmBarsID.bid_Menu))
            With .Options
                .IconsWithShadow = True
                .ShowExpandButtonAlways = False
                .LargeIcons = True
                ' Small icons are 16 pixels and large ones 24; ApplyVisualTheme later replaces the
                ' large size with the one from settings.
                .SetIconSize(False, 16, 16)
                .SetIconSize(True, 24, 24)
            End With
            .PaintManager.EnableAnimation = True
            With .ActiveMenuBar
                .Customizable = False
                .ShowGripper = False
            End With

            With AddPopup(.ActiveMenuBar.Controls, enmMenuID.mid_File, False, xtpButtonAutomatic, False, True).CommandBar
                AddButton(.Controls, enmToolsID.tid_File_StampaDialogo, True, xtpButtonAutomatic, False, False)
                ' The PDF command appears both here and on the main toolbar; both copies follow
                ' the same visibility rule and are enabled together by page count.
                With AddButton(.Controls, enmToolsID.tid_File_Pdf, False, xtpButtonAutomatic, False, False)
                    .Visible = mMsPrintToPdf OrElse mPdfTool
                End With
            End With

            AddButton(AddPopup(.ActiveMenuBar.Controls, enmMenuID.mid_Visualizza, False, xtpButtonAutomatic, False, True).CommandBar.Controls,
                      enmToolsID.tid_Visualizza_Pagine, False, xtpButtonAutomatic, False, True)

            With .Add(pDsLocalize.GetDescription(enmBarsID.bid_Main), XtremeCommandBars.XTPBarPosition.xtpBarTop)
                .Customizable = False
                .Closeable = False
                .ShowGripper = False
                .EnableDocking(XtremeCommandBars.XTPToolBarFlags.xtpFlagHideWrap Or XtremeCommandBars.XTPToolBarFlags.xtpFlagStretched)
                AddButton(.Controls, enmToolsID.tid_File_Stampa, True, xtpButtonAutomatic, False, False)
                With AddButton(.Controls, enmToolsID.tid_File_Pdf, False, xtpButtonAutomatic, False, False)
                    .Visible = mMsPrintToPdf OrElse mPdfTool
                End With
                AddButton(.Controls, enmToolsID.tid_Zoom_In, True, xtpButtonAutomatic, False, True)
                ' Picking a list entry or typing in this combo raises tid_Zoom_Value, which
                ' ImpostaZoomManuale parses; it strips the trailing % of each entry.
                mcbcValoreZoom = AddComboBox(.Controls, enmToolsID.tid_Zoom_Value, False, xtpButtonAutomatic, False, True)
                With mcbcValoreZoom
                    .Width = 75
                    .EditStyle = XtremeCommandBars.XTPCommandBarEditStyle.xtpEditStyleCenter
                    .DropDownListStyle = True
                    .ThemedItems = True
                    .AddItem("1600%")
                    .AddItem("800%")
                    .AddItem("400%")
                    .AddItem("200%")
                    .AddItem("175%")
                    .AddItem("150%")
                    .AddItem("125%")
                    .AddItem("100%")
                    .AddItem("75%")
                    .AddItem("50%")
                    .AddItem("25%")
                End With
                AddButton(.Controls, enmToolsID.tid_Zoom_Out, False, xtpButtonAutomatic, False, True)
                AddButton(.Controls, enmToolsID.tid_Zoom_DimensioneReale, True, xtpButtonAutomatic, False, True)
                AddButton(.Controls, enmToolsID.tid_Zoom_AdattaFinestra, False, xtpButtonAutomatic, False, True)
                AddButton(.Controls, enmToolsID.tid_Zoom_AdattaLargezza, False, xtpButtonAutomatic, False, True)
                AddButton(.Controls, enmToolsID.tid_Zoom_AdattaAltezza, False, xtpButtonAutomatic, False, True)
                AddButton(.Controls, enmToolsID.tid_Pagina_Prima, True, xtpButtonAutomatic, False, True)
                AddButton(.Controls, enmToolsID.tid_Pagina_Precedente, False, xtpButtonAutomatic, False, True)
                ' Text typed here goes to frmMiniature.RecuperaPaginaDaTesto when the control
                ' raises tid_Pagina_Corrente.
                mcbcPaginaCorrente = AddEdit(.Controls, enmToolsID.tid_Pagina_Corrente, True, xtpButtonAutomatic, False, True)
                With mcbcPaginaCorrente
                    .Width = 75
                    .EditStyle = XtremeCommandBars.XTPCommandBarEditStyle.xtpEditStyleCenter
                End With
                AddButton(.Controls, enmToolsID.tid_Pagina_Successiva, False, xtpButtonAutomatic, False, True)
                AddButton(.Controls, enmToolsID.tid_Pagina_Ultima, False, xtpButtonAutomatic, False, True)
                AddButton(.Controls, enmToolsID.tid_Modifica_CopiaTesto, True, xtpButtonAutomatic, False, True)
                ' Read-only box filled by MetaDrawPro_MouseUp with the text of a clicked text
                ' object, and read by the copy-text command.
                mcbcModificaTesto = AddEdit(.Controls, enmToolsID.tid_Modifica_Testo, False, xtpButtonAutomatic, False, True)
                With mcbcModificaTesto
                    .EditHint = pDsLocalize.GetHint(enmToolsID.tid_Modifica_Testo)
                    .ReadOnly = True
                    .Flags = XtremeCommandBars.XTPControlFlags.xtpFlagControlStretched
                End With
                ' Created hidden; nothing in this form makes it visible.
                AddButton(.Controls, enmToolsID.tid_Trasmissione_Annulla_Anteprima, True, xtpButtonAutomatic, False, True).Visible = False
            End With

            With .StatusBar
                .RemoveAll()
                .Visible = True
                .IdleText = pDsLocalize.GetDescription(enmStatusBarMessagesID.sbmid_Pronto)
                ' Stretch pane for messages, written through AggiornaMessaggioBarra.
                msbpMessaggi = .AddPane(1)
                With msbpMessaggi
                    .Style = XtremeCommandBars.XTPStatusPaneStyle.xtpStatusPaneStretch
                    .Text = pDsLocalize.GetDescription(enmStatusBarMessagesID.sbmid_Pronto)
                    .Visible = True
                End With
                With .AddPane(59002)
                    .Width = 100
                    .Style = XtremeCommandBars.XTPStatusPaneStyle.xtpStatusPaneNoBorders
                    .Visible = False
                End With
                ' The initial text is only a placeholder; the first mouse move over the picture
                ' replaces it.
                msbpPosizioneMouse = .AddPane(59001)
                With msbpPosizioneMouse
                    .IconIndex = 59001
                    .Width = 115
                    .Text = " X: 2002 - Y: 2500"
                    .Visible = True
                End With
                .AddPane(59137)
                .AddPane(59138)
                .AddPane(59139)
            End With
        End With

        With xdpMain
            ' The docking panes are bound to the command bars before the panes are created.
            .SetCommandBars(xcbMain.GetDispatch)
            With .Options
                .ShowCaptionMaximizeButton = True
                .AlphaDockingContext = True
            End With
            With .PaintManager
                .DrawCaptionIcon = True
                .DrawSingleTab = False
            End With
            .PanelPaintManager.SetIconSize(24, 24)
            'PANE PROPRIETà
            PanePropietà = .CreatePane(enmPanesID.pid_Proprieta, 210, 140, XtremeDockingPane.DockingDirection.DockRightOf, Nothing)
            ' Pagine is created beside Proprieta and then attached to it, so both share one docked
            ' area.
            PanePagine = .CreatePane(enmPanesID.pid_Pagine, 210, 140, XtremeDockingPane.DockingDirection.DockRightOf, PanePropietà)
            PanePagine.AttachTo(PanePropietà)
            With PanePropietà
                .Title = pDsLocalize.GetDescription(enmPanesID.pid_Proprieta)
                ' Each pane hosts the window handle of a child form created in the constructor;
                ' both panes start closed until an Execute command shows them.
                .Handle = CInt(mfrmProprieta.Handle)
                .MinTrackSize.SetSize(150, 100)
                .Closed = True
            End With
            'PANE PAGINE
            With PanePagine
                .Title = pDsLocalize.GetDescription(enmPanesID.pid_Pagine)
                .Handle = CInt(mfrmMiniature.Handle)
                .MinTrackSize.SetSize(150, 100)
                .Closed = True
            End With
        End With

        xdpMain.RecalcLayout()

    End Sub

    ''' <summary>
    ''' Stops the load timer and clears mobjDocumento before disposing the child forms, so a load
    ''' still running inside DoEvents sees Nothing and stops instead of touching disposed controls.
    ''' </summary>
    Private Sub frmDocumento_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        tmrCaricaDocumento.Enabled = False
        mobjDocumento = Nothing
        mfrmProprieta.Dispose()
        mfrmMiniature.Dispose()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' During reception a user close is cancelled and the window is only hidden, so the form and
    ''' its pages remain for further NuovoFileVettoriale calls; other close reasons, or a close
    ''' after reception, go ahead.
    ''' </summary>
    Private Sub frmDocumento_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing AndAlso mblnInRicezione Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Documento must be set before Load because the caption is read from it. Order matters: the
    ''' bars must exist before the theme styles them, and ApplicaImpostazioniPredefinite finds and
    ''' runs toolbar buttons and writes the zoom box.
    ''' </summary>
    Private Sub frmDocumento_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Text = mobjDocumento.Proprieta.Descrizione
        'TOOLBAR
        InizializzaToolBar()
        'VERSIONE VISUALE
        ApplyVisualTheme()
        'CONFIGURAZIONE METADRAW
        ConfiguraMetaDraw()
        'IMPOSTAZIONI ZOOM
        ApplicaImpostazioniPredefinite()

    End Sub

    ''' <summary>
    ''' Restores the saved zoom mode by executing the matching toolbar button, so the same
    ''' xcbMain_Execute code sets the mode, the check marks and the zoom; any unlisted mode, manual
    ''' included, falls back to actual size at 100%.
    ''' </summary>
    Private Sub ApplicaImpostazioniPredefinite()

        menmZoomModalita = My.ApplicationSettings.DcSettings.FinestraDocumentoZoomModalita
        Select Case menmZoomModalita
            Case FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita.zmAdjustWindow
                xcbMain.FindControl(xtpControlButton, enmToolsID.tid_Zoom_AdattaFinestra, False, True).Execute()
            Case FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita.zmAdjutsWidth
                xcbMain.FindControl(xtpControlButton, enmToolsID.tid_Zoom_AdattaLargezza, False, True).Execute()
            Case FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita.zmAdjustHeight
                xcbMain.FindControl(xtpControlButton, enmToolsID.tid_Zoom_AdattaAltezza, False, True).Execute()
            Case Else
                xcbMain.FindControl(xtpControlButton, enmToolsID.tid_Zoom_DimensioneReale, False, True).Execute()
        End Select

    End Sub

    ''' <summary>
    ''' Resets MetaDraw to an empty page with a fixed original size of 37200 by 52620, proportional
    ''' scaling, both scroll bars, keyboard and mouse scrolling and no edit mode. AggiornaZoom
    ''' scales these dimensions, and the print commands compare them to choose landscape.
    ''' </summary>
    Private Sub ConfiguraMetaDraw()

        With MetaDrawPro
            .Clear()
            ' PicWidth is zeroed before the original size is set and then made equal to it, so the
            ' picture starts at its original size.
            .PicWidth = 0
            .OrigWidth = 37200
            .OrigHeight = 52620
            .PicWidth = CInt(.OrigWidth)
            .PicHeight = CInt(.OrigHeight)
            .AutoScale = BTIS.MetaDraw.AutoScaleMode.amProportional
            .MarkerSize = 5
            .MarkerColor(BTIS.MetaDraw.MarkerType.mtBeam) = Color.FromArgb(177, 226, 255)
            .MarkerColor(BTIS.MetaDraw.MarkerType.mtEmptySquare) = Color.FromArgb(115, 162, 191)
            .MarkerColor(BTIS.MetaDraw.MarkerType.mtHMirror) = Color.FromArgb(255, 170, 37)
            .MarkerColor(BTIS.MetaDraw.MarkerType.mtVMirror) = Color.FromArgb(37, 255, 170)
            .MarkerColor(BTIS.MetaDraw.MarkerType.mtContralto) = Color.FromArgb(0, 98, 150)
            .EditFlags = BTIS.MetaDraw.EditFlags.efSelect Or
                BTIS.MetaDraw.EditFlags.efAdjust Or
                BTIS.MetaDraw.EditFlags.efMove Or
                BTIS.MetaDraw.EditFlags.efSizeX Or
                BTIS.MetaDraw.EditFlags.efSizeY Or
                BTIS.MetaDraw.EditFlags.efReadOnlySelect
            .ScrollBars = BTIS.MetaDraw.ScrollBarStyle.BothScroll
            .ScrollMouse = BTIS.MetaDraw.ScrollType.LButtonBreakpoints
            .ScrollCheck = True
            .ScrollKeyboard = True
            .ShowInvisible = False
            .GridWidth = 29
            .GridHeight = 50
            .UndoLevels = 0
            ' Current is first set to the page handle so its selection can be cleared, then to the
            ' empty handle so no object is current.
            .Current = BTIS.MetaDraw.ObjHandle.ePage
            .ObjSelected = False
            .Current = BTIS.MetaDraw.ObjHandle.eEmpty
            .EditMode = BTIS.MetaDraw.EditMode.NoEdit
            .Visible = True
        End With

    End Sub

    ''' <summary>
    ''' Dispatches every toolbar, menu and popup command by control Id. Zoom-mode commands set
    ''' ZoomModalita first, which in fit modes recomputes the zoom, then clear all mode check marks
    ''' and check only the pressed button, so one mode button shows as active.
    ''' </summary>
    Private Sub xcbMain_Execute(ByVal sender As System.Object, ByVal e As AxXtremeCommandBars._DCommandBarsEvents_ExecuteEvent) Handles xcbMain.Execute

        Select Case e.control.Id
            'NAVIGAZIONE TOOLS
            Case enmToolsID.tid_Pagina_Prima
                VisualizzaPagina(enmPagina.pPrima)
            Case enmToolsID.tid_Pagina_Ultima
                VisualizzaPagina(enmPagina.pUltima)
            Case enmToolsID.tid_Pagina_Corrente
                ' The edit control's text is read through late binding and passed to frmMiniature,
                ' which resolves the page.
                mfrmMiniature.RecuperaPaginaDaTesto(CObj(e.control).Text.ToString)
            Case enmToolsID.tid_Pagina_Precedente
                VisualizzaPagina(enmPagina.pPrecendente)
            Case enmToolsID.tid_Pagina_Successiva
                VisualizzaPagina(enmPagina.pSuccessiva)
            'ZOOM TOOLS
            Case enmToolsID.tid_Zoom_In
                ZoomIn()
            Case enmToolsID.tid_Zoom_Value
                ImpostaZoomManuale()
            Case enmToolsID.tid_Zoom_Out
                ZoomOut()
            Case enmToolsID.tid_Zoom_DimensioneReale
                ' Switching to manual mode first makes the following ZoomValore of 100 apply as a
                ' scale factor of 1.0.
                ZoomModalita = FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita.zmPrevValue
                RipristinaToolsZoom()
                e.control.Checked = True
                ZoomValore = 100
            Case enmToolsID.tid_Zoom_AdattaFinestra
                ZoomModalita = FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita.zmAdjustWindow
                RipristinaToolsZoom()
                e.control.Checked = True
            Case enmToolsID.tid_Zoom_AdattaLargezza
                ZoomModalita = FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita.zmAdjutsWidth
                RipristinaToolsZoom()
                e.control.Checked = True
            Case enmToolsID.tid_Zoom_AdattaAltezza
                ZoomModalita = FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita.zmAdjustHeight
                RipristinaToolsZoom()
                e.control.Checked = True
            Case enmToolsID.tid_Document_Property
                e.control.Checked = True
                e.control.Enabled = False
            ' Pane ids arrive through the same event; the pane is shown and the layout
            ' recalculated so it takes space beside the picture.
            Case enmPanesID.pid_Proprieta, enmPanesID.pid_Pagine
                xdpMain.ShowPane(e.control.Id)
                xdpMain.RecalcLayout()
            Case enmToolsID.tid_File_Stampa
                StampaDocumento()
            Case enmToolsID.tid_File_StampaDialogo
                StampaDocumentoDialogo()
            Case enmToolsID.tid_File_Pdf
                SalvaPdf()
            'MODIFICA TESTO
            Case enmToolsID.tid_Modifica_CopiaTesto
                ' Copies the read-only text box that MetaDrawPro_MouseUp fills.
                My.Computer.Clipboard.Clear()
                My.Computer.Clipboard.SetText(mcbcModificaTesto.Text)
        End Select
    End Sub

    ''' <summary>
    ''' Places MetaDraw in the client rectangle left free by the bars; the size change raises
    ''' MetaDrawPro_Resize, which refits the zoom in fit modes.
    ''' </summary>
    Private Sub xcbMain_ResizeClient(ByVal sender As Object, ByVal e As AxXtremeCommandBars._DCommandBarsEvents_ResizeClientEvent) Handles xcbMain.ResizeClient

        With MetaDrawPro
            .Location = New Point(e.left, e.top)
            .Size = New Size(e.right - e.left, e.bottom - e.top)
        End With

    End Sub

    ''' <summary>
    ''' Moves the thumbnail selection to the target page, with items indexed from 1. Next and
    ''' previous are clamped to the list: on page 5 of 5 next stays 5, and on page 1 previous stays
    ''' 1. With a page already selected, only the selection changes, and only if it differs from the
    ''' target; with none selected, the target item is focused and frmMiniature.MostraPagina is
    ''' called directly. An empty list does nothing.
    ''' </summary>
    Private Sub VisualizzaPagina(Pagina As enmPagina)

        Dim PaginaDaVisualizzare As Integer

        With mfrmMiniature.lvwPagine
            If .ListItems.Count > 0 Then
                Select Case Pagina
                    Case enmPagina.pSuccessiva
                        If .SelectedItem IsNot Nothing Then
                            PaginaDaVisualizzare = CInt(.SelectedItem.Index + 1)
                            If PaginaDaVisualizzare > .ListItems.Count Then PaginaDaVisualizzare = CInt(.ListItems.Count)
                        End If
                    Case enmPagina.pPrecendente
                        If .SelectedItem IsNot Nothing Then
                            PaginaDaVisualizzare = CInt(.SelectedItem.Index - 1)
                            If PaginaDaVisualizzare < 1 Then PaginaDaVisualizzare = 1
                        End If
                    Case enmPagina.pUltima
                        PaginaDaVisualizzare = CInt(.ListItems.Count)
                    Case enmPagina.pPrima
                        PaginaDaVisualizzare = 1
                End Select
                If .SelectedItem IsNot Nothing Then
                    If .SelectedItem.Index <> PaginaDaVisualizzare Then
                        .ListItems.Item(PaginaDaVisualizzare).Selected = True
                    End If
                Else
                    CObj(.ListItems.Item(PaginaDaVisualizzare)).Focused = True
                    mfrmMiniature.MostraPagina()
                End If
            End If
        End With

    End Sub

    ''' <summary>
    ''' Switches to manual zoom and adds 10 percentage points, so 95% becomes 105%; a value below 10
    ''' jumps straight to 10.
    ''' </summary>
    Private Sub ZoomIn()

        ZoomModalita = FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita.zmPrevValue
        Me.RipristinaToolsZoom()
        If mintZoomValore < 10 Then
            ZoomValore = 10
        Else
            ZoomValore = mintZoomValore + 10
        End If

    End Sub

    ''' <summary>
    ''' Switches to manual zoom and subtracts 10 points; ZoomValore raises anything below 1 to 1, so
    ''' 5% becomes 1%.
    ''' </summary>
    Private Sub ZoomOut()

        ZoomModalita = FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita.zmPrevValue
        RipristinaToolsZoom()
        ZoomValore = mintZoomValore - 10

    End Sub

    ''' <summary>
    ''' Parses the zoom combo text, with or without a trailing %, into a manual percentage from 1 to
    ''' 1600. An out-of-range or non-numeric entry puts the current value back, so typing 2000%
    ''' while at 150% shows 150% again.
    ''' </summary>
    Private Sub ImpostaZoomManuale()

        Dim Valore As String

        If Microsoft.VisualBasic.Right(mcbcValoreZoom.Text, 1) = "%" Then
            Valore = Microsoft.VisualBasic.Left(mcbcValoreZoom.Text, Len(mcbcValoreZoom.Text) - 1)
        Else
            Valore = mcbcValoreZoom.Text
        End If

        If IsNumeric(Valore) Then

            On Error GoTo Err_ImpostaZoomManuale

            ' Assigning the string to a Short raises an error for numbers outside the Short range,
            ' such as 70000; On Error sends that to the label below, which restores the box text.
            ' Fractions are rounded by the conversion.
            Dim Intero As Short = Valore
            If Intero > 0 And Intero <= 1600 Then
                ZoomModalita = FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita.zmPrevValue
                Me.RipristinaToolsZoom()
                ZoomValore = Intero
            Else
                mcbcValoreZoom.Text = mintZoomValore & "%"
            End If

            On Error GoTo 0
        Else
            mcbcValoreZoom.Text = mintZoomValore & "%"
        End If

        Exit Sub

Err_ImpostaZoomManuale:

        mcbcValoreZoom.Text = mintZoomValore & "%"
    End Sub

    ''' <summary>
    ''' Applies the current mode to MetaDraw and returns the resulting percentage, read back from
    ''' the control's ZoomFactor. Fit modes compare the original picture size with the control's
    ''' usable area, and manual mode uses mintZoomValore/100. Callers in fit modes store the return
    ''' in mintZoomValore; ZoomValore ignores it.
    ''' </summary>
    Private Function AggiornaZoom() As Short

        Dim DimensioneOriginaleX As Integer
        Dim DimensioneOriginaleY As Integer

        Try
            Dim NuovoZoom As Single
            Dim AreaDisponibileX As Integer
            Dim AreaDisponibileY As Integer
            ' Manual factor; 150% gives 1.5.
            Dim NuovoZoomFactor As Single = mintZoomValore / 100

            DimensioneOriginaleX = CInt(MetaDrawPro.OrigWidth)
            DimensioneOriginaleY = CInt(MetaDrawPro.OrigHeight)

            ' Control pixels are multiplied by 15 to compare with OrigWidth and OrigHeight, less
            ' fixed margins of 315 and 60. An 800 by 600 control gives an area of 11685 by 8940.
            AreaDisponibileX = MetaDrawPro.Width * 15 - 315
            AreaDisponibileY = MetaDrawPro.Height * 15 - 60
            Select Case menmZoomModalita
                Case FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita.zmAdjustWindow
                    NuovoZoom = 1
                    ' Fit window starts from the width ratio and drops to the height ratio if the
                    ' page would then be too tall. With the default 37200 by 52620 page and an
                    ' 11685 by 8940 area: 11685/37200 ≈ 0.314, the height 52620 × 0.314 ≈ 16530
                    ' exceeds 8940, so the zoom becomes 8940/52620 ≈ 0.170.
                    If Not DimensioneOriginaleX = AreaDisponibileX Then NuovoZoom = AreaDisponibileX / DimensioneOriginaleX
                    If DimensioneOriginaleY * NuovoZoom > AreaDisponibileY Then NuovoZoom = AreaDisponibileY / DimensioneOriginaleY
                Case FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita.zmAdjutsWidth
                    ' Fit width uses the width ratio alone; the page may then be taller than the
                    ' view and scroll.
                    NuovoZoom = AreaDisponibileX / DimensioneOriginaleX
                    If DimensioneOriginaleY * NuovoZoom > AreaDisponibileY Then NuovoZoom = AreaDisponibileX / DimensioneOriginaleX
                Case FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita.zmAdjustHeight
                    ' Fit height uses the height ratio alone, 8940/52620 ≈ 0.170 in the example
                    ' above.
                    NuovoZoom = AreaDisponibileY / DimensioneOriginaleY
                    If DimensioneOriginaleX * NuovoZoom > AreaDisponibileX Then NuovoZoom = AreaDisponibileY / DimensioneOriginaleY
                Case Else
                    NuovoZoom = NuovoZoomFactor
            End Select
            ' A floor of 0.01 keeps the picture at least 1% of its original size, for instance
            ' when the control is so small that the area goes negative.
            If NuovoZoom < 0.01 Then NuovoZoom = 0.01
            With MetaDrawPro
                ' Setting the picture size rescales the view; the percentage is then read back
                ' from ZoomFactor rather than taken from NuovoZoom, so the box shows what MetaDraw
                ' applied.
                .PicXSize = DimensioneOriginaleX * NuovoZoom
                .PicYSize = DimensioneOriginaleY * NuovoZoom
                Return .ZoomFactor * 100
            End With

        Catch Err As BTIS.MetaDraw.CMetaDrawException
            ' After a MetaDraw failure, the mode falls back to manual and the picture returns to
            ' its original size, which is 100%. Any error raised during that fallback is swallowed.
            AggiornaZoom = 100
            Try
                menmZoomModalita = FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita.zmPrevValue
                MetaDrawPro.PicXSize = DimensioneOriginaleX
                MetaDrawPro.PicYSize = DimensioneOriginaleY
            Catch Err1 As System.SystemException
            End Try
        End Try

    End Function

    ''' <summary>
    ''' Setting a fit mode recomputes and displays the zoom at once. Setting manual mode only stores
    ''' it; callers then set ZoomValore or read the control's zoom themselves.
    ''' </summary>
    Private Property ZoomModalita As FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita
        Get
            Return menmZoomModalita
        End Get
        Set(ByVal Value As FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita)
            menmZoomModalita = Value
            If Not menmZoomModalita = FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita.zmPrevValue Then
                mintZoomValore = AggiornaZoom()
                mcbcValoreZoom.Text = mintZoomValore & "%"
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets a manual percentage, raising anything below 1 to 1. The picture is rescaled only when
    ''' the value differs from the stored one, but the box text is always rewritten, which also
    ''' replaces any leftover typing in the combo.
    ''' </summary>
    Private WriteOnly Property ZoomValore As Integer
        Set(Value As Integer)
            If Value < 1 Then Value = 1
            If Not mintZoomValore = Value Then
                mintZoomValore = Value
                AggiornaZoom()
            End If
            mcbcValoreZoom.Text = mintZoomValore.ToString & "%"
        End Set
    End Property

    ''' <summary>
    ''' Must be set before the form loads; FormClosed sets it to Nothing.
    ''' </summary>
    Public Property Documento As GalneLioDocumenti.DsDocAnteprima
        Get
            Return mobjDocumento
        End Get
        Set(Value As GalneLioDocumenti.DsDocAnteprima)
            mobjDocumento = Value
        End Set
    End Property

    ''' <summary>
    ''' Set True while pages are still arriving. Setting it False enables the two print commands and
    ''' both PDF buttons when at least one page exists and disables them otherwise; setting it True
    ''' changes no button state.
    ''' </summary>
    Public Property InRicezione As Boolean
        Get
            Return mblnInRicezione
        End Get
        Set(ByVal Value As Boolean)
            mblnInRicezione = Value
            If Not mblnInRicezione Then
                Dim HasPagine As Boolean = (mfrmMiniature.lvwPagine.ListItems.Count > 0)
                With xcbMain
                    .FindControl(xtpControlButton, enmToolsID.tid_File_StampaDialogo, False, True).Enabled = HasPagine
                    .FindControl(xtpControlButton, enmToolsID.tid_File_Stampa, False, True).Enabled = HasPagine
                    .FindControl(xtpControlButton, enmToolsID.tid_File_Pdf, False, True).Enabled = HasPagine
                    .ActiveMenuBar.FindControl(xtpControlButton, enmToolsID.tid_File_Pdf, False, True).Enabled = HasPagine
                End With
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores one page received as bytes and adds it to the thumbnail list. Calls from another
    ''' thread are queued with BeginInvoke and return at once. The file name comes from the next
    ''' page number: with 3 pages listed it writes 000004.vds under Percorso\Id, and only after the
    ''' write succeeds does the document gain a page and the list an item keyed K4 with text 4.
    ''' </summary>
    Public Sub NuovoFileVettoriale(ByVal ByteArray As Byte())

        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() NuovoFileVettoriale(ByteArray))
        Else
            If mobjDocumento IsNot Nothing Then
                With mfrmMiniature.lvwPagine
                    Dim FullName As String = mobjDocumento.Proprieta.FileIntestazione.Percorso & "\" & mobjDocumento.Proprieta.Id & "\" & (.ListItems.Count + 1).ToString("000000") & ".vds"
                    Try
                        File.WriteAllBytes(FullName, ByteArray)
                        mobjDocumento.Pagine.Nuova()
                        With .ListItems.Add(, "K" & (.ListItems.Count + 1).ToString, (.ListItems.Count + 1).ToString, 0)
                            .Tag = FullName
                            ' The first page is selected, which loads it; later pages only refresh
                            ' frmMiniature's current-page display, so the page being viewed does
                            ' not change.
                            If mfrmMiniature.lvwPagine.ListItems.Count > 1 Then
                                mfrmMiniature.AggiornaPaginaCorrente()
                            Else
                                .Selected = True 'Carica la SINGOLA pagina
                            End If
                        End With
                    Catch Err As IOException
                        ' An IOException from the write is shown and the page is not added, so the
                        ' count stays the same and the next call reuses the same file name.
                        MessageBox.Show(Err.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End With
            End If
        End If

    End Sub

    ''' <summary>
    ''' Registers a .vds file written elsewhere. Unlike the byte version it uses Invoke, so a caller
    ''' on another thread waits until the list is updated. Characters 8 to 13 of the name without
    ''' extension hold the page number; the name must be at least 13 characters long for Substring
    ''' to succeed, and digits that do not parse give 0.
    ''' </summary>
    Public Sub NuovoFileVettoriale(ByVal FullFileVds As String)

        If Me.InvokeRequired Then
            Me.Invoke(Sub() NuovoFileVettoriale(FullFileVds))
        Else
            If mobjDocumento IsNot Nothing Then
                Dim NumeroPagina As Integer
                If Not Integer.TryParse(Path.GetFileNameWithoutExtension(FullFileVds).Substring(7, 6), NumeroPagina) Then NumeroPagina = 0
                With mfrmMiniature.lvwPagine
                    Try
                        ' Only a page number beyond the current count adds an item, so repeated
                        ' notices for the same file are ignored: with 4 pages listed, page 4 is
                        ' skipped and page 5 added. The item is numbered by count+1, not by
                        ' NumeroPagina.
                        If NumeroPagina > .ListItems.Count Then
                            mobjDocumento.Pagine.Nuova()
                            With .ListItems.Add(, "K" & (.ListItems.Count + 1).ToString, (.ListItems.Count + 1).ToString, 0)
                                .Tag = FullFileVds
                                If mfrmMiniature.lvwPagine.ListItems.Count > 1 Then
                                    mfrmMiniature.AggiornaPaginaCorrente()
                                Else
                                    .Selected = True 'Carica la SINGOLA pagina
                                End If
                            End With
                        End If
                    Catch Err As IOException
                        MessageBox.Show(Err.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End With
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes a .dpg file beside the .vds pages without touching the list. Its number is the list
    ''' count plus one at call time, so it shares its number with a page only if written before that
    ''' page's item is added. An IOException is shown and otherwise ignored.
    ''' </summary>
    Public Sub NuovoFilePagina(ByVal ByteArray As Byte())

        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() NuovoFilePagina(ByteArray))
        Else
            If mobjDocumento IsNot Nothing Then
                With mfrmMiniature.lvwPagine
                    Dim FullName As String = mobjDocumento.Proprieta.FileIntestazione.Percorso & "\" & mobjDocumento.Proprieta.Id & "\" & (.ListItems.Count + 1).ToString("000000") & ".dpg"
                    Try
                        File.WriteAllBytes(FullName, ByteArray)
                    Catch Err As IOException
                        MessageBox.Show(Err.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End With
            End If
        End If

    End Sub

    ''' <summary>
    ''' Clears the check mark on all four zoom-mode buttons; each caller then checks the active one,
    ''' or none for a manual zoom.
    ''' </summary>
    Private Sub RipristinaToolsZoom()

        With xcbMain
            .FindControl(xtpControlButton, enmToolsID.tid_Zoom_DimensioneReale, False, True).Checked = False
            .FindControl(xtpControlButton, enmToolsID.tid_Zoom_AdattaFinestra, False, True).Checked = False
            .FindControl(xtpControlButton, enmToolsID.tid_Zoom_AdattaLargezza, False, True).Checked = False
            .FindControl(xtpControlButton, enmToolsID.tid_Zoom_AdattaAltezza, False, True).Checked = False
        End With

    End Sub

    ''' <summary>
    ''' Maps the theme setting to a matching pair of docking-pane and property-grid themes; a value
    ''' outside 0 to 6 leaves both unchanged. The command bars then take the theme, large icon size
    ''' and label placement straight from settings, and AdjustButtonStyle and RecalcLayout reflow
    ''' them.
    ''' </summary>
    Public Sub ApplyVisualTheme()

        'VERSIONE VISUALE DOCKPANE
        Select Case My.ApplicationSettings.DcSettings.UI_VisualTheme
            Case 3
                xdpMain.VisualTheme = CType(3, XtremeDockingPane.VisualTheme)
                mfrmProprieta.xpgProprieta.VisualTheme = CType(1, XtremePropertyGrid.XTPPropertyGridVisualTheme)
            Case 0
                xdpMain.VisualTheme = CType(4, XtremeDockingPane.VisualTheme)
                mfrmProprieta.xpgProprieta.VisualTheme = CType(4, XtremePropertyGrid.XTPPropertyGridVisualTheme)
            Case 1
                xdpMain.VisualTheme = CType(1, XtremeDockingPane.VisualTheme)
                mfrmProprieta.xpgProprieta.VisualTheme = CType(7, XtremePropertyGrid.XTPPropertyGridVisualTheme)
            Case 2
                xdpMain.VisualTheme = CType(2, XtremeDockingPane.VisualTheme)
                mfrmProprieta.xpgProprieta.VisualTheme = CType(2, XtremePropertyGrid.XTPPropertyGridVisualTheme)
            Case 5, 6
                xdpMain.VisualTheme = CType(10, XtremeDockingPane.VisualTheme)
                mfrmProprieta.xpgProprieta.VisualTheme = CType(8, XtremePropertyGrid.XTPPropertyGridVisualTheme)
            Case 4
                xdpMain.VisualTheme = CType(6, XtremeDockingPane.VisualTheme)
                mfrmProprieta.xpgProprieta.VisualTheme = CType(6, XtremePropertyGrid.XTPPropertyGridVisualTheme)
        End Select

        Select Case My.ApplicationSettings.DcSettings.UI_IconSize
            Case 16
            Case 24
        End Select

        With xcbMain
            .VisualTheme = My.ApplicationSettings.DcSettings.UI_VisualTheme
            .Options.SetIconSize(True, My.ApplicationSettings.DcSettings.UI_IconSize, My.ApplicationSettings.DcSettings.UI_IconSize)
            .Options.ShowTextBelowIcons = My.ApplicationSettings.DcSettings.UI_ShowTextBelowIcons
            AdjustButtonStyle(xcbMain)
            .RecalcLayout()
        End With

    End Sub

    ''' <summary>
    ''' Static X and Y keep the last position between events, so the status pane is updated only
    ''' when the pointer actually moves. Client coordinates are turned into logical ones and divided
    ''' by 15, the factor AggiornaZoom uses to scale the control size.
    ''' </summary>
    Private Sub MetaDrawPro_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MetaDrawPro.MouseMove

        Static X As Integer
        Static Y As Integer
        If Not X = e.X Or Not Y = e.Y Then
            X = e.X
            Y = e.Y
            With MetaDrawPro
                Call AggiornaInformazioniMouse(CInt(.ClientToLogicX(e.X) / 15), CInt(.ClientToLogicY(e.Y) / 15))
            End With
        End If

    End Sub

    ''' <summary>
    ''' Releasing the button over a text object copies its text into the read-only box for the copy
    ''' command; the hit test searches all objects, including those that deny hits. A right-button
    ''' release also opens the popup menu.
    ''' </summary>
    Private Sub MetaDrawPro_MouseUp(sender As Object, e As MouseEventArgs) Handles MetaDrawPro.MouseUp

        With MetaDrawPro
            Dim LogicX = .ClientToLogicX(e.X)
            Dim LogicY = .ClientToLogicY(e.Y)
            If .ObjectsHitTest(LogicX, LogicY, BTIS.MetaDraw.HitTestFlags.htIgnoreDeny Or BTIS.MetaDraw.HitTestFlags.htAllHitsFound Or BTIS.MetaDraw.HitTestFlags.htSearchAll) > 0 AndAlso CType(.Current, Integer) > 10 AndAlso .ObjType = BTIS.MetaDraw.ObjectTypes.otText Then
                mcbcModificaTesto.Text = .Text
            End If
            If e.Button = MouseButtons.Right Then
                VisualizzaPopupMenu()
            End If
        End With

    End Sub

    ''' <summary>
    ''' Ctrl+wheel switches to manual mode and shows the zoom that MetaDraw reports. A plain wheel
    ''' turn upward at the top edge, or downward at the bottom edge, adds to mintDeltaScrolling, and
    ''' a turn anywhere else resets it. Each wheel event first stops tmrScrollPagina, so a pending
    ''' page turn waits until the wheel rests.
    ''' </summary>
    Private Sub MetaDrawPro_MouseWheel(sender As Object, e As MouseEventArgs) Handles MetaDrawPro.MouseWheel

        tmrScrollPagina.Enabled = False
        If My.Computer.Keyboard.CtrlKeyDown Then
            ZoomModalita = FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita.zmPrevValue
            RipristinaToolsZoom()
            mintZoomValore = CInt(MetaDrawPro.ZoomFactor * 100.0)
            mcbcValoreZoom.Text = mintZoomValore.ToString & "%"
        Else
            'GESTIONE SCROLLING PAGINA
            Dim Delta As Integer
            On Error Resume Next
            Delta = mintDeltaScrolling
            On Error GoTo 0
            With MetaDrawPro
                ' With notches of 120 at the top: the first upward notch stores 120, and the
                ' second finds more than 16 stored and starts the timer, which moves to the
                ' previous page. A downward turn in between resets the count.
                If .PicYOfs = 0 And e.Delta > 0 Then
                    If Delta <= 0 Then
                        mintDeltaScrolling = e.Delta
                    ElseIf mintDeltaScrolling > 16 Then
                        tmrScrollPagina.Enabled = True
                    Else
                        mintDeltaScrolling = Delta + e.Delta
                    End If
                ' At the bottom the same happens with negative deltas and a threshold of -24: the
                ' first notch stores -120 and the second starts the timer for the next page.
                ElseIf .PicYOfs + .ClientHeight >= .PicYSize And e.Delta < 0 Then
                    If Delta >= 0 Then
                        mintDeltaScrolling = e.Delta
                    ElseIf mintDeltaScrolling < -24 Then
                        tmrScrollPagina.Enabled = True
                    Else
                        mintDeltaScrolling = Delta + e.Delta
                    End If
                Else
                    mintDeltaScrolling = 0
                End If
            End With
        End If

    End Sub

    ''' <summary>
    ''' Refits the picture whenever the control changes size in a fit mode; manual zoom keeps its
    ''' percentage. The zoom box may not exist yet if a resize happens before InizializzaToolBar,
    ''' hence the Nothing check. A system exception is shown in a message box rather than leaving
    ''' the event.
    ''' </summary>
    Private Sub MetaDrawPro_Resize(sender As Object, e As System.EventArgs) Handles MetaDrawPro.Resize

        Try
            If Not menmZoomModalita = FenroDor.Localize.DsLocalize.DsLocalizeZoomModalita.zmPrevValue Then
                mintZoomValore = AggiornaZoom()
                If mcbcValoreZoom IsNot Nothing Then mcbcValoreZoom.Text = mintZoomValore & "%"
            End If
        Catch Err As System.SystemException
            MessageBox.Show("MetaDrawPro_Resize) " & Err.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub AggiornaInformazioniMouse(x As Long, y As Long)

        ' The #### format prints no digits for zero, so a pointer at 0 shows an empty X or Y
        ' value.
        msbpPosizioneMouse.Text = " X: " & x.ToString("####") & " - Y: " & y.ToString("####")

    End Sub

    ''' <summary>
    ''' Public, so callers outside this form can post a status message; CaricaDocumentoInterno uses
    ''' it for the loading and ready texts.
    ''' </summary>
    Public Sub AggiornaMessaggioBarra(Messaggio As String)

        msbpMessaggi.Text = Messaggio

    End Sub

    ''' <summary>
    ''' Only starts tmrCaricaDocumento, so the caller returns at once and loading runs on a later
    ''' timer tick.
    ''' </summary>
    Public Sub CaricaDocumento()

        tmrCaricaDocumento.Enabled = True

    End Sub

    ''' <summary>
    ''' Lists every .vds file in the Percorso\Id folder as a page, adding one document page and one
    ''' thumbnail item per file and selecting the first. A missing folder adds nothing. Every 10
    ''' files it yields with DoEvents to keep the window responsive; if the form was closed
    ''' meanwhile, mobjDocumento is Nothing and the jump to FINE ends the load without setting the
    ''' ready message.
    ''' </summary>
    Private Sub CaricaDocumentoInterno()

        AggiornaMessaggioBarra(pDsLocalize.GetString(enmStatusBarMessagesID.sbmid_Caricamento))

        '< IMPOSTO IL PATH >
        With mobjDocumento
            Dim Pathname As String = .Proprieta.FileIntestazione.Percorso & "\" & .Proprieta.Id
            If My.Computer.FileSystem.DirectoryExists(Pathname) Then
                Dim df = My.Computer.FileSystem.GetDirectoryInfo(Pathname)
                With .Pagine
                    Dim intConta As Integer
                    ' Pages are listed in name order. The .vds names are six-digit page
                    ' numbers, such as 000001.vds, so this is page order.
                    For Each fi In df.GetFiles("*.vds").OrderBy(Function(f) f.Name, StringComparer.Ordinal)
                        .Nuova()
                        intConta += 1
                        With mfrmMiniature.lvwPagine.ListItems.Add(, "K" & intConta.ToString, intConta.ToString, 0)
                            .Tag = fi.FullName
                            If intConta = 1 Then .Selected = True 'Carica la SINGOLA pagina
                        End With
                        If intConta Mod 10 = 0 Then
                            MetaDrawPro.EventMask = BTIS.MetaDraw.EventMasks.emProgress
                            Application.DoEvents()
                            If mobjDocumento Is Nothing Then GoTo FINE
                            mfrmMiniature.AggiornaPaginaCorrente()
                        End If
                    Next
                End With
                ' A final refresh covers counts that are not a multiple of 10, such as the last 3
                ' pages of 23.
                mfrmMiniature.AggiornaPaginaCorrente()
            End If
        End With

        AggiornaMessaggioBarra(pDsLocalize.GetString(enmStatusBarMessagesID.sbmid_Pronto))

FINE:
    End Sub

    ''' <summary>
    ''' Builds a popup bar holding only the copy-text command and shows it; the command reaches
    ''' xcbMain_Execute just as the toolbar button does.
    ''' </summary>
    Private Sub VisualizzaPopupMenu()

        With xcbMain.Add("popup", XtremeCommandBars.XTPBarPosition.xtpBarPopup)
            AddButton(.Controls, enmToolsID.tid_Modifica_CopiaTesto, True, xtpButtonAutomatic, False, True)
            .ShowPopup()
        End With

    End Sub

    ''' <summary>
    ''' Sizes the window to percentages from settings of the working area on its current screen,
    ''' then centres it. A 1920 by 1040 area with 80 and 90 gives 1536 by 936, placed at X 192 and Y
    ''' 52. Centring uses Me.Width and Me.Height after the resize, so any size limit the form
    ''' enforces is taken into account.
    ''' </summary>
    Private Sub CenterForm()

        Dim rcScr As Rectangle
        Dim rcNew As Rectangle

        rcScr = Screen.FromPoint(Me.Location).WorkingArea
        Dim Larghezza As Integer = My.ApplicationSettings.DcSettings.FinestraDocumentoLarghezza
        Dim Altezza As Integer = My.ApplicationSettings.DcSettings.FinestraDocumentoAltezza
        rcNew.Width = Convert.ToInt32(rcScr.Width * Larghezza / 100)
        rcNew.Height = Convert.ToInt32(rcScr.Height * Altezza / 100)
        Me.Size = rcNew.Size
        rcNew.X = rcScr.Left + (rcScr.Width - Me.Width) \ 2
        rcNew.Y = rcScr.Top + (rcScr.Height - Me.Height) \ 2
        Me.Location = rcNew.Location
    End Sub

    ''' <summary>
    ''' Creates and sizes the form, then creates the property and thumbnail forms that
    ''' InizializzaToolBar later hosts in panes, and gives frmMiniature a reference back to this
    ''' form. MsPrintToPdf decides the PDF button visibility and the PDF route, and it is stored
    ''' before Load reads it.
    ''' </summary>
    Public Sub New(MsPrintToPdf As Boolean)

        InitializeComponent()
        CenterForm()
        mfrmProprieta = New frmProprieta
        mfrmMiniature = New frmMiniature
        mfrmMiniature.frmDocumento = Me
        mMsPrintToPdf = MsPrintToPdf

    End Sub

    ''' <summary>
    ''' Turns the page once the wheel has been held at an edge. The accumulated delta is read and
    ''' cleared. A positive value moves to the previous page when one exists and scrolls to its
    ''' bottom, so reading continues upward; a negative value moves to the next page when one
    ''' exists.
    ''' </summary>
    Private Sub tmrScrollPagina_Tick(sender As Object, e As System.EventArgs) Handles tmrScrollPagina.Tick

        tmrScrollPagina.Enabled = False

        Dim Delta As Integer

        Try
            Delta = mintDeltaScrolling
        Finally
            mintDeltaScrolling = 0
            If mfrmMiniature.lvwPagine.SelectedItem IsNot Nothing Then
                If Delta > 0 AndAlso mfrmMiniature.lvwPagine.SelectedItem.Index > 1 Then
                    VisualizzaPagina(enmPagina.pPrecendente)
                    With MetaDrawPro
                        ' The offset is set only when the picture is taller than the view, and
                        ' then to picture height minus view height.
                        If .PicYSize > .ClientHeight Then
                            .PicYOfs = .PicYSize - .ClientHeight
                        End If
                    End With
                ElseIf Delta < 0 AndAlso mfrmMiniature.lvwPagine.SelectedItem.Index < mfrmMiniature.lvwPagine.ListItems.Count Then
                    VisualizzaPagina(enmPagina.pSuccessiva)
                End If
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Runs once per CaricaDocumento call because it disables itself first. After loading, the
    ''' print and PDF commands are enabled only if at least one page was found.
    ''' </summary>
    Private Sub tmrCaricaDocumento_Tick(sender As Object, e As System.EventArgs) Handles tmrCaricaDocumento.Tick

        tmrCaricaDocumento.Enabled = False
        CaricaDocumentoInterno()
        ' A window closed while loading has released its panes and bars, so nothing more is done.
        If mobjDocumento Is Nothing Then Exit Sub
        Dim HasPagine As Boolean = (mfrmMiniature.lvwPagine.ListItems.Count > 0)
        With xcbMain
            .FindControl(xtpControlButton, enmToolsID.tid_File_StampaDialogo, False, True).Enabled = HasPagine
            .FindControl(xtpControlButton, enmToolsID.tid_File_Stampa, False, True).Enabled = HasPagine
            .FindControl(xtpControlButton, enmToolsID.tid_File_Pdf, False, True).Enabled = HasPagine
            .ActiveMenuBar.FindControl(xtpControlButton, enmToolsID.tid_File_Pdf, False, True).Enabled = HasPagine
        End With

    End Sub

    ''' <summary>
    ''' Prints all pages directly with the helper's current printer settings, in landscape only when
    ''' the original page is wider than it is tall; the default 37200 by 52620 page prints in
    ''' portrait.
    ''' </summary>
    Private Sub StampaDocumento()
        With mMetaDrawPrint
            .DocumentName = Me.Text
            .MaximumPage = mfrmMiniature.lvwPagine.ListItems.Count
            .Landscape = MetaDrawPro.OrigWidth > MetaDrawPro.OrigHeight
            .StampaDocumento(mfrmMiniature.FileArray(.PrinterSettings))
        End With
    End Sub

    ''' <summary>
    ''' Same setup as StampaDocumento, but prints only when the printer dialog returns OK; the page
    ''' files are requested after the dialog, with the helper's printer settings.
    ''' </summary>
    Private Sub StampaDocumentoDialogo()
        With mMetaDrawPrint
            .DocumentName = Me.Text
            .MaximumPage = mfrmMiniature.lvwPagine.ListItems.Count
            .Landscape = MetaDrawPro.OrigWidth > MetaDrawPro.OrigHeight
            If .ShowPrinterDialog = DialogResult.OK Then
                .StampaDocumento(mfrmMiniature.FileArray(.PrinterSettings))
            End If
        End With
    End Sub

    ''' <summary>
    ''' Takes the PDF route chosen at construction: MsPrintToPdf when the constructor was given
    ''' True, otherwise SalvaPdf_Legacy.
    ''' </summary>
    Private Sub SalvaPdf()
        With mMetaDrawPrint
            .DocumentName = Me.Text
            .MaximumPage = mfrmMiniature.lvwPagine.ListItems.Count
            .Landscape = MetaDrawPro.OrigWidth > MetaDrawPro.OrigHeight
            If mMsPrintToPdf Then
                .MsPrintToPdf(mfrmMiniature.FileArray(.PrinterSettings))
            Else
                .SalvaPdf_Legacy(mfrmMiniature.FileArray(.PrinterSettings))
            End If
        End With
    End Sub

End Class
