' Hosts the program's settings pages in one window. On load it registers four message box themes
' in MessageBoxX's shared configuration dictionary, makes sure the roaming configuration folder
' exists, creates the default settings and opens the general page. It also restyles the window's
' title buttons by searching its visual tree. Selecting a menu tree item passes the item's Tag to
' main_Menu, which swaps the single page hosted in grid_SettingsPage, and the shared theme
' dictionary is cleared again when the window unloads.
Imports CalleTro.DigitalFactory.iPCP.DataBaseModules
Imports CalleTro.DigitalFactory.iPCP.TransportRuleModels
Imports CalleTro.DigitalFactory.iPCP.GeneralModels
Imports CalleTro.DigitalFactory.iPCP.MonitorPointModels

Imports CalleTro.Common
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports CalleTro.Controls
Imports Panuon.UI.Silver
Imports System.Windows.Threading
Imports Panuon.UI.Silver.Core

Public Class SettingsViews

    ''' <summary>
    ''' 窗体加载
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        ' Clearing first means the four themes below are registered fresh on every load.
        MessageBoxX.MessageBoxXConfigurations.Clear()
        If Not MessageBoxX.MessageBoxXConfigurations.ContainsKey("WarningTheme") Then
            MessageBoxX.MessageBoxXConfigurations.Add("WarningTheme", New MessageBoxXConfigurations With {
            .MessageBoxIcon = MessageBoxIcon.Warning,
            .ShowInTaskbar = False})
        End If
        If Not MessageBoxX.MessageBoxXConfigurations.ContainsKey("ErrorTheme") Then
            MessageBoxX.MessageBoxXConfigurations.Add("ErrorTheme", New MessageBoxXConfigurations With {
            .MessageBoxIcon = MessageBoxIcon.Error,
            .ShowInTaskbar = False})
        End If
        If Not MessageBoxX.MessageBoxXConfigurations.ContainsKey("SuccessTheme") Then
            MessageBoxX.MessageBoxXConfigurations.Add("SuccessTheme", New MessageBoxXConfigurations With {
            .MessageBoxIcon = MessageBoxIcon.Success,
            .ShowInTaskbar = False})
        End If
        If Not MessageBoxX.MessageBoxXConfigurations.ContainsKey("InfoTheme") Then
            MessageBoxX.MessageBoxXConfigurations.Add("InfoTheme", New MessageBoxXConfigurations With {
            .MessageBoxIcon = MessageBoxIcon.Info,
            .ShowInTaskbar = False})
        End If
        ' Builds the CalleTro\DigitalFactory path under the roaming folder and creates it before
        ' any default settings are created.
        Dim ConfigFolderPath = Path.Combine(DirectoryHelper.getFolderPath_Roaming, String.Format("{0}\{1}", "CalleTro", "DigitalFactory"))
        If Not Directory.Exists(ConfigFolderPath) Then
            Directory.CreateDirectory(ConfigFolderPath)
        End If
        ' Defaults are created before main_Menu opens the first page, which reads the general
        ' settings.
        GeneralSettings.Create_DefaultGeneralSetting()
        dataBaseInfor.Create_DefaultDataBaseSetting()
        TransportRule.Create_DefaultTransportRuleSetting()
        MonitorStation.Create_DefaultMachineInforSetting()
        '主菜单
        main_Menu("GeneralMenu")

        '隐藏最大最小化按钮
        With Me
            ' The search starts at the window itself and walks its visual tree, which exists once
            ' the window has loaded.
            .CollapsedBtnByName(Me, GetType(System.Windows.Controls.Button), "BtnMinimize")
            .CollapsedBtnByName(Me, GetType(System.Windows.Controls.Button), "BtnMaximize")
            .ChangeColorBtnByName(Me, GetType(System.Windows.Controls.Button), "BtnClose")
        End With


    End Sub

    ''' <summary>
    ''' Depth-first search: a child whose exact type is targetType is compared by name and never
    ''' descended into, while any other child is searched recursively. Return ends only the current
    ''' level, so sibling branches of ancestors are still scanned after a match.
    ''' </summary>
    Private Sub CollapsedBtnByName(relate As DependencyObject, targetType As Type, btnName As String)
        For i = 0 To VisualTreeHelper.GetChildrenCount(relate) - 1
            Dim element = TryCast(VisualTreeHelper.GetChild(relate, i), FrameworkElement)
            If element.GetType Is targetType Then
                If element.Name = btnName Then
                    element.Visibility = Visibility.Collapsed
                    Return
                End If
            Else
                CollapsedBtnByName(element, targetType, btnName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same walk as CollapsedBtnByName, but the matching button gets a white foreground instead of
    ''' being hidden.
    ''' </summary>
    Private Sub ChangeColorBtnByName(relate As DependencyObject, targetType As Type, btnName As String)
        For i = 0 To VisualTreeHelper.GetChildrenCount(relate) - 1
            Dim element = TryCast(VisualTreeHelper.GetChild(relate, i), FrameworkElement)
            If element.GetType Is targetType Then
                If element.Name = btnName Then
                    Dim btn = TryCast(element, System.Windows.Controls.Button)
                    btn.Foreground = Brushes.White '设置字体颜色
                    Return
                End If
            Else
                ChangeColorBtnByName(element, targetType, btnName)
            End If
        Next
    End Sub

    Private Sub WindowX_Unloaded(sender As Object, e As RoutedEventArgs)
        ' Removes the themes that Page_Loaded added to the shared dictionary.
        MessageBoxX.MessageBoxXConfigurations.Clear()
    End Sub

    ''' <summary>
    ''' 主菜单选择
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub MainMenu_SelectedItem(sender As Object, e As RoutedEventArgs)
        ' Selected bubbles up, so OriginalSource is the TreeViewItem that was just selected.
        ' The first item is selected while the window is still being built; Page_Loaded opens its page.
        If Not IsLoaded Then Return
        Dim TreeitemChanged = TryCast(e.OriginalSource, System.Windows.Controls.TreeViewItem)
        If Not TreeitemChanged Is Nothing Then
            ' The Tag is the menu key, and an item with no matching case leaves the settings area
            ' empty.
            main_Menu(TreeitemChanged.Tag)
        End If
    End Sub

    Private Sub main_Menu(Tag As String)
        ' Clearing first keeps only one page in the grid. For the Tag "ComPortMenu", the grid then
        ' holds one frame showing TransportRuleViews bound to the current transport rule.
        grid_SettingsPage.Children.Clear()
        Select Case Tag
            Case "GeneralMenu"  '综合设置
                Dim Settings As GeneralSettings = GeneralSettings.getSensorCategorys
                OpenPage(New GeneralSettingsViews, Settings)
            Case "MonitorPointMenu"  '检测点设置
                ' This page gets the window's ActualHeight at the moment of selection and no
                ' settings data.
                OpenPage(New MonitorPointInforAndSensorInforViews(Me.ActualHeight), Nothing)
            Case "ComPortMenu"  '串口通信设置
                Dim Settings As TransportRule = TransportRule.getTransportRule
                OpenPage(New TransportRuleViews, Settings)
            Case "DataBaseMenu"  '数据库设置
                Dim Settings As dataBaseInfor = dataBaseInfor.ReadDataBaseInfor
                OpenPage(New DataBaseInforViews, Settings)
            Case Else

        End Select
    End Sub

    Private Sub OpenPage(page As Object, SettingsData As Object)
        Dim pageFrame = New Frame
        ' page is typed Object, so dUIData is set by late binding, and a page without that member
        ' fails at run time. The data is set before Navigate shows the page.
        page.dUIData = SettingsData  '全局数据传递到子页面
        pageFrame.Navigate(page)
        grid_SettingsPage.VerticalAlignment = VerticalAlignment.Top
        grid_SettingsPage.HorizontalAlignment = HorizontalAlignment.Left
        grid_SettingsPage.Margin = New Thickness(5, 5, 5, 5)
        grid_SettingsPage.Children.Add(pageFrame)
    End Sub

End Class
