<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAvanzamento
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAvanzamento))
        Me.btnAbort = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblAvanzamento = New System.Windows.Forms.Label()
        Me.prgAvanzamento = New System.Windows.Forms.ProgressBar()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnAbort
        '
        Me.btnAbort.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAbort.Location = New System.Drawing.Point(190, 81)
        Me.btnAbort.Margin = New System.Windows.Forms.Padding(3, 3, 1, 0)
        Me.btnAbort.Name = "btnAbort"
        Me.btnAbort.Size = New System.Drawing.Size(89, 34)
        Me.btnAbort.TabIndex = 7
        Me.btnAbort.Text = "Abort"
        Me.btnAbort.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.Controls.Add(Me.lblAvanzamento)
        Me.Panel1.Controls.Add(Me.prgAvanzamento)
        Me.Panel1.Location = New System.Drawing.Point(2, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(287, 67)
        Me.Panel1.TabIndex = 9
        '
        'lblAvanzamento
        '
        Me.lblAvanzamento.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblAvanzamento.AutoSize = True
        Me.lblAvanzamento.Location = New System.Drawing.Point(7, 12)
        Me.lblAvanzamento.Name = "lblAvanzamento"
        Me.lblAvanzamento.Size = New System.Drawing.Size(82, 13)
        Me.lblAvanzamento.TabIndex = 10
        Me.lblAvanzamento.Text = "lblAvanzamento"
        '
        'prgAvanzamento
        '
        Me.prgAvanzamento.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.prgAvanzamento.Location = New System.Drawing.Point(10, 36)
        Me.prgAvanzamento.Name = "prgAvanzamento"
        Me.prgAvanzamento.Size = New System.Drawing.Size(265, 19)
        Me.prgAvanzamento.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.prgAvanzamento.TabIndex = 9
        '
        'frmAvanzamento
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(289, 124)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.btnAbort)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmAvanzamento"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmAvanzamento"
        Me.TopMost = True
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnAbort As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents prgAvanzamento As System.Windows.Forms.ProgressBar
    Friend WithEvents lblAvanzamento As System.Windows.Forms.Label
End Class
