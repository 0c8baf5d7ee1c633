' Stand-in for the maker's CalleTro.Controls library (not served by any registry): mButton and mIconButton.

''' <summary>A button whose colours and content are set through m-prefixed properties.</summary>
Public Class mButton
    Inherits Button

    Public Shared ReadOnly ForeColorProperty As DependencyProperty = DependencyProperty.Register("ForeColor", GetType(Brush), GetType(mButton))
    Public Shared ReadOnly BackColorProperty As DependencyProperty = DependencyProperty.Register("BackColor", GetType(Brush), GetType(mButton))

    ''' <summary>Border colour.</summary>
    Public Property ForeColor As Brush
        Get
            Return GetValue(ForeColorProperty)
        End Get
        Set(value As Brush)
            SetValue(ForeColorProperty, value)
        End Set
    End Property

    Public Property BackColor As Brush
        Get
            Return GetValue(BackColorProperty)
        End Get
        Set(value As Brush)
            SetValue(BackColorProperty, value)
        End Set
    End Property

    Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
        If e.Property Is ForeColorProperty Then BorderBrush = e.NewValue
        If e.Property Is BackColorProperty Then Background = e.NewValue
    End Sub

    Public Property mBackGround As Brush
        Get
            Return Background
        End Get
        Set(value As Brush)
            Background = value
        End Set
    End Property

    Public Property mForeground As Brush
        Get
            Return Foreground
        End Get
        Set(value As Brush)
            Foreground = value
        End Set
    End Property

    Public Property mContent As Object
        Get
            Return Content
        End Get
        Set(value As Object)
            Content = value
        End Set
    End Property
End Class

''' <summary>A button showing one icon-font character.</summary>
Public Class mIconButton
    Inherits Button

    Public Property mIconFont As String
        Get
            Return Content
        End Get
        Set(value As String)
            Content = value
        End Set
    End Property

    Public Property mIconColor As Brush
        Get
            Return Foreground
        End Get
        Set(value As Brush)
            Foreground = value
        End Set
    End Property

    Public Property mIconSize As Double
        Get
            Return FontSize
        End Get
        Set(value As Double)
            FontSize = value
        End Set
    End Property
End Class
