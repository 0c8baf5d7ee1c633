' Code-behind for a transport-rule settings view with four combo boxes. The constructor fills each
' box with fixed string options and a default. Setting dUIData pushes that rule's values into the
' boxes through ValueChanged. The Save button reads the boxes back into a new TransportRule,
' serializes it with Json.NET, writes it to comConfigPath.LocalPath and reports the outcome in a
' MessageBoxX dialog. The combo boxes are the only state shared between loading and saving.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports CalleTro.Common
Imports CalleTro.Controls
Imports CalleTro.DigitalFactory.iPCP.ConfigFilePath
Imports CalleTro.DigitalFactory.iPCP.TransportRuleModels
Imports Newtonsoft.Json
Imports Panuon.UI.Silver

Public Class TransportRuleViews
    ''' <summary>
    ''' The default value is one TransportRule instance shared by every view. ValueChanged fires
    ''' only when a different value is assigned, so setting the same instance again does not refresh
    ''' the boxes.
    ''' </summary>
    Public Shared ReadOnly dUIDataProperty As DependencyProperty = DependencyProperty.Register("dUIData", GetType(TransportRule), GetType(TransportRuleViews), New PropertyMetadata(New TransportRule, New PropertyChangedCallback(AddressOf ValueChanged)))
    Public Property dUIData As TransportRule
        Get
            Return GetValue(dUIDataProperty)
        End Get
        Set(value As TransportRule)
            SetValue(dUIDataProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' 保存设置
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Sub saveSettings()
        Try
            ' A fresh rule is built from the current selections rather than from dUIData, so any
            ' other TransportRule fields are saved with their defaults.
            Dim setting As New TransportRule
            setting.DataSendNum = TextHelper.EmptyToZero(cb_DataSendNum.SelectedValue)
            setting.DataSendSpan = TextHelper.EmptyToZero(cb_DataSendSpan.SelectedValue)
            setting.DataVerify = TextHelper.EmptyToZero(cb_DataVerify.SelectedValue)
            setting.WaitForData = TextHelper.EmptyToZero(cb_WaitForData.SelectedValue)
            Dim json = JsonConvert.SerializeObject(setting)
            Dim folder As String = Path.GetDirectoryName(comConfigPath.LocalPath)

            ' The folder is created first because File.WriteAllText fails when the directory is
            ' missing.
            If Not Directory.Exists(folder) Then
                Directory.CreateDirectory(folder)
            End If

            If File.Exists(comConfigPath.LocalPath) Then
                File.Delete(comConfigPath.LocalPath)
            End If

            File.WriteAllText(comConfigPath.LocalPath, json)

            MessageBoxX.Show("保存完毕！", "提示", Application.Current.MainWindow, MessageBoxButton.OK, "SuccessTheme")
        Catch ex As Exception
            MessageBoxX.Show("保存失败！", "错误", Application.Current.MainWindow, MessageBoxButton.OK, "ErrorTheme")
        End Try
    End Sub
    Private Shared Sub ValueChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim form = TryCast(sender, TransportRuleViews)
        Dim value = TryCast(e.NewValue, TransportRule)
        ' Invoke runs the selection updates synchronously on the view's UI thread, which owns the
        ' combo boxes.
        form.Dispatcher.Invoke(Sub()
                                   For Each item In form.cb_DataSendNum.Items
                                       ' A selection is made only when an option equals the rule's
                                       ' value; otherwise the box keeps its earlier choice, so a
                                       ' DataSendNum of 12 changes nothing.
                                       If item = value.DataSendNum Then
                                           form.cb_DataSendNum.SelectedValue = value.DataSendNum.ToString
                                           Exit For
                                       End If
                                   Next
                                   For Each item In form.cb_DataSendSpan.Items
                                       If item = value.DataSendSpan Then
                                           form.cb_DataSendSpan.SelectedValue = value.DataSendSpan.ToString
                                           Exit For
                                       End If
                                   Next
                                   For Each item In form.cb_DataVerify.Items
                                       If item = value.DataVerify Then
                                           form.cb_DataVerify.SelectedValue = value.DataVerify.ToString
                                           Exit For
                                       End If
                                   Next
                                   For Each item In form.cb_WaitForData.Items
                                       If item = value.WaitForData Then
                                           form.cb_WaitForData.SelectedValue = value.WaitForData.ToString
                                           Exit For
                                       End If
                                   Next
                               End Sub)
    End Sub

    Private Sub Save_Click(sender As Object, e As RoutedEventArgs)
        saveSettings()
    End Sub
    Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        initialize()
    End Sub
    ''' <summary>
    ''' The defaults chosen by index are DataVerify "2", DataSendSpan "2000", DataSendNum "10" and
    ''' WaitForData "200". This runs after InitializeComponent because the boxes exist only from
    ''' then on.
    ''' </summary>
    Private Sub initialize()
        cb_DataVerify.ItemsSource = {"2", "4", "6", "8", "10"}
        cb_DataVerify.SelectedIndex = 0
        cb_DataSendSpan.ItemsSource = {"1000", "2000", "3000", "5000", "10000"} '平台上传频率
        cb_DataSendSpan.SelectedIndex = 1
        cb_DataSendNum.ItemsSource = {"5", "10", "15", "20", "25", "30", "35"}      '每次上传条数
        cb_DataSendNum.SelectedIndex = 1
        cb_WaitForData.ItemsSource = {"100", "200", "300", "400", "500", "600", "800", "1000"}
        cb_WaitForData.SelectedIndex = 1
    End Sub
End Class
