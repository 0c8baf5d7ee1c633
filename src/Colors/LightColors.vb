' Builds five shared brushes from color strings and gathers them in an array, so a caller can
' choose one by position.
Imports System.Windows.Media

Namespace Colors
Public Structure LightColors

    Public Shared lightCyan As SolidColorBrush = New SolidColorBrush(ColorConverter.ConvertFromString("#39b2a9"))
    Public Shared lightYellow As SolidColorBrush = New SolidColorBrush(ColorConverter.ConvertFromString("#f1c500"))
    Public Shared lightRed As SolidColorBrush = New SolidColorBrush(ColorConverter.ConvertFromString("#ff6c60"))
    Public Shared lightBlue As SolidColorBrush = New SolidColorBrush(ColorConverter.ConvertFromString("#428bca"))
    Public Shared lightGreen As SolidColorBrush = New SolidColorBrush(ColorConverter.ConvertFromString("#42ca95"))

    ''' <summary>
    ''' Must stay below the five fields, because shared initializers run in text order. The 4 is the
    ''' upper bound, which gives five slots, 0 to 4.
    ''' </summary>
    Public Shared ColorArray As SolidColorBrush() = New SolidColorBrush(4) {lightCyan, lightYellow, lightRed, lightBlue, lightGreen}


End Structure
End Namespace
