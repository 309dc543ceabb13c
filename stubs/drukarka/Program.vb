' Stand-in for the fiscal printer, a device this machine lacks. It listens on 127.0.0.1, checks the
' checksum of every Thermal (ESC P ... ESC \) and POSNET (STX ... ETX) frame it receives, prints
' each frame on one line with OK or the checksum it expected, and answers ENQ with a status byte
' made from what it has received. It prints nothing on paper and keeps no fiscal memory.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Module Program
    Const ENQ As Byte = 5, STX As Byte = 2, ETX As Byte = 3, ESC As Byte = 27
    ' The status flags: CMD, the last frame's checksum was right; PAR, a transaction is open;
    ' TRF, the last transaction was ended.
    Dim cmd, par, trf As Boolean

    Sub Main(ByVal args() As String)
        Dim port As String = If(args.Length > 0, args(0), Regex.Match(If(IO.File.Exists("param.ini"), IO.File.ReadAllText("param.ini"), ""), "(?im)^\s*fiskalna_port\s*=\s*(\d+)").Groups(1).Value)
        Dim sluchacz As New TcpListener(IPAddress.Loopback, Integer.Parse(port))
        sluchacz.Start()
        Console.WriteLine("Fiscal printer stand-in listening on 127.0.0.1:" & port)
        Do
            Using klient As TcpClient = sluchacz.AcceptTcpClient()
                Obsluz(klient.GetStream())
            End Using
        Loop
    End Sub

    Function Status() As Byte
        Return &H60 Or 8 Or If(cmd, 4, 0) Or If(par, 2, 0) Or If(trf, 1, 0)
    End Function

    ''' <summary>Reads one connection to its end: ENQ outside a frame is answered, frames are checked.</summary>
    Sub Obsluz(ByVal strumien As NetworkStream)
        Dim ramka As New List(Of Byte), bufor(4095) As Byte, n As Integer
        Do
            Try
                n = strumien.Read(bufor, 0, bufor.Length)
            Catch ex As IO.IOException
                Return
            End Try
            For k As Integer = 0 To n - 1
                Dim b As Byte = bufor(k)
                If ramka.Count = 0 AndAlso b = ENQ Then
                    strumien.WriteByte(Status())
                    Console.WriteLine("<ENQ> status " & Convert.ToString(Status(), 2).PadLeft(8, "0"c))
                ElseIf ramka.Count > 0 OrElse b = ESC OrElse b = STX Then
                    ramka.Add(b)
                    If (ramka(0) = STX AndAlso b = ETX) OrElse (ramka(0) = ESC AndAlso ramka.Count > 2 AndAlso b = AscW("\") AndAlso ramka(ramka.Count - 2) = ESC) Then
                        Sprawdz(ramka.ToArray())
                        ramka.Clear()
                    End If
                End If
            Next
        Loop While n > 0
    End Sub

    ''' <summary>Checks a whole frame, updates the status and prints the frame's line.</summary>
    Sub Sprawdz(ByVal ramka() As Byte)
        Dim tekst As String = Text.Encoding.ASCII.GetString(ramka)
        Dim posnet As Boolean = ramka(0) = STX
        Dim dlugosc As Integer = If(posnet, 4, 2)
        Dim koniec As Integer = ramka.Length - If(posnet, 1, 2) - dlugosc
        Dim oczekiwana As String
        If posnet Then
            ' CRC-16/CCITT: polynomial 1021h, initial value 0, over the bytes after STX through "#".
            Dim crc As Integer = 0
            For k As Integer = 1 To koniec - 1
                crc = crc Xor (CInt(ramka(k)) << 8)
                For bit As Integer = 0 To 7
                    crc = If((crc And &H8000) = 0, crc << 1, (crc << 1) Xor &H1021) And &HFFFF
                Next
            Next
            oczekiwana = crc.ToString("X4")
        Else
            ' 255 XOR every byte after ESC "P" up to the checksum.
            Dim suma As Integer = &HFF
            For k As Integer = 2 To koniec - 1
                suma = suma Xor ramka(k)
            Next
            oczekiwana = suma.ToString("X2")
        End If
        cmd = koniec > 1 AndAlso tekst.Substring(koniec, dlugosc) = oczekiwana
        If cmd Then
            Dim polecenie As String = If(posnet, tekst.Substring(1).Split(ChrW(9), "#"c)(0), Regex.Match(tekst, "^\x1bP([0-9;]*)\$(.)").Value)
            If Regex.IsMatch(polecenie, "\$h$|^trinit$|^trfvinit$") Then
                par = True
                trf = False
            ElseIf Regex.IsMatch(polecenie, "\$e$|^trend$") Then
                par = False
                trf = Not polecenie.EndsWith("P0$e")
            End If
        End If
        Dim widok As String = tekst.Replace(ChrW(27), "<ESC>").Replace(ChrW(2), "<STX>").Replace(ChrW(3), "<ETX>").Replace(ChrW(9), "<TAB>").Replace(ChrW(13), "<CR>")
        Console.WriteLine(widok & " " & If(cmd, "OK", "checksum " & oczekiwana & " expected"))
    End Sub
End Module
