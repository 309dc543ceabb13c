' Builds and sends fiscal-printer command strings for a sale on the form: one item line per call
' to DF_wiersz, then a closing sequence from ppzatwierdz or zzzatwierdz. Item names are reduced to
' a fixed character set, then padded or cut to a width. That width depends on the
' JakWysylacDoDrukarki layout and the configured printer name. Two framings are produced. When the
' printer name is exactly "POSNET", the item line is an STX/tab/ETX frame; otherwise every frame
' is an ESC P ... ESC \ sequence whose fields are separated by CR and "/". Every frame gets a
' checksum from drukarka_fiskalna before Send_string transmits it.
Imports System.IO
Imports System.IO.Ports
Imports MySql.Data.MySqlClient
Partial Public Class glowna
    ''' <summary>
    ''' Cash register number, trimmed and sent as the first text field of both closing sequences.
    ''' </summary>
    Public M_nr_kasy As String

    ''' <summary>
    ''' Item-line layout selector read by DF_wiersz: "1" name only, "2" name plus PTU rate, "3" a
    ''' "[rate index] " prefix; any other value leaves the name as filtered.
    ''' </summary>
    Public JakWysylacDoDrukarki As String

    ''' <summary>
    ''' Returns no value; its effect is the frame sent to the printer. DF_lp is the 1-based item
    ''' number and also picks the grid row used for the unit-price lookup.
    ''' </summary>
    Public Function DF_wiersz(ByVal DF_lp, ByVal DF_nazwa, ByVal DF_ilosc, ByVal DF_ptu, ByVal DF_cena, ByVal DF_brutto)

        Dim s2 As String = " "
        Dim s4 As String = "" 'string.empty ; problem z compatible

        Dim x As String = " "

        Dim s0 As String
        s0 = DF_nazwa
        Dim i As Int16 = 1
        ' Transliterates Polish diacritics to ASCII and "/" to "x", then keeps only characters in
        ' the allowed list, so anything else is dropped rather than replaced.
        Do While i <= Len(s0)
            x = Mid(s0, i, 1)
            Select Case x
                Case "Ą" : x = "A"
                Case "ą" : x = "a"
                Case "Ć" : x = "C"
                Case "ć" : x = "c"
                Case "Ę" : x = "E"
                Case "ę" : x = "e"
                Case "Ł" : x = "L"
                Case "ł" : x = "l"
                Case "Ń" : x = "N"
                Case "ń" : x = "n"
                Case "Ó" : x = "O"
                Case "ó" : x = "o"
                Case "Ś" : x = "S"
                Case "ś" : x = "s"
                Case "Ż" : x = "Z"
                Case "ż" : x = "z"
                Case "Ź" : x = "Z"
                Case "ź" : x = "z"
                Case "/" : x = "x"
            End Select
            If nalezy(x, "1234567890QWERTYUIOPASDFGHJKLZXCVBNMqwertyuiopasdfghjklzxcvbnm.,-+*();:<>$%! ") Then s4 = s4 + x
            ' With a dot in the printer name, this block sets i to the end, so the loop stops
            ' after its first pass. s4 is padded with spaces to the name's length when that
            ' character was a space, or filled with dots when it was filtered out.
            If nalezy(".", param.Read("Strona2", "JakaJestNazwaDrukarkiFiskalnej", "")) Then
                If x = " " Then s4 = s4 + Space(Len(s0) - Len(s4))
                If s4 = "" Then s4 = replicate(".", Len(s0))

                i = Len(s0)

            End If
            i = i + 1
        Loop
        s0 = RTrim(s4)
        If ComboBox1.Text = "FE" Then s0 = "(" & s0
        ' Long names: with "W" in the printer name the trimmed name is cut to 22 columns in total;
        ' otherwise the untrimmed s4, without the "(" prefix, is fitted to 30 columns. Example:
        ' layout 3 with a one-character rate index gives "[1] " plus 18 name characters.
        If Len(s0) > 22 Then

            If nalezy("W", param.Read("Strona2", "JakaJestNazwaDrukarkiFiskalnej", "")) Then
                s0 = LTrim(s0)
                If JakWysylacDoDrukarki = "1" Then
                    s0 = Mid(s0, 1, 22)
                End If
                If JakWysylacDoDrukarki = "2" Then
                    s0 = Mid(s0, 1, 20) + " " + DF_ptu
                End If
                If JakWysylacDoDrukarki = "3" Then
                    Dim j As String = ptu_to_int(DF_ptu)
                    s0 = "[" & j & "]" & " " & Mid(s0, 1, 19 - Len(j))
                End If
            Else
                s0 = s4
                If JakWysylacDoDrukarki = "1" Then
                    s0 = Mid(s0 & Space(10), 1, 30)
                End If
                If JakWysylacDoDrukarki = "2" Then
                    s0 = Mid(s0 & Space(10), 1, 28) + " " + DF_ptu
                End If
                If JakWysylacDoDrukarki = "3" Then
                    Dim j As String = ptu_to_int(DF_ptu)
                    s0 = "[" & j & "]" & " " & Mid(s0 & Space(10), 1, 27 - Len(j))
                End If
            End If

        Else
            s0 = s4
            If JakWysylacDoDrukarki = "1" Then
                ' Names of at most 22 chars plus 30 spaces always reach 30, so Mid returns exactly
                ' 30 chars in layout 1.
                s0 = Mid(s0 & Space(30), 1, 30)
            End If
            If JakWysylacDoDrukarki = "2" Then
                s0 = Mid(s0 & Space(30), 1, 28) + " " + DF_ptu
            End If
            If JakWysylacDoDrukarki = "3" Then
                Dim j As String = ptu_to_int(DF_ptu)
                s0 = "[" & j & "]" & " " & Mid(s0 & Space(30), 1, 27 - Len(j))
            End If
        End If
        DF_nazwa = s0
        sql = "select nodb from firma ;"
        myCommand.CommandText = sql
        If nalezy("SOLIDUS", firma_nazwa) Then
            s0 = ""
            Dim prz As Double = 0
            Dim jm As String = ""
            If Not (conn.State = ConnectionState.Closed) Then
                ' The stock table name comes from the current year and month; mag and indeks are
                ' read from grid columns 0 and 1 of row DF_lp - 1.
                sql = "select tow_gram,tow_jm from " & rok & miesiac & "_as where mag=@mag and indeks=@indeks ;"
                myCommand.CommandText = sql
                myCommand.Parameters.Clear()
                myCommand.Parameters.AddWithValue("@mag", format_utf(DataGridView1.Rows(DF_lp - 1).Cells(0).Value))
                myCommand.Parameters.AddWithValue("@indeks", format_utf(DataGridView1.Rows(DF_lp - 1).Cells(1).Value))

                myReader = myCommand.ExecuteReader()

                If myReader.Read() Then
                    prz = Convert.ToDouble(myReader.GetValue(myReader.GetOrdinal("tow_gram")))
                    jm = Convert.ToString(myReader.GetValue(myReader.GetOrdinal("tow_jm")))
                End If
                myReader.Close()
                myCommand.Parameters.Clear()
            End If

            ' prz stays 0 when the connection is closed or no stock row matches, so no unit price
            ' is added.
            If prz > 0 And DF_cena > 0 Then

                ' Price per unit of weight, e.g. price 5.00 with tow_gram 0.5 gives "10.00 ZL/"
                ' followed by tow_jm.
                s0 = Format(DF_cena / prz, "0.00") & " ZL/" & jm

                If Len(DF_nazwa + " " + s0) <= Len(DF_nazwa) Then
                    s0 = RTrim(DF_nazwa) & " " & s0
                    DF_nazwa = s0 & Space(Len(DF_nazwa) - Len(s0))
                Else
                    ' Keeps the name's width: the name is cut so a space and the unit price fit at
                    ' its end. Example: a 30-character name and an 11-character price text keep 18
                    ' name characters.
                    DF_nazwa = Mid(DF_nazwa, 1, Len(DF_nazwa) - Len(s0) - 1) & " " & s0
                End If

            End If
        End If


        If param.Read("Strona2", "JakaJestNazwaDrukarkiFiskalnej", "") = "POSNET" Then

            ' Price is sent in hundredths with no decimals (12.34 becomes "1234"), quantity with
            ' three decimals; the tab-separated fields end with "#" before the checksum and ETX.
            s2 = Chr(2) + "trline" + vbTab + "na" + DF_nazwa + vbTab + "vt" + DF_ptu + vbTab + "pr" + Format(DF_cena * 100, "0") + vbTab + "il" + kropka_na_przecinek(Format(DF_ilosc, "0.000")) + vbTab + "#"

            s2 = s2 + drukarka_fiskalna.Checksum_posnet(s2) + Chr(3)

            Send_string(s2)

        Else

            s2 = Chr(27) + "P" + Convert.ToString(DF_lp) + "$l" + DF_nazwa + vbCr

            ' Quantity is right-aligned in 11 columns: whole numbers are printed without decimals
            ' (3 becomes ten spaces and "3"), others with three or two decimals depending on
            ' WPoluIloscDziesietne.
            s2 = s2 + IIf(DF_ilosc = Convert.ToInt16(DF_ilosc), Space(11 - Len(Convert.ToString(Convert.ToInt16(DF_ilosc)))) & Convert.ToString(Convert.ToInt16(DF_ilosc)), IIf(param.Read("Strona1", "WPoluIloscDziesietne", "") = "3", Space(11 - Len(format_liczby(Format(DF_ilosc, "0.000")))) + format_liczby(Format(DF_ilosc, "0.000")), Space(11 - Len(format_liczby(Format(DF_ilosc, "0.00")))) + format_liczby(Format(DF_ilosc, "0.00"))))

            s2 = s2 + vbCr + DF_ptu + "/"
            ' Unit price is right-aligned in 10 columns; the gross value follows unpadded.
            s2 = s2 + Space(10 - Len(format_liczby(Format(DF_cena, "0.00")))) + format_liczby(Format(DF_cena, "0.00")) + "/"
            s2 = s2 + format_liczby(Format(DF_brutto, "0.00")) + "/"
            s2 = s2 + drukarka_fiskalna.Checksum(s2) + Chr(27) + "\"

            Send_string(s2)


        End If
    End Function

    ''' <summary>
    ''' Closes the receipt with a fixed parameter set and the Z1-Z2 text line, then sends a second
    ''' "$z" command. The SerialPort is only constructed here, with 9600 baud, 8 data bits, no
    ''' parity and one stop bit.
    ''' </summary>
    Public Function ppzatwierdz(ByVal DF_wplata, ByVal DF_total, ByVal DF_rabat)

        port = New SerialPort(comport, 9600, Parity.None, 8, StopBits.One)
        Dim kasjer As String
        Dim Z1 As String = ComboBox1.Text
        Dim Z2 As String = TextBox0.Text
        kasjer = userid

        s = Chr(27) + "P0;3;0;0;3;0;0;1;0;0;1;0" + "$y"
        s = s & Trim(M_nr_kasy) & vbCr + kasjer + vbCr & RTrim(Z1) & "-" & LTrim(Z2) & vbCr

        ' Amount due is total minus discount, e.g. 100 and 10 give 90.00; the fields that follow
        ' are sent as zero except the payment.
        s = s & Trim(przecinek_na_kropka(Format(DF_total - DF_rabat, "0.00"))) & "/"
        s = s & "0" & "/"
        s = s & LTrim(przecinek_na_kropka(Format(0, "0.00"))) & "/"

        s = s & LTrim(przecinek_na_kropka(Format(DF_wplata, "0.00"))) & "/"
        s = s & LTrim(przecinek_na_kropka(Format(0, "0.00"))) & "/"

        s = s + drukarka_fiskalna.Checksum(s) + Chr(27) + "\"

        Send_string(s)
        s = Chr(27) & "P28;0" & "$z"
        s = s + drukarka_fiskalna.Checksum(s) + Chr(27) + "\"
        Send_string(s)


    End Function

    ''' <summary>
    ''' Closes the receipt; ComboBox2 "G" selects the parameter set that reports payment and change,
    ''' while any other value adds a "platnicza" line and sends the payment in a different field.
    ''' </summary>
    Public Function zzzatwierdz(ByVal DF_wplata, ByVal DF_total, ByVal DF_rabat)

        Dim kasjer As String
        Dim Z1 As String = ComboBox1.Text
        Dim Z2 As String = TextBox0.Text
        Dim Z3 As String = ComboBox2.Text
        kasjer = userid
        If Z3 = "G" Then
            s = Chr(27) + "P0;0;1;0;3;0;0;1;0;1;1;0;" + "$y"
        Else
            s = Chr(27) + "P0;0;1;0;3;0;0;1;1;0;0;1;" + "$y"
        End If
        ' The Z1-Z2 line is left empty when POSNET.DLL or POSNET.TXT exists in the working
        ' directory, but its CR is still sent.
        s = s + Trim(M_nr_kasy) + vbCr + kasjer + vbCr + IIf(File.Exists("POSNET.DLL") Or File.Exists("POSNET.TXT"), "", RTrim(Z1) & "-" & LTrim(Z2)) + vbCr
        s = s + IIf(Z3 = "G", "", "platnicza" & vbCr)
        s = s & Trim(przecinek_na_kropka(Format(DF_total - DF_rabat, "0.00"))) & "/"
        s = s & "0" & "/"
        s = s & Trim(przecinek_na_kropka(Format(0, "0.00"))) & "/"
        If Z3 = "G" Then
            s = s & LTrim(przecinek_na_kropka(Format(DF_wplata, "0.00"))) & "/"
            ' Change is the overpayment, e.g. a payment of 100 against 90 due sends 10.00; an
            ' exact or short payment sends 0.
            If DF_wplata - (DF_total - DF_rabat) > 0 Then
                s = s & Trim(przecinek_na_kropka(Format(DF_wplata - (DF_total - DF_rabat), "0.00"))) & "/" & "0" & "/"
            Else
                s = s & "0" & "/" & "0" & "/"
            End If
        Else
            s = s & LTrim(przecinek_na_kropka(Format(0, "0.00"))) & "/"
            s = s & LTrim(przecinek_na_kropka(Format(DF_wplata, "0.00"))) & "/"
            s = s & LTrim(przecinek_na_kropka(Format(0, "0.00"))) & "/"
        End If


        ' Both branches end with two further zero fields before the checksum.
        s = s & "0" & "/" & "0" & "/"
        s = s + drukarka_fiskalna.Checksum(s) + Chr(27) + "\"

        Send_string(s)


    End Function

End Class
