' Builds fiscal-printer command strings and passes each one to Send_string to close a sale, drive
' the display, cancel a receipt, send the Bledy command or poll status. Two frame styles appear.
' POSNET frames are Chr(2), a command, tab-separated fields, "#", the Checksum_posnet result and
' Chr(3). The other frames open with ESC P and end with the Checksum result and ESC \. Which path
' runs depends on whether opis contains "[FISK]", the configured printer name, the sd_nrd/posnet
' marker files in the working directory, and ComboBox2. Every method builds its frame in the
' shared field s, so each call overwrites the previous frame.
Imports System
Imports System.IO
Imports System.IO.Ports
Imports MySql.Data.MySqlClient
Partial Public Class glowna
    Public Function zatwierdz(ByVal DF_wplata, ByVal DF_total)
        Dim tekst As String = ""
        Dim dlugosc As Short = 0
        Dim D_nazwa, D_reszta, firma_nazwa As String
        D_nazwa = ComboBox1.Text
        D_reszta = TextBox0.Text

        firma_nazwa = Me.firma_nazwa

        ' When the connection is closed, the name stored on the form is used instead of the
        ' database value. The DORSAREN/DALRINEX check further down depends on this name.
        If conn.State <> ConnectionState.Closed Then
            sql = "select concat(nodb,nodb1,nodb2) from firma ;"
            myCommand.CommandText = sql
            firma_nazwa = Convert.ToString(myCommand.ExecuteScalar)
        End If

        ' The POSNET branch is used only when opis lacks "[FISK]" and the Strona2 setting is
        ' exactly "POSNET". Amounts are sent in hundredths with no decimals, so a total of 12.34
        ' becomes "wa1234".
        If Not (nalezy("[FISK]", opis.ToUpper)) And param.Read("Strona2", "JakaJestNazwaDrukarkiFiskalnej", "") = "POSNET" Then

            ' ComboBox2 values other than G/B send one payment line for the total. G/B send either
            ' the exact total, or the tendered amount plus a second "re1" line holding the
            ' difference.
            If ComboBox2.Text <> "G" And ComboBox2.Text <> "B" Then
                s = Chr(2) + "trpayment" + vbTab + "ty2" + vbTab + "wa" + Format(DF_total * 100, "0") + vbTab + "re0" + vbTab + "#"
                s = s + drukarka_fiskalna.Checksum_posnet(s) + Chr(3)
                Send_string(s)
                ' One "feN" field is appended for each sd_nrd marker file that exists, so if both
                ' files are present it appears twice.
                s = Chr(2) + "trend" + vbTab + "to" + Format(DF_total * 100, "0") + vbTab + "fp" + Format(DF_total * 100, "0") + vbTab + IIf(File.Exists("sd_nrd.dll") = True, "feN" + vbTab, "") + IIf(File.Exists("sd_nrd.txt") = True, "feN" + vbTab, "") + "#"
                s = s + drukarka_fiskalna.Checksum_posnet(s) + Chr(3)
                Send_string(s)
            ElseIf DF_wplata - DF_total <> 0 Then
                s = Chr(2) + "trpayment" + vbTab + "ty0" + vbTab + "wa" + Format(DF_wplata * 100, "0") + vbTab + "re0" + vbTab + "#"
                s = s + drukarka_fiskalna.Checksum_posnet(s) + Chr(3)
                Send_string(s)
                ' With 50.00 paid on a 42.50 total, this line carries wa750 and the trend line
                ' carries re750 and fp5000.
                s = Chr(2) + "trpayment" + vbTab + "ty0" + vbTab + "wa" + Format((DF_wplata - DF_total) * 100, "0") + vbTab + "re1" + vbTab + "#"
                s = s + drukarka_fiskalna.Checksum_posnet(s) + Chr(3)
                Send_string(s)
                s = Chr(2) + "trend" + vbTab + "to" + Format(DF_total * 100, "0") + vbTab + "re" + Format((DF_wplata - DF_total) * 100, "0") + vbTab + "fp" + Format(DF_wplata * 100, "0") + vbTab + IIf(File.Exists("sd_nrd.dll") = True, "feN" + vbTab, "") + IIf(File.Exists("sd_nrd.txt") = True, "feN" + vbTab, "") + "#"
                s = s + drukarka_fiskalna.Checksum_posnet(s) + Chr(3)
                Send_string(s)
            Else
                s = Chr(2) + "trpayment" + vbTab + "ty0" + vbTab + "wa" + Format(DF_total * 100, "0") + vbTab + "re0" + vbTab + "#"
                s = s + drukarka_fiskalna.Checksum_posnet(s) + Chr(3)
                Send_string(s)
                s = Chr(2) + "trend" + vbTab + "to" + Format(DF_total * 100, "0") + vbTab + "fp" + Format(DF_total * 100, "0") + vbTab + IIf(File.Exists("sd_nrd.dll") = True, "feN" + vbTab, "") + IIf(File.Exists("sd_nrd.txt") = True, "feN" + vbTab, "") + "#"
                s = s + drukarka_fiskalna.Checksum_posnet(s) + Chr(3)
                Send_string(s)
            End If

            If File.Exists("sd_nrd.dll") = True Or File.Exists("sd_nrd.txt") = True Then
                ' Prints the combo text and the text-box text joined by "-", for example
                ' "ABC-123", before trftrend closes the block.
                s = Chr(2) + "trftrln" + vbTab + "id" + "0" + vbTab + "na" + Trim(D_nazwa) + "-" + Trim(D_reszta) + vbTab + "#"
                s = s + drukarka_fiskalna.Checksum_posnet(s) + Chr(3)
                Send_string(s)
                s = Chr(2) + "trftrend" + vbTab + "#"
                s = s + drukarka_fiskalna.Checksum_posnet(s) + Chr(3)
                Send_string(s)
            End If

        ElseIf (nalezy("[FISK]", opis.ToUpper)) And param.Read("Strona2", "JakaJestNazwaDrukarkiFiskalnej", "") = "POSNET" Then
            ' When opis contains "[FISK]", only the closing trend line with the total is sent and
            ' no payment lines are sent.
            s = Chr(2) + "trend" + vbTab + "to" + Format(DF_total * 100, "0") + vbTab + "#"
            s = s + drukarka_fiskalna.Checksum_posnet(s) + Chr(3)
            Send_string(s)
        Else
            ' With an sd_nrd marker and no "[FISK]", the work is handed to ppzatwierdz when a
            ' posnet marker exists, except when ComboBox2 is "C". With no posnet marker it goes to
            ' zzzatwierdz. The "C" case falls through to the frames below.
            If Not (nalezy("[FISK]", opis.ToUpper)) And (File.Exists("sd_nrd.dll") Or File.Exists("sd_nrd.txt")) Then
                If File.Exists("posnet.dll") Or File.Exists("posnet.txt") Then
                    If ComboBox2.Text <> "C" Then
                        ppzatwierdz(DF_wplata, DF_total, 0)
                        Exit Function
                    End If
                Else
                    zzzatwierdz(DF_wplata, DF_total, 0)
                    Exit Function
                End If
            End If
            ' The company name comes from the query above when the connection is open, otherwise
            ' from the form field. A match selects a fixed header with no register or user data.
            If (nalezy("DORSAREN", firma_nazwa.ToUpper) Or nalezy("DALRINEX", firma_nazwa.ToUpper)) Then
                s = Chr(27) + "P" + "1" + ";" + "0" + "$" + "e" + "0" + "1" + "A" + vbCr
            ElseIf File.Exists("sd_nrd.dll") = True Or File.Exists("sd_nrd.txt") = True Then
                tekst = RTrim(D_nazwa) + LTrim(D_reszta)
                dlugosc = Len(RTrim(D_nazwa) + LTrim(D_reszta))
                ' The case is chosen on the combined length minus one. Lengths 1–6 get M_nr_kasy
                ' and userid prefixed, length 7 gets only M_nr_kasy, and length 8 gets the text
                ' alone. Length 0 or 9 and above falls to Case Else and keeps only the text-box
                ' part. For example, "AB" plus "1234" has length 6, which hits Case 0 To 5.
                Select Case dlugosc - 1
                    Case 0 To 5
                        s = Chr(27) + "P" + "1" + "$" + "e" + M_nr_kasy + userid + RTrim(D_nazwa) + LTrim(D_reszta) + vbCr
                    Case 6
                        s = Chr(27) + "P" + "1" + "$" + "e" + M_nr_kasy + RTrim(D_nazwa) + LTrim(D_reszta) + vbCr
                    Case 7
                        s = Chr(27) + "P" + "1" + "$" + "e" + RTrim(D_nazwa) + LTrim(D_reszta) + vbCr
                    Case Else
                        s = Chr(27) + "P" + "1" + "$" + "e" + LTrim(D_reszta) + vbCr
                        tekst = LTrim(D_reszta)
                End Select
                If ComboBox2.Text <> "G" And ComboBox2.Text <> "B" Then
                    ' This "x" frame replaces the header built above. It prints tekst after nine
                    ' carriage returns, followed by the total twice among zero fields. This is the
                    ' only path that assigns a return value; the other paths return Nothing.
                    s = Chr(27) + "P" + "0;0;0;0;0;1;0;0;0;0;0" + "$" + "x" + tekst + vbCr + vbCr + vbCr + vbCr + vbCr + vbCr
                    s = s + vbCr + vbCr + vbCr
                    s = s + przecinek_na_kropka(Format(DF_total, "0.00")) + "/"
                    s = s + "0" + "/" + "0" + "/"
                    s = s + przecinek_na_kropka(Format(DF_total, "0.00")) + "/"
                    s = s + "0" + "/" + "0" + "/" + "0" + "/" + "0" + "/" + "0" + "/"
                    s = s + drukarka_fiskalna.Checksum(s) + Chr(27) + "\"
                    Send_string(s)
                    zatwierdz = False
                    Exit Function
                End If
            Else
                s = Chr(27) + "P" + "1" + ";" + "0" + ";" + "0" + "$" + "e" + M_nr_kasy + " " + userid + vbCr
            End If
            ' Each amount is right-aligned in a 10-character field, so 5.50 is preceded by six
            ' spaces.
            s = s + Space(10 - Len(przecinek_na_kropka(Format(DF_wplata, "0.00")))) + przecinek_na_kropka(Format(DF_wplata, "0.00")) + "/"
            s = s + Space(10 - Len(przecinek_na_kropka(Format(DF_total, "0.00")))) + przecinek_na_kropka(Format(DF_total, "0.00")) + "/"
            s = s + drukarka_fiskalna.Checksum(s) + Chr(27) + "\"
            Send_string(s)
        End If

    End Function
    Public Function zatwierdz_kaucje_delioe(ByVal DF_wplata, ByVal DF_total, ByVal DF_reszta)
        Dim tekst As String = ""
        Dim pozycje As Boolean
        Dim D_nazwa, D_reszta As String
        D_nazwa = ComboBox1.Text
        D_reszta = TextBox0.Text
        tekst = RTrim(D_nazwa) + LTrim(D_reszta)
        pozycje = True
        ' pozycje stays True only for "G". It selects the flag pattern and moves one extra "0/"
        ' field from before the grand total to after the following zeros.
        If ComboBox2.Text <> "G" Then
            pozycje = False
        End If
        ' Positive payments and all others use different flag patterns and field layouts. A zero
        ' payment therefore takes the second layout and prints 0.00.
        If DF_wplata > 0 Then
            s = Chr(27) + "P" + "0;0;0;0;" + IIf(pozycje, "1;0", "0;1") + ";0;0;1;0;0" + "$" + "x" + tekst + vbCr + vbCr + vbCr + vbCr + vbCr + vbCr

            s = s + vbCr + vbCr + vbCr
            s = s + przecinek_na_kropka(Format(DF_total, "0.00")) + "/" + "0" + "/" + IIf(pozycje, "", "0/")
            ' The second amount is total + payment + change. For example, 10 + 2 + 0.5 prints as
            ' 12.50.
            s = s + przecinek_na_kropka(Format(DF_total + DF_wplata + DF_reszta, "0.00")) + "/"
            s = s + "0" + "/" + "0" + "/" + IIf(pozycje, "0/", "")
            s = s + przecinek_na_kropka(Format(DF_wplata, "0.00")) + "/"
            s = s + "0" + "/" + "0" + "/"
            s = s + drukarka_fiskalna.Checksum(s) + Chr(27) + "\"
            Send_string(s)
        Else
            s = Chr(27) + "P" + "0;0;0;0;" + IIf(pozycje, "1;0", "0;1") + ";0;0;0;1;0" + "$" + "x" + tekst + vbCr + vbCr + vbCr + vbCr + vbCr + vbCr
            s = s + vbCr + vbCr + vbCr
            s = s + przecinek_na_kropka(Format(DF_total, "0.00")) + "/" + "0" + "/" + IIf(pozycje, "", "0/")
            s = s + przecinek_na_kropka(Format(DF_total + DF_wplata + DF_reszta, "0.00")) + "/"
            s = s + "0" + "/" + "0" + "/" + "0" + "/" + IIf(pozycje, "0/", "")
            ' The payment is negated, so a payment of -3 prints as 3.00.
            s = s + przecinek_na_kropka(Format(-DF_wplata, "0.00")) + "/"
            s = s + "0" + "/"
            s = s + drukarka_fiskalna.Checksum(s) + Chr(27) + "\"
            Send_string(s)
        End If

    End Function
    Public Function Wyswietl(ByVal tryb, ByVal napis)
        ' If either argument is empty, the display text is cleared.
        If Len(tryb) > 0 And Len(napis) > 0 Then
        Else
            napis = ""
        End If
        ' A "4$d" frame is always sent before the mode frame.
        s = Chr(27) + "P" + "4" + "$" + "d" + Chr(27) + "\"
        Send_string(s)
        If tryb = 1 Then
            s = Chr(27) + "P" + "1" + "$" + "d" + Chr(27) + "\"
        Else
            ' Only the first character of tryb is used as the mode, and it is followed by a form
            ' feed and the trimmed text.
            s = Chr(27) + "P" + Mid(tryb, 1, 1) + "$" + "d" + vbFormFeed + Trim(napis) + Chr(27) + "\"
        End If
        Send_string(s)
    End Function
    Public Function Anuluj_Par()
        s = Chr(27) + "P" + "0" + "$" + "e"
        s = s + drukarka_fiskalna.Checksum(s) + Chr(27) + "\"
        Send_string(s)
    End Function
    Public Function Bledy(ByVal par)
        ' Only the first character of par goes into the frame.
        s = Chr(27) + "P" + Mid(par, 1, 1) + "#" + "e"
        s = s + drukarka_fiskalna.Checksum(s) + Chr(27) + "\"
        Send_string(s)
    End Function
    Public Function Status()
        ' This single ENQ byte is sent with no checksum and no ESC framing.
        s = Chr(5)
        Send_string(s)
    End Function
End Class
