''' <summary>The rules that the jobs rest on.</summary>
Public Class RulesTests
    <Fact>
    Sub Checksums_of_both_protocols()
        ' The sum starts at FF and XORs every byte after ESC "P": FF xor 30 ("0") = CF, CF xor 24
        ' ("$") = EB, EB xor 65 ("e") = 8E.
        Assert.Equal("8E", drukarka_fiskalna.Checksum(Chr(27) & "P0$e"))
        ' "123456789" is the usual CRC check string, and 31C3 is the known result of CRC-16 with
        ' polynomial 1021h and initial value 0, taken over the bytes after STX.
        Assert.Equal("31C3", drukarka_fiskalna.Checksum_posnet(Chr(2) & "123456789"))
        ' C0 equals FF xor 3F, the code of "?", which is consistent with a non-ASCII letter being
        ' sent as one replacement byte.
        Assert.Equal("C0", drukarka_fiskalna.Checksum(Chr(27) & "P" & "ą"))
    End Sub

    <Fact>
    Sub The_settings_password_decrypts_with_the_programs_key()
        Using okno As New glowna
            ' The key "etiuda" turns into two hex digits per character (6 characters, 12 digits),
            ' and decryption with the same key gives it back.
            Assert.Equal("111D1C11054C", okno.XOREncryption("Etiuda-wydruki", "etiuda"))
            Assert.Equal("etiuda", okno.XORDecryption("Etiuda-wydruki", "111D1C11054C"))
        End Using
    End Sub

    <Fact>
    Sub Ini_reads_as_windows_does()
        Dim plik As String = IO.Path.GetTempFileName()
        ' The file holds a decoy section with a wrong value, a section header with spaces and
        ' different case, a comment line, and a key with different case and spaces around it.
        IO.File.WriteAllText(plik, "[Inna]" & vbCrLf & "fiskalna_ip=zla" & vbCrLf & " [ rozne ] " & vbCrLf & "; uwaga" & vbCrLf & "Fiskalna_IP = localhost " & vbCrLf)
        Dim ini As New Ini(plik)
        ' Section names, key names and values are matched or returned without case or surrounding
        ' spaces, and only the value under the matching section counts.
        Assert.Equal("localhost", ini.Read("Rozne", " fiskalna_ip", ""))
        Assert.Equal("brak", ini.Read("Rozne", "fiskalna_port", "brak"))
        Assert.Equal("brak", ini.Read("Strona2", "fiskalna_ip", "brak"))
        IO.File.Delete(plik)
        ' Once the file is deleted the default comes back, so the file is read on each call and
        ' not cached.
        Assert.Equal("brak", ini.Read("Rozne", " fiskalna_ip", "brak"))
    End Sub

    <Fact>
    Sub Fun_ptu_gives_posnet_digits_and_thermal_letters()
        W_oknie("df_txt", Sub(okno, drukarka)
            ' Thermal maps 23→A, 5→C, 8→B, ZW and NP→Z, and the unknown 99 falls back to A; after
            ' the switch to POSNET the same call gives digits, so the printer type is read on each
            ' call.
            Assert.Equal({"A", "C", "B", "Z", "Z", "A"}, {"23", "5", "8", "ZW", "NP", "99"}.Select(Function(p) CStr(okno.Fun_ptu(p))))
            Ustaw("JakaJestNazwaDrukarkiFiskalnej", "POSNET")
            Assert.Equal({"0", "2", "1", "5", "6", "6"}, {"23", "5", "8", "3", "ZW", "99"}.Select(Function(p) CStr(okno.Fun_ptu(p))))
        End Sub)
    End Sub

    <Fact>
    Sub DF_wiersz_lays_out_the_name_and_cuts_it_at_22_for_a_W_printer()
        W_oknie("df_txt", Sub(okno, drukarka)
            Dim nazwy As New List(Of String)
            ' Two printers × three layouts × two names gives the 12 frames awaited below.
            For Each drukarka_nazwa As String In {"THERMAL", "THERMAL W"}
                Ustaw("JakaJestNazwaDrukarkiFiskalnej", drukarka_nazwa)
                For Each uklad As String In {"1", "2", "3"}
                    okno.JakWysylacDoDrukarki = uklad
                    okno.DF_wiersz(1, "Masło extra", 1, "B", 4.5, 4.5)
                    okno.DF_wiersz(1, "Śmietana kremowa 30% 500 ml", 1, "B", 4.5, 4.5)
                Next
            Next
            For Each ramka As String In Ramki(drukarka, 12)
                ' Substring(5) drops ESC "P1$l" and leaves the name field.
                nazwy.Add(Split(Tresc(ramka), vbCr)(0).Substring(5))
            Next
            ' Layout 1 pads to 30, layout 2 takes 28 characters plus " " and the rate letter,
            ' layout 3 puts "[8] " in front; for THERMAL W the long name is cut to 22 characters
            ' ("Smietana kremowa 30% 5"), while the short one keeps its padding to 30.
            Assert.Equal({"Maslo extra" & Space(19), "Smietana kremowa 30% 500 ml   ",
                          "Maslo extra" & Space(17) & " B", "Smietana kremowa 30% 500 ml " & " B",
                          "[8] Maslo extra" & Space(15), "[8] Smietana kremowa 30% 500 m",
                          "Maslo extra" & Space(19), "Smietana kremowa 30% 5",
                          "Maslo extra" & Space(17) & " B", "Smietana kremowa 30%" & " B",
                          "[8] Maslo extra" & Space(15), "[8] Smietana kremowa 3"}, nazwy)
        End Sub)
    End Sub

    <Fact>
    Sub Zatwierdz_pays_in_posnet_by_the_payment_type()
        W_oknie("df_txt", Sub(okno, drukarka)
            Ustaw("JakaJestNazwaDrukarkiFiskalnej", "POSNET")
            okno.ComboBox2.Text = "G"
            ' With "G" the 50.00 paid gives ty0 payments and, at trend, re2600: 50.00 − 24.00 =
            ' 26.00 in hundredths; with "C" there is a single ty2 payment of 24.00.
            okno.zatwierdz(50, 24)
            okno.ComboBox2.Text = "C"
            okno.zatwierdz(50, 24)
            Dim r As List(Of String) = Ramki(drukarka, 5).Select(Function(ramka) Tresc(ramka).Replace(vbTab, "|")).ToList()
            Assert.Equal({Chr(2) & "trpayment|ty0|wa5000|re0|#", Chr(2) & "trpayment|ty0|wa2600|re1|#", Chr(2) & "trend|to2400|re2600|fp5000|#",
                          Chr(2) & "trpayment|ty2|wa2400|re0|#", Chr(2) & "trend|to2400|fp2400|#"}, r)
        End Sub)
    End Sub

    <Fact>
    Sub Thermal_closing_frames_give_the_change_of_the_discounted_total_and_end_with_ESC_backslash()
        W_oknie("df_txt", Sub(okno, drukarka)
            okno.ComboBox2.Text = "G"
            ' The closing frame takes the total less the discount, 24 − 4 = 20.00, and the change
            ' 50.00 − 20.00 = 30.00.
            okno.zzzatwierdz(50, 24, 4)
            okno.Kaucja(True, 2.5, True)
            Dim r As List(Of String) = Ramki(drukarka, 2)
            Assert.EndsWith(vbCr & "20.00/0/0.00/50.00/30.00/0/0/0/", Tresc(r(0)))
            ' Compared raw, without Tresc, so the check also covers the ESC "\" end of the frame.
            Assert.Equal(Chr(27) & "P0$h83" & vbCr & Chr(27) & "\", r(1))
        End Sub)
    End Sub

    <Fact>
    Sub Header_adds_the_tax_id_line_only_with_SD_NIP_TXT()
        W_oknie("df_txt", Sub(okno, drukarka)
            okno.TextBox11.Text = "PL 526-104-08-28"
            okno.Header(0)
            IO.File.WriteAllText("SD_NIP.TXT", "")
            ' Only the second header, sent after SD_NIP.TXT exists, has the extra flags and the
            ' tax id line, with the "PL " prefix dropped.
            okno.Header(0)
            Dim r As List(Of String) = Ramki(drukarka, 2)
            Assert.Equal(Chr(27) & "P0;1$hKASA: 1" & vbCr, Tresc(r(0)))
            Assert.Equal(Chr(27) & "P0;1;0;1$hKASA: 1" & vbCr & "526-104-08-28" & vbCr, Tresc(r(1)))
        End Sub)
    End Sub

    <Fact>
    Sub DF_wiersz_adds_the_unit_price_of_the_row_being_printed_for_SOLIDUS()
        W_oknie("paragony", Sub(okno, drukarka)
            okno.firma_nazwa = "SOLIDUS"
            okno.rok = "26"
            okno.miesiac = "12"
            okno.DataGridView1.Rows.Add("1", "1001")
            okno.DataGridView1.Rows.Add("1", "1002")
            ' The first argument 2 points at the second grid row, item 1002, and year 26 with
            ' month 12 choose the tables its unit price is read from.
            okno.DF_wiersz(2, "Mleko", 1, "A", 3.2, 3.2)
            Assert.StartsWith(Chr(27) & "P2$lMleko" & Space(15) & " 3,20 ZL/l" & vbCr, Tresc(Ramki(drukarka, 1)(0)))
        End Sub)
    End Sub
End Class
