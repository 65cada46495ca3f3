''' <summary>
''' Disposes the form once it has closed, and disables the abort button when clicked, so it can be
''' pressed only once.
''' </summary>
Public Class frmAvanzamento

    Private Sub frmAvanzamento_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        MyBase.Dispose()
    End Sub

    Private Sub btnAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAbort.Click
        Me.btnAbort.Enabled = False
    End Sub
End Class
