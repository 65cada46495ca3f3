<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLicenzaPdf
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLicenzaPdf))
        Me.btnAnnulla = New System.Windows.Forms.Button()
        Me.btnAccetto = New System.Windows.Forms.Button()
        Me.gbLicenza = New System.Windows.Forms.GroupBox()
        Me.lbl_Licenza = New System.Windows.Forms.Label()
        Me.lbl_LicenzaTitolo = New System.Windows.Forms.Label()
        Me.gbLicenza.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnAnnulla
        '
        Me.btnAnnulla.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAnnulla.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnAnnulla.Location = New System.Drawing.Point(346, 184)
        Me.btnAnnulla.Margin = New System.Windows.Forms.Padding(3, 3, 1, 0)
        Me.btnAnnulla.Name = "btnAnnulla"
        Me.btnAnnulla.Size = New System.Drawing.Size(89, 34)
        Me.btnAnnulla.TabIndex = 6
        Me.btnAnnulla.Text = "Annulla"
        Me.btnAnnulla.UseVisualStyleBackColor = True
        '
        'btnAccetto
        '
        Me.btnAccetto.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAccetto.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnAccetto.Location = New System.Drawing.Point(12, 184)
        Me.btnAccetto.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.btnAccetto.Name = "btnAccetto"
        Me.btnAccetto.Size = New System.Drawing.Size(89, 34)
        Me.btnAccetto.TabIndex = 5
        Me.btnAccetto.Text = "Accetto"
        Me.btnAccetto.UseVisualStyleBackColor = True
        '
        'gbLicenza
        '
        Me.gbLicenza.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbLicenza.BackColor = System.Drawing.SystemColors.Window
        Me.gbLicenza.Controls.Add(Me.lbl_Licenza)
        Me.gbLicenza.Controls.Add(Me.lbl_LicenzaTitolo)
        Me.gbLicenza.Location = New System.Drawing.Point(0, 0)
        Me.gbLicenza.Name = "gbLicenza"
        Me.gbLicenza.Size = New System.Drawing.Size(444, 176)
        Me.gbLicenza.TabIndex = 8
        Me.gbLicenza.TabStop = False
        '
        'lbl_Licenza
        '
        Me.lbl_Licenza.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_Licenza.Location = New System.Drawing.Point(9, 59)
        Me.lbl_Licenza.Name = "lbl_Licenza"
        Me.lbl_Licenza.Size = New System.Drawing.Size(433, 99)
        Me.lbl_Licenza.TabIndex = 3
        Me.lbl_Licenza.Text = resources.GetString("lbl_Licenza.Text")
        '
        'lbl_LicenzaTitolo
        '
        Me.lbl_LicenzaTitolo.AutoSize = True
        Me.lbl_LicenzaTitolo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_LicenzaTitolo.Location = New System.Drawing.Point(9, 16)
        Me.lbl_LicenzaTitolo.Name = "lbl_LicenzaTitolo"
        Me.lbl_LicenzaTitolo.Size = New System.Drawing.Size(101, 26)
        Me.lbl_LicenzaTitolo.TabIndex = 2
        Me.lbl_LicenzaTitolo.Text = Global.Microsoft.VisualBasic.ChrW(10) & "LICENZA D'USO"
        '
        'frmLicenzaPdf
        '
        Me.AcceptButton = Me.btnAccetto
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.btnAnnulla
        Me.ClientSize = New System.Drawing.Size(445, 227)
        Me.Controls.Add(Me.gbLicenza)
        Me.Controls.Add(Me.btnAnnulla)
        Me.Controls.Add(Me.btnAccetto)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmLicenzaPdf"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmLicenzaPdf"
        Me.TopMost = True
        Me.gbLicenza.ResumeLayout(False)
        Me.gbLicenza.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnAnnulla As System.Windows.Forms.Button
    Friend WithEvents btnAccetto As System.Windows.Forms.Button
    Friend WithEvents gbLicenza As System.Windows.Forms.GroupBox
    Friend WithEvents lbl_Licenza As System.Windows.Forms.Label
    Friend WithEvents lbl_LicenzaTitolo As System.Windows.Forms.Label
End Class
