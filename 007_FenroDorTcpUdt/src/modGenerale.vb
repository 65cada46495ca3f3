''' <summary>
''' Removes at most one trailing backslash from a path; "C:\a\\" becomes "C:\a\", "C:\a" stays
''' unchanged.
''' </summary>
Friend Module modGenerale

    Public Function NormalizzaPercorso(ByVal Percorso As String) As String

        If Microsoft.VisualBasic.Right(Percorso, 1) = "\" Then
            Return Percorso.Substring(0, Microsoft.VisualBasic.Len(Percorso) - 1)
        Else
            Return Percorso
        End If

    End Function

End Module
