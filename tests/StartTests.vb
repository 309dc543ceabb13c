''' <summary>The program's start in each of its modes.</summary>
Public Class StartTests
    <Fact>
    Sub Df_txt_mode_archives_leftover_files_and_waits_for_receipts()
        W_oknie("df_txt", Sub(okno, drukarka)
            ' The przed step wrote stary.txt before the window opened; start moves it into arch.
            Assert.True(IO.File.Exists("df_txt/arch/stary.txt"))
            Assert.False(IO.File.Exists("df_txt/stary.txt"))
            Assert.Equal("df_txt", okno.Label4.Text)
            Assert.Equal("THERMAL", okno.Label7.Text)
            Assert.Equal("127.0.0.1", okno.Label8.Text)
            Assert.Equal("bezczynny", okno.Label10.Text)
            Assert.True(okno.BackgroundWorker1.IsBusy)
        End Sub, Sub() IO.File.WriteAllText("df_txt/stary.txt", "x"))
    End Sub

    <Fact>
    Sub Paragony_mode_connects_to_the_database_and_removes_leftover_files()
        W_oknie("paragony", Sub(okno, drukarka)
            Assert.Equal("HURTOWNIA ŁĄKA SP. Z O.O.", okno.ToolStripLabel1.Text)
            Assert.Equal("Etiuda - moduł wydruków", okno.Text)
            Assert.Equal("paragony", okno.Label4.Text)
            ' In paragony mode leftovers are deleted, not archived, and the arch folder is
            ' created.
            Assert.False(IO.File.Exists("paragony/stary.txt"))
            Assert.True(IO.Directory.Exists("paragony/arch"))
            Assert.True(okno.BackgroundWorker1.IsBusy)
        End Sub, Sub()
                     IO.Directory.CreateDirectory("paragony")
                     IO.File.WriteAllText("paragony/stary.txt", "x")
                 End Sub)
    End Sub

    <Fact>
    Sub A_wrong_password_shows_the_error_and_disables_the_buttons()
        Dim komunikat As String = ""
        ' The password error is shown in an _okno_ form that would block the test; the timer,
        ' enabled in przed, fires on the UI thread while the window starts, reads Label1 and
        ' closes that form.
        Dim zegar As New Timer With {.Interval = 50}
        AddHandler zegar.Tick, Sub()
                                   For Each f As Form In Application.OpenForms
                                       If TypeOf f Is _okno_ Then komunikat = DirectCast(f, _okno_).Label1.Text : f.Close() : Exit For
                                   Next
                               End Sub
        W_oknie("paragony", Sub(okno, drukarka)
            ' Disposed first so it cannot close any later form.
            zegar.Dispose()
            Assert.Equal("Nie można połączyć z bazą danych. ", komunikat)
            Assert.Equal("zatrzymany", okno.Label10.Text)
            Assert.Equal("Błąd połączenia z bazą", okno.Label11.Text)
            Assert.False(okno.Button1.Enabled Or okno.Button2.Enabled Or okno.Button3.Enabled Or okno.Button4.Enabled)
            ' With the connection failed, the menu item must not start the loop.
            okno.UruchomToolStripMenuItem.PerformClick()
            Assert.False(okno.BackgroundWorker1.IsBusy)
        End Sub, Sub()
                     ' Putting "00" in front of the stored password makes it decrypt to a wrong
                     ' one.
                     IO.File.WriteAllText("config.ini", IO.File.ReadAllText("config.ini").Replace("haslo=", "haslo=00"))
                     zegar.Enabled = True
                 End Sub)
    End Sub

    <Fact>
    Sub Without_either_folder_the_program_stays_stopped()
        ' With no folder and no multi_sd.dll, neither mode applies.
        W_oknie("", Sub(okno, drukarka)
            Assert.Equal("zatrzymany", okno.Label10.Text)
            Assert.False(okno.BackgroundWorker1.IsBusy)
        End Sub)
    End Sub
End Class
