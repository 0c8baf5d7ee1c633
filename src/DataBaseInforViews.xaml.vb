Imports System.IO
Imports System.Windows
Imports System.Windows.Threading
Imports CalleTro.DigitalFactory.iPCP.DataBaseModules

Imports Newtonsoft.Json
Imports Panuon.UI.Silver

Public Class DataBaseInforViews

    ''' <summary>
    ''' Shared, so one flag serves every instance of this view; it stays False until ValueChanged
    ''' has filled the fields, and saveSettings returns at once while it is False, so Save has no
    ''' effect before dUIData is first assigned.
    ''' </summary>
    Private Shared IsActiveSave As Boolean
    ''' <summary>
    ''' The default value is one dataBaseInfor instance; ValueChanged runs when a different value is
    ''' set and copies it into the input controls.
    ''' </summary>
    Public Shared ReadOnly dUIDataProperty As DependencyProperty = DependencyProperty.Register(
    "dUIData",
    GetType(dataBaseInfor),
    GetType(DataBaseInforViews),
    New PropertyMetadata(New dataBaseInfor(), AddressOf ValueChanged))


    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

        initialize()
    End Sub

    Private Sub initialize()
        ' Replaces the control's resource dictionary as a whole with the Panuon control styles.
        Me.Resources = New ResourceDictionary() With {.Source = New Uri("pack://application:,,,/Panuon.UI.Silver;component/Control.xaml")}
        IsActiveSave = False

        ' These starting field values are shown until dUIData is assigned; they are not saved
        ' while IsActiveSave is still False.
        tb_userName.Text = "sa"
        pb_passWord.Password = "123456"
        tb_serverName.Text = "127.0.0.1"
        cb_DataSaveCycle.Text = "15"
    End Sub

    Private Sub Save_Click(sender As Object, e As RoutedEventArgs)
        saveSettings()
    End Sub

    Private Sub saveSettings()
        If IsActiveSave = False Then Return

        Try
            ' CInt throws on text that is not a number, which lands in the Catch and shows the
            ' failure message; a typed 0 is turned into 5 by the DataSaveCycle setter, so only
            ' negative cycles reach the check below.
            Dim s_dataBaseInfor As New dataBaseInfor With
                {
                    .DataBaseUserName = tb_userName.Text,
                    .DataBasePassWord = pb_passWord.Password,
                    .dataBaseServerName = tb_serverName.Text,
                    .DataSaveCycle = CInt(cb_DataSaveCycle.Text)
                }

            If String.IsNullOrEmpty(s_dataBaseInfor.DataBaseUserName) Then
                MessageBoxX.Show("必须填写数据库用户名！", "警告", Application.Current.MainWindow, MessageBoxButton.OK, "WarningTheme")
                Exit Sub
            End If

            ' VB's = treats Nothing as equal to an empty string, so this check also rejects a
            ' Nothing password.
            If s_dataBaseInfor.DataBasePassWord = String.Empty Then
                MessageBoxX.Show("必须填写数据库密码！", "警告", Application.Current.MainWindow, MessageBoxButton.OK, "WarningTheme")
                Exit Sub
            End If

            If String.IsNullOrEmpty(s_dataBaseInfor.dataBaseServerName) Then
                MessageBoxX.Show("必须填写数据库服务器名称！", "警告", Application.Current.MainWindow, MessageBoxButton.OK, "WarningTheme")
                Exit Sub
            End If

            If s_dataBaseInfor.DataSaveCycle <= 0 Then
                MessageBoxX.Show("必须填写数据保存周期！", "警告", Application.Current.MainWindow, MessageBoxButton.OK, "WarningTheme")
                Exit Sub
            End If

            Dim str As String = JsonConvert.SerializeObject(s_dataBaseInfor)
            ' The target directory is created first because File.WriteAllText does not create
            ' missing folders.
            Dim dirName As String = Path.GetDirectoryName(ConfigFilePath.DataBaseInforSettingsPath.LocalPath)
            Dim exists As Boolean = Directory.Exists(dirName)
            If Not exists Then
                Directory.CreateDirectory(dirName)
            End If


            ' The old file is deleted before the full JSON is written; if the write then fails, no
            ' settings file remains and the Catch reports the error.
            If File.Exists(ConfigFilePath.DataBaseInforSettingsPath.LocalPath) Then File.Delete(ConfigFilePath.DataBaseInforSettingsPath.LocalPath)
            File.WriteAllText(ConfigFilePath.DataBaseInforSettingsPath.LocalPath, str)

            getSettingsWindow()

            MessageBoxX.Show("保存完毕！", "提示", getSettingsWindow(), MessageBoxButton.OK, "SuccessTheme")
        Catch ex As Exception
            MessageBoxX.Show("保存失败！", "错误", getSettingsWindow(), MessageBoxButton.OK, "ErrorTheme")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first open window whose type is exactly SettingsViews, or Nothing when none is
    ''' open; the message boxes use it as their owner.
    ''' </summary>
    Private Function getSettingsWindow() As Window
        For Each item In Application.Current.Windows
            If item.GetType Is GetType(SettingsViews) Then
                Return item
            End If
        Next
        Return Nothing
    End Function

    Public Property dUIData As dataBaseInfor
        Get
            Return GetValue(dUIDataProperty)
        End Get
        Set(value As dataBaseInfor)
            SetValue(dUIDataProperty, value)
        End Set
    End Property

    Private Shared Sub ValueChanged(sender As DependencyObject,
    e As DependencyPropertyChangedEventArgs)

        ' The new value's fields are pushed into the controls on the UI thread with IsActiveSave
        ' lowered, and then raised, which enables saveSettings from then on.
        Dim control = TryCast(sender, DataBaseInforViews)
        Dim tData As dataBaseInfor = TryCast(e.NewValue, dataBaseInfor)

        control.Dispatcher.Invoke(
            New Action(
                Sub()
                    IsActiveSave = False
                    control.tb_userName.Text = tData.DataBaseUserName
                    control.pb_passWord.Password = tData.DataBasePassWord
                    control.tb_serverName.Text = tData.dataBaseServerName
                    control.cb_DataSaveCycle.Text = If(tData.DataSaveCycle = Nothing, 5, tData.DataSaveCycle)
                    IsActiveSave = True
                End Sub))
    End Sub
End Class
