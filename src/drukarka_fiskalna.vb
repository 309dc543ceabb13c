''' <summary>
''' The fiscal printer's address and the checksums of its two protocols. Each checksum function
''' receives the frame from its start (ESC "P" or STX) and returns only the checksum characters,
''' computed over the bytes that Send_string sends (ASCII).
''' </summary>
Public Module drukarka_fiskalna
    Public fiskalna_ip As String
    Public fiskalna_port As String

    ''' <summary>
    ''' Thermal: 255 XOR every byte after ESC "P", as two upper-case hex digits.
    ''' </summary>
    Public Function Checksum(ByVal s As String) As String
        Dim suma As Integer = 255
        For Each b As Byte In System.Text.Encoding.ASCII.GetBytes(Mid(s, 3))
            suma = suma Xor b
        Next
        Return Right("0" & Hex(suma), 2)
    End Function

    ''' <summary>
    ''' POSNET: CRC-16/CCITT (polynomial 1021h, initial value 0) over every byte after STX, as four
    ''' upper-case hex digits.
    ''' </summary>
    Public Function Checksum_posnet(ByVal s As String) As String
        Dim crc As Integer = 0
        For Each b As Byte In System.Text.Encoding.ASCII.GetBytes(Mid(s, 2))
            crc = crc Xor (CInt(b) << 8)
            For j As Integer = 1 To 8
                crc = If((crc And &H8000) <> 0, (crc << 1) Xor &H1021, crc << 1) And &HFFFF
            Next
        Next
        Return Right("000" & Hex(crc), 4)
    End Function
End Module
