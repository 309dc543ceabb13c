' Builds the opening header of a fiscal printer receipt or invoice from the form's fields and the
' configuration, and sends it with Send_string. A POSNET printer gets tab-separated fields wrapped
' in STX and ETX with Checksum_posnet. Any other printer gets an ESC sequence closed by Checksum
' and ESC backslash. The till number comes from the month's _prawa table through the shared conn
' and myCommand. The two optional advertising lines come from param. dopuszczalne_znaki and
' fiskalna_utf cut text down to what the printer accepts, and fiskalna_utf also fixes its width.
Imports MySql.Data.MySqlClient
Partial Public Class glowna
    ''' <summary>
    ''' Name printed in the headers. Invoice fields pass it through usun_pl, and receipt lines pass
    ''' it through fiskalna_utf and cut it to 17 characters.
    ''' </summary>
    Public nazwisko As String

    ''' <summary>
    ''' par picks the layout: 0 prints only the till line, and any other value adds the document
    ''' number, the first character of par and the name. The result is the string sent, not a return
    ''' value.
    ''' </summary>
    Public Function Header(ByVal par)
        Dim zwrot0, zwrot1, zwrot2, zwrot9, forma_plat, imie, nazwisko_klienta, adres1, termin, c, d As String
        s = ""
        zwrot0 = ComboBox1.Text
        termin = TextBox0.Text

        ' Either advertising line may be empty, and the receipt layout later depends on which of c
        ' and d are set.
        c = param.Read("Strona2", "TekstReklamowyWiersz1", "")
        d = param.Read("Strona2", "TekstReklamowyWiersz2", "")

        ' The table name joins rok and miesiac, so each month has its own table, and the query
        ' runs only on an open connection.
        If conn.State <> ConnectionState.Closed Then
            sql = "select nr_kasy from " + rok + miesiac + "_prawa where id=@id;"
            myCommand.CommandText = sql
            myCommand.Parameters.Clear()
            myCommand.Parameters.AddWithValue("@id", userid)
            M_nr_kasy = Convert.ToString(myCommand.ExecuteScalar)
            myCommand.Parameters.Clear()
        End If
        ' A missing row gives Nothing, which Convert.ToString turns into an empty string, so the
        ' till number falls back to 1.
        If Len(M_nr_kasy) = 0 Then
            M_nr_kasy = "1"
        End If
        ' The type is padded or cut to exactly 3 characters, and the number is right-aligned in 8.
        ' For example, type FV and number 123 give "FV " and "     123", which the POSNET frame
        ' trims to FV-123.
        zwrot1 = Mid(zwrot0 & Space(3), 1, 3)
        zwrot2 = Space(8 - Len(termin)) & termin

        ' A POSNET printer with no [FISK] marker in opis gets only the trinit frame, and the
        ' method stops without the ESC path.
        If Not nalezy("[FISK]", opis.ToUpper) And param.Read("Strona2", "JakaJestNazwaDrukarkiFiskalnej", "") = "POSNET" Then
            s = Chr(2) & "trinit" & vbTab & "bm0" & vbTab & "#"
            s = s + drukarka_fiskalna.Checksum_posnet(s) + Chr(3)
            Send_string(s)
            Exit Function
        End If
        If nalezy("[FISK]", opis.ToUpper) And (param.Read("Strona2", "JakaJestNazwaDrukarkiFiskalnej", "") = "POSNET") Then
            forma_plat = "GOTÓWKA"

            ' Payment code C means card, G means cash, and any other code means transfer.
            Select Case ComboBox2.Text
                Case "C"
                    forma_plat = "KARTA"
                Case "G"
                    forma_plat = "GOTÓWKA"
                Case Else
                    forma_plat = "PRZELEW"
            End Select
            imie = TextBox5.Text
            nazwisko_klienta = TextBox6.Text
            ' With no surname, the address moves into the name line and the address line is left
            ' empty.
            adres1 = TextBox9.Text + IIf(Len(TextBox9.Text) > 0, ",", "") + " " + TextBox7.Text + " " + TextBox8.Text
            If Len(nazwisko_klienta) = 0 Then
                nazwisko_klienta = adres1
                adres1 = ""
            End If
            ' Payment date is the date in TextBox1, read as day from characters 1-2, month from
            ' 4-5 and year from 7-10. It is shifted by the number of days in TextBox2 and printed
            ' as dd.MM.yyyy.
            termin = Format(DateAdd("d", Convert.ToInt16(Me.TextBox2.Text), CDate(Mid(Me.TextBox1.Text, 7, 4) & "-" & Mid(Me.TextBox1.Text, 4, 2) & "-" & Mid(Me.TextBox1.Text, 1, 2))), "dd.MM.yyyy")
            ' Each field is a two-letter tag and its value, separated by tabs. Buyer lines are
            ' separated by CR, and the tax number keeps only digits and hyphens, at most 13 of
            ' them.
            s = Chr(2) + "trfvinit" + vbTab _
                + "nb" + Trim(zwrot1) + "-" + Trim(zwrot2) + vbTab _
                + "na" + usun_pl(imie) + vbCr + usun_pl(nazwisko_klienta) + vbCr + usun_pl(adres1) + vbTab _
                + "ni" + Mid(dopuszczalne_znaki(Me.TextBox11.Text, "0123456789-"), 1, 13) + vbTab _
                + "pd" + termin + vbTab _
                + "pt" + usun_pl(forma_plat) + vbTab _
                + "ss" + usun_pl(nazwisko) + vbTab _
                + "ps1" + vbTab _
                + "#"
            s = s + drukarka_fiskalna.Checksum_posnet(s) + Chr(3)
            Send_string(s)
            Exit Function
        End If
        ' The tax number line is added only when TextBox11 is longer than 9 characters and
        ' SD_NIP.TXT exists in the working directory.
        If par = 0 Then
            If Len(Me.TextBox11.Text) > 9 And IO.File.Exists("SD_NIP.TXT") Then
                s = Chr(27) & "P0;1;0;1$hKASA: " & M_nr_kasy & vbCr & Mid(dopuszczalne_znaki(Me.TextBox11.Text, "0123456789-"), 1, 13) & vbCr
            Else
                s = Chr(27) & "P0;1$hKASA: " & M_nr_kasy & vbCr
            End If
        Else
            zwrot9 = ""
            If conn.State <> ConnectionState.Closed Then
                ' A document type whose description in this month's _slow table contains PROBLEM
                ' gets the plain till-only header.
                sql = "select opis from " + rok + miesiac + "_slow where rd=@rd;"
                myCommand.CommandText = sql
                myCommand.Parameters.Clear()
                myCommand.Parameters.AddWithValue("@rd", Me.ComboBox1.Text)
                zwrot9 = Convert.ToString(myCommand.ExecuteScalar)
                myCommand.Parameters.Clear()
            End If
            If nalezy("PROBLEM", zwrot9) Then
                s = Chr(27) & "P0;1$hKASA: " & M_nr_kasy & vbCr
            Else
                ' With no advertising text, the till line carries the document number, the first
                ' character of par and the name. For example, par 2 prints "-2" and two spaces
                ' before the 17-character name.
                If Len(c + d) < 1 Then
                    If Len(Me.TextBox11.Text) > 9 And IO.File.Exists("SD_NIP.TXT") Then
                        s = Chr(27) & "P0;1;0;1$hKASA: " & M_nr_kasy & vbCr & Mid(dopuszczalne_znaki(Me.TextBox11.Text, "0123456789-"), 1, 13) & vbCr
                    Else
                        s = Chr(27) & "P0;1$hKASA: " & M_nr_kasy & " " & zwrot1 & zwrot2 & "-" & Mid(par, 1, 1) & Space(2) & Mid(fiskalna_utf(nazwisko) + Space(17), 1, 17) & vbCr
                    End If
                End If
                ' The number after P0; is the count of printed lines: 3 with both lines, 2 with
                ' only c, and 3 with only d, where a blank line fills the gap.
                If Len(c) > 0 And Len(d) > 0 Then s = Chr(27) & "P0;3$h" & c & vbCr & d & vbCr & "KASA: " & M_nr_kasy & " " & zwrot1 & zwrot2 & "-" & Mid(par, 1, 1) & Space(2) & Mid(fiskalna_utf(nazwisko) + Space(17), 1, 17) & vbCr
                If Len(c) > 0 And Len(d) < 1 Then s = Chr(27) & "P0;2$h" & c & vbCr & "KASA: " & M_nr_kasy & " " & zwrot1 & zwrot2 & "-" & Mid(par, 1, 1) & Space(2) & Mid(fiskalna_utf(nazwisko) + Space(17), 1, 17) & vbCr
                If Len(c) < 1 And Len(d) > 0 Then s = Chr(27) & "P0;3$h" & d & vbCr & " " & vbCr & "KASA: " & M_nr_kasy & " " & zwrot1 & zwrot2 & "-" & Mid(par, 1, 1) & Space(2) & Mid(fiskalna_utf(nazwisko) + Space(17), 1, 17) & vbCr
            End If

            ' For [FISK] documents, this invoice sequence replaces any header built above. The
            ' address is cut to 44 characters, and zwrot9 is cleared, so its line prints empty.
            If nalezy("[FISK]", opis.ToUpper) Then
                zwrot9 = ""
                forma_plat = "GOTÓWKA"
                Select Case ComboBox2.Text
                    Case "C"
                        forma_plat = "KARTA"
                    Case "G"
                        forma_plat = "GOTÓWKA"
                    Case Else
                        forma_plat = "PRZELEW"
                End Select
                imie = TextBox5.Text
                nazwisko_klienta = TextBox6.Text
                adres1 = TextBox9.Text + IIf(Len(TextBox9.Text) > 0, ",", "") + " " + TextBox7.Text + " " + TextBox8.Text
                If Len(nazwisko_klienta) = 0 Then
                    nazwisko_klienta = adres1
                    adres1 = ""
                End If
                termin = Format(DateAdd("d", Convert.ToInt16(Me.TextBox2.Text), CDate(Mid(Me.TextBox1.Text, 7, 4) & "-" & Mid(Me.TextBox1.Text, 4, 2) & "-" & Mid(Me.TextBox1.Text, 1, 2))), "dd.MM.yyyy")


                s = Chr(27) + "P3;3;1;0;0;0;0;0;0;0$h" + usun_pl(Trim(zwrot1)) + "-" + Trim(zwrot2) + vbCr + _
                        usun_pl(imie) + vbCr + _
                        usun_pl(nazwisko_klienta) + vbCr + _
                        Mid(adres1, 1, 44) + vbCr + _
                        Mid(dopuszczalne_znaki(Me.TextBox11.Text, "0123456789-"), 1, 13) + vbCr + _
                        termin + vbCr + _
                        usun_pl(forma_plat) + vbCr + _
                        usun_pl(zwrot9) + vbCr + _
                        usun_pl(nazwisko) + vbCr + vbCr
            End If
        End If
        ' Both ESC paths end here: the checksum covers the whole sequence, and ESC backslash
        ' closes it.
        s = s + drukarka_fiskalna.Checksum(s) + Chr(27) + "\"
        Send_string(s)
    End Function

    ''' <summary>
    ''' Keeps, in their order, the characters of ccc that nalezy matches against maska, and drops
    ''' the rest.
    ''' </summary>
    Public Function dopuszczalne_znaki(ByVal ccc, ByVal maska)
        Dim i As Integer
        Dim temp0 As String
        Dim s0 As String
        dopuszczalne_znaki = ""
        s0 = ""
        temp0 = ""

        For i = 1 To Len(ccc)
            temp0 = Mid(ccc, i, 1)
            If nalezy(temp0, maska) Then s0 = s0 & temp0
        Next i

        dopuszczalne_znaki = s0
    End Function
    ''' <summary>
    ''' Polish letters lose their diacritics, a slash becomes x, and characters outside the listed
    ''' letters, digits and punctuation are dropped.
    ''' </summary>
    Public Function fiskalna_utf(ByVal ccc)
        Dim j As Int16 = 0
        Dim s1 As String = ""
        Dim t As String = ""
        For j = 1 To Len(ccc)
            t = Mid(ccc, j, 1)
            Select Case t
                Case "Ą" : t = "A"
                Case "ą" : t = "a"
                Case "Ć" : t = "C"
                Case "ć" : t = "c"
                Case "Ę" : t = "E"
                Case "ę" : t = "e"
                Case "Ł" : t = "L"
                Case "ł" : t = "l"
                Case "Ń" : t = "N"
                Case "ń" : t = "n"
                Case "Ó" : t = "O"
                Case "ó" : t = "o"
                Case "Ś" : t = "S"
                Case "ś" : t = "s"
                Case "Ż" : t = "Z"
                Case "ż" : t = "z"
                Case "Ź" : t = "Z"
                Case "ź" : t = "z"
                Case "/" : t = "x"
            End Select
            If nalezy(t, "1234567890QWERTYUIOPASDFGHJKLZXCVBNMqwertyuiopasdfghjklzxcvbnm.,-+*();:<>$%! ") Then s1 = s1 & t
            ' When the configured printer name contains a dot, setting j to the length ends the
            ' loop after the first character. A space there pads the result to the input length,
            ' and an empty result becomes a row of dots.
            If nalezy(".", param.Read("Strona2", "JakaJestNazwaDrukarkiFiskalnej", "")) Then
                If t = " " Then s1 = s1 & Space(Len(ccc) - Len(s1))
                If s1 = "" Then s1 = replicate(".", Len(ccc))
                j = Len(ccc)
            End If
        Next

        fiskalna_utf = RTrim(s1)

        ' Document type FE gets an opening parenthesis before the name.
        If ComboBox1.SelectedItem = "FE" Then fiskalna_utf = "(" + fiskalna_utf

        ' Over 26 characters, the text is cut to 26 after removing leading spaces, but only when
        ' the printer name contains W. Otherwise s1 is padded with spaces to 26; for example, a
        ' 20-character name gets 6 spaces.
        If Len(fiskalna_utf) > 26 Then
            If nalezy("W", param.Read("Strona2", "JakaJestNazwaDrukarkiFiskalnej", "")) Then
                fiskalna_utf = LTrim(fiskalna_utf)
                fiskalna_utf = Mid(fiskalna_utf, 1, 26)
            Else
                fiskalna_utf = s1
            End If
        Else
            fiskalna_utf = s1 & Space(26 - Len(s1))
        End If

    End Function

End Class
