' Stand-in for the maker's CalleTro.Common library (not served by any registry): TextHelper.
Imports System.Drawing
Imports System.Globalization

Public Class TextHelper
    ''' <summary>Turns an entity such as "&amp;#xe625;" into the icon font character it names.</summary>
    Public Shared Function Unicode2IconFontCode(code As String) As String
        Dim hex = code.Replace("&#x", "").Replace(";", "")
        Return ChrW(Integer.Parse(hex, NumberStyles.HexNumber))
    End Function

    ''' <summary>The largest size, up to the font's own, at which the text fits in the area.</summary>
    Public Shared Function FontResize(area As SizeF, text As String, font As Font) As Double
        Dim size As Single = font.Size
        If String.IsNullOrEmpty(text) OrElse area.Width <= 0 OrElse area.Height <= 0 Then Return size
        Using bmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmp)
            Do While size > 1
                Using trial As New Font(font.FontFamily, size, font.Style, GraphicsUnit.Pixel)
                    Dim measured = g.MeasureString(text, trial)
                    If measured.Width <= area.Width AndAlso measured.Height <= area.Height Then Exit Do
                End Using
                size -= 0.5F
            Loop
        End Using
        Return size
    End Function

    ''' <summary>One character per line, so the text reads top to bottom.</summary>
    Public Shared Function HorizontalTextToVerticalText(text As String) As String
        If text Is Nothing Then Return Nothing
        Return String.Join(vbLf, text.ToCharArray())
    End Function

    ''' <summary>"0" for a missing or empty value, else the value's text.</summary>
    Public Shared Function EmptyToZero(value As Object) As String
        If value Is Nothing OrElse value.ToString() = String.Empty Then Return "0"
        Return value.ToString()
    End Function
End Class
