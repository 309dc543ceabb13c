' Polls the paragony folder under the application's start directory in an endless loop and handles
' at most one file per pass. Each file is copied into the arch subfolder, the original is deleted,
' and its fixed-width lines are parsed into the header controls and DataGridView1. The first
' line's date selects a month table (yymm_dowod), whose existence is checked in information_schema
' before its matching row fills the customer text boxes and opis is read from the yymm_slow table.
' Zalatw_paragon is then called. Class fields rok, miesiac, userid, M_wplata, s_z, opis, sql,
' myCommand and myReader are written here, and the remaining helpers convert strings, dates and
' keystrokes.
Imports MySql.Data.MySqlClient
Imports System.IO
Partial Public Class glowna
    ''' <summary>
    ''' Never returns a value and leaves its loop only through Exit Do when zastopuj_petle is True,
    ''' so whoever calls it blocks until that flag is set.
    ''' </summary>
    Public Function szukaj_paragonow()
        Do While True
            ' The flag is checked once at the top of each pass, so a stop request takes effect
            ' only after the current file and the pauses that follow it are done.
            If zastopuj_petle = True Then
                Try
                    Label10.Text = "zatrzymany"
                Catch ex As Exception

                End Try
                Exit Do
            Else
                Label10.Text = "sprawdzam"
            End If
            Dim di As New IO.DirectoryInfo(Application.StartupPath + "\paragony")
            Dim aryFi As IO.FileInfo()

            Dim fi1 As IO.FileInfo

            Dim liczba_plikow As Integer
            Dim n As String
            Dim n1 As String
            Dim n3 As String
            Dim plik As String
            Dim data As String
            Dim d1 As String
            Dim d3 As String
            Dim d4 As String
            Dim d5 As String
            Dim d6 As String
            Dim d7 As String
            Dim n8 As String
            Dim d8 As String
            Dim n9 As String
            Dim wydr As String
            Dim s_m As String
            Dim rd As String
            Dim nrd As String

            'liczy pliki
            liczba_plikow = di.GetFiles("*.*").Length
            plik = ""
            data = ""
            n1 = ""
            n3 = ""
            d1 = ""
            d3 = ""
            d4 = ""
            d5 = ""
            d6 = ""
            d7 = ""
            n8 = ""
            d8 = ""
            s_m = ""
            n9 = ""
            n = ""
            wydr = ""
            nrd = ""
            rd = ""
            Dim i As Integer
            If (liczba_plikow > 0) Then
                ' jesli sa pliki to czyta pierwszy plik
                aryFi = di.GetFiles("*.*")
                ' Only the first file in GetFiles order is handled: both exits from this loop are
                ' Exit For, and the next pass lists the folder again.
                For Each fi1 In aryFi
                    plik = fi1.Name
                    ' ponizsze sprawdza czy plik jest uzywany
                    FileInUse(di.ToString & "\" & plik, 10)
                    Me.DataGridView1.Rows.Clear()
                    ' One empty row lets row 0 be written directly; every later item line gets its
                    ' row from Rows.Add.
                    Me.DataGridView1.RowCount = 1
                    M_wplata = 0 'ustalam ze wplata jest zerowa
                    Dim I1 As String = "" 'zmienna w ktorej przechowuje linie czytana z pliku


                    i = 0  ' do czytania pozycji w pliku

                    ' trzeba skopiowac plik do katalogu arch
                    File.Copy(di.ToString & "\" & plik, di.ToString & "\arch\" & plik, True)
                    Try
                        File.Delete(di.ToString & "\" & plik)
                    Catch
                    End Try

                    ' Second delete attempt after a pause; errors from both attempts are
                    ' swallowed.
                    If System.IO.File.Exists(di.ToString & "\" & plik) = True Then
                        Sleep(300)
                        Try
                            File.Delete(di.ToString & "\" & plik)
                        Catch
                        End Try
                    End If

                    ' czytam plik z info o wplacie
                    Dim sr As StreamReader = New StreamReader(di.ToString & "\arch\" & plik, System.Text.Encoding.Default)
                    I1 = sr.ReadLine()
                    ' najpierw przegladam plik aby ustalic kto to i jak

                    Do While Not (I1 Is Nothing)
                        ' sprawdzam czy pobierany rekord 2 i 5 s¹ kropkami
                        If (Mid(I1, 3, 1) = "." And Mid(I1, 6, 1) = ".") Then

                        Else
                            Exit Do
                        End If

                        ' Header values come only from the first item line. For a date written
                        ' dd.mm.yyyy, Mid(data,9,2) is the last two year digits and Mid(data,4,2)
                        ' the month, so the table name built later is yymm_dowod.
                        If (i = 0) Then  ' pobiera dane tylko z 1 rekordu 
                            data = Trim(Mid(I1, 1, 11)) ' data zapisu
                            rok = Mid(data, 9, 2)
                            miesiac = Mid(data, 4, 2)
                            rd = Trim(Mid(I1, 17, 3)) ' rodzaj transkacji
                            nrd = Trim(Mid(I1, 20, 9)) ' numer wlasciwy dowodu
                            wydr = Trim(Mid(I1, 29, 9)) 'numer wydrukowany dowodu
                            ComboBox1.Text = rd

                            TextBox0.Text = nrd
                            TextBox1.Text = data
                            ComboBox2.Text = Trim(Mid(I1, 220, 3))
                            userid = Trim(Mid(I1, 223, 3))
                        End If
                        ' Every field is a 1-based start and length on the fixed-width line, e.g.
                        ' the description is characters 48 to 78. A line shorter than a field's
                        ' start yields an empty string rather than an error.
                        n = Trim(Mid(I1, 12, 5)) ' nr seryjny pos
                        n1 = Trim(Mid(I1, 38, 1))
                        n3 = Trim(Mid(I1, 39, 9))
                        d1 = Trim(Mid(I1, 48, 31)) ' opis
                        d3 = Trim(Mid(I1, 79, 14)) ' wartosc
                        d4 = Trim(Mid(I1, 93, 14)) ' wartosc
                        d5 = Trim(Mid(I1, 107, 14)) ' wartosc
                        d6 = Trim(Mid(I1, 121, 16)) ' wartosc
                        d7 = Trim(Mid(I1, 137, 16)) ' wartosc
                        n8 = Trim(Mid(I1, 153, 5))
                        d8 = Trim(Mid(I1, 158, 16))
                        s_m = Trim(Mid(I1, 174, 16))
                        n9 = Trim(Mid(I1, 190, 30))

                        If (i > 0) Then
                            Me.DataGridView1.Rows.Add()
                        End If
                        ' Columns 0 to 6 are addressed by position and the rest by column name, so
                        ' reordering the grid's columns changes where values land.
                        Me.DataGridView1.Rows(i).Cells(0).Value = n1
                        Me.DataGridView1.Rows(i).Cells(1).Value = n3
                        Me.DataGridView1.Rows(i).Cells(2).Value = d1
                        Me.DataGridView1.Rows(i).Cells(3).Value = d3
                        Me.DataGridView1.Rows(i).Cells(4).Value = d4
                        Me.DataGridView1.Rows(i).Cells(5).Value = d5
                        Me.DataGridView1.Rows(i).Cells(6).Value = d6
                        Me.DataGridView1.Rows(i).Cells("podatek").Value = d7
                        Me.DataGridView1.Rows(i).Cells("podatek0").Value = n8
                        Me.DataGridView1.Rows(i).Cells("kod13").Value = d8
                        Me.DataGridView1.Rows(i).Cells("cena").Value = s_m
                        Me.DataGridView1.Rows(i).Cells("nazwa1").Value = n9
                        i = i + 1
                        I1 = sr.ReadLine()

                    Loop
                    sr.Close()

                    ' pobiera kwote wplaconej i kursu

                    TextBox19.Text = Trim(Mid(I1, 1, 14))

                    Dim k As String = Trim(Mid(I1, 15, 14))
                    If IsNumeric(k) = True Then
                        M_wplata = Convert.ToDouble(k)
                    End If

                    ' The database lookup runs only if at least one item line was read; otherwise
                    ' control goes straight to Zalatw_paragon.
                    If i > 0 Then
                        sql = "select count(*) from information_schema.tables where table_name = @tabela and table_schema='firma0' ;"

                        myCommand.CommandText = sql
                        myCommand.Parameters.Clear()
                        myCommand.Parameters.AddWithValue("@tabela", rok & miesiac & "_dowod")
                        ' wszystko OK zbieram dane
                        If myCommand.ExecuteScalar = "1" Then


                            ' A table name cannot be passed as a parameter, so it is built from
                            ' rok and miesiac, while rd and nrd are bound as parameters.
                            sql = "select * from " & rok & miesiac & "_dowod where rd=@rd and nrd=@nrd limit 1 ;"

                            myCommand.CommandText = sql
                            myCommand.Parameters.Clear()
                            myCommand.Parameters.AddWithValue("@rd", rd)
                            myCommand.Parameters.AddWithValue("@nrd", nrd)
                            myReader = myCommand.ExecuteReader()
                            ' With limit 1 at most one row is read; if there is none, the text
                            ' boxes and s_z keep whatever values they already held.
                            Do While myReader.Read
                                TextBox2.Text = Convert.ToString(myReader.GetValue(myReader.GetOrdinal("tez")))
                                TextBox11.Text = Convert.ToString(myReader.GetValue(myReader.GetOrdinal("regon")))
                                TextBox5.Text = Convert.ToString(myReader.GetValue(myReader.GetOrdinal("nodb")))
                                TextBox6.Text = Convert.ToString(myReader.GetValue(myReader.GetOrdinal("nodb1")))
                                TextBox7.Text = Convert.ToString(myReader.GetValue(myReader.GetOrdinal("kodb")))
                                TextBox8.Text = Convert.ToString(myReader.GetValue(myReader.GetOrdinal("modb")))
                                TextBox9.Text = Convert.ToString(myReader.GetValue(myReader.GetOrdinal("uodb")))
                                s_z = Convert.ToString(myReader.GetValue(myReader.GetOrdinal("s_z")))
                            Loop
                            myReader.Close()


                            ' @rd from the previous command is still in the collection and is
                            ' reused here, which is why Parameters.Clear comes only after this
                            ' query.
                            sql = "select opis from " & rok & miesiac & "_slow where rd=@rd limit 1 ;"

                            myCommand.CommandText = sql
                            ' With no row, or a NULL opis, opis becomes "".
                            opis = Convert.ToString(myCommand.ExecuteScalar())
                            myCommand.Parameters.Clear()

                            ' jesli nie to kasuje bledny plik (brak bazy)
                        Else
                            ' No month table: the source file is removed (its copy stays in arch),
                            ' the month and year are shown, and Exit For skips Zalatw_paragon for
                            ' this file.
                            myCommand.Parameters.Clear()
                            If System.IO.File.Exists(di.ToString & "\" & plik) = True Then
                                Try
                                    File.Delete(di.ToString & "\" & plik)
                                Catch
                                End Try

                            End If

                            If System.IO.File.Exists(di.ToString & "\" & plik) = True Then
                                Sleep(300)
                                Try
                                    File.Delete(di.ToString & "\" & plik)
                                Catch
                                End Try
                            End If

                            Label11.Visible = True
                            Label11.Text = "brak bazy " & miesiac & ".20" & rok
                            Sleep(1500)
                            Exit For
                        End If
                    End If
                    ' zalatwiam obecny paragon i tyle
                    Label10.Text = "wysyłam"
                    ' Runs with the grid, the header controls and the fields filled above.
                    Zalatw_paragon()

                    ' Repeats the delete in case the attempts made before reading failed.
                    If System.IO.File.Exists(di.ToString & "\" & plik) = True Then
                        Try
                            File.Delete(di.ToString & "\" & plik)
                        Catch
                        End Try
                    End If

                    If System.IO.File.Exists(di.ToString & "\" & plik) = True Then
                        Sleep(300)
                        Try
                            File.Delete(di.ToString & "\" & plik)
                        Catch
                        End Try
                    End If
                    Exit For
                Next fi1


            End If
            ' Idle pause between passes, so an empty folder is rescanned repeatedly.
            Label10.Text = "bezczynny"
            Sleep(1500)
        Loop
    End Function

    ''' <summary>
    ''' Tries up to kk exclusive opens (FileShare.None), pausing after each failure. It returns True
    ''' only if the last attempt failed, and False when the file is absent or kk is below 1. For
    ''' example, kk = 10 means up to ten opens and ten pauses.
    ''' </summary>
    Public Function FileInUse(sFile As String, kk As Integer) As Boolean

        ' Start with the assumption the file is not in use
        FileInUse = False
        If System.IO.File.Exists(sFile) Then

            For i = 1 To kk

                FileInUse = False
                Try

                    Using F As New IO.FileStream(sFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                    End Using
                Catch
                    FileInUse = True
                End Try

                If FileInUse = True Then
                    Sleep(1000)
                Else
                    Exit For
                End If

            Next i

        End If

    End Function

    ''' <summary>
    ''' When called from another thread it re-enters itself through Invoke, which waits, so the
    ''' second call runs on the UI thread and reaches UpdateStatusDelegate. Any exception is
    ''' swallowed.
    ''' </summary>
    Private Sub UpdateStatus(ByVal progress As Object, ByVal status As String)
        Try
            If Me.InvokeRequired Then
                Dim d As New UpdateStatusCallback(AddressOf UpdateStatus)
                Me.Invoke(d, New Object() {progress, status})
            Else
                UpdateStatusDelegate(progress, status)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub UpdateStatusDelegate(ByVal progress As Object, ByVal status As String)
        ' status is converted implicitly to an Integer row count; a non-numeric string throws, and
        ' UpdateStatus's Try catches it.
        Me.DataGridView1.RowCount = status
    End Sub

    ''' <summary>
    ''' Escapes characters one at a time for a single-quoted SQL literal: a backslash becomes two
    ''' and a quote is prefixed with a backslash, so a'b\ becomes a\'b\\. Inserted backslashes are
    ''' never re-escaped.
    ''' </summary>
    Public Function format_utf(ccc)
        Dim rezultat As String = ""
        Dim k1 As Short = 0
        Dim k2 As String = ""
        For k1 = 1 To Len(ccc)
            k2 = Mid(ccc, k1, 1)
            Select Case k2
                Case "\"
                    k2 = "\\"
                Case "'"
                    k2 = "\'"
                Case Else

            End Select


            rezultat = rezultat & k2

        Next
        Return rezultat
    End Function
    ''' <summary>
    ''' Reads DataIn as two-hex-digit pairs and XORs pair i with key character (i Mod Len(CodeKey))
    ''' + 1. With a 3-character key, pairs 1, 2 and 3 use key characters 2, 3 and 1.
    ''' </summary>
    Public Function XORDecryption(CodeKey As String, DataIn As String) As String
        Dim Temper1, Temper2 As Integer
        Dim i As Long
        Dim Answer As String

        For i = 1 To Len(DataIn) / 2
            Temper1 = Val("&H" & Mid(DataIn, 2 * i - 1, 2))
            Temper2 = Asc(Mid(CodeKey, i Mod Len(CodeKey) + 1, 1))
            Answer = Answer & Chr(Temper1 Xor Temper2)
        Next
        XORDecryption = Answer

    End Function

    ''' <summary>
    ''' Mirrors XORDecryption: each character code is XORed with the key character chosen by the
    ''' same index rule and written as two hex digits. A result of 5 is padded to "05", which keeps
    ''' the output readable pair by pair.
    ''' </summary>
    Public Function XOREncryption(CodeKey As String, DataIn As String) As String
        Dim i As Long
        Dim Temper1, Temper2, Temper3 As Integer
        Dim Answer As String
        For i = 1 To Len(DataIn)
            Temper1 = Asc(Mid(DataIn, i, 1))
            Temper2 = Asc(Mid(CodeKey, i Mod Len(CodeKey) + 1, 1))
            Temper3 = Temper1 Xor Temper2
            Dim ABC As String = Hex(Temper3)
            If Len(ABC) = 1 Then
                ABC = "0" + ABC
            End If
            Answer = Answer & ABC
        Next
        XOREncryption = Answer

    End Function
    ''' <summary>
    ''' Rearranges dd.mm.yyyy into yyyy-mm-dd by fixed positions, without checking the input.
    ''' </summary>
    Public Function txt_to_date(txt)
        Return Mid(txt, 7, 4) & "-" & Mid(txt, 4, 2) & "-" & Mid(txt, 1, 2)
    End Function

    ''' <summary>
    ''' Rearranges dd.mm.yyyy into mm/dd/yyyy by fixed positions.
    ''' </summary>
    Public Function txt_to_date2(txt)
        Return Mid(txt, 4, 2) & "/" & Mid(txt, 1, 2) & "/" & Mid(txt, 7, 4)
    End Function


    ''' <summary>
    ''' Checks each typed position against a dd.mm.yyyy pattern (day 0-3x with 3 followed only by 0
    ''' or 1, month 0x or 10-12, year starting 1 or 2 then 0, 1 or 9) and cuts the text just before
    ''' the first bad character. After a cut, later positions read as empty and fail, which leaves
    ''' the cut text as it is.
    ''' </summary>
    Public Function txtbox_date(tbox As TextBox, e As System.Windows.Forms.KeyEventArgs)
        Dim n1 As Integer
        Dim w As Boolean
        For n1 = 1 To Len(tbox.Text)
            w = True
            If n1 = 1 Then
                If Mid(tbox.Text, 1, 1) = "0" Or Mid(tbox.Text, 1, 1) = "1" Or Mid(tbox.Text, 1, 1) = "2" Or Mid(tbox.Text, 1, 1) = "3" Then
                Else
                    w = False
                End If
            End If
            If n1 = 2 Then
                If (Mid(tbox.Text, 1, 1) <> "3" And IsNumeric(Mid(tbox.Text, 2, 1)) = True) Then
                ElseIf (Mid(tbox.Text, 1, 1) = "3" And (Mid(tbox.Text, 2, 1) = "0" Or Mid(tbox.Text, 2, 1) = "1")) Then
                Else
                    w = False
                End If
            End If

            If n1 = 3 Then
                If Mid(tbox.Text, 3, 1) = "." Then
                Else
                    w = False
                End If
            End If

            If n1 = 4 Then
                If Mid(tbox.Text, 4, 1) = "0" Or Mid(tbox.Text, 4, 1) = "1" Then
                Else
                    w = False
                End If
            End If

            If n1 = 5 Then
                If (Mid(tbox.Text, 4, 1) = "0" And IsNumeric(Mid(tbox.Text, 5, 1)) = True) Then
                ElseIf (Mid(tbox.Text, 4, 1) = "1" And (Mid(tbox.Text, 5, 1) = "0" Or Mid(tbox.Text, 5, 1) = "1" Or Mid(tbox.Text, 5, 1) = "2")) Then
                Else
                    w = False
                End If
            End If

            If n1 = 6 Then
                If Mid(tbox.Text, 6, 1) = "." Then
                Else
                    w = False
                End If
            End If

            If n1 = 7 Then
                If Mid(tbox.Text, 7, 1) = "1" Or Mid(tbox.Text, 7, 1) = "2" Then
                Else
                    w = False
                End If

            End If

            If n1 = 8 Then
                If Mid(tbox.Text, 8, 1) = "0" Or Mid(tbox.Text, 8, 1) = "1" Or Mid(tbox.Text, 8, 1) = "9" Then
                Else
                    w = False

                End If

            End If

            If n1 = 9 Then
                If IsNumeric(Mid(tbox.Text, 9, 1)) = True Then
                Else
                    w = False

                End If
            End If

            If n1 = 10 Then
                If IsNumeric(Mid(tbox.Text, 10, 1)) = True Then
                Else
                    w = False
                End If
            End If
            If w = True Then
            Else
                If n1 = 1 Then
                    tbox.Text = ""

                Else
                    tbox.Text = Mid(tbox.Text, 1, (n1 - 1))
                    tbox.SelectionStart = tbox.Text.Length
                End If
            End If


        Next
        ' Adds the dot automatically after two or five characters unless the key was Left, Back or
        ' Delete. Typing 1 then 2 gives "12.".
        If (Len(tbox.Text) = 2 Or Len(tbox.Text) = 5) And e.KeyData <> Windows.Forms.Keys.Left And e.KeyData <> Windows.Forms.Keys.Back And e.KeyData <> Windows.Forms.Keys.Delete Then
            tbox.Text = tbox.Text & "."
            tbox.SelectionStart = tbox.Text.Length
        End If
        ' Moves the caret past a dot so the next digit lands after it.
        If tbox.SelectionStart = 2 And e.KeyData <> Windows.Forms.Keys.Left And e.KeyData <> Windows.Forms.Keys.Back And e.KeyData <> Windows.Forms.Keys.Delete Then

            tbox.SelectionStart = 3
        End If

        If tbox.SelectionStart = 5 And e.KeyData <> Windows.Forms.Keys.Left And e.KeyData <> Windows.Forms.Keys.Back And e.KeyData <> Windows.Forms.Keys.Delete Then

            tbox.SelectionStart = 6
        End If
    End Function
    ''' <summary>
    ''' Turns commas into dots and drops Chr(160) entirely, so "1" &amp; Chr(160) &amp; "234,5"
    ''' becomes "1234.5".
    ''' </summary>
    Public Function format_liczby(ccc)
        Dim rezultat As String = ""
        Dim k1 As Short = 0
        Dim k2 As String = ""
        For k1 = 1 To Len(ccc)
            k2 = Mid(ccc, k1, 1)
            Select Case k2
                Case ","
                    k2 = "."
                Case Chr(160)
                    k2 = ""
                Case Else

            End Select


            rezultat = rezultat & k2

        Next
        Return rezultat
    End Function
    ''' <summary>
    ''' Replaces every dot with a comma; no other character changes.
    ''' </summary>
    Public Function kropka_na_przecinek(ccc)
        Dim rezultat As String = ""
        Dim k1 As Short = 0
        Dim k2 As String = ""
        For k1 = 1 To Len(ccc)
            k2 = Mid(ccc, k1, 1)
            Select Case k2
                Case "."
                    k2 = ","
            End Select
            rezultat = rezultat & k2
        Next
        Return rezultat
    End Function
    ''' <summary>
    ''' Replaces every comma with a dot; unlike format_liczby, it leaves Chr(160) in place.
    ''' </summary>
    Public Function przecinek_na_kropka(ccc)
        Dim rezultat As String = ""
        Dim k1 As Short = 0
        Dim k2 As String = ""
        For k1 = 1 To Len(ccc)
            k2 = Mid(ccc, k1, 1)
            Select Case k2
                Case ","
                    k2 = "."
            End Select
            rezultat = rezultat & k2
        Next
        Return rezultat
    End Function
    ''' <summary>
    ''' Copies str character by character and skips each one equal to znak. A znak longer than one
    ''' character never matches.
    ''' </summary>
    Public Function wytnij_znak(str, znak)
        Dim rezultat As String
        For i = 1 To Len(str)
            If Mid(str, i, 1) = znak Then

            Else
                rezultat = rezultat & Mid(str, i, 1)
            End If
        Next
        Return rezultat
    End Function

End Class
