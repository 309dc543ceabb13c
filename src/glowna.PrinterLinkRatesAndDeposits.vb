' Talks to the fiscal printer over TCP when the printer object has both an IP and a port,
' otherwise over the serial port, and maps VAT rates to the printer's rate codes. Deposit routines
' build ESC-framed commands with a trailing checksum and send them through Send_string, then
' confirm the payment and read one status byte back through DF_ENQ. DF_ENQ and read_string report
' that byte as an 8-character binary string. The shared field s carries each frame, and callers
' overwrite it with the status string.
Imports MySql.Data.MySqlClient
Imports System.IO.Ports
Imports System.Text

Partial Public Class glowna
    Public Function DF_ENQ()
        Dim stream As System.Net.Sockets.NetworkStream
        ' Reuses the class-level s, which is cleared again before the read stage.
        s = Chr(5) 'ENQ
        Dim nazwa_drukarki As String = param.Read("Strona2", "JakaJestNazwaDrukarkiFiskalnej", "")
        ' Printers whose name passes nalezy for "S" get a one-second pause before the enquiry. "W"
        ' and "Q" are checked first, so they get no pause.
        If nalezy("W", nazwa_drukarki) Or nalezy("Q", nazwa_drukarki) Then
        ElseIf nalezy("S", nazwa_drukarki) Then
            Sleep(1000)
        End If

        Dim inqury As String = ""

        rs_init()

        Try
            If Len(drukarka_fiskalna.fiskalna_ip) > 0 And Len(drukarka_fiskalna.fiskalna_port) > 0 Then
                Using client As New System.Net.Sockets.TcpClient
                    client.Connect(drukarka_fiskalna.fiskalna_ip, drukarka_fiskalna.fiskalna_port)
                    stream = client.GetStream
                    ' On TCP the reply is read on the same connection. The ASCII decoder turns
                    ' bytes above 127 into "?".
                    Dim sendBytes As [Byte]() = Encoding.ASCII.GetBytes(s)
                    stream.Write(sendBytes, 0, sendBytes.Length)
                    Sleep(300)
                    Dim numOfBytesToRead As Integer = client.ReceiveBufferSize
                    Dim bufferData As Byte() = New Byte(numOfBytesToRead) {}
                    stream.ReadTimeout = 500
                    ' Reads at most ReceiveBufferSize bytes. If nothing arrives within 500 ms,
                    ' Read throws and the catch below shows the message in the dialog.
                    stream.Read(bufferData, 0, numOfBytesToRead)
                    inqury = Encoding.ASCII.GetString(bufferData, 0, numOfBytesToRead)
                    ' Only the first character counts, through Asc. Example: byte 97 gives
                    ' "1100001", and the next line pads it to "01100001". An unfilled zero byte
                    ' gives "00000000".
                    inqury = Convert.ToString(Asc(inqury), 2)
                    inqury = Mid("00000000", 1, 8 - Len(inqury)) + inqury
                    client.Close()
                    Sleep(100)
                End Using
            Else
                ' On serial the port is left open after the write, so the second stage reads from
                ' the same session.
                port.Open()
                port.Write(s)
            End If
        Catch ex As Exception
            _okno_.Label1.Text = ex.Message
            _okno_.ShowDialog()
        End Try

        If nalezy("W", nazwa_drukarki) Or nalezy("Q", nazwa_drukarki) Then
        ElseIf nalezy("S", nazwa_drukarki) Then

            Sleep(2000)
        End If


        s = ""
        Try
            ' The TCP branch is empty because its status was already read above. inqury keeps that
            ' value.
            If Len(drukarka_fiskalna.fiskalna_ip) > 0 And Len(drukarka_fiskalna.fiskalna_port) > 0 Then
            Else
                port.ReadTimeout = 500

                If port.IsOpen = False Then
                    port.Open()
                End If
                ' Reads exactly one byte. A timeout throws, so the catch closes the port and the
                ' function returns "".
                Dim numOfBytesToRead As Integer = 1
                Dim bufferData As [Byte]() = New [Byte](numOfBytesToRead) {}

                port.Read(bufferData, 0, numOfBytesToRead)

                inqury = Encoding.ASCII.GetString(bufferData, 0, numOfBytesToRead)
                inqury = Convert.ToString(Asc(inqury), 2)

                ' Pads to 8 digits, like the Mid call on the TCP path. Example: Asc 6 gives "110",
                ' so case 5 prepends "00000".
                Select Case 8 - Len(inqury)

                    Case 1
                        inqury = ("0" & inqury)
                    Case 2
                        inqury = ("00" & inqury)
                    Case 3
                        inqury = ("000" & inqury)
                    Case 4
                        inqury = ("0000" & inqury)
                    Case 5
                        inqury = ("00000" & inqury)
                    Case 6
                        inqury = ("000000" & inqury)
                    Case 7
                        inqury = ("0000000" & inqury)
                    Case 8
                        inqury = ("00000000" & inqury)
                End Select
                port.Close()
            End If
        Catch ex As Exception
            If port.IsOpen Then port.Close()
        End Try
        Return inqury

    End Function
    ''' <summary>
    ''' The tests run in the order A, C, B, D, E, F. If two configured rates are equal, the earlier
    ''' letter wins. Example: with StawkaPTUA "23", an input of "23" returns "0" for a printer named
    ''' exactly "POSNET", otherwise "A".
    ''' </summary>
    Public Function Fun_ptu(ByVal ptu)
        Dim lokal_ptu
        ' This is exact string equality on the printer name, unlike the nalezy checks in DF_ENQ.
        If param.Read("Strona2", "JakaJestNazwaDrukarkiFiskalnej", "") = "POSNET" Then
            lokal_ptu = ptu
            If lokal_ptu = param.Read("Strona2", "StawkaPTUA", "") Then
                ptu = "0"
            ElseIf lokal_ptu = param.Read("Strona2", "StawkaPTUC", "") Then
                ptu = "2"
            ElseIf lokal_ptu = param.Read("Strona2", "StawkaPTUB", "") Then
                ptu = "1"
            ElseIf lokal_ptu = param.Read("Strona2", "StawkaPTUD", "") Then
                ptu = "3"
            ElseIf lokal_ptu = param.Read("Strona2", "StawkaPTUE", "") Then
                ptu = "4"
            ElseIf lokal_ptu = param.Read("Strona2", "StawkaPTUF", "") Then
                ptu = "5"
            ElseIf lokal_ptu = "NP" Then
                ptu = "6"
            ElseIf lokal_ptu = "ZW" Then
                ptu = "6"
            Else
                ' Unknown rates fall into the "NP"/"ZW" slot on POSNET.
                ptu = "6"
            End If
        Else
            lokal_ptu = ptu
            If lokal_ptu = param.Read("Strona2", "StawkaPTUA", "") Then
                ptu = "A"
            ElseIf lokal_ptu = param.Read("Strona2", "StawkaPTUC", "") Then
                ptu = "C"
            ElseIf lokal_ptu = param.Read("Strona2", "StawkaPTUB", "") Then
                ptu = "B"
            ElseIf lokal_ptu = param.Read("Strona2", "StawkaPTUD", "") Then
                ptu = "D"
            ElseIf lokal_ptu = param.Read("Strona2", "StawkaPTUE", "") Then
                ptu = "E"
            ElseIf lokal_ptu = param.Read("Strona2", "StawkaPTUF", "") Then
                ptu = "F"
            ElseIf lokal_ptu = "NP" Then
                ptu = "Z"
            ElseIf lokal_ptu = "ZW" Then
                ptu = "Z"
            Else
                ' Outside POSNET, an unknown rate maps to A, not to the exempt letter Z.
                ptu = "A"
            End If
        End If
        Return ptu
    End Function
    ''' <summary>
    ''' Maps a rate letter back to the configured rate. POSNET digits such as "0" are not letters,
    ''' so they fall to Case Else and come back as "23".
    ''' </summary>
    Public Function ptu_to_int(ByVal ptu)
        Dim p As String = ""

        Select Case ptu
            Case "A"
                p = param.Read("Strona2", "StawkaPTUA", "")
            Case "C"
                p = param.Read("Strona2", "StawkaPTUC", "")
            Case "B"
                p = param.Read("Strona2", "StawkaPTUB", "")
            Case "D"
                p = param.Read("Strona2", "StawkaPTUD", "")
            Case "E"
                p = param.Read("Strona2", "StawkaPTUE", "")
            Case "F"
                p = param.Read("Strona2", "StawkaPTUF", "")
            Case "Z"
                p = "ZW"
            Case Else
                p = "23"
        End Select

        Return p
    End Function

    ''' <summary>
    ''' Kaucja passes a negative L_opak here, so -M_kwota is positive in the frame. Example: -2.5 is
    ''' formatted as 2.50 before przecinek_na_kropka runs. The frame is sent first, then zatwierdz,
    ''' then the status is read into s and Bledy(0) runs.
    ''' </summary>
    Public Function Kaucja_wydana(ByVal M_kwota)

        s = Chr(27) + "P10$d" + przecinek_na_kropka(LTrim(Format(-M_kwota, "0.00"))) + "/"
        s = s + drukarka_fiskalna.Checksum(s) + Chr(27) + "\"
        Send_string(s)
        zatwierdz(-M_kwota, 0)
        s = DF_ENQ()
        Bledy(0)

    End Function

    Public Function Kaucja_wydana_pm(ByVal M_kwota, ByVal M_total)

        s = Chr(27) + "P10$d" + przecinek_na_kropka(LTrim(Format(-M_kwota, "0.00"))) + "/"
        s = s + drukarka_fiskalna.Checksum(s) + Chr(27) + "\"
        Send_string(s)
        ' M_wplata is the class field, not a parameter. M_kwota is negative when called from
        ' Kaucja_PM. Example: M_wplata 50, M_total 30, M_kwota -5 gives a threshold of 25, so the
        ' change is 50-30+5 = 25.
        If M_wplata <= 0 Or M_wplata < M_kwota + M_total Then
            zatwierdz_kaucje_delioe(M_kwota, M_total, 0)
        Else
            zatwierdz_kaucje_delioe(M_kwota, M_total, M_wplata - M_total - M_kwota)
        End If
        s = DF_ENQ()
        Bledy(0)

    End Function

    Public Function Kaucja_pobrana(ByVal M_kwotaDF)
        ' A collected deposit uses command P6 with the amount unnegated, while a returned one uses
        ' P10.
        s = Chr(27) + "P6$d" + przecinek_na_kropka(LTrim(Format(M_kwotaDF, "0.00"))) + "/"
        s = s + drukarka_fiskalna.Checksum(s) + Chr(27) + "\"
        Send_string(s)
        ' The second argument is 0, so the confirm frame ends with "0.00/".
        Zatwierdz_kaucje(M_kwotaDF, 0)
        s = DF_ENQ()
        Bledy(0)

    End Function
    Public Function Kaucja_pobrana_pm(ByVal M_kwotaDF, ByVal M_total)
        s = Chr(27) + "P6$d" + przecinek_na_kropka(LTrim(Format(M_kwotaDF, "0.00"))) + "/"
        s = s + drukarka_fiskalna.Checksum(s) + Chr(27) + "\"
        Send_string(s)
        ' Example: M_wplata 50, M_total 30, M_kwotaDF 5 gives change 15. M_wplata 30 gives 0.
        If M_wplata <= 0 Or M_wplata < M_kwotaDF + M_total Then
            zatwierdz_kaucje_delioe(M_kwotaDF, M_total, 0)
        Else
            zatwierdz_kaucje_delioe(M_kwotaDF, M_total, M_wplata - M_total - M_kwotaDF)
        End If
        s = DF_ENQ()
        Bledy(0)

    End Function

    ''' <summary>
    ''' Here the parameter M_wplata shadows the class field of the same name, so only the passed
    ''' amount is used. Both amounts go through the same formatting and are separated by "/".
    ''' </summary>
    Public Function Zatwierdz_kaucje(ByVal M_wplata, ByVal M_total)

        s = Chr(27) + "P1;0$e1A" + vbCr
        s = s + przecinek_na_kropka(Format(M_wplata, "0.00")) + "/" + przecinek_na_kropka(Format(M_total, "0.00")) + "/"
        s = s + drukarka_fiskalna.Checksum(s) + Chr(27) + "\"
        Send_string(s)

    End Function

    ''' <summary>
    ''' Nothing is sent unless bylo_opa is true. An L_opak of zero matches neither case, so no
    ''' deposit line is printed.
    ''' </summary>
    Public Function Kaucja(ByVal bylo_opa, ByVal L_opak, ByVal byl_towar)

        If bylo_opa Then
            If byl_towar Then
                ' This frame is sent only when goods were also sold, before the deposit line. It
                ' carries no checksum, unlike the deposit frames.
                s = Chr(27) + "P0$h83" + vbCr + Chr(27) + "\"
                Send_string(s)
            End If

            Select Case L_opak
                Case Is > 0
                    Kaucja_pobrana(L_opak)
                Case Is < 0
                    Kaucja_wydana(L_opak)
            End Select

        End If
    End Function


    ''' <summary>
    ''' Same as Kaucja, but it skips the goods frame and passes M_total on, so change is computed
    ''' from the paid amount.
    ''' </summary>
    Public Function Kaucja_PM(ByVal bylo_opa, ByVal L_opak, ByVal M_total)

        If bylo_opa Then

            Select Case L_opak
                Case Is > 0
                    Kaucja_pobrana_pm(L_opak, M_total)
                Case Is < 0
                    Kaucja_wydana_pm(L_opak, M_total)
            End Select

        End If
    End Function
    ''' <summary>
    ''' The parameter s shadows the class field. The field is left unchanged here.
    ''' </summary>
    Public Function Send_string(ByVal s)

        rs_init()

        If Len(drukarka_fiskalna.fiskalna_ip) > 0 And Len(drukarka_fiskalna.fiskalna_port) > 0 Then
            ' The client is closed after the Try, so the connection is released on both success
            ' and failure. The 200 ms pause follows each TCP send.
            Dim client As New System.Net.Sockets.TcpClient
            Try
                client.Connect(drukarka_fiskalna.fiskalna_ip, drukarka_fiskalna.fiskalna_port)


                Dim stream As System.Net.Sockets.NetworkStream = client.GetStream
                Dim sendBytes As [Byte]() = Encoding.ASCII.GetBytes(s)
                stream.Write(sendBytes, 0, sendBytes.Length)
            Catch ex As Exception
                ' Errors are only shown in Label11, never rethrown, so callers go on to DF_ENQ
                ' regardless.
                Label11.Visible = True
                Label11.Text = ex.Message
            End Try
            client.Close()
            Sleep(200)
        Else
            Try

                ' Each serial send opens and closes the port. This would fail if DF_ENQ had left
                ' it open and no later step closed it.
                port.Open()
                port.Write(s)
                port.Close()
                ' Only the serial path hides Label11 on success. On TCP, a successful send leaves
                ' Label11 as it was.
                Label11.Visible = False
                Label11.Text = ""
            Catch ex As Exception
                Label11.Visible = True
                Label11.Text = ex.Message
            End Try
        End If
    End Function
    ''' <summary>
    ''' Reads a status byte without sending ENQ first, and returns it in the same 8-digit form as
    ''' DF_ENQ.
    ''' </summary>
    Public Function read_string()
        s = ""
        Dim inqury As String

        inqury = ""

        ' Closing first means port.Open below does not fail on a port already left open.
        If port.IsOpen = True Then port.Close()
        Try
            If Len(drukarka_fiskalna.fiskalna_ip) > 0 And Len(drukarka_fiskalna.fiskalna_port) > 0 Then
                Using client As New System.Net.Sockets.TcpClient
                    client.Connect(drukarka_fiskalna.fiskalna_ip, drukarka_fiskalna.fiskalna_port)
                    Dim stream As System.Net.Sockets.NetworkStream = client.GetStream
                    Dim numOfBytesToRead As Integer = client.ReceiveBufferSize
                    Dim bufferData As [Byte]() = New [Byte](numOfBytesToRead) {}
                    stream.ReadTimeout = 500
                    stream.Read(bufferData, 0, numOfBytesToRead)

                    inqury = Encoding.ASCII.GetString(bufferData, 0, numOfBytesToRead)
                    inqury = Convert.ToString(Asc(inqury), 2)

                    inqury = Mid("00000000", 1, 8 - Len(inqury)) + inqury
                    client.Close()
                    Sleep(100)
                End Using
            Else

                ' No ReadTimeout is set here, so the read uses whatever value the port already
                ' holds, such as the 500 ms set in DF_ENQ.
                port.Open()
                Dim numOfBytesToRead As Integer = 1
                Dim bufferData As [Byte]() = New [Byte](numOfBytesToRead) {}

                port.Read(bufferData, 0, numOfBytesToRead)

                inqury = Encoding.ASCII.GetString(bufferData, 0, numOfBytesToRead)
                inqury = Convert.ToString(Asc(inqury), 2)

                Select Case 8 - Len(inqury)

                    Case 1
                        inqury = ("0" & inqury)
                    Case 2
                        inqury = ("00" & inqury)
                    Case 3
                        inqury = ("000" & inqury)
                    Case 4
                        inqury = ("0000" & inqury)
                    Case 5
                        inqury = ("00000" & inqury)
                    Case 6
                        inqury = ("000000" & inqury)
                    Case 7
                        inqury = ("0000000" & inqury)
                    Case 8
                        inqury = ("00000000" & inqury)
                End Select
                port.Close()
            End If
        Catch ex As Exception
            ' On any failure the port is closed and "" is returned.
            If port.IsOpen Then port.Close()
        End Try
        Return inqury

    End Function
End Class
