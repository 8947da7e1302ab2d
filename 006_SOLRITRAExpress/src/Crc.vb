''' <summary>
''' The host-mode frame check of the SCS and PK-Link TNCs: CRC-CCITT, reflected (polynomial 8408),
''' folded in one byte at a time from FFFF and complemented by the caller at the end.
''' </summary>
Public Module Crc

    Public Function UpdCrc(bytData As Byte, intCrc As Integer) As Integer
        Dim intValue As Integer = bytData
        For intBit As Integer = 0 To 7
            If ((intCrc Xor intValue) And 1) <> 0 Then
                intCrc = (intCrc >> 1) Xor &H8408
            Else
                intCrc = intCrc >> 1
            End If
            intValue = intValue >> 1
        Next
        Return intCrc And &HFFFF
    End Function

End Module
