Imports System.IO

''' <summary>
''' Shows the station panel, or with a monitor point ID as the one argument, that point's client
''' display panel.
''' </summary>
Class MainWindow
    Public Sub New()
        InitializeComponent()
        ' The Create_Default* writers need the settings folder.
        Directory.CreateDirectory(Path.Combine(CalleTro.Common.DirectoryHelper.getFolderPath_Roaming(), "CalleTro", "DigitalFactory"))
        TransportRuleModels.TransportRule.Create_DefaultTransportRuleSetting()
        Dim args = Environment.GetCommandLineArgs()
        If args.Length > 1 Then
            cc_MonitorPoint.Content = New MonitorPointControl_Net(DataBaseModules.dataBaseInfor.getSQLDataBaseInfor(), args(1))
        Else
            cc_MonitorPoint.Content = New MonitorPointControl_Local()
        End If
    End Sub

    Private Sub bt_Settings_Click(sender As Object, e As RoutedEventArgs)
        Dim settings As New SettingsViews With {.Owner = Me}
        settings.ShowDialog()
    End Sub
End Class
