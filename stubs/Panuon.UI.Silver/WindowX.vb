' Stand-in for Panuon.UI.Silver (not served by the registry here): WindowX.

Public Enum WindowCaptionStyle
    Standard
    Custom
End Enum

''' <summary>A window with a caption style and a title bar colour.</summary>
Public Class WindowX
    Inherits Window

    Public Shared ReadOnly WindowCaptionStyleProperty As DependencyProperty = DependencyProperty.Register("WindowCaptionStyle", GetType(WindowCaptionStyle), GetType(WindowX))
    Public Shared ReadOnly TitleBarBackgroundProperty As DependencyProperty = DependencyProperty.Register("TitleBarBackground", GetType(Brush), GetType(WindowX))

    Public Property WindowCaptionStyle As WindowCaptionStyle
        Get
            Return GetValue(WindowCaptionStyleProperty)
        End Get
        Set(value As WindowCaptionStyle)
            SetValue(WindowCaptionStyleProperty, value)
        End Set
    End Property

    Public Property TitleBarBackground As Brush
        Get
            Return GetValue(TitleBarBackgroundProperty)
        End Get
        Set(value As Brush)
            SetValue(TitleBarBackgroundProperty, value)
        End Set
    End Property
End Class
