''' <summary>
''' Application object of the WPF program; its code adds no behaviour.
''' </summary>
Class Application
End Class
