Imports FenroDor.TcpUdt

Public Class ComandiTests

    ''' <summary>
    ''' Reads every public property of a commands group by reflection and turns each value into a
    ''' string, so a command property added later is checked without changing this test.
    ''' </summary>
    Private Shared Function Testi(ByVal Gruppo As Object) As String()
        Return Gruppo.GetType().GetProperties().Select(Function(p) CStr(p.GetValue(Gruppo))).ToArray()
    End Function

    ' G1: every command text, both ways, is unique and none is a prefix of another.
    <Fact>
    Public Sub G1_NessunComandoPrefissoDiUnAltro()
        Dim c As New DsTcpUdtComandi
        ' Flattens six groups into one array: requests, replies and notices for each of the two
        ' directions.
        Dim tutti = {c.ServerToClient.Richieste, c.ServerToClient.Risposte, c.ServerToClient.Informa,
                     c.ClientToServer.Richieste, c.ClientToServer.Risposte, c.ClientToServer.Informa}.SelectMany(AddressOf Testi).ToArray()
        ' Pins the total at 50 commands, so adding or removing a command property means updating
        ' this number.
        Assert.Equal(50, tutti.Length)
        ' Assert.Same checks that two reads of ClientToServer return the same instance rather than
        ' a new group each time.
        Assert.Same(c.ClientToServer, c.ClientToServer)
        Assert.Equal("%$ICS_USACOMPRESSIONE=", c.ClientToServer.Informa.UsaCompressione)
        For Each a In tutti
            Assert.StartsWith("%$", a)
            ' Every text starts with itself, so exactly one match means no other text starts with
            ' it. This catches duplicates as well as prefixes: with "%$A" and "%$AB" present,
            ' "%$A" would match twice.
            Assert.Single(tutti.Where(Function(b) b.StartsWith(a)))
        Next
    End Sub

    <Fact>
    Public Sub G1_InfoFile1_DaStringaDelServer()
        Dim info As New DsTcpUdtInfoFile1
        ' A byte is put into mMS before parsing, so the length check further down shows that
        ' ConvertiDaStringa empties it.
        info.mMS.WriteByte(1)
        ' The "|" fields are the name, the size, then hex digit pairs that become the MagicNumber
        ' bytes.
        info.ConvertiDaStringa("000002.vds|5120|1F8B")
        Assert.Equal("000002.vds", info.Nome)
        Assert.Equal(5120L, info.Dimensione)
        Assert.Equal(New Byte() {&H1F, &H8B}, info.MagicNumber)
        Assert.Equal(0L, info.mMS.Length)
        Assert.Equal("000002.vds|5120|1F8B", info.ConvertiInStringa())
        ' An empty third field gives an empty MagicNumber instead of failing.
        info.ConvertiDaStringa("p.dpg|7|")
        Assert.Empty(info.MagicNumber)
    End Sub

    <Fact>
    Public Sub G1_InfoDocumento1_DaStringaDelServer()
        Dim info As New DsTcpUdtInfoDocumento1
        ' Eight fields. An empty body name comes with size 0, and the last field "1" sets
        ' Collegato.
        info.ConvertiDaStringa("D42|D42.ini|300||0|s.script|20|1")
        Assert.Equal("D42", info.IdDocumento)
        Assert.Equal("D42.ini", info.NomeIntestazione)
        Assert.Equal(300L, info.DimensioneIntestazione)
        Assert.Equal("", info.NomeCorpo)
        Assert.Equal("s.script", info.NomeScript)
        Assert.Equal(20L, info.DimensioneScript)
        Assert.True(info.Collegato)
        Assert.Equal("D42|D42.ini|300||0|s.script|20|1", info.ConvertiInStringa())
        ' With only three fields, the missing ones are reset: Collegato turns False and
        ' DimensioneCorpo 0, so values from the previous parse do not carry over.
        info.ConvertiDaStringa("D43|D43.ini|10")
        Assert.False(info.Collegato)
        Assert.Equal(0L, info.DimensioneCorpo)
    End Sub

End Class
