Imports VelviDor.Anteprima
Imports XtremeCommandBars

Namespace Global.VelviDor.CommandBar

    ''' <summary>
    ''' The ids of the preview window's commands, menus, bars and status messages, and the helpers
    ''' that add them to the command bars. Each id is also the localizer's key, by its name.
    ''' </summary>
    Public Module modCommandBar

        Public Delegate Sub VoidAction()

        ''' <summary>tid_Visualizza_Pagine carries the Pages pane's id, so executing it opens that pane.</summary>
        Public Enum enmToolsID
            tid_File_Stampa = 1001
            tid_File_StampaDialogo
            tid_File_Pdf
            tid_Document_Property
            tid_Modifica_CopiaTesto
            tid_Modifica_Testo
            tid_Pagina_Prima
            tid_Pagina_Precedente
            tid_Pagina_Corrente
            tid_Pagina_Successiva
            tid_Pagina_Ultima
            tid_Zoom_In
            tid_Zoom_Out
            tid_Zoom_Value
            tid_Zoom_DimensioneReale
            tid_Zoom_AdattaFinestra
            tid_Zoom_AdattaLargezza
            tid_Zoom_AdattaAltezza
            tid_Trasmissione_Annulla_Anteprima
            tid_Visualizza_Pagine = 5011
        End Enum

        Public Enum enmMenuID
            mid_File = 2001
            mid_Visualizza
        End Enum

        Public Enum enmBarsID
            bid_Menu = 3001
            bid_Main
        End Enum

        Public Enum enmStatusBarMessagesID
            sbmid_Pronto = 4001
            sbmid_Caricamento
        End Enum

        ''' <summary>Adds a command of the given type, captioned and described by the localizer.</summary>
        Private Function AddControl(ByVal Controls As CommandBarControls, ByVal Type As XTPControlType, ByVal Id As [Enum],
                                    ByVal BeginGroup As Boolean, ByVal Style As XTPButtonStyle, ByVal Checked As Boolean, ByVal Enabled As Boolean) As CommandBarControl
            Dim Control As CommandBarControl = Controls.Add(Type, Convert.ToInt32(Id), pDsLocalize.GetString(Id))
            With Control
                .ToolTipText = pDsLocalize.GetDescription(Id)
                .BeginGroup = BeginGroup
                .Style = Style
                .Checked = Checked
                .Enabled = Enabled
            End With
            Return Control
        End Function

        Public Function AddPopup(ByVal Controls As CommandBarControls, ByVal Id As enmMenuID, ByVal BeginGroup As Boolean, ByVal Style As XTPButtonStyle, ByVal Checked As Boolean, ByVal Enabled As Boolean) As CommandBarPopup
            Return CType(AddControl(Controls, XTPControlType.xtpControlPopup, Id, BeginGroup, Style, Checked, Enabled), CommandBarPopup)
        End Function

        Public Function AddButton(ByVal Controls As CommandBarControls, ByVal Id As enmToolsID, ByVal BeginGroup As Boolean, ByVal Style As XTPButtonStyle, ByVal Checked As Boolean, ByVal Enabled As Boolean) As CommandBarControl
            Return AddControl(Controls, XTPControlType.xtpControlButton, Id, BeginGroup, Style, Checked, Enabled)
        End Function

        Public Function AddComboBox(ByVal Controls As CommandBarControls, ByVal Id As enmToolsID, ByVal BeginGroup As Boolean, ByVal Style As XTPButtonStyle, ByVal Checked As Boolean, ByVal Enabled As Boolean) As CommandBarComboBox
            Return CType(AddControl(Controls, XTPControlType.xtpControlComboBox, Id, BeginGroup, Style, Checked, Enabled), CommandBarComboBox)
        End Function

        Public Function AddEdit(ByVal Controls As CommandBarControls, ByVal Id As enmToolsID, ByVal BeginGroup As Boolean, ByVal Style As XTPButtonStyle, ByVal Checked As Boolean, ByVal Enabled As Boolean) As CommandBarEdit
            Return CType(AddControl(Controls, XTPControlType.xtpControlEdit, Id, BeginGroup, Style, Checked, Enabled), CommandBarEdit)
        End Function

        ''' <summary>Puts the toolbar buttons' captions below their icons when the options ask for it.</summary>
        Public Sub AdjustButtonStyle(ByVal CommandBars As AxXtremeCommandBars.AxCommandBars)
            For intBar As Integer = 1 To CommandBars.Count
                If CommandBars(intBar) IsNot CommandBars.ActiveMenuBar Then
                    For Each Control As CommandBarControl In CommandBars(intBar).Controls
                        If Control.Type = XTPControlType.xtpControlButton Then
                            Control.Style = If(CommandBars.Options.ShowTextBelowIcons, XTPButtonStyle.xtpButtonIconAndCaptionBelow, XTPButtonStyle.xtpButtonAutomatic)
                        End If
                    Next
                End If
            Next
        End Sub

    End Module

End Namespace
