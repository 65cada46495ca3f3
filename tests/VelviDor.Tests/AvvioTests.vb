Imports System.Reflection
Imports System.Threading

Public Class AvvioTests

    ' Z1: the start program receives a document from the stand-in server and shows it in a preview.
    <Fact>
    Public Sub Z1_DocumentoRicevutoInAnteprima()
        Using p = Diagnostics.Process.Start("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WindowsRegistry.exe") & """ ""Windows 7 Professional""")
            p.WaitForExit()
        End Using
        Using s As New ServerDocumenti()
            Dim strDocumento = Path.Combine(s.Cartella, "Invio")
            Directory.CreateDirectory(strDocumento)
            File.WriteAllText(Path.Combine(strDocumento, "D7.ini"), "[Proprieta]" & vbLf & "Id=D7" & vbLf & "Descrizione=Documento sette" & vbLf)
            For i = 1 To 2
                File.WriteAllText(Path.Combine(strDocumento, i.ToString("000000") & ".vds"), "VDS 11906 16838" & vbLf & "T 1440 1440 400 Pagina " & i & vbLf)
            Next
            s.Avvia(String.Format("--utenti anna --documento ""{0}""", strDocumento))

            ' The program's own thread runs its Main, as the program does.
            Dim Programma As New Thread(Sub() Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VelviDor.exe")).EntryPoint.Invoke(Nothing, {New String() {}}))
            Programma.SetApartmentState(ApartmentState.STA)
            Programma.Start()

            Dim Finestra As Form = Nothing
            Dim Conta = Function() As Integer
                            Finestra = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "Documento sette")
                            If Finestra Is Nothing Then Return -1
                            Dim Miniature = CType(Finestra.GetType().GetField("mfrmMiniature", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Finestra), Form)
                            Return CType(Finestra.Invoke(Function() CType(Miniature.Controls("lvwPagine"), AxXtremeSuiteControls.AxListView).ListItems.Count), Integer)
                        End Function
            Assert.True(ServerDocumenti.Attendi(Function() Conta() = 2 AndAlso s.Ricevuti().Contains("%$ICS_FILERICEVUTOCORRETTAMENTE")), s.Uscita)
            Assert.True(File.Exists(Path.Combine(s.Cartella, "Documenti", "D7", "000002.vds")))

            Finestra.Invoke(Sub() Finestra.Close())
            Assert.True(Programma.Join(10000))
        End Using
    End Sub

End Class
