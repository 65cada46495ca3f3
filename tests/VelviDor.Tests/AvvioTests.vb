Imports System.Reflection
Imports System.Threading

Public Class AvvioTests

    ''' <summary>Runs of the program's Main, each set when its Main returns.</summary>
    Private Shared ReadOnly Avvii As New Concurrent.BlockingCollection(Of ManualResetEventSlim)

    ''' <summary>One thread runs every Main, as the program's own: under Mono a message loop on a later thread does not end.</summary>
    Shared Sub New()
        Using p = Diagnostics.Process.Start("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WindowsRegistry.exe") & """ ""Windows 7 Professional""")
            p.WaitForExit()
        End Using
        Dim Filo As New Thread(Sub()
                                   Dim Main = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VelviDor.exe")).EntryPoint
                                   For Each Fine In Avvii.GetConsumingEnumerable()
                                       Try
                                           Main.Invoke(Nothing, {New String() {}})
                                       Catch
                                       End Try
                                       Fine.Set()
                                   Next
                               End Sub) With {.IsBackground = True}
        Filo.SetApartmentState(ApartmentState.STA)
        Filo.Start()
    End Sub

    Private Shared Function Avvia() As ManualResetEventSlim
        Avvia = New ManualResetEventSlim
        Avvii.Add(Avvia)
    End Function

    ''' <summary>A document folder for the stand-in server: header and two pages.</summary>
    Private Shared Function Documento(ByVal s As ServerDocumenti, ByVal Id As String, ByVal Intestazione As String) As String
        Dim strDocumento = Path.Combine(s.Cartella, "Invio", Id)
        Directory.CreateDirectory(strDocumento)
        File.WriteAllText(Path.Combine(strDocumento, Id & ".ini"), "[Proprieta]" & vbLf & "Id=" & Id & vbLf & Intestazione)
        For i = 1 To 2
            File.WriteAllText(Path.Combine(strDocumento, i.ToString("000000") & ".vds"), "VDS 11906 16838" & vbLf & "T 1440 1440 400 " & Id & " pagina " & i & vbLf)
        Next
        Return strDocumento
    End Function

    Private Shared Function Finestre(ByVal Tipo As String) As Form()
        Return Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = Tipo AndAlso f.Visible).ToArray()
    End Function

    ' Z1: the start program receives documents from the stand-in server and shows each in a
    ' preview; a linked document's pages are kept for its own preview; the same document again
    ' opens a second window, and the program ends only when the last window closes.
    <Fact>
    Public Sub Z1_DocumentoRicevutoInAnteprima()
        Using s As New ServerDocumenti()
            Dim strD7 = Documento(s, "D7", "Descrizione=Documento sette" & vbLf & "[Collegati]" & vbLf & "NumeroCollegati=1" & vbLf)
            s.Avvia(String.Format("--utenti anna --documento ""{0}"" --collegato ""{1}"" --documento ""{0}""", strD7, Documento(s, "D8", "")))
            Dim Programma = Avvia()

            Dim Conta = Function() As Integer()
                            Return Finestre("frmDocumento").Where(Function(f) f.Text = "Documento sette").Select(
                                Function(f)
                                    Dim Miniature = CType(f.GetType().GetField("mfrmMiniature", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), Form)
                                    Return CType(f.Invoke(Function() CType(Miniature.Controls("lvwPagine"), AxXtremeSuiteControls.AxListView).ListItems.Count), Integer)
                                End Function).ToArray()
                        End Function
            Assert.True(ServerDocumenti.Attendi(Function() Conta().SequenceEqual({2, 2}) AndAlso s.Ricevuti().Where(Function(r) r = "%$ICS_FILERICEVUTOCORRETTAMENTE").Count() = 9), s.Uscita)
            Dim strDocumenti = Path.Combine(s.Cartella, "Documenti")
            Assert.True(File.Exists(Path.Combine(strDocumenti, "D7", "000002.vds")))
            Assert.Equal(File.ReadAllText(Path.Combine(s.Cartella, "Invio", "D8", "000002.vds")), File.ReadAllText(Path.Combine(strDocumenti, "D8", "000002.vds")))
            Assert.True(File.Exists(Path.Combine(strDocumenti, "D8.ini")))

            For Each Finestra In Finestre("frmDocumento")
                Finestra.Invoke(Sub() Finestra.Close())
                Assert.NotEqual(Programma.Wait(2000), Finestre("frmDocumento").Any())
            Next
        End Using
    End Sub

    ' Z1: a user the server refuses, with no window open, is told so and the program ends.
    <Fact>
    Public Sub Z1_UtenteRifiutato()
        Using s As New ServerDocumenti("anna")
            s.Avvia("--utenti luca")
            Dim Programma = Avvia()
            Assert.True(ServerDocumenti.Attendi(Function() Finestre("MessageBoxForm").Any()))
            Dim Messaggio = Finestre("MessageBoxForm").Single()
            Assert.Equal("VelviDor", Messaggio.Text)
            Assert.Contains("%$ISC_UTENTENONACCETTATO", Messaggio.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).Select(Function(c) TryCast(c.GetValue(Messaggio), String)).Where(Function(t) t IsNot Nothing))
            Assert.False(Programma.IsSet)
            Messaggio.Invoke(Sub() Messaggio.Close())
            Assert.True(Programma.Wait(10000))
        End Using
    End Sub

End Class
