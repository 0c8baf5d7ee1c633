' Builds six shared brushes from the framework's named colors and gathers them in an array, so a
' caller can choose one by position.
Imports System.Windows.Media

Namespace Colors
Public Structure MainColors

    Public Shared Red As SolidColorBrush = New SolidColorBrush(System.Windows.Media.Colors.Red)
    Public Shared Blue As SolidColorBrush = New SolidColorBrush(System.Windows.Media.Colors.Blue)
    Public Shared Magenta As SolidColorBrush = New SolidColorBrush(System.Windows.Media.Colors.Magenta)
    Public Shared Cyan As SolidColorBrush = New SolidColorBrush(System.Windows.Media.Colors.Cyan)
    Public Shared Green As SolidColorBrush = New SolidColorBrush(System.Windows.Media.Colors.Green)
    Public Shared Orange As SolidColorBrush = New SolidColorBrush(System.Windows.Media.Colors.Orange)

    ''' <summary>
    ''' The 5 is the upper bound: six slots, 0 to 5, in the order listed. Declared after the fields,
    ''' or each slot would hold Nothing.
    ''' </summary>
    Public Shared ColorArray As SolidColorBrush() = New SolidColorBrush(5) {Red, Blue, Magenta, Cyan, Green, Orange}

End Structure
End Namespace
