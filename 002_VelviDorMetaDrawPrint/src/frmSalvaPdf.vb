' Dialog for the options of a PDF export: page size and orientation, placement on the page, DPI,
' compression, conversion type and document title, author and subject. On load it localizes every
' caption, fills the combo boxes from fixed lists and enum values, restores the saved preferences
' from My.Settings, and then works out the page-size fields and which placement combos are
' enabled. Changing the page size or either fit checkbox recomputes that state. OK writes only
' DPI, compression, conversion type, author and the view-result flag back to settings.
Imports FenroDor.Localize.DsLocalize
Public Class frmSalvaPdf

#Region " Private "

#Region " Localize "

    ''' <summary>
    ''' The form title is looked up by the form's Name. OK and Annulla take the shared button
    ''' strings, and every other control is captioned through SetUI.
    ''' </summary>
    Private Sub Localize()
        With modGenerale.pDsLocalize
            Me.Text = .GetString(Me.Name)

#Region "Buttons"
            .SetButton(btnOk, DsLocalizeCommonButton.hdcb_Ok)
            .SetButton(btnAnnulla, DsLocalizeCommonButton.hdcb_Annulla)
#End Region

#Region "Labels"
            .SetUI(lbl_DimensionePagina)
            .SetUI(lbl_Larghezza)
            .SetUI(lbl_Altezza)
            .SetUI(lbl_0_Cm)
            .SetUI(lbl_1_Cm)

            .SetUI(lbl_Orientamento)
            .SetUI(lbl_Disposizione)
            .SetUI(lbl_DisposizioneOrizzontale)
            .SetUI(lbl_DisposizioneVerticale)

            .SetUI(lbl_Qualita)
            .SetUI(lbl_Dpi)
            .SetUI(lbl_Compressione)
            .SetUI(lbl_TipoConversione)

            .SetUI(lbl_Titolo)
            .SetUI(lbl_Autore)
            .SetUI(lbl_Oggetto)
#End Region

#Region "CheckBox"
            .SetUI(rdb_Verticale)
            .SetUI(rdb_Orizzontale)
            .SetUI(chk_AdattaAllaPagina)
            .SetUI(chk_MantieniProporzioni)
            .SetUI(chk_VisualizzaRisultato)
#End Region

        End With
    End Sub

#End Region

#Region " Carica Risorse "

    ''' <summary>
    ''' The order of these items matters, because settings store the SelectedIndex and not the text.
    ''' A saved Dpi of 2 selects "300", so reordering or inserting entries would change which DPI
    ''' saved preferences restore.
    ''' </summary>
    Private Sub CaricaDpi()
        With cmbDpi

#Region "Items"
            .Items.Add("72")
            .Items.Add("150")
            .Items.Add("300")
            .Items.Add("600")
            .Items.Add("1200")
#End Region

        End With
    End Sub

    Private Sub CaricaCarta()
        With cmbDimensionePagina
            .DataSource = System.Enum.GetValues(GetType(modGenerale.DsLocalizePageSize))
            ' Index 1 selects the second enum member as the default size. This choice is not saved
            ' in settings.
            .SelectedIndex = 1
        End With
    End Sub

    Private Sub CaricaDisposizionePagina()

        cmbDisposizioneOrizzonatale.DataSource = System.Enum.GetValues(GetType(modGenerale.enmDcPdfPosizioneOrizzontale))
        cmbDisposizioneVerticale.DataSource = System.Enum.GetValues(GetType(modGenerale.enmDcPdfPosizioneVerticale))

    End Sub

    Private Sub CaricaCompressione()
        With cmbCompressione
            .DataSource = System.Enum.GetValues(GetType(modGenerale.enmDcPdfCompressione))
        End With
    End Sub

    Private Sub CaricaTipoConversione()
        With cmbTipoConversione
            .DataSource = System.Enum.GetValues(GetType(modGenerale.enmDcPdfTipoConversione))
        End With
    End Sub

#End Region

#Region " Imposta "

    ''' <summary>
    ''' Sizes are in centimetres, given as portrait width by height. For any enum member not listed,
    ''' both boxes become editable. Larghezza and Altezza then keep their default of 0, so both
    ''' boxes show 0 for the user to overwrite.
    ''' </summary>
    Private Sub ImpostaDimensionePagina()

        txtLarghezza.ReadOnly = True
        txtAltezza.ReadOnly = True

        With cmbDimensionePagina

            Dim Larghezza As Single
            Dim Altezza As Single

            ' The combo's displayed text is mapped back to the enum through the localizer, so this
            ' depends on the bound items showing text that GetEnumValue can resolve.
            Dim DimensionePagina As modGenerale.DsLocalizePageSize = modGenerale.pDsLocalize.GetEnumValue(.Text, GetType(modGenerale.DsLocalizePageSize))

            Select Case DimensionePagina
                Case modGenerale.DsLocalizePageSize.dslps_A3
                    Larghezza = 29.7
                    Altezza = 42

                Case modGenerale.DsLocalizePageSize.dslps_A4
                    Larghezza = 21
                    Altezza = 29.7

                Case modGenerale.DsLocalizePageSize.dslps_A5
                    Larghezza = 14.8
                    Altezza = 21

                Case modGenerale.DsLocalizePageSize.dslps_B4
                    Larghezza = 25
                    Altezza = 35.3

                Case modGenerale.DsLocalizePageSize.dslps_B5
                    Larghezza = 17.6
                    Altezza = 25

                Case Else
                    txtLarghezza.ReadOnly = False
                    txtAltezza.ReadOnly = False

            End Select

            ' When portrait is not selected the values are swapped. A4 then shows width 29.7 and
            ' height 21. The Else branch assigns Single values to Text through implicit
            ' conversion.
            If rdb_Verticale.Checked Then
                txtLarghezza.Text = Larghezza.ToString()
                txtAltezza.Text = Altezza.ToString()
            Else
                txtLarghezza.Text = Altezza
                txtAltezza.Text = Larghezza
            End If

        End With

        ' Read-only boxes get the grey ButtonFace colour and editable ones the Window colour,
        ' following the ReadOnly flags set above.
        txtLarghezza.BackColor = IIf(txtLarghezza.ReadOnly, _
                                    Color.FromKnownColor(KnownColor.ButtonFace), _
                                    Color.FromKnownColor(KnownColor.Window))

        txtAltezza.BackColor = IIf(txtAltezza.ReadOnly, _
                                    Color.FromKnownColor(KnownColor.ButtonFace), _
                                    Color.FromKnownColor(KnownColor.Window))

    End Sub

    Private Sub ImpostaImpaginazione()

        With Me

            ' Placement is disabled only when fit-to-page is checked and keep-proportions is not.
            ' Fit off gives enabled, fit on with proportions gives enabled, and fit on without
            ' proportions gives disabled.
            .cmbDisposizioneOrizzonatale.Enabled = Not (.chk_AdattaAllaPagina.Checked) OrElse .chk_MantieniProporzioni.Checked
            .cmbDisposizioneVerticale.Enabled = Not (.chk_AdattaAllaPagina.Checked) OrElse .chk_MantieniProporzioni.Checked

        End With

    End Sub

