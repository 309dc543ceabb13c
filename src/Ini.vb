''' <summary>
''' Reads a Windows INI file as GetPrivateProfileString does: section and key names match without
''' regard to case or the spaces around them, the value is trimmed, and a missing file, section or
''' key gives the default.
''' </summary>
Public Class Ini
    Private sciezka As String

    Public Sub New(ByVal sciezka As String)
        Me.sciezka = sciezka
    End Sub

    Public Function Read(ByVal sekcja As String, ByVal klucz As String, ByVal domyslna As String) As String
        If Not IO.File.Exists(sciezka) Then Return domyslna
        Dim biezaca As String = ""
        For Each linia As String In IO.File.ReadAllLines(sciezka)
            linia = Trim(linia)
            Dim rownasie As Integer = InStr(linia, "=")
            If linia.StartsWith("[") And linia.EndsWith("]") Then
                biezaca = Trim(Mid(linia, 2, Len(linia) - 2))
            ElseIf rownasie > 0 And String.Compare(biezaca, Trim(sekcja), True) = 0 Then
                If String.Compare(Trim(Mid(linia, 1, rownasie - 1)), Trim(klucz), True) = 0 Then
                    Return Trim(Mid(linia, rownasie + 1))
                End If
            End If
        Next
        Return domyslna
    End Function
End Class
