' Stand-in for Panuon.UI.Silver (not served by the registry here): MessageBoxX and its configurations.

Public Enum MessageBoxIcon
    Info
    Warning
    [Error]
    Success
End Enum

Namespace Core
    ''' <summary>How a message box shown under one configuration key looks.</summary>
    Public Class MessageBoxXConfigurations
        Public Property MessageBoxIcon As MessageBoxIcon
        Public Property ShowInTaskbar As Boolean
    End Class
End Namespace

''' <summary>Shows WPF's message box with the owner and the icon of the named configuration.</summary>
Public Class MessageBoxX
    Public Shared ReadOnly Property MessageBoxXConfigurations As New Dictionary(Of String, Core.MessageBoxXConfigurations)

    Public Shared Function Show(text As String, caption As String, owner As Window, button As MessageBoxButton, configKey As String) As MessageBoxResult
        Dim image = MessageBoxImage.None
        Dim configuration As Core.MessageBoxXConfigurations = Nothing
        If configKey IsNot Nothing AndAlso MessageBoxXConfigurations.TryGetValue(configKey, configuration) Then
            Select Case configuration.MessageBoxIcon
                Case MessageBoxIcon.Info, MessageBoxIcon.Success : image = MessageBoxImage.Information
                Case MessageBoxIcon.Warning : image = MessageBoxImage.Warning
                Case MessageBoxIcon.Error : image = MessageBoxImage.Error
            End Select
        End If
        If owner Is Nothing Then Return MessageBox.Show(text, caption, button, image)
        Return MessageBox.Show(owner, text, caption, button, image)
    End Function
End Class
