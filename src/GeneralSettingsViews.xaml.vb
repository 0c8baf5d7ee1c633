Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports CalleTro.Common
Imports CalleTro.DigitalFactory.iPCP.GeneralModels
Imports CalleTro.DigitalFactory.iPCP.MonitorPointModels
Imports Newtonsoft.Json
Imports Panuon.UI.Silver

Public Class GeneralSettingsViews

    ''' <summary>
    ''' Shared gate for saveSettings: False until ValueChanged has loaded the categories, so edits
    ''' made before that are not written to disk.
    ''' </summary>
    Private Shared IsActiveSave As Boolean
    ''' <summary>
    ''' The default value is one GeneralSettings instance; ValueChanged fires when another value is
    ''' assigned and fills the category list from it.
    ''' </summary>
    Public Shared ReadOnly dUIDataProperty As DependencyProperty = DependencyProperty.Register(
    "dUIData",
    GetType(GeneralSettings),
    GetType(GeneralSettingsViews),
    New PropertyMetadata(New GeneralSettings(), AddressOf ValueChanged))

    Public Sub New()
        InitializeComponent()

        initialize()
    End Sub

    Private Sub initialize()

        Me.Resources = New ResourceDictionary With {.Source = New Uri("pack://application:,,,/Panuon.UI.Silver;component/Control.xaml")}

        IsActiveSave = False
    End Sub

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)

        ' The ComboBox's editable text box is named PART_EditableTextBox in its template; hooking
        ' its TextChanged here, after the template is applied, lets typing switch the add/delete
        ' button mode.
        Dim template = cb_SensorCategory.Template
        Dim tbx As TextBox = TryCast(template.FindName("PART_EditableTextBox", cb_SensorCategory), TextBox)
        AddHandler tbx.TextChanged, AddressOf cb_SensorType_TextChanged

    End Sub
    Private Sub saveSettings()
        If Not IsActiveSave Then Return
        Try

            ' Every combo item is copied as a string, so the file holds the whole current list,
            ' not just the latest change.
            Dim strList As New List(Of String)

            For index = 0 To cb_SensorCategory.Items.Count - 1
                strList.Add(cb_SensorCategory.Items(index))
            Next

            Dim s_GeneralSettings As New GeneralSettings With {.SensorCategory = strList.ToArray}

            Dim str As String = JsonConvert.SerializeObject(s_GeneralSettings)
            Dim dirName As String = Path.GetDirectoryName(ConfigFilePath.GeneralSettingsPath.LocalPath)
            Dim exists As Boolean = Directory.Exists(dirName)
            If Not exists Then
                Directory.CreateDirectory(dirName)
            End If

            ' The directory is created if missing and the previous file removed before the new
            ' JSON is written.
            If File.Exists(ConfigFilePath.GeneralSettingsPath.LocalPath) Then File.Delete(ConfigFilePath.GeneralSettingsPath.LocalPath)
            File.WriteAllText(ConfigFilePath.GeneralSettingsPath.LocalPath, str)
        Catch ex As Exception
            MessageBoxX.Show("保存失败！" & ex.Message, "错误", getSettingsWindow(), MessageBoxButton.OK, "ErrorTheme")
        End Try
    End Sub

    Public Property dUIData As GeneralSettings
        Get
            Return GetValue(dUIDataProperty)
        End Get
        Set(value As GeneralSettings)
            SetValue(dUIDataProperty, value)
        End Set
    End Property


    Private Shared Sub ValueChanged(sender As DependencyObject,
    e As DependencyPropertyChangedEventArgs)

        Dim control = TryCast(sender, GeneralSettingsViews)
        Dim tData As GeneralSettings = TryCast(e.NewValue, GeneralSettings)

        control.Dispatcher.Invoke(
            New Action(
                Sub()
                    ' Categories are appended to whatever the combo box already holds, then
                    ' IsActiveSave is raised so later add or delete clicks persist the list.
                    IsActiveSave = False
                    If tData.SensorCategory IsNot Nothing Then
                        For index = 0 To tData.SensorCategory.Count - 1
                            control.cb_SensorCategory.Items.Add(tData.SensorCategory(index))
                        Next
                    End If
                    IsActiveSave = True
                End Sub))

    End Sub

    Private Function getSettingsWindow() As Window
        For Each item In Application.Current.Windows
            If item.GetType Is GetType(SettingsViews) Then
                Return item
            End If
        Next
        Return Nothing
    End Function


    Private Sub bt_ItemAddOrDel_Click(sender As Object, e As RoutedEventArgs)
        Dim itemContent As String = cb_SensorCategory.Text

        If String.IsNullOrEmpty(itemContent) Then

            Return
        End If

        ' The button's icon colour doubles as its mode: green means add the typed text, red means
        ' delete the selected item; comparing brush strings works because a SolidColorBrush prints
        ' its colour, for example green as #FF008000.
        If bt_ItemAddOrDel.mIconColor.ToString = (New SolidColorBrush(Media.Colors.Green)).ToString Then
            ' After adding, the new entry is selected and the button flips to red, so the next
            ' click would delete it.
            cb_SensorCategory.Items.Add(itemContent)
            cb_SensorCategory.SelectedValue = itemContent
            bt_ItemAddOrDel.mIconFont = TextHelper.Unicode2IconFontCode("&#xe625;")
            bt_ItemAddOrDel.mIconColor = New SolidColorBrush(Media.Colors.Red)

        ElseIf bt_ItemAddOrDel.mIconColor.ToString = (New SolidColorBrush(Media.Colors.Red)).ToString Then

            ' Collects the Category of every sensor device on every monitor point; duplicates are
            ' dropped, and a category found there is refused for deletion.
            Dim pointMonitorList As List(Of MonitorPoint.MonitorPointInforX) = MonitorStation.getMonitorPointsX

            Dim categoryList As New List(Of String)
            For index = 0 To pointMonitorList.Count - 1
                For index2 = 0 To pointMonitorList(index).SensorDeviceList.Count - 1
                    Dim category As String = pointMonitorList(index).SensorDeviceList(index2).Category
                    categoryList.Add(category)
                Next
            Next

            Dim sensorCategories As List(Of String) = categoryList.Distinct.ToList

            ' Deletion acts on the selected value, not the typed text, so the category removed is
            ' the one chosen in the list.
            Dim selectedCategory As String = cb_SensorCategory.SelectedValue
            Dim exist As Boolean
            exist = sensorCategories.Exists(Function(s) s = selectedCategory)

            If exist = True Then
                MessageBoxX.Show(String.Format("传感器类别【{0}】已经使用，不可删除！", selectedCategory), "错误", getSettingsWindow(), MessageBoxButton.OK, "ErrorTheme")
            Else
                cb_SensorCategory.Items.Remove(selectedCategory)
                bt_ItemAddOrDel.mIconFont = TextHelper.Unicode2IconFontCode("&#xe88b;")
                bt_ItemAddOrDel.mIconColor = New SolidColorBrush(Media.Colors.Green)
            End If

        End If
        ' Runs after both branches, including a refused deletion, so the list is rewritten even
        ' when nothing changed.
        saveSettings()
    End Sub

    Private Sub cb_SensorType_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' The button ends red only if the typed text equals some item: each mismatch sets green,
        ' the first match sets red and exits; with items A and B, text B gives green then red,
        ' while text C leaves it green.
        Dim cb_text As String = TryCast(e.OriginalSource, System.Windows.Controls.TextBox).Text
        Dim cb_Items = cb_SensorCategory.Items

        If cb_Items.Count > 0 Then
            For i = 0 To cb_Items.Count - 1
                If cb_text = cb_Items(i).ToString Then
                    bt_ItemAddOrDel.mIconFont = TextHelper.Unicode2IconFontCode("&#xe625;")
                    bt_ItemAddOrDel.mIconColor = New SolidColorBrush(Media.Colors.Red)
                    Exit Sub
                Else
                    bt_ItemAddOrDel.mIconFont = TextHelper.Unicode2IconFontCode("&#xe88b;")
                    bt_ItemAddOrDel.mIconColor = New SolidColorBrush(Media.Colors.Green)
                End If
            Next
        Else
            bt_ItemAddOrDel.mIconFont = TextHelper.Unicode2IconFontCode("&#xe88b;")
            bt_ItemAddOrDel.mIconColor = New SolidColorBrush(Media.Colors.Green)
        End If
    End Sub

    Private Sub cb_SensorType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Any non-empty selection puts the button into delete mode; clearing the selection leaves
        ' the mode unchanged.
        Dim cb_text As String = cb_SensorCategory.SelectedValue
        If Not String.IsNullOrEmpty(cb_text) Then
            bt_ItemAddOrDel.mIconFont = TextHelper.Unicode2IconFontCode("&#xe625;")
            bt_ItemAddOrDel.mIconColor = New SolidColorBrush(Media.Colors.Red)
        End If
    End Sub

End Class
