Module modGenerale

    ''' <summary>Variabile globale del gestione della lingua</summary>
    Public pDsLocalize As New FenroDor.Localize.DsLocalize

    ''' <summary>The Windows version, read once from the registry.</summary>
    Public pWindowsVersion As enumWindowsVersion = GetWindowsVersion()

End Module
