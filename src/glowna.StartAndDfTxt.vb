' Starts a receipt forwarder when the form is shown, then polls for receipt files on a background
' worker. Startup picks one of two modes: if multi_sd.dll exists it prepares the paragony folders,
' connects to the database and shows the company name; otherwise, if a df_txt folder exists, it
' archives leftover files and runs in VAT mode without connecting here. Both modes show the fiscal
' printer settings from the Ini parameters, minimise the form and start BackgroundWorker1, whose
' DoWork picks the polling routine by whether df_txt exists. The df_txt routine moves each file to
' arch, parses its fixed-column lines into the hidden grid and fields, looks up the document in
' the month table and then calls Zalatw_paragon, until zastopuj_petle is set.
Imports System.IO
Imports MySql.Data.MySqlClient

Partial Public Class glowna
    ''' <summary>
    ''' Shared by the lookups in szukaj_paragonow_vat; it is closed after each read so that
    ''' myCommand can run the next query.
    ''' </summary>
    Public myReader As MySqlDataReader
    ''' <summary>
    ''' Cash payment parsed from the closing line of a df_txt file; reset to 0 for every file so a
    ''' blank field never carries over from the previous receipt.
    ''' </summary>
    Private M_wplata As Double
    Public opis As String
    ''' <summary>
    ''' Polled at the top of each pass of the df_txt loop; setting it True ends the loop at the next
    ''' pass, not in the middle of a file.
    ''' </summary>
    Public zastopuj_petle As Boolean
    Public param As Ini
    Public s_z As String
    ''' <summary>
    ''' Holds the last character of the file name being processed.
    ''' </summary>
    Public userid As String
    ''' <summary>
    ''' Set to "Online" in both startup branches that start the worker.
    ''' </summary>
    Private tryb As String
    ''' <summary>
    ''' Blocks the calling thread; it is used both on the UI thread during startup and inside the
    ''' worker loop.
    ''' </summary>
    Sub Sleep(ByVal dwMilliseconds As Long)
        System.Threading.Thread.Sleep(dwMilliseconds)
    End Sub
    ''' <summary>
    ''' Each colour is kept as "R;G;B" with every component padded to three characters, because the
    ''' Shown handler cuts it at fixed positions 1, 5 and 9.
    ''' </summary>
    Public kolor1 As String
    Public kolor2 As String
    Public kolor3 As String
    Public kolor4 As String
    Public kolor5 As String
    Public kolor6 As String
    Public kolor7 As String
    Public kolor8 As String
    Public firma_nazwa As String

    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripLabel1 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents Label4 As System.Windows.Forms.Label

    Private Sub glowna_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown

        kolor1 = "216;228;248"
        ' The leading space keeps the red part three characters wide, so Mid(kolor2, 5, 3) still
        ' lands on "144".
        kolor2 = " 30;144;255"
        kolor3 = "206;228;255"
        kolor4 = " 51;153;255"
        kolor5 = "216;228;248"
        kolor6 = "216;228;248"
        kolor7 = "216;228;248"
        kolor8 = "216;228;248"


        ' Each three-character piece is turned into a number on its way to FromArgb, so
        ' "216;228;248" becomes red 216, green 228, blue 248.
        BackColor = Color.FromArgb(Mid(kolor1, 1, 3), Mid(kolor1, 5, 3), Mid(kolor1, 9, 3))
        ToolStrip1.BackColor = Color.FromArgb(Mid(kolor3, 1, 3), Mid(kolor3, 5, 3), Mid(kolor3, 9, 3))

        ' These controls only carry data between the parser and the sending step, so they stay
        ' hidden.
        TextBox0.Visible = False
        TextBox1.Visible = False
        TextBox2.Visible = False
        TextBox4.Visible = False
        TextBox5.Visible = False
        TextBox6.Visible = False
        TextBox7.Visible = False
        TextBox8.Visible = False
        TextBox9.Visible = False
        TextBox19.Visible = False
        TextBox11.Visible = False
        ComboBox1.Visible = False
        ComboBox2.Visible = False
        Label11.Visible = False
        Label11.Text = ""
        Label4.Text = ""
        Label7.Text = ""
        Label8.Text = ""
        Label10.Text = ""
        DataGridView1.Visible = False

        ' The relative paths here resolve against the current directory, while the cleanup below
        ' uses Application.StartupPath; both point to the same folder only when the program is
        ' started from its own directory.
        If System.IO.File.Exists("multi_sd.dll") Then
            ' jesli nie istnieje to katalog z paragonami
            If Not System.IO.Directory.Exists("paragony") Then
                ' To utworzy go
                System.IO.Directory.CreateDirectory("paragony")
            End If

            ' jesli nie istnieje to katalog z paragonami
            If Not System.IO.Directory.Exists("paragony/arch") Then
                ' To utworzy go
                System.IO.Directory.CreateDirectory("paragony/arch")
            End If


            '########################################################
            'OCZYSZARZENIE  katalogu
            '########################################################

            Dim di As New IO.DirectoryInfo(Application.StartupPath & "\paragony")
            Dim plik As IO.FileInfo
            ' Files left in paragony from an earlier run are removed. A failed delete is retried
            ' once after 300 ms, and a second failure is ignored so startup still goes on.
            For Each plik In di.GetFiles("*.*")
                Try
                    System.IO.File.Delete(di.ToString & "\" & plik.Name)
                Catch
                End Try
                If System.IO.File.Exists(di.ToString & "\" & plik.Name) Then
                    Sleep(300)
                    Try
                        System.IO.File.Delete(di.ToString & "\" & plik.Name)
                    Catch
                    End Try
                End If

            Next

            di = New IO.DirectoryInfo(Application.StartupPath & "\paragony\arch")
            For Each plik In di.GetFiles("*.*")
                ' Archived files are removed once either their last access or their last write is
                ' more than two months old.
                If plik.LastAccessTime < Date.Now.AddMonths(-2) Or plik.LastWriteTime < Date.Now.AddMonths(-2) Then
                    System.IO.File.Delete(di.ToString & "\" & plik.Name)
                End If

            Next

            polacz_z_baza()
            ' Any state other than Closed counts as connected; otherwise the form stays visible in
            ' the stopped state with every action button disabled.
            If Not conn.State = ConnectionState.Closed Then
                tryb = "Online"


                sql = "select concat(nodb,' ',nodb1,' ',nodb2) from firma ;"
                myCommand.CommandText = sql
                ' The three name columns are joined with spaces and shown in upper case; a NULL
                ' result becomes an empty string.
                firma_nazwa = Convert.ToString(myCommand.ExecuteScalar).ToUpper
                ToolStripLabel1.Text = firma_nazwa

                ' The Ini keys are read with a leading space, so the file entries must match that
                ' spelling.
                drukarka_fiskalna.fiskalna_ip = param.Read("Rozne", " fiskalna_ip", "")
                drukarka_fiskalna.fiskalna_port = param.Read("Rozne", " fiskalna_port", "")
                Label4.Text = "paragony"
                ' The IP is shown only when both IP and port are configured; otherwise the serial
                ' port setting is shown.
                If Len(drukarka_fiskalna.fiskalna_ip) > 0 And Len(drukarka_fiskalna.fiskalna_port) > 0 Then
                    Label8.Text = drukarka_fiskalna.fiskalna_ip
                Else
                    Label8.Text = param.Read("Rozne", "Comport", "")
                End If
                Label7.Text = param.Read("Strona2", "JakaJestNazwaDrukarkiFiskalnej", "")
                Label10.Text = "bezczynny"
                Me.WindowState = FormWindowState.Minimized

                BackgroundWorker1.WorkerSupportsCancellation = True
                ' The worker is started only after all labels and printer settings are filled in,
                ' because the polling routine depends on them.
                BackgroundWorker1.RunWorkerAsync()

            Else

                Label10.Text = "zatrzymany"
                Label11.Visible = True
                ' A trial user whose connection failed sees the end-of-trial message instead of
                ' the connection error.
                If user2 = "TRIAL_USER_PLACEHOLDER" Then
                    Label11.Text = "Koniec wersji testowej!"
                Else
                    Label11.Text = "Błąd połączenia z bazą"
                End If
                Button1.Enabled = False
                Button2.Enabled = False
                Button3.Enabled = False
                Button4.Enabled = False

            End If

        Else

            'gdy nie istnieje catalog "multi_sd.dll" następuje
            'odczytywanie plików z katalogi df_txt
            If System.IO.Directory.Exists("df_txt") Then

                If Not System.IO.Directory.Exists("df_txt/arch") Then
                    ' To utworzy go
                    System.IO.Directory.CreateDirectory("df_txt/arch")
                End If

                '########################################################
                'OCZYSZARZENIE  katalogu df_txt
                '########################################################

                Dim di As New IO.DirectoryInfo(Application.StartupPath & "\df_txt")
                Dim file1 As IO.FileInfo
                ' Leftover files are moved to arch before polling starts, overwriting any archived
                ' file of the same name, so receipts dropped while the program was down are
                ' archived and never sent.
                For Each file1 In di.GetFiles("*.*")
                    System.IO.File.Copy(di.ToString & "\" & file1.Name, di.ToString & "\arch\" & file1.Name, True)
                    System.IO.File.Delete(di.ToString & "\" & file1.Name)
                Next

                tryb = "Online"
                ' In this mode the ToolStrip label shows "VAT" rather than a company name from the
                ' database.
                firma_nazwa = "VAT"
                ToolStripLabel1.Text = firma_nazwa


                drukarka_fiskalna.fiskalna_ip = param.Read("Rozne", " fiskalna_ip", "")
                drukarka_fiskalna.fiskalna_port = param.Read("Rozne", " fiskalna_port", "")

                Label4.Text = "df_txt"
                If Len(drukarka_fiskalna.fiskalna_ip) > 0 And Len(drukarka_fiskalna.fiskalna_port) > 0 Then
                    Label8.Text = drukarka_fiskalna.fiskalna_ip
                Else
                    Label8.Text = param.Read("Rozne", "Comport", "")
                End If
                Label7.Text = param.Read("Strona2", "JakaJestNazwaDrukarkiFiskalnej", "")

                Label10.Text = "bezczynny"
                Me.WindowState = FormWindowState.Minimized
                BackgroundWorker1.WorkerSupportsCancellation = True
                BackgroundWorker1.RunWorkerAsync()

            Else


                Label10.Text = "zatrzymany"
                Label11.Visible = True
                Label11.Text = "Błąd połączenia z bazą"
                Button1.Enabled = False
                Button2.Enabled = False
                Button3.Enabled = False
                Button4.Enabled = False
            End If

        End If

    End Sub


    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork

        ' A two-second pause comes before the first pass.
        Sleep(2000)
        ' The same folder test used at startup chooses the routine, so the df_txt routine runs
        ' only when multi_sd.dll was absent at startup.
        If System.IO.Directory.Exists("df_txt") Then
            szukaj_paragonow_vat()
        Else
            szukaj_paragonow()
        End If
    End Sub

    ''' <summary>
    ''' Runs until zastopuj_petle is set. Each pass sends at most one file, because every path
    ''' through the file loop ends with Exit For, then idles for 500 ms; any other files wait for
    ''' later passes.
    ''' </summary>
    Function szukaj_paragonow_vat()
        Dim poczatek As Integer
        Do
            If zastopuj_petle = True Then
                Try
                    ' The Try lets the loop stop even if the label cannot be updated.
                    Label10.Text = "zatrzymany"
                Catch ex As Exception

                End Try
                Exit Do
            End If


            Label10.Text = "sprawdzam"
            Dim path1 As String = Application.StartupPath & "\df_txt"
            Dim di As New IO.DirectoryInfo(path1)
            ' The file count is taken once per pass; when it is zero the pass only resets the
            ' status and sleeps.
            Dim ilosc_plikow As Integer = di.GetFiles("*.*").Length
            Dim nazwaplikuodczyt As String = ""
            Dim data_tmp As String = ""
            Dim ilosc_tmp As String = ""
            Dim nazwa_tmp As String = ""
            Dim typ As String = ""
            Dim tnet_klucz As String = ""


            '*****************************
            'odczyt numer magazynu i rok
            Dim rd_tmp As String = ""
            Dim JPK_temp As String = ""
            Dim nrd_tmp As String = ""
            Dim td_tmp As String = ""
            Dim tnet_tmp As String = ""
            Dim cena_netto_tmp = ""
            Dim cena_brutto_tmp = ""

            Dim wartosc_netto_tmp = ""
            Dim wartosc_brutto_tmp = ""
            Dim kod13_tmp = ""
            Dim cena_tmp = ""
            Dim nazwa1_tmp = ""
            Dim uodb_tmp = ""

            If ilosc_plikow > 0 Then
                For Each fi1 As IO.FileInfo In di.GetFiles("*.*")
                    nazwaplikuodczyt = fi1.Name
                    ' Called with the full path and 10 before the file is copied and deleted.
                    FileInUse(di.ToString & "\" & nazwaplikuodczyt, 10)
                    Me.DataGridView1.Rows.Clear()
                    ' RowCount = 1 leaves exactly one empty row, which the first parsed line
                    ' fills; each later line adds a row first.
                    Me.DataGridView1.RowCount = 1
                    M_wplata = 0
                    Dim datatmp1 As String = ""
                    poczatek = 0
                    ' The file is moved to arch before it is read, so it is taken off the queue
                    ' even if parsing or sending fails, and it is read from the arch copy.
                    File.Copy(di.ToString & "\" & nazwaplikuodczyt, di.ToString & "\arch\" & nazwaplikuodczyt, True)
                    File.Delete(di.ToString & "\" & nazwaplikuodczyt)

                    'odczyt tresci pliku txt do var datatmp1
                    Dim fsdatatmp1 As StreamReader
                    fsdatatmp1 = New StreamReader(di.ToString & "\arch\" & nazwaplikuodczyt, System.Text.Encoding.Default)
                    datatmp1 = fsdatatmp1.ReadLine()

                    ' A line beginning with "*" closes the item list; the loop stops there and
                    ' that line stays in datatmp1 so the payment fields can be read from it. A
                    ' file whose first line starts with "*" has no items and leaves poczatek at 0.
                    Do Until datatmp1 Is Nothing
                        'DOPÓKI NIE KONIEC TEKSTU txt ...................Znak * może być już w pierwszym znaku
                        'nagłowku pliku jeżeli nie ma żadej pozycji

                        If Mid(datatmp1, 1, 1) = "*" Then
                            Exit Do
                        Else
                            'odczyt pierwszych 10 znaków i wyznaczenie daty
                            If poczatek = 0 Then
                                ' Only the first line supplies the document header. For a date
                                ' such as "05.03.2024", positions 9-10 give rok "24" and positions
                                ' 4-5 give miesiac "03", which later name the month tables, for
                                ' example 2403_dowod.
                                data_tmp = Trim(Mid(datatmp1, 1, 10))
                                rok = Mid(data_tmp, 9, 2)
                                miesiac = Mid(data_tmp, 4, 2)

                                'odczyt kod sprzedawcy
                                uodb_tmp = Trim(Mid(datatmp1, 12, 10))
                                TextBox11.Text = uodb_tmp



                                rd_tmp = Trim(Mid(datatmp1, 23, 3))
                                nrd_tmp = Trim(Mid(datatmp1, 27, 8))
                                td_tmp = Trim(Mid(datatmp1, 41, 8))
                                ComboBox1.Text = rd_tmp
                                TextBox0.Text = nrd_tmp
                                TextBox1.Text = data_tmp

                                ComboBox2.Text = Trim(Mid(datatmp1, 127, 1))
                                ' A file named "rec01.txt" gives "t".
                                userid = Mid(nazwaplikuodczyt, Len(nazwaplikuodczyt), 1)

                            End If
                            ' Every line, including the first, is an item line read from fixed
                            ' columns: flag at 50, code at 52, name at 61, type at 96, and two
                            ' amounts at 99 and 114 whose dots become commas.
                            tnet_tmp = Trim(Mid(datatmp1, 36, 4))
                            JPK_temp = Trim(Mid(datatmp1, 50, 1))
                            kod13_tmp = Trim(Mid(datatmp1, 52, 8))
                            nazwa1_tmp = Trim(Mid(datatmp1, 61, 30))
                            typ = Trim(Mid(datatmp1, 96, 2))
                            cena_brutto_tmp = kropka_na_przecinek(Trim(Mid(datatmp1, 99, 14)))
                            cena_netto_tmp = kropka_na_przecinek(Trim(Mid(datatmp1, 114, 12)))
                            ' This local lives only inside the reading loop; the database row
                            ' later writes the class field s_z instead.
                            Dim s_z As String = Trim(Mid(datatmp1, 127, 1))

                            wartosc_netto_tmp = ""
                            If IsNumeric(cena_brutto_tmp) And IsNumeric(cena_netto_tmp) Then
                                ' The two amounts are multiplied only when both parse, so "2,50"
                                ' and "4" give "10,00" under a comma culture, while a blank field
                                ' leaves the cell empty.
                                wartosc_netto_tmp = Format(Convert.ToDouble(cena_brutto_tmp) * Convert.ToDouble(cena_netto_tmp), "0.00")
                            End If
                            If poczatek > 0 Then Me.DataGridView1.Rows.Add()
                            Me.DataGridView1.Rows(poczatek).Cells(0).Value = JPK_temp
                            Me.DataGridView1.Rows(poczatek).Cells(1).Value = kod13_tmp
                            Me.DataGridView1.Rows(poczatek).Cells(2).Value = nazwa1_tmp
                            Me.DataGridView1.Rows(poczatek).Cells(3).Value = cena_brutto_tmp
                            Me.DataGridView1.Rows(poczatek).Cells(4).Value = cena_netto_tmp
                            Me.DataGridView1.Rows(poczatek).Cells(5).Value = wartosc_brutto_tmp
                            Me.DataGridView1.Rows(poczatek).Cells(6).Value = wartosc_netto_tmp
                            ' The named columns are addressed by column name, so the grid must
                            ' define podatek, podatek0, kod13, cena and nazwa1.
                            Me.DataGridView1.Rows(poczatek).Cells("podatek").Value = ilosc_tmp
                            Me.DataGridView1.Rows(poczatek).Cells("podatek0").Value = typ
                            Me.DataGridView1.Rows(poczatek).Cells("kod13").Value = tnet_klucz
                            Me.DataGridView1.Rows(poczatek).Cells("cena").Value = cena_tmp
                            Me.DataGridView1.Rows(poczatek).Cells("nazwa1").Value = nazwa_tmp

                            poczatek += 1
                        End If
                        datatmp1 = fsdatatmp1.ReadLine()
                    Loop

                    fsdatatmp1.Close()

                    '##############################################
                    'odczyt wpłaty gotówkę

                    TextBox19.Text = kropka_na_przecinek(Trim(Mid(datatmp1, 2, 14)))

                    Dim t3_wpl As String = kropka_na_przecinek(Trim(Mid(datatmp1, 17, 14)))
                    ' A blank or non-numeric payment field leaves M_wplata at the 0 set when the
                    ' file was picked up.
                    If IsNumeric(t3_wpl) Then
                        M_wplata = Convert.ToDouble(t3_wpl)
                    End If

                    ' The lookup runs only when at least one item line was read and a connection
                    ' is open; otherwise the hidden fields keep their values from the previous
                    ' file and Zalatw_paragon is still called.
                    If poczatek > 0 And Not conn.State = ConnectionState.Closed Then

                        ' The table name is passed as a LIKE parameter so the check can run before
                        ' the month table is used, because that name has to be built into the SQL
                        ' text.
                        sql = "select count(*) from information_schema.tables where table_name like @tabela" & _
                            " and table_schema='firma0' ;"
                        myCommand.CommandText = sql
                        myCommand.Parameters.Clear()
                        myCommand.Parameters.AddWithValue("@tabela", rok & miesiac & "_dowod")
                        ' A count of 1 means the month table exists in schema firma0.
                        If myCommand.ExecuteScalar = "1" Then

                            sql = "select * from " & rok & miesiac & "_dowod where rd=@rd and nrd=@nrd limit 1 ;"
                            myCommand.CommandText = sql
                            myCommand.Parameters.Clear()
                            myCommand.Parameters.AddWithValue("@rd", rd_tmp)
                            myCommand.Parameters.AddWithValue("@nrd", nrd_tmp)
                            myReader = myCommand.ExecuteReader
                            ' When several rows are read, the last one wins, but the LIMIT 1 keeps
                            ' it to at most one row.
                            Do While myReader.Read
                                TextBox2.Text = Convert.ToString(myReader.GetValue(myReader.GetOrdinal("tez")))
                                TextBox11.Text = Convert.ToString(myReader.GetValue(myReader.GetOrdinal("regon")))

                                TextBox5.Text = Convert.ToString(myReader.GetValue(myReader.GetOrdinal("nodb")))
                                TextBox6.Text = Convert.ToString(myReader.GetValue(myReader.GetOrdinal("nodb1")))
                                TextBox7.Text = Convert.ToString(myReader.GetValue(myReader.GetOrdinal("kodb")))
                                TextBox8.Text = Convert.ToString(myReader.GetValue(myReader.GetOrdinal("modb")))
                                TextBox9.Text = Convert.ToString(myReader.GetValue(myReader.GetOrdinal("uodb")))
                                ' This sets the class field s_z, since the line-level local is out
                                ' of scope here.
                                s_z = Convert.ToString(myReader.GetValue(myReader.GetOrdinal("s_z")))

                            Loop
                            myReader.Close()


                            sql = "select opis from " & rok & miesiac & _
                                    "_slow where rd=@rd limit 1 ;"
                            myCommand.CommandText = sql
                            myCommand.Parameters.Clear()
                            myCommand.Parameters.AddWithValue("@rd", rd_tmp)
                            ' A missing description becomes an empty string.
                            opis = Convert.ToString(myCommand.ExecuteScalar)
                            myCommand.Parameters.Clear()

                        Else
                            myCommand.Parameters.Clear()

                            If File.Exists(di.ToString & "\" & nazwaplikuodczyt) Then System.IO.File.Copy(di.ToString & "\" & nazwaplikuodczyt, di.ToString & "\arch\" & nazwaplikuodczyt, True)
                            File.Delete(di.ToString & "\" & nazwaplikuodczyt)


                            If System.IO.File.Exists(di.ToString & "\" & nazwaplikuodczyt) = True Then
                                For i As Integer = 1 To 10
                                    File.Delete(di.ToString & "\" & nazwaplikuodczyt)
                                    Sleep(500)
                                Next
                            End If

                            ' A missing month table means this receipt is never sent: the source
                            ' was already moved to arch, the error shows as for example "brak bazy
                            ' 03.20" followed by rok, and Exit For skips Zalatw_paragon.
                            Label11.Visible = True
                            Label11.Text = "brak bazy " & miesiac & ".20" & rok
                            Sleep(1500)
                            Exit For 'najlepiej na sam poczatek petli
                        End If
                    End If


                    Label10.Text = "wysyłam"
                    ' Sending runs on the worker thread and uses the grid and hidden fields filled
                    ' above.
                    Zalatw_paragon()

                    If System.IO.File.Exists(di.ToString & "\" & nazwaplikuodczyt) Then
                        For i As Integer = 1 To 10
                            File.Delete(di.ToString & "\" & nazwaplikuodczyt)
                            Sleep(500)
                        Next
                    End If
                    Exit For 'najlepiej na sam poczatek petli
                Next
            End If
            ' Reached after each pass, whether or not a file was handled.
            Label10.Text = "bezczynny"

            Sleep(500)

        Loop
        ' The function returns only after a stop request, and its result is not used.
        Return Nothing
    End Function

End Class
