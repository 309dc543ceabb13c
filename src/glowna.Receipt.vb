Imports WindowsApplication1.Helper
Imports MySql.Data.MySqlClient

Partial Public Class glowna
    Function nalezy(ByVal co, ByVal gdzie) '= sprawdznie, czy wyraz "Co" występuje gdziekolwiek w stringu "gdzie"
        Dim i As Integer
        For i = 1 To Len(gdzie) - Len(co) + 1
            If co = Mid(gdzie, i, Len(co)) Then
                Return True
            End If
        Next i
        Return False
    End Function
    Dim comport As String
    Dim s As String





    Function rs_init()

        '-------------PARAMETRY INICJALIZACYJNE-------------------------------------  
        comport = param.Read("Rozne", "Comport", "")
        If Len(comport) = 0 Then
            comport = "COM1"
        End If


        port = New System.IO.Ports.SerialPort(comport, 9600, System.IO.Ports.Parity.None, 8, System.IO.Ports.StopBits.One)


    End Function


    ''' <summary>
    ''' Prints the document held on the form: the header, one line per grid row, then the closing and
    ''' the payment of M_wplata against the sum of the line values.
    ''' </summary>
    Function Zalatw_paragon()
        Dim suma As Double = 0
        Header(1)
        For r As Integer = 0 To DataGridView1.RowCount - 1
            Dim wiersz As DataGridViewRow = DataGridView1.Rows(r)
            Dim wartosc As Double = Convert.ToDouble(wiersz.Cells(6).Value)
            DF_wiersz(r + 1, wiersz.Cells(2).Value, Convert.ToDouble(wiersz.Cells(3).Value), Fun_ptu(wiersz.Cells("podatek0").Value), Convert.ToDouble(wiersz.Cells(4).Value), wartosc)
            suma = suma + wartosc
        Next
        zatwierdz(M_wplata, suma)
    End Function

    Function Zalatw_paragon_posnet()

        '------------------wystawiania Paragonu-----------------------
        'Otwarcie paragonu; rejestracja sprzedaży; zakończenie paragonu
        s = Chr(2) + "trinit" + vbTab + "bm0" + vbTab + "#"
        s = s + drukarka_fiskalna.Checksum_posnet(s) + Chr(3)
        'nb-nr paragonu
        'na-nazwa sklepu
        'ni-numer nip
        'pd-data wystawienia
        'pt-rodzaj płatności (np.Gotowka)
        s = Chr(2) + "trfvinit" + vbTab + "nb654654" + vbTab + "naSKLEP" + vbTab + "ni7341001001" + vbTab + "pd01.01.2014" + vbTab + "ptGotowka" + vbTab + "#"
        s = s + drukarka_fiskalna.Checksum_posnet(s) + Chr(3)
        Send_string(s)
        'na-nazwa
        'vt(1..17)-VAT
        'pr-cena w groszach
        'il-ilość w groszach => w SI do trzech miejsc po przecinku
        s = Chr(2) + "trline" + vbTab + "naMaslo 82%" + vbTab + "vt1" + vbTab + "pr900" + vbTab + "il1,000" + vbTab + "#"
        s = s + drukarka_fiskalna.Checksum_posnet(s) + Chr(3)
        Send_string(s)
        'ty-typ płatności;
        'wa-wartość w groszach; musi sie zgadzac z wartoscia paragonu
        'do wydać gotówką - rozpoczęcie transakcji reszta
        s = Chr(2) + "trpayment" + vbTab + "ty0" + vbTab + "wa900" + vbTab + "re0" + vbTab + "#"
        s = s + drukarka_fiskalna.Checksum_posnet(s) + Chr(3)
        Send_string(s)

        s = Chr(2) + "trend" + vbTab + "to900" + vbTab + "#"
        s = s + drukarka_fiskalna.Checksum_posnet(s) + Chr(3)
        Send_string(s)


    End Function

End Class
