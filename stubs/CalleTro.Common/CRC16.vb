' Stand-in for the maker's CalleTro.Common library (not served by any registry): CRC16.
Public Class CRC16
    ''' <summary>Modbus CRC-16 (polynomial A001, start FFFF) of the bytes in the hex text, low byte first, as hex text.</summary>
    Public Shared Function CalCRC16Code(hex As String) As String
        Dim crc As Integer = &HFFFF
        For Each b In UnitConversion.Programmer.strHexToByte(hex)
            crc = crc Xor b
            For bit = 0 To 7
                crc = If((crc And 1) = 1, (crc >> 1) Xor &HA001, crc >> 1)
            Next
        Next
        Return UnitConversion.Programmer.byteToHexStr({CByte(crc And &HFF), CByte(crc >> 8)})
    End Function
End Class
