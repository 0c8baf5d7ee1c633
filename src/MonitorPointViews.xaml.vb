' Code-behind for a WPF settings panel for one monitor point. It fills the LED display type list,
' keeps the two enable checkboxes consistent, and greys out or restores the LED display controls.
' It reports enable and order changes through two events. Each event carries the DataContext's ID,
' which is read late-bound, so the DataContext must expose an ID member.
Imports System.Windows
Imports System.Windows.Media
Imports CalleTro.DigitalFactory.iPCP.Enums

Public Class MonitorPointViews
    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        initialize()

    End Sub

    ''' <summary>
    ''' Runs after InitializeComponent so that the combo box already exists.
    ''' </summary>
    Private Sub initialize()
        ' SaveSettings compares LEDDisplayCardType with the DisplayCardType names.
        cb_LEDDisplayType.ItemsSource = [Enum].GetNames(GetType(DisplayCardType))
    End Sub

    ''' <summary>
    ''' Acts on IsChecked instead of the event kind, so one handler can serve both states. A Nothing
    ''' (indeterminate) value fails the = True test and greys the controls out.
    ''' </summary>
    Private Sub cb_LedDisplayIsEnable_Checked(sender As Object, e As RoutedEventArgs)
        If cb_LEDDisplayIsEnable.IsChecked = True Then
            ' An LED display needs the monitor point enabled. This mirrors the rule in
            ' cb_MonitorPointIsEnable_Checked.
            cb_MonitorPointIsEnable.IsChecked = True
            ' Walks exactly two levels: each direct child of grid_LedDisplay is treated as a
            ' panel, and that panel's children are toggled. Deeper nesting is not reached.
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(grid_LedDisplay) - 1
                Dim panel As System.Windows.DependencyObject = VisualTreeHelper.GetChild(grid_LedDisplay, i)
                For j As Integer = 0 To VisualTreeHelper.GetChildrenCount(panel) - 1
                    Dim child As Object = VisualTreeHelper.GetChild(panel, j)
                    ' Skips every child of the LED checkbox's own type, so that checkbox stays
                    ' usable and the section can be re-enabled.
                    If child.GetType IsNot (cb_LEDDisplayIsEnable.GetType) Then
                        ' child is Object, so IsEnabled, Foreground and mNumberColor are resolved
                        ' late-bound at run time.
                        child.IsEnabled = True
                        If child.GetType Is GetType(System.Windows.Controls.TextBlock) Then
                            child.Foreground = New SolidColorBrush(Media.Colors.Black)
                        End If

                        If child.GetType Is GetType(System.Windows.Controls.TextBox) Then
                            child.Foreground = New SolidColorBrush(Media.Colors.Black)
                        End If

                        If child.GetType Is GetType(CalleTro.Controls.mNumericUpDown) Then
                            child.Foreground = New SolidColorBrush(Media.Colors.Black)
                        End If

                        ' mIPAddressBox takes its digit colour from mNumberColor, not Foreground.
                        If child.GetType Is GetType(CalleTro.Controls.mIPAddressBox) Then
                            child.mNumberColor = New SolidColorBrush(Media.Colors.Black)
                        End If

                    End If

                Next
            Next
        Else
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(grid_LedDisplay) - 1
                Dim panel As System.Windows.DependencyObject = VisualTreeHelper.GetChild(grid_LedDisplay, i)
                For j As Integer = 0 To VisualTreeHelper.GetChildrenCount(panel) - 1
                    Dim child As Object = VisualTreeHelper.GetChild(panel, j)
                    If child.GetType IsNot (cb_LEDDisplayIsEnable.GetType) Then
                        child.IsEnabled = False
                        If child.GetType Is GetType(System.Windows.Controls.TextBlock) Then
                            child.Foreground = New SolidColorBrush(Media.Colors.Gray)
                        End If

                        If child.GetType Is GetType(System.Windows.Controls.TextBox) Then
                            child.Foreground = New SolidColorBrush(Media.Colors.Gray)
                        End If

                        If child.GetType Is GetType(CalleTro.Controls.mNumericUpDown) Then
                            child.Foreground = New SolidColorBrush(Media.Colors.Gray)
                        End If

                        If child.GetType Is GetType(CalleTro.Controls.mIPAddressBox) Then
                            child.mNumberColor = New SolidColorBrush(Media.Colors.Gray)
                        End If
                    End If

                Next
            Next
        End If
    End Sub

    Private Sub cb_MonitorPointIsEnable_Checked(sender As Object, e As RoutedEventArgs)
        ' Only an explicit False clears the LED display. Nothing leaves it unchanged.
        If cb_MonitorPointIsEnable.IsChecked = False Then
            cb_LEDDisplayIsEnable.IsChecked = False
        End If
        ' Changes before the page is loaded come from the binding; later ones from the user.
        RaiseEvent EnableValueIsChanged(Me.DataContext.ID, cb_MonitorPointIsEnable.IsChecked, If(IsLoaded, OperationSource.ManualChange, OperationSource.AutomaticLoaded))
    End Sub


    Private Sub tb_MonitorPointIndex_NumericChanged()
        ' The text is converted implicitly to the Integer index, so it must hold a number.
        RaiseEvent OrderIsChanged(Me.DataContext.ID, tb_MonitorPointIndex.Text)
    End Sub

    Public Event EnableValueIsChanged(ByVal id As String, IsEnable As Boolean, ByVal source As OperationSource)
    Public Event OrderIsChanged(ByVal id As String, index As Integer)

End Class
