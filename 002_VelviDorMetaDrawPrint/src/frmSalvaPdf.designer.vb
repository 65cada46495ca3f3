<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmSalvaPdf
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: La procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSalvaPdf))
        Me.gbImpostazioni = New System.Windows.Forms.GroupBox()
        Me.lbl_Altezza = New System.Windows.Forms.Label()
        Me.lbl_Larghezza = New System.Windows.Forms.Label()
        Me.chk_VisualizzaRisultato = New System.Windows.Forms.CheckBox()
        Me.txtOggetto = New System.Windows.Forms.TextBox()
        Me.lbl_Oggetto = New System.Windows.Forms.Label()
        Me.txtAutore = New System.Windows.Forms.TextBox()
        Me.lbl_Autore = New System.Windows.Forms.Label()
        Me.txtTitolo = New System.Windows.Forms.TextBox()
        Me.lbl_Titolo = New System.Windows.Forms.Label()
        Me.lbl_TipoConversione = New System.Windows.Forms.Label()
        Me.cmbTipoConversione = New System.Windows.Forms.ComboBox()
        Me.lbl_Compressione = New System.Windows.Forms.Label()
        Me.cmbCompressione = New System.Windows.Forms.ComboBox()
        Me.lbl_Dpi = New System.Windows.Forms.Label()
        Me.cmbDpi = New System.Windows.Forms.ComboBox()
        Me.lbl_Qualita = New System.Windows.Forms.Label()
        Me.cmbDisposizioneVerticale = New System.Windows.Forms.ComboBox()
        Me.lbl_DisposizioneVerticale = New System.Windows.Forms.Label()
        Me.cmbDisposizioneOrizzonatale = New System.Windows.Forms.ComboBox()
        Me.lbl_DisposizioneOrizzontale = New System.Windows.Forms.Label()
        Me.chk_MantieniProporzioni = New System.Windows.Forms.CheckBox()
        Me.chk_AdattaAllaPagina = New System.Windows.Forms.CheckBox()
        Me.lbl_Disposizione = New System.Windows.Forms.Label()
        Me.rdb_Orizzontale = New System.Windows.Forms.RadioButton()
        Me.rdb_Verticale = New System.Windows.Forms.RadioButton()
        Me.lbl_Orientamento = New System.Windows.Forms.Label()
        Me.lbl_1_Cm = New System.Windows.Forms.Label()
        Me.lbl_0_Cm = New System.Windows.Forms.Label()
        Me.txtAltezza = New System.Windows.Forms.TextBox()
        Me.txtLarghezza = New System.Windows.Forms.TextBox()
        Me.cmbDimensionePagina = New System.Windows.Forms.ComboBox()
        Me.lbl_DimensionePagina = New System.Windows.Forms.Label()
        Me.btnAnnulla = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.gbImpostazioni.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbImpostazioni
        '
        Me.gbImpostazioni.Controls.Add(Me.lbl_Altezza)
        Me.gbImpostazioni.Controls.Add(Me.lbl_Larghezza)
        Me.gbImpostazioni.Controls.Add(Me.chk_VisualizzaRisultato)
        Me.gbImpostazioni.Controls.Add(Me.txtOggetto)
        Me.gbImpostazioni.Controls.Add(Me.lbl_Oggetto)
        Me.gbImpostazioni.Controls.Add(Me.txtAutore)
        Me.gbImpostazioni.Controls.Add(Me.lbl_Autore)
        Me.gbImpostazioni.Controls.Add(Me.txtTitolo)
        Me.gbImpostazioni.Controls.Add(Me.lbl_Titolo)
        Me.gbImpostazioni.Controls.Add(Me.lbl_TipoConversione)
        Me.gbImpostazioni.Controls.Add(Me.cmbTipoConversione)
        Me.gbImpostazioni.Controls.Add(Me.lbl_Compressione)
        Me.gbImpostazioni.Controls.Add(Me.cmbCompressione)
        Me.gbImpostazioni.Controls.Add(Me.lbl_Dpi)
        Me.gbImpostazioni.Controls.Add(Me.cmbDpi)
        Me.gbImpostazioni.Controls.Add(Me.lbl_Qualita)
        Me.gbImpostazioni.Controls.Add(Me.cmbDisposizioneVerticale)
        Me.gbImpostazioni.Controls.Add(Me.lbl_DisposizioneVerticale)
        Me.gbImpostazioni.Controls.Add(Me.cmbDisposizioneOrizzonatale)
        Me.gbImpostazioni.Controls.Add(Me.lbl_DisposizioneOrizzontale)
        Me.gbImpostazioni.Controls.Add(Me.chk_MantieniProporzioni)
        Me.gbImpostazioni.Controls.Add(Me.chk_AdattaAllaPagina)
        Me.gbImpostazioni.Controls.Add(Me.lbl_Disposizione)
        Me.gbImpostazioni.Controls.Add(Me.rdb_Orizzontale)
        Me.gbImpostazioni.Controls.Add(Me.rdb_Verticale)
        Me.gbImpostazioni.Controls.Add(Me.lbl_Orientamento)
        Me.gbImpostazioni.Controls.Add(Me.lbl_1_Cm)
        Me.gbImpostazioni.Controls.Add(Me.lbl_0_Cm)
        Me.gbImpostazioni.Controls.Add(Me.txtAltezza)
        Me.gbImpostazioni.Controls.Add(Me.txtLarghezza)
        Me.gbImpostazioni.Controls.Add(Me.cmbDimensionePagina)
        Me.gbImpostazioni.Controls.Add(Me.lbl_DimensionePagina)
        Me.gbImpostazioni.Location = New System.Drawing.Point(12, 1)
        Me.gbImpostazioni.Name = "gbImpostazioni"
        Me.gbImpostazioni.Size = New System.Drawing.Size(449, 462)
        Me.gbImpostazioni.TabIndex = 2
        Me.gbImpostazioni.TabStop = False
        '
        'lbl_Altezza
        '
        Me.lbl_Altezza.AutoSize = True
        Me.lbl_Altezza.Location = New System.Drawing.Point(356, 18)
        Me.lbl_Altezza.Name = "lbl_Altezza"
        Me.lbl_Altezza.Size = New System.Drawing.Size(41, 13)
        Me.lbl_Altezza.TabIndex = 31
        Me.lbl_Altezza.Text = "Altezza"
        '
        'lbl_Larghezza
        '
        Me.lbl_Larghezza.AutoSize = True
        Me.lbl_Larghezza.Location = New System.Drawing.Point(258, 18)
        Me.lbl_Larghezza.Name = "lbl_Larghezza"
        Me.lbl_Larghezza.Size = New System.Drawing.Size(56, 13)
        Me.lbl_Larghezza.TabIndex = 30
        Me.lbl_Larghezza.Text = "Larghezza"
        '
        'chk_VisualizzaRisultato
        '
        Me.chk_VisualizzaRisultato.AutoSize = True
        Me.chk_VisualizzaRisultato.Location = New System.Drawing.Point(6, 439)
        Me.chk_VisualizzaRisultato.Name = "chk_VisualizzaRisultato"
        Me.chk_VisualizzaRisultato.Size = New System.Drawing.Size(111, 17)
        Me.chk_VisualizzaRisultato.TabIndex = 29
        Me.chk_VisualizzaRisultato.Text = "Visualizza risultato"
        Me.chk_VisualizzaRisultato.UseVisualStyleBackColor = True
        '
        'txtOggetto
        '
        Me.txtOggetto.Location = New System.Drawing.Point(6, 397)
        Me.txtOggetto.Name = "txtOggetto"
        Me.txtOggetto.Size = New System.Drawing.Size(437, 20)
        Me.txtOggetto.TabIndex = 28
        '
        'lbl_Oggetto
        '
        Me.lbl_Oggetto.AutoSize = True
        Me.lbl_Oggetto.Location = New System.Drawing.Point(3, 381)
        Me.lbl_Oggetto.Name = "lbl_Oggetto"
        Me.lbl_Oggetto.Size = New System.Drawing.Size(45, 13)
        Me.lbl_Oggetto.TabIndex = 27
        Me.lbl_Oggetto.Text = "Oggetto"
        '
        'txtAutore
        '
        Me.txtAutore.Location = New System.Drawing.Point(6, 352)
        Me.txtAutore.Name = "txtAutore"
        Me.txtAutore.Size = New System.Drawing.Size(437, 20)
        Me.txtAutore.TabIndex = 26
        '
        'lbl_Autore
        '
        Me.lbl_Autore.AutoSize = True
        Me.lbl_Autore.Location = New System.Drawing.Point(3, 336)
        Me.lbl_Autore.Name = "lbl_Autore"
        Me.lbl_Autore.Size = New System.Drawing.Size(38, 13)
        Me.lbl_Autore.TabIndex = 25
        Me.lbl_Autore.Text = "Autore"
        '
        'txtTitolo
        '
        Me.txtTitolo.Location = New System.Drawing.Point(6, 308)
        Me.txtTitolo.Name = "txtTitolo"
        Me.txtTitolo.Size = New System.Drawing.Size(437, 20)
        Me.txtTitolo.TabIndex = 24
        '
        'lbl_Titolo
        '
        Me.lbl_Titolo.AutoSize = True
        Me.lbl_Titolo.Location = New System.Drawing.Point(3, 292)
        Me.lbl_Titolo.Name = "lbl_Titolo"
        Me.lbl_Titolo.Size = New System.Drawing.Size(33, 13)
        Me.lbl_Titolo.TabIndex = 23
        Me.lbl_Titolo.Text = "Titolo"
        '
        'lbl_TipoConversione
        '
        Me.lbl_TipoConversione.AutoSize = True
        Me.lbl_TipoConversione.Location = New System.Drawing.Point(329, 236)
        Me.lbl_TipoConversione.Name = "lbl_TipoConversione"
        Me.lbl_TipoConversione.Size = New System.Drawing.Size(89, 13)
        Me.lbl_TipoConversione.TabIndex = 22
        Me.lbl_TipoConversione.Text = "Tipo conversione"
        '
        'cmbTipoConversione
        '
        Me.cmbTipoConversione.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTipoConversione.FormattingEnabled = True
        Me.cmbTipoConversione.Location = New System.Drawing.Point(332, 252)
        Me.cmbTipoConversione.Name = "cmbTipoConversione"
        Me.cmbTipoConversione.Size = New System.Drawing.Size(111, 21)
        Me.cmbTipoConversione.TabIndex = 21
        '
        'lbl_Compressione
        '
        Me.lbl_Compressione.AutoSize = True
        Me.lbl_Compressione.Location = New System.Drawing.Point(191, 236)
        Me.lbl_Compressione.Name = "lbl_Compressione"
        Me.lbl_Compressione.Size = New System.Drawing.Size(73, 13)
        Me.lbl_Compressione.TabIndex = 20
        Me.lbl_Compressione.Text = "Compressione"
        '
        'cmbCompressione
        '
        Me.cmbCompressione.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCompressione.FormattingEnabled = True
        Me.cmbCompressione.Location = New System.Drawing.Point(194, 252)
        Me.cmbCompressione.Name = "cmbCompressione"
        Me.cmbCompressione.Size = New System.Drawing.Size(111, 21)
        Me.cmbCompressione.TabIndex = 19
        '
        'lbl_Dpi
        '
        Me.lbl_Dpi.AutoSize = True
        Me.lbl_Dpi.Location = New System.Drawing.Point(143, 255)
        Me.lbl_Dpi.Name = "lbl_Dpi"
        Me.lbl_Dpi.Size = New System.Drawing.Size(23, 13)
        Me.lbl_Dpi.TabIndex = 18
        Me.lbl_Dpi.Text = "Dpi"
        '
        'cmbDpi
        '
        Me.cmbDpi.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDpi.FormattingEnabled = True
        Me.cmbDpi.Location = New System.Drawing.Point(6, 252)
        Me.cmbDpi.Name = "cmbDpi"
        Me.cmbDpi.Size = New System.Drawing.Size(131, 21)
        Me.cmbDpi.TabIndex = 17
        '
        'lbl_Qualita
        '
        Me.lbl_Qualita.AutoSize = True
        Me.lbl_Qualita.Location = New System.Drawing.Point(3, 236)
        Me.lbl_Qualita.Name = "lbl_Qualita"
        Me.lbl_Qualita.Size = New System.Drawing.Size(40, 13)
        Me.lbl_Qualita.TabIndex = 16
        Me.lbl_Qualita.Text = "Qualità"
        '
        'cmbDisposizioneVerticale
        '
        Me.cmbDisposizioneVerticale.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDisposizioneVerticale.FormattingEnabled = True
        Me.cmbDisposizioneVerticale.Location = New System.Drawing.Point(261, 200)
        Me.cmbDisposizioneVerticale.Name = "cmbDisposizioneVerticale"
        Me.cmbDisposizioneVerticale.Size = New System.Drawing.Size(136, 21)
        Me.cmbDisposizioneVerticale.TabIndex = 15
        '
        'lbl_DisposizioneVerticale
        '
        Me.lbl_DisposizioneVerticale.AutoSize = True
        Me.lbl_DisposizioneVerticale.Location = New System.Drawing.Point(258, 184)
        Me.lbl_DisposizioneVerticale.Name = "lbl_DisposizioneVerticale"
        Me.lbl_DisposizioneVerticale.Size = New System.Drawing.Size(109, 13)
        Me.lbl_DisposizioneVerticale.TabIndex = 14
        Me.lbl_DisposizioneVerticale.Text = "Disposizione verticale"
        '
        'cmbDisposizioneOrizzonatale
        '
        Me.cmbDisposizioneOrizzonatale.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDisposizioneOrizzonatale.FormattingEnabled = True
        Me.cmbDisposizioneOrizzonatale.Location = New System.Drawing.Point(78, 200)
        Me.cmbDisposizioneOrizzonatale.Name = "cmbDisposizioneOrizzonatale"
        Me.cmbDisposizioneOrizzonatale.Size = New System.Drawing.Size(136, 21)
        Me.cmbDisposizioneOrizzonatale.TabIndex = 13
        '
        'lbl_DisposizioneOrizzontale
        '
        Me.lbl_DisposizioneOrizzontale.AutoSize = True
        Me.lbl_DisposizioneOrizzontale.Location = New System.Drawing.Point(75, 184)
        Me.lbl_DisposizioneOrizzontale.Name = "lbl_DisposizioneOrizzontale"
        Me.lbl_DisposizioneOrizzontale.Size = New System.Drawing.Size(119, 13)
        Me.lbl_DisposizioneOrizzontale.TabIndex = 12
        Me.lbl_DisposizioneOrizzontale.Text = "Disposizione orizzontale"
        '
        'chk_MantieniProporzioni
        '
        Me.chk_MantieniProporzioni.AutoSize = True
        Me.chk_MantieniProporzioni.Location = New System.Drawing.Point(261, 148)
        Me.chk_MantieniProporzioni.Name = "chk_MantieniProporzioni"
        Me.chk_MantieniProporzioni.Size = New System.Drawing.Size(120, 17)
        Me.chk_MantieniProporzioni.TabIndex = 11
        Me.chk_MantieniProporzioni.Text = "Mantieni proporzioni"
        Me.chk_MantieniProporzioni.UseVisualStyleBackColor = True
        '
        'chk_AdattaAllaPagina
        '
        Me.chk_AdattaAllaPagina.AutoSize = True
        Me.chk_AdattaAllaPagina.Checked = True
        Me.chk_AdattaAllaPagina.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chk_AdattaAllaPagina.Location = New System.Drawing.Point(78, 148)
        Me.chk_AdattaAllaPagina.Name = "chk_AdattaAllaPagina"
        Me.chk_AdattaAllaPagina.Size = New System.Drawing.Size(111, 17)
        Me.chk_AdattaAllaPagina.TabIndex = 10
        Me.chk_AdattaAllaPagina.Text = "Adatta alla pagina"
        Me.chk_AdattaAllaPagina.UseVisualStyleBackColor = True
        '
        'lbl_Disposizione
        '
        Me.lbl_Disposizione.AutoSize = True
        Me.lbl_Disposizione.Location = New System.Drawing.Point(3, 127)
        Me.lbl_Disposizione.Name = "lbl_Disposizione"
        Me.lbl_Disposizione.Size = New System.Drawing.Size(66, 13)
        Me.lbl_Disposizione.TabIndex = 9
        Me.lbl_Disposizione.Text = "Disposizione"
        '
        'rdb_Orizzontale
        '
        Me.rdb_Orizzontale.AutoSize = True
        Me.rdb_Orizzontale.Location = New System.Drawing.Point(261, 89)
        Me.rdb_Orizzontale.Name = "rdb_Orizzontale"
        Me.rdb_Orizzontale.Size = New System.Drawing.Size(77, 17)
        Me.rdb_Orizzontale.TabIndex = 8
        Me.rdb_Orizzontale.Text = "Orizzontale"
        Me.rdb_Orizzontale.UseVisualStyleBackColor = True
        '
        'rdb_Verticale
        '
        Me.rdb_Verticale.AutoSize = True
        Me.rdb_Verticale.Checked = True
        Me.rdb_Verticale.Location = New System.Drawing.Point(78, 89)
        Me.rdb_Verticale.Name = "rdb_Verticale"
        Me.rdb_Verticale.Size = New System.Drawing.Size(66, 17)
        Me.rdb_Verticale.TabIndex = 7
        Me.rdb_Verticale.TabStop = True
        Me.rdb_Verticale.Text = "Verticale"
        Me.rdb_Verticale.UseVisualStyleBackColor = True
        '
        'lbl_Orientamento
        '
        Me.lbl_Orientamento.AutoSize = True
        Me.lbl_Orientamento.Location = New System.Drawing.Point(3, 73)
        Me.lbl_Orientamento.Name = "lbl_Orientamento"
        Me.lbl_Orientamento.Size = New System.Drawing.Size(70, 13)
        Me.lbl_Orientamento.TabIndex = 6
        Me.lbl_Orientamento.Text = "Orientamento"
        '
        'lbl_1_Cm
        '
        Me.lbl_1_Cm.AutoSize = True
        Me.lbl_1_Cm.Location = New System.Drawing.Point(422, 37)
        Me.lbl_1_Cm.Name = "lbl_1_Cm"
        Me.lbl_1_Cm.Size = New System.Drawing.Size(21, 13)
        Me.lbl_1_Cm.TabIndex = 5
        Me.lbl_1_Cm.Text = "cm"
        '
        'lbl_0_Cm
        '
        Me.lbl_0_Cm.AutoSize = True
        Me.lbl_0_Cm.Location = New System.Drawing.Point(324, 37)
        Me.lbl_0_Cm.Name = "lbl_0_Cm"
        Me.lbl_0_Cm.Size = New System.Drawing.Size(21, 13)
        Me.lbl_0_Cm.TabIndex = 4
        Me.lbl_0_Cm.Text = "cm"
        '
        'txtAltezza
        '
        Me.txtAltezza.Location = New System.Drawing.Point(359, 34)
        Me.txtAltezza.MaxLength = 4
        Me.txtAltezza.Name = "txtAltezza"
        Me.txtAltezza.Size = New System.Drawing.Size(57, 20)
        Me.txtAltezza.TabIndex = 3
        Me.txtAltezza.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtLarghezza
        '
        Me.txtLarghezza.Location = New System.Drawing.Point(261, 34)
        Me.txtLarghezza.MaxLength = 4
        Me.txtLarghezza.Name = "txtLarghezza"
        Me.txtLarghezza.Size = New System.Drawing.Size(57, 20)
        Me.txtLarghezza.TabIndex = 2
        Me.txtLarghezza.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'cmbDimensionePagina
        '
        Me.cmbDimensionePagina.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDimensionePagina.FormattingEnabled = True
        Me.cmbDimensionePagina.Location = New System.Drawing.Point(6, 33)
        Me.cmbDimensionePagina.Name = "cmbDimensionePagina"
        Me.cmbDimensionePagina.Size = New System.Drawing.Size(225, 21)
        Me.cmbDimensionePagina.TabIndex = 1
        '
        'lbl_DimensionePagina
        '
        Me.lbl_DimensionePagina.AutoSize = True
        Me.lbl_DimensionePagina.Location = New System.Drawing.Point(3, 17)
        Me.lbl_DimensionePagina.Name = "lbl_DimensionePagina"
        Me.lbl_DimensionePagina.Size = New System.Drawing.Size(97, 13)
        Me.lbl_DimensionePagina.TabIndex = 0
        Me.lbl_DimensionePagina.Text = "Dimensione pagina"
        '
        'btnAnnulla
        '
        Me.btnAnnulla.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAnnulla.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnAnnulla.Location = New System.Drawing.Point(374, 469)
        Me.btnAnnulla.Margin = New System.Windows.Forms.Padding(3, 3, 1, 0)
        Me.btnAnnulla.Name = "btnAnnulla"
        Me.btnAnnulla.Size = New System.Drawing.Size(89, 34)
        Me.btnAnnulla.TabIndex = 6
        Me.btnAnnulla.Text = "Annulla"
        Me.btnAnnulla.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOk.Location = New System.Drawing.Point(279, 469)
        Me.btnOk.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(89, 34)
        Me.btnOk.TabIndex = 5
        Me.btnOk.Text = "Ok"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'frmSalvaPdf
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(473, 512)
        Me.Controls.Add(Me.btnAnnulla)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.gbImpostazioni)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSalvaPdf"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmConversionePdf"
        Me.TopMost = True
        Me.gbImpostazioni.ResumeLayout(False)
        Me.gbImpostazioni.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents gbImpostazioni As System.Windows.Forms.GroupBox
    Friend WithEvents lbl_DimensionePagina As System.Windows.Forms.Label
    Friend WithEvents lbl_0_Cm As System.Windows.Forms.Label
    Friend WithEvents txtAltezza As System.Windows.Forms.TextBox
    Friend WithEvents txtLarghezza As System.Windows.Forms.TextBox
    Friend WithEvents cmbDisposizioneVerticale As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_DisposizioneVerticale As System.Windows.Forms.Label
    Friend WithEvents cmbDisposizioneOrizzonatale As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_DisposizioneOrizzontale As System.Windows.Forms.Label
    Friend WithEvents chk_MantieniProporzioni As System.Windows.Forms.CheckBox
    Friend WithEvents chk_AdattaAllaPagina As System.Windows.Forms.CheckBox
    Friend WithEvents lbl_Disposizione As System.Windows.Forms.Label
    Friend WithEvents lbl_Orientamento As System.Windows.Forms.Label
    Friend WithEvents lbl_1_Cm As System.Windows.Forms.Label
    Friend WithEvents lbl_Oggetto As System.Windows.Forms.Label
    Friend WithEvents txtAutore As System.Windows.Forms.TextBox
    Friend WithEvents lbl_Autore As System.Windows.Forms.Label
    Friend WithEvents lbl_Titolo As System.Windows.Forms.Label
    Friend WithEvents lbl_TipoConversione As System.Windows.Forms.Label
    Friend WithEvents cmbTipoConversione As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_Compressione As System.Windows.Forms.Label
    Friend WithEvents cmbCompressione As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_Dpi As System.Windows.Forms.Label
    Friend WithEvents cmbDpi As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_Qualita As System.Windows.Forms.Label
    Friend WithEvents chk_VisualizzaRisultato As System.Windows.Forms.CheckBox
    Friend WithEvents btnAnnulla As System.Windows.Forms.Button
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents lbl_Altezza As System.Windows.Forms.Label
    Friend WithEvents lbl_Larghezza As System.Windows.Forms.Label
    Friend WithEvents cmbDimensionePagina As System.Windows.Forms.ComboBox
    Friend WithEvents rdb_Orizzontale As System.Windows.Forms.RadioButton
    Friend WithEvents rdb_Verticale As System.Windows.Forms.RadioButton
    Friend WithEvents txtOggetto As System.Windows.Forms.TextBox
    Friend WithEvents txtTitolo As System.Windows.Forms.TextBox
End Class
