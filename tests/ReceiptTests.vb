''' <summary>Receipts put into the watched folder while the polling loop runs, and the buttons.</summary>
Public Class ReceiptTests
    ''' <summary>
    ''' Kept as strings so expected frames can be built by concatenation; Tresc first checks each
    ''' frame's checksum and its end (ESC "\" or ETX), then strips both before the comparison.
    ''' </summary>
    Private Const ESC As String = Chr(27), STX As String = Chr(2)

    <Fact>
    Sub A_df_txt_receipt_is_archived_and_printed_in_the_thermal_protocol()
        ' In "df_txt" mode W_oknie creates the df_txt folder before the window starts, so the
        ' polling loop watches it from the start.
        W_oknie("df_txt", Sub(okno, drukarka)
            Dim paragon As String() = {
                Linia(1, "15.12.2026", 12, "SPRZ1", 23, "PA", 27, "101", 50, "1", 52, "1001", 61, "Masło extra", 96, "23", 99, "2.000", 114, "4.50", 127, "G"),
                Linia(1, "15.12.2026", 12, "SPRZ1", 23, "PA", 27, "101", 50, "1", 52, "1002", 61, "Ser żółty", 96, "8", 99, "0.500", 114, "30.00", 127, "G"),
                Linia(1, "*", 2, "50.00", 17, "50.00")}
            ' The "*" line carries 50.00, which comes back as the first amount of the closing
            ' frame.
            IO.File.WriteAllLines("df_txt/paragon.1", paragon)
            ' Drukarka keeps one string per connection, so four entries mean four frames: the
            ' header ($h), two item lines ($l) and the closing ($e).
            Dim r As List(Of String) = Ramki(drukarka, 4)
            ' Polish letters reach the printer without diacritics ("Masło" becomes "Maslo"), and
            ' each name is padded to 30 characters: "Maslo extra" is 11 plus 19 spaces, "Ser
            ' zolty" 9 plus 21.
            Assert.Equal(ESC & "P0;2$hZapraszamy ponownie" & vbCr & "KASA: 1 PA      101-1" & Space(19) & vbCr, Tresc(r(0)))
            ' Rate 23 becomes A and 8 becomes B; the line value is quantity times price: 2 × 4.50
            ' = 9.00 and 0.500 × 30.00 = 15.00.
            Assert.Equal(ESC & "P1$lMaslo extra" & Space(19) & vbCr & Space(10) & "2" & vbCr & "A/      4.50/9.00/", Tresc(r(1)))
            Assert.Equal(ESC & "P2$lSer zolty" & Space(21) & vbCr & Space(6) & "0.500" & vbCr & "B/     30.00/15.00/", Tresc(r(2)))
            ' The second amount is the sum of the line values: 9.00 + 15.00 = 24.00.
            Assert.Equal(ESC & "P1;0;0$e1 1" & vbCr & "     50.00/     24.00/", Tresc(r(3)))
            Assert.True(IO.File.Exists("df_txt/arch/paragon.1"))
            Assert.False(IO.File.Exists("df_txt/paragon.1"))
            ' With the printer off, the error is shown and the loop goes on.
            drukarka.Dispose()
            IO.File.WriteAllLines("df_txt/paragon.2", paragon)
            Assert.True(Czekaj(Function() okno.Label11.Text <> ""))
            ' The failed receipt is still archived and the loop goes back to idle; `And` evaluates
            ' both conditions on every poll.
            Assert.True(Czekaj(Function() okno.Label10.Text = "bezczynny" And IO.File.Exists("df_txt/arch/paragon.2")))
            Assert.True(okno.BackgroundWorker1.IsBusy)
        End Sub)
    End Sub

    <Fact>
    Sub An_invoice_for_the_paragony_folder_is_printed_in_the_posnet_protocol_with_the_customer()
        W_oknie("paragony", Sub(okno, drukarka)
            ' The printer type is switched after the window has started, so the test relies on it
            ' being read when the file is handled, not at start.
            Ustaw("JakaJestNazwaDrukarkiFiskalnej", "POSNET")
            ' The paragony layout differs from df_txt: decimal commas, the value at column 121 and
            ' the rate at column 153.
            IO.File.WriteAllLines("paragony/fv102.txt", {
                Linia(1, "15.12.2026", 12, "00001", 17, "FV", 20, "102", 29, "102", 38, "1", 39, "1001", 48, "Masło extra", 79, "2", 93, "4,50", 121, "9,00", 153, "23", 220, "G", 223, "1"),
                Linia(1, "15.12.2026", 12, "00001", 17, "FV", 20, "102", 29, "102", 38, "1", 39, "1002", 48, "Ser żółty", 79, "0,5", 93, "30,00", 121, "15,00", 153, "8", 220, "G", 223, "1"),
                Linia(1, "50,00", 15, "50,00")})
            Dim r As List(Of String) = Ramki(drukarka, 4)
            ' The customer block is not in the file lines, so it comes from data looked up for the
            ' document; nbFV-102 joins the type FV and the number 102.
            Assert.Equal(STX & "trfvinit" & vbTab & "nbFV-102" & vbTab & "naJan" & vbCr & "Kowalski" & vbCr & "ul. Dluga 5, 00-950 Warszawa" & vbTab &
                         "ni526-104-08-28" & vbTab & "pd29.12.2026" & vbTab & "ptGOTOWKA" & vbTab & "ss" & vbTab & "ps1" & vbTab & "#", Tresc(r(0)))
            ' vt0 stands for rate 23 and vt1 for rate 8, as Fun_ptu gives them; prices go in
            ' hundredths (4,50 gives pr450) and quantities with three decimals (0,5 gives
            ' il0,500).
            Assert.Equal(STX & "trline" & vbTab & "naMaslo extra" & Space(19) & vbTab & "vt0" & vbTab & "pr450" & vbTab & "il2,000" & vbTab & "#", Tresc(r(1)))
            Assert.Equal(STX & "trline" & vbTab & "naSer zolty" & Space(21) & vbTab & "vt1" & vbTab & "pr3000" & vbTab & "il0,500" & vbTab & "#", Tresc(r(2)))
            ' to2400 is the total in hundredths: 9,00 + 15,00.
            Assert.Equal(STX & "trend" & vbTab & "to2400" & vbTab & "#", Tresc(r(3)))
            Assert.True(IO.File.Exists("paragony/arch/fv102.txt"))
        End Sub)
    End Sub

    <Fact>
    Sub A_receipt_for_a_month_without_tables_is_not_sent()
        ' Each mode gets its own window and freshly cleared folders from W_oknie.
        For Each tryb As String In {"paragony", "df_txt"}
            W_oknie(tryb, Sub(okno, drukarka)
                If tryb = "df_txt" Then
                    ' The database is connected by hand in df_txt mode so the check for the
                    ' month's tables can run.
                    okno.polacz_z_baza()
                    IO.File.WriteAllLines("df_txt/pa.txt", {Linia(1, "15.01.2025", 23, "PA", 27, "101", 50, "1", 61, "Masło", 96, "23", 99, "1", 114, "4.50"), "*"})
                Else
                    IO.File.WriteAllLines("paragony/pa.txt", {
                        Linia(1, "15.01.2025", 17, "PA", 20, "101", 48, "Masło", 79, "1", 93, "4,50", 121, "4,50", 153, "23", 220, "G", 223, "1"),
                        Linia(1, "4,50", 15, "4,50")})
                End If
                Assert.True(Czekaj(Function() okno.Label11.Text <> ""))
                ' The missing table is named by the month and year of the receipt's date; tables
                ' carry a yymm prefix, as 2612_slow.
                Assert.Equal("brak bazy 01.2025", okno.Label11.Text)
                Assert.True(Czekaj(Function() okno.Label10.Text = "bezczynny"))
                ' Nothing is sent, yet the file is archived and the loop keeps running.
                Assert.Empty(drukarka.Kopia())
                Assert.False(IO.File.Exists(tryb & "/pa.txt"))
                Assert.True(IO.File.Exists(tryb & "/arch/pa.txt"))
                Assert.True(okno.BackgroundWorker1.IsBusy)
            End Sub)
        Next
    End Sub

    <Fact>
    Sub A_receipt_with_a_null_description_and_company_name_part_is_printed_and_closed()
        W_oknie("paragony", Sub(okno, drukarka)
            ' The statements run against the window's own database through okno.openbase; the
            ' Finally block restores the values so later tests see the original data.
            Baza(okno, "update 2612_slow set opis=NULL where rd='PA'; update firma set nodb2=NULL")
            Try
                IO.File.WriteAllLines("paragony/pa.txt", {
                    Linia(1, "15.12.2026", 17, "PA", 20, "101", 48, "Masło", 79, "1", 93, "4,50", 121, "4,50", 153, "23", 220, "G", 223, "1"),
                    Linia(1, "4,50", 15, "4,50")})
                ' One item gives three frames: header, line and closing.
                Dim r As List(Of String) = Ramki(drukarka, 3)
                Assert.StartsWith(ESC & "P0;2$h", Tresc(r(0)))
                Assert.Equal(ESC & "P1;0;0$e2 1" & vbCr & "      4.50/      4.50/", Tresc(r(2)))
            Finally
                Baza(okno, "update 2612_slow set opis='Paragon' where rd='PA'; update firma set nodb2='Sp. z o.o.'")
            End Try
        End Sub)
    End Sub

    Private Sub Baza(ByVal okno As glowna, ByVal sql As String)
        Using polaczenie As New MySql.Data.MySqlClient.MySqlConnection(okno.openbase), polecenie As New MySql.Data.MySqlClient.MySqlCommand(sql, polaczenie)
            polaczenie.Open()
            polecenie.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Sub The_buttons_and_the_menu_stop_and_start_the_loop_ask_the_status_and_cancel()
        W_oknie("df_txt", Sub(okno, drukarka)
            ' Both the button and the menu item must restart the loop; each pass first stops it
            ' with Button2.
            For Each uruchom As Action In New Action() {AddressOf okno.Button1.PerformClick, AddressOf okno.UruchomToolStripMenuItem.PerformClick}
                okno.Button2.PerformClick()
                Assert.True(Czekaj(Function() Not okno.BackgroundWorker1.IsBusy))
                Assert.Equal("zatrzymany", okno.Label10.Text)
                uruchom()
                ' IsBusy is checked with no wait, so the click must start the worker before it
                ' returns.
                Assert.True(okno.BackgroundWorker1.IsBusy)
                Assert.True(Czekaj(Function() okno.Label10.Text = "bezczynny"))
            Next
            ' &H6D is 64 + 32 + 8 + 4 + 1, which Label11 shows as the 8-digit binary "01101101";
            ' Drukarka answers with Stan only when a connection has sent exactly one ENQ byte.
            drukarka.Stan = &H6D
            okno.Button3.PerformClick()
            Assert.Equal("01101101", okno.Label11.Text)
            okno.Button4.PerformClick()
            ' The ENQ query was connection 0, so the cancel frame from Button4 is entry 1.
            Assert.Equal(ESC & "P0$e", Tresc(Ramki(drukarka, 2)(1)))
        End Sub)
    End Sub
End Class
