''' <summary>
''' Reads the Windows product name from the local machine's registry and maps it to a member of
''' enumWindowsVersion by substring matching. The name is upper-cased and then tested against fixed
''' text in a set order, server editions first. The first match wins, and no match gives wv_Unknow.
''' </summary>
Module modWindowVersion
    ''' <summary>
    ''' Members take implicit values from 0 upward in the order listed; GetWindowsVersion can return
    ''' only 12 of these 24 members.
    ''' </summary>
    Enum enumWindowsVersion
        wv_Unknow
        wv_32s
        wv_95
        wv_95B
        wv_95C
        wv_98
        wv_98SE
        wv_ME
        wv_NT4
        wv_2000
        wv_2000Server
        wv_2000AdvancedServer
        wv_XP
        wv_2003Server
        wv_Vista
        wv_Seven
        wv_2008Server
        wv_Eight
        wv_2012Server
        wv_Ten
        wv_2016Server
        wv_2019Server
        wv_2022Server
        wv_Eleven
    End Enum


    Function GetWindowsVersion() As enumWindowsVersion
        Dim lsVersione As String
        Dim lKey As Microsoft.Win32.RegistryKey

        lKey = My.Computer.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion", False)

        ' A missing ProductName falls back to the empty string, which fails every test and ends in
        ' wv_Unknow. Upper-casing lets the upper-case search text match however the stored name is
        ' cased.
        lsVersione = UCase(lKey.GetValue("ProductName", String.Empty).ToString)
        lKey.Close()

        If InStr(lsVersione, "SERVER 2022") > 0 Then
            GetWindowsVersion = enumWindowsVersion.wv_2022Server
        ElseIf InStr(lsVersione, "SERVER 2019") > 0 Then
            GetWindowsVersion = enumWindowsVersion.wv_2019Server
        ElseIf InStr(lsVersione, "SERVER 2016") > 0 Then
            GetWindowsVersion = enumWindowsVersion.wv_2016Server
        ElseIf InStr(lsVersione, "SERVER 2012") > 0 Then
            GetWindowsVersion = enumWindowsVersion.wv_2012Server
        ElseIf InStr(lsVersione, "SERVER 2008") > 0 Then
            GetWindowsVersion = enumWindowsVersion.wv_2008Server

        ElseIf InStr(lsVersione, "SERVER 2003") > 0 Then
            GetWindowsVersion = enumWindowsVersion.wv_2003Server

        ElseIf InStr(lsVersione, "WINDOWS 11") > 0 Then
            GetWindowsVersion = enumWindowsVersion.wv_Eleven
        ElseIf InStr(lsVersione, "WINDOWS 10") > 0 Then
            GetWindowsVersion = enumWindowsVersion.wv_Ten
        ElseIf InStr(lsVersione, "WINDOWS 8") > 0 Then
            GetWindowsVersion = enumWindowsVersion.wv_Eight
        ElseIf InStr(lsVersione, "WINDOWS 7") > 0 Then
            GetWindowsVersion = enumWindowsVersion.wv_Seven
        ElseIf InStr(lsVersione, "WINDOWS XP") > 0 Then
            GetWindowsVersion = enumWindowsVersion.wv_XP
        Else
            GetWindowsVersion = enumWindowsVersion.wv_Unknow
        End If


    End Function
End Module
