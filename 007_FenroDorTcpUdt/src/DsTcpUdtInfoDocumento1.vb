''' <summary>
''' Le informazioni di un documento che il Server invia con InfoDocumento1=. The value is
''' IdDocumento|NomeIntestazione|DimensioneIntestazione|NomeCorpo|DimensioneCorpo|NomeScript|DimensioneScript|Collegato,
''' with an empty name for a file that is not sent and Collegato as 1 or 0.
''' </summary>
Public Class DsTcpUdtInfoDocumento1

    Public Property IdDocumento As String
    Public Property NomeIntestazione As String
    Public Property DimensioneIntestazione As Long
    Public Property NomeCorpo As String
    Public Property DimensioneCorpo As Long
    Public Property NomeScript As String
    Public Property DimensioneScript As Long
    Public Property Collegato As Boolean

    ''' <summary>Set by the receiver: the folder of the document's pages.</summary>
    Public Property DirectoryDocumento As String

    ''' <summary>The text gathered until the whole InfoDocumento1 message has arrived.</summary>
    Public Property Buffer As String

    Public Sub ConvertiDaStringa(ByVal Valore As String)
        Dim strCampi() As String = (Valore & New String(DsTcpUdtInfoFile1.Separatore, 7)).Split(DsTcpUdtInfoFile1.Separatore)

        IdDocumento = strCampi(0)
        NomeIntestazione = strCampi(1)
        DimensioneIntestazione = CLng(Val(strCampi(2)))
        NomeCorpo = strCampi(3)
        DimensioneCorpo = CLng(Val(strCampi(4)))
        NomeScript = strCampi(5)
        DimensioneScript = CLng(Val(strCampi(6)))
        Collegato = strCampi(7) = "1"
    End Sub

    Public Function ConvertiInStringa() As String
        Return String.Join(DsTcpUdtInfoFile1.Separatore, IdDocumento, NomeIntestazione, DimensioneIntestazione.ToString, NomeCorpo, DimensioneCorpo.ToString, NomeScript, DimensioneScript.ToString, If(Collegato, "1", "0"))
    End Function

End Class
