' Stand-in for the maker's CalleTro.Controls library (not served by any registry): the input boxes.
Imports System.Text.RegularExpressions
Imports System.Windows.Input

''' <summary>What an input box accepts.</summary>
Public Enum InputType
    正整数
    所有
    整数
    实数
End Enum

''' <summary>A text box that keeps its text to the kind of input it is set for; UnitText names the field.</summary>
Public Class mInputBox
    Inherits TextBox

    Public Property TypeOfInput As InputType = InputType.所有

    Public Property UnitText As String
        Get
            Return ToolTip
        End Get
        Set(value As String)
            ToolTip = value
        End Set
    End Property

    Protected Overrides Sub OnPreviewTextInput(e As TextCompositionEventArgs)
        Dim result = Text.Remove(SelectionStart, SelectionLength).Insert(SelectionStart, e.Text)
        If Not Accepts(result) Then e.Handled = True
        MyBase.OnPreviewTextInput(e)
    End Sub

    Private Function Accepts(value As String) As Boolean
        Select Case TypeOfInput
            Case InputType.正整数 : Return Regex.IsMatch(value, "^\d*$")
            Case InputType.整数 : Return Regex.IsMatch(value, "^-?\d*$")
            Case InputType.实数 : Return Regex.IsMatch(value, "^-?\d*\.?\d*$")
            Case Else : Return True
        End Select
    End Function
End Class

Public Class mClearTextBox
    Inherits mInputBox

    Public Property MaxCharNum As Integer
        Get
            Return MaxLength
        End Get
        Set(value As Integer)
            MaxLength = value
        End Set
    End Property
End Class

Public Class mNumericBox
    Inherits mInputBox

    Public Property CharNum As Integer
        Get
            Return MaxLength
        End Get
        Set(value As Integer)
            MaxLength = value
        End Set
    End Property
End Class

''' <summary>A numeric box whose Up and Down keys step the value; NumericChanged follows each numeric change the user makes.</summary>
Public Class mNumericUpDown
    Inherits mNumericBox

    Public Event NumericChanged As EventHandler

    Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
        Dim value As Double
        If (e.Key = Key.Up OrElse e.Key = Key.Down) AndAlso Double.TryParse(If(Text = "", "0", Text), value) Then
            Text = (value + If(e.Key = Key.Up, 1, -1)).ToString()
            e.Handled = True
        End If
        MyBase.OnPreviewKeyDown(e)
    End Sub

    Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
        MyBase.OnTextChanged(e)
        Dim value As Double
        If IsKeyboardFocused AndAlso Double.TryParse(Text, value) Then RaiseEvent NumericChanged(Me, EventArgs.Empty)
    End Sub
End Class

''' <summary>A text box for a dotted IPv4 address; mNumberColor colours the digits.</summary>
Public Class mIPAddressBox
    Inherits TextBox

    Public Property mNumberColor As Brush
        Get
            Return Foreground
        End Get
        Set(value As Brush)
            Foreground = value
        End Set
    End Property

    Protected Overrides Sub OnPreviewTextInput(e As TextCompositionEventArgs)
        If Not Regex.IsMatch(e.Text, "^[\d.]*$") Then e.Handled = True
        MyBase.OnPreviewTextInput(e)
    End Sub
End Class
