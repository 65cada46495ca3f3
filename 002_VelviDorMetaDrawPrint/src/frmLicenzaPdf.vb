''' <summary>
''' Fills the form's caption, two labels and two buttons with text from pDsLocalize whenever the
''' form loads.
''' </summary>
Public Class frmLicenzaPdf

    Private Sub Localize()
        With pDsLocalize

            ' The form's Name serves as the key for its caption text.
            Me.Text = .GetString(Name)

            .SetUI(lbl_LicenzaTitolo)
            .SetUI(lbl_Licenza)

            .SetButton(btnAccetto, FenroDor.Localize.DsLocalize.DsLocalizeCommonButton.cbOK)
            .SetButton(btnAnnulla, FenroDor.Localize.DsLocalize.DsLocalizeCommonButton.cbCancel)

        End With
    End Sub

    Private Sub frmLicenzaPdf_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Call Localize()
    End Sub
End Class
