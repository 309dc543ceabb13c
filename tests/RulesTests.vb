''' <summary>The rules that the jobs rest on.</summary>
Public Class RulesTests
    <Fact>
    Sub Checksums_of_both_protocols()
        Assert.Equal("8E", drukarka_fiskalna.Checksum(Chr(27) & "P0$e"))
        Assert.Equal("31C3", drukarka_fiskalna.Checksum_posnet(Chr(2) & "123456789"))
        Assert.Equal("C0", drukarka_fiskalna.Checksum(Chr(27) & "P" & "ą"))
    End Sub

    <Fact>
    Sub The_settings_password_decrypts_with_the_programs_key()
        Using okno As New glowna
            Assert.Equal("111D1C11054C", okno.XOREncryption("Etiuda-wydruki", "etiuda"))
            Assert.Equal("etiuda", okno.XORDecryption("Etiuda-wydruki", "111D1C11054C"))
        End Using
    End Sub

    <Fact>
    Sub Ini_reads_as_windows_does()
        Dim plik As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(plik, "[Inna]" & vbCrLf & "fiskalna_ip=zla" & vbCrLf & " [ rozne ] " & vbCrLf & "; uwaga" & vbCrLf & "Fiskalna_IP = localhost " & vbCrLf)
        Dim ini As New Ini(plik)
        Assert.Equal("localhost", ini.Read("Rozne", " fiskalna_ip", ""))
        Assert.Equal("brak", ini.Read("Rozne", "fiskalna_port", "brak"))
        Assert.Equal("brak", ini.Read("Strona2", "fiskalna_ip", "brak"))
        IO.File.Delete(plik)
        Assert.Equal("brak", ini.Read("Rozne", " fiskalna_ip", "brak"))
    End Sub
End Class
