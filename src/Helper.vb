Public Delegate Sub UpdateStatusCallback(ByVal progress As Object, ByVal status As String)

Public Module Helper
    ''' <summary>
    ''' n copies of znak, e.g. replicate(".", 3) gives "...".
    ''' </summary>
    Public Function replicate(ByVal znak As String, ByVal n As Integer) As String
        Return StrDup(n, znak)
    End Function

    ''' <summary>
    ''' The text with Polish letters turned into plain ones, as fiskalna_utf turns them. Nothing
    ''' gives "".
    ''' </summary>
    Public Function usun_pl(ByVal tekst As String) As String
        Dim wynik As String = ""
        For Each znak As Char In If(tekst, "")
            Dim i As Integer = "ĄąĆćĘęŁłŃńÓóŚśŻżŹź".IndexOf(znak)
            wynik = wynik & If(i < 0, znak, "AaCcEeLlNnOoSsZzZz"(i))
        Next
        Return wynik
    End Function
End Module
