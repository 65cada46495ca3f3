Module modGenerale

    ''' <summary>Variabile globale del gestione della lingua</summary>
    Public pDsLocalize As New FenroDor.Localize.DsLocalize

    ''' <summary>
    ''' The paper sizes of frmSalvaPdf. Index 1, the list's default, is A4; any other member is a
    ''' custom size.
    ''' </summary>
    Public Enum DsLocalizePageSize As Integer
        dslps_A3
        dslps_A4
        dslps_A5
        dslps_B4
        dslps_B5
        dslps_Personalizzato
    End Enum

    Public Enum enmDcPdfPosizioneOrizzontale As Integer
        dcppo_Sinistra
        dcppo_Centro
        dcppo_Destra
    End Enum

    Public Enum enmDcPdfPosizioneVerticale As Integer
        dcppv_Alto
        dcppv_Centro
        dcppv_Basso
    End Enum

    ''' <summary>How the page images are stored: uncompressed, lossless (Flate) or JPEG.</summary>
    Public Enum enmDcPdfCompressione As Integer
        dcpc_Nessuna
        dcpc_Flate
        dcpc_Jpeg
    End Enum

    ''' <summary>The colours of the page images.</summary>
    Public Enum enmDcPdfTipoConversione As Integer
        dcptc_Colori
        dcptc_ScalaDiGrigi
    End Enum

End Module
