''' <summary>
''' Le informazioni di un file che il Server invia con InfoFile1=. The value is
''' Nome|Dimensione|MagicNumber, the magic number as hexadecimal digits, two per byte
''' (for example "000001.vds|5120|1F8B").
''' </summary>
Public Class DsTcpUdtInfoFile1

    Public Const Separatore As Char = "|"c

    Public Property Nome As String
    Public Property Dimensione As Long
    Public Property MagicNumber As Byte() = New Byte() {}

    ''' <summary>
    ''' The bytes of the file being received. ConvertiDaStringa starts a new, empty stream.
    ''' </summary>
    Public mMS As New IO.MemoryStream

    Public Sub ConvertiDaStringa(ByVal Valore As String)
        Dim strCampi() As String = (Valore & Separatore & Separatore).Split(Separatore)

        Nome = strCampi(0)
        Dimensione = CLng(Val(strCampi(1)))
        Dim bytMagic(strCampi(2).Length \ 2 - 1) As Byte
        For intByte As Integer = 0 To bytMagic.Length - 1
            bytMagic(intByte) = Convert.ToByte(strCampi(2).Substring(intByte * 2, 2), 16)
        Next
        MagicNumber = bytMagic
        mMS = New IO.MemoryStream
    End Sub

    Public Function ConvertiInStringa() As String
        Return String.Join(Separatore, Nome, Dimensione.ToString, BitConverter.ToString(MagicNumber).Replace("-", ""))
    End Function

End Class