#End Region

#Region " Preferenze Utente "

    ''' <summary>
    ''' This must run after the Carica methods, because the stored indices refer to items those
    ''' methods load. An empty author is replaced in memory with the Windows user name, and it is
    ''' saved only if OK runs SalvaPreferenzeUtente.
    ''' </summary>
    Private Sub CaricaPreferenzeUtente()

        With My.Settings

            If .Autore = String.Empty Then .Autore = My.User.Name

            cmbDpi.SelectedIndex = .Dpi
            cmbCompressione.SelectedIndex = .Compressione
            cmbTipoConversione.SelectedIndex = .TipoConversione
            txtAutore.Text = .Autore
            chk_VisualizzaRisultato.Checked = .VisualizzaPdf

        End With

    End Sub

    ''' <summary>
    ''' Save persists the settings, so the next CaricaPreferenzeUtente restores these indices and
    ''' values.
    ''' </summary>
    Private Sub SalvaPreferenzeUtente()

        With My.Settings
            .Dpi = cmbDpi.SelectedIndex
            .Compressione = cmbCompressione.SelectedIndex
            .TipoConversione = cmbTipoConversione.SelectedIndex
            .Autore = txtAutore.Text
            .VisualizzaPdf = chk_VisualizzaRisultato.Checked
            .Save()
        End With

    End Sub

#End Region

#End Region

    Private Sub frmSalvaPdf_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        '--- Localize
        Me.Localize()

        '--- carica risorse
        CaricaDpi()
        ' Binding a DataSource and setting SelectedIndex can raise SelectedIndexChanged, so
        ' ImpostaDimensionePagina may run during loading. The explicit call below settles the
        ' final state once preferences are applied.
        CaricaCarta()
        CaricaDisposizionePagina()
        CaricaCompressione()
        CaricaTipoConversione()

        '--- carica preferenze
        CaricaPreferenzeUtente()

        '--- imposta stato iniziale controlli
        ImpostaDimensionePagina()
        ImpostaImpaginazione()

    End Sub

    Private Sub cmbDimensionePagina_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDimensionePagina.SelectedIndexChanged
        ImpostaDimensionePagina()
    End Sub

    Private Sub chk_AdattaAllaPagina_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chk_AdattaAllaPagina.CheckedChanged
        ImpostaImpaginazione()
    End Sub

    Private Sub chk_MantieniProporzioni_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chk_MantieniProporzioni.CheckedChanged
        ImpostaImpaginazione()
    End Sub

    ''' <summary>
    ''' Clicking OK only persists preferences here. The chosen page size and metadata are not
    ''' written to settings.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        SalvaPreferenzeUtente()
    End Sub

End Class
