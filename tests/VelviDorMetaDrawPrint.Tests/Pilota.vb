''' <summary>
''' Answers the dialogs that open while a test runs: on each tick, an action runs once for each
''' visible form whose type has one.
''' </summary>
Friend NotInheritable Class Pilota
    Implements IDisposable

    Private WithEvents mTimer As New Timer With {.Interval = 1}
    Private ReadOnly mAzioni As New Dictionary(Of String, Action(Of Form))
    Private ReadOnly mGestiti As New HashSet(Of Form)
    Public ReadOnly Aperti As New List(Of String)

    Public Sub New()
        mTimer.Start()
    End Sub

    Public Sub Quando(ByVal Tipo As String, ByVal Azione As Action(Of Form))
        mAzioni(Tipo) = Azione
    End Sub

    Public Shared Function Ctl(Of T As Control)(ByVal f As Form, ByVal Nome As String) As T
        Return CType(f.Controls.Find(Nome, True)(0), T)
    End Function

    Private Sub mTimer_Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            If f.Visible AndAlso Not mGestiti.Contains(f) Then
                mGestiti.Add(f)
                Aperti.Add(f.GetType().Name)
                Dim Azione As Action(Of Form) = Nothing
                If mAzioni.TryGetValue(f.GetType().Name, Azione) Then Azione(f)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
    End Sub

End Class
