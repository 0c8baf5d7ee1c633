' Stand-in for the maker's CalleTro.Common library (not served by any registry): UnitConversion.
Imports System.Text

Public Class UnitConversion
    ''' <summary>Hex, binary and decimal text conversions; hex text is upper case, two digits a byte, no spaces.</summary>
    Public Class Programmer
        Public Shared Function strHexToDec(hex As String) As Long
            Return Convert.ToInt64(hex.Replace(" ", ""), 16)
        End Function

        Public Shared Function DecTostrHex(value As Long) As String
            Dim hex = value.ToString("X")
            Return If(hex.Length Mod 2 = 0, hex, "0" & hex)
        End Function

        Public Shared Function strHexToByte(hex As String) As Byte()
            hex = hex.Replace(" ", "")
            Dim bytes(hex.Length \ 2 - 1) As Byte
            For i = 0 To bytes.Length - 1
                bytes(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
            Next
            Return bytes
        End Function

        Public Shared Function byteToHexStr(bytes As Byte()) As String
            Dim sb As New StringBuilder()
            For Each b In bytes
                sb.Append(b.ToString("X2"))
            Next
            Return sb.ToString()
        End Function

        Public Shared Function HexStrToBinStr(hex As String) As String
            Return Convert.ToString(strHexToDec(hex), 2)
        End Function

        Public Shared Function BinStrToDec(bin As String) As Long
            Return Convert.ToInt64(bin, 2)
        End Function

        ''' <summary>Two's complement of a bit string, at the same width: invert every bit, then add one.</summary>
        Public Shared Function funcBM(bin As String) As String
            Dim bits = bin.Select(Function(c) If(c = "0"c, "1"c, "0"c)).ToArray()
            For i = bits.Length - 1 To 0 Step -1
                If bits(i) = "0"c Then
                    bits(i) = "1"c
                    Exit For
                End If
                bits(i) = "0"c
            Next
            Return New String(bits)
        End Function
    End Class
End Class
