' Provides shared helpers for the TCP server: global settings, text message parsing, local network
' identity lookup, and gzip detection and decompression. A message is valid only if it starts with
' "%$" and ends with the separator; TagComando and TagValore split such a message at its first
' "=". LocalIp and MacAddress both query WMI adapter configurations and look only at the first
' address of each adapter. The logging, command and localization objects are module-level and must
' be assigned elsewhere before use.
Imports System.IO.Compression

Module modGenerale

#Region "Variabili"

    Public Const pcstVersioneServerTCP As String = "01.00.01"

    ''' <summary>
    ''' Every message must end with this five-character marker, which the parsing functions strip
    ''' before checking the "%$" prefix.
    ''' </summary>
    Public pcstSeparatoreMessaggi As String = "[%$&]"

    Public pDsLog As FenroDor.Log.DsLog

    Public pDsComandiTCP As FenroDor.TcpUdt.DsTcpUdtComandi

    ''' <summary>Variabile globale del gestione della lingua</summary>
    Public pDsLocalize As FenroDor.Localize.DsLocalize

#End Region

#Region "Gestione Messaggi "

    ''' <summary>
    ''' Riconosce e restituisce il tag del comando
    ''' </summary>
    ''' <param name="strBuffer"></param>
    ''' <returns></returns>
    Public Function TagComando(strBuffer As String) As String
        If Microsoft.VisualBasic.Right(strBuffer, pcstSeparatoreMessaggi.Length) = pcstSeparatoreMessaggi Then
            strBuffer = Microsoft.VisualBasic.Left(strBuffer, strBuffer.Length - pcstSeparatoreMessaggi.Length)
            If Microsoft.VisualBasic.Left(strBuffer, 2) = "%$" Then
                Dim intPos As Integer = InStr(strBuffer, "=")
                If intPos = 0 Then
                    Return strBuffer
                Else
                    Return Left(strBuffer, intPos)
                End If
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the text after the first "=", so "%$CMD=a=b[%$&amp;]" gives "a=b". With no "=", it
    ''' returns the whole stripped buffer, exactly like TagComando. Invalid framing gives Nothing.
    ''' </summary>
    Public Function TagValore(strBuffer As String) As String
        If Microsoft.VisualBasic.Right(strBuffer, pcstSeparatoreMessaggi.Length) = pcstSeparatoreMessaggi Then
            strBuffer = Microsoft.VisualBasic.Left(strBuffer, strBuffer.Length - pcstSeparatoreMessaggi.Length)
            If Microsoft.VisualBasic.Left(strBuffer, 2) = "%$" Then
                Dim intPos As Integer = InStr(strBuffer, "=")
                If intPos = 0 Then
                    Return strBuffer
                Else
                    Return Mid(strBuffer, intPos + 1)
                End If
            End If
        End If
        Return Nothing
    End Function

    Public Function LocalIp() As String
        Dim mos = New System.Management.ManagementObjectSearcher("Select IPAddress From Win32_NetworkAdapterConfiguration")
        Dim mobjs = mos.Get()

        Dim Ip As String = String.Empty

        ' Takes the first adapter reporting any address and uses only element 0 of its array. It
        ' returns an empty string when no adapter has one.
        For Each mob As System.Management.ManagementObject In mobjs
            If mob("IPAddress") IsNot Nothing Then
                Ip = CType(mob("IPAddress"), String())(0)
                Exit For
            End If
        Next

        Return Ip
    End Function

    Public Function MacAddress(ByVal Ip As String) As String
        Dim mos = New System.Management.ManagementObjectSearcher("Select IPAddress, MacAddress From Win32_NetworkAdapterConfiguration")
        Dim mobjs = mos.Get()

        Dim MAC As String = String.Empty

        For Each mob As System.Management.ManagementObject In mobjs
            ' An adapter matches only when the first entry of its address list equals Ip exactly.
            ' Addresses held in later array positions are never compared.
            If mob("IPAddress") IsNot Nothing AndAlso CType(mob("IPAddress"), String())(0) = Ip Then
                MAC = mob("MacAddress").ToString()
                Exit For
            End If
        Next

        Return Mac
    End Function
#End Region

#Region "Gestione compressione dati"

    ''' <summary>
    ''' Verifica se ad inizio flusso dati bytes ci ssia il codice di zippaggio
    ''' </summary>
    ''' <param name="Data">Flusso array di bytes</param>
    ''' <returns>Boolean=True zippato, False=Non zippato</returns>
    Public Function IsZip(ByRef Data() As Byte) As Boolean

        ' Arrays shorter than two bytes cannot carry the header and are reported as not
        ' compressed.
        If Data.Length > 1 Then
            Dim TheHeader(1) As Byte
            Array.Copy(Data, TheHeader, 2)
            Return HeaderBytesMatch(TheHeader)
        End If
        Return False

    End Function

    Private Function HeaderBytesMatch(ByRef dataBytes() As Byte) As Boolean
        ' 31 and 139 are the two gzip magic bytes (0x1F 0x8B) that begin every gzip stream.
        Dim headerBytes() As Byte = {31, 139}
        For i As Integer = 0 To headerBytes.Length - 1
            If (headerBytes(i) <> dataBytes(i)) Then
                Return False
            End If
        Next
        Return True
    End Function

    Public Function Decompress(ByRef CompressedBytes() As Byte) As Byte()
        Using compressedStream As New System.IO.MemoryStream(CompressedBytes)
            Using decompressor As New GZipStream(compressedStream, CompressionMode.Decompress)
                Using resultStream As New System.IO.MemoryStream()
                    ' The whole decompressed output is buffered in memory before being returned.
                    ' Input that is not valid gzip makes the GZipStream throw.
                    decompressor.CopyTo(resultStream)
                    Return resultStream.ToArray()
                End Using
            End Using
        End Using
    End Function
#End Region

End Module
