' Hosts a settings page that lists monitor points and their sensor devices in a tree and edits the
' selected one in a detail pane. A new tree selection swaps the detail grid for a
' MonitorPointViews or SensorDeviceViews bound to that item. It does so only after the previously
' selected item passes a completeness check, plus an RS485 address check for sensors; otherwise
' the old selection is restored. Events raised by the detail views keep each point's enable state
' and the tree order in step with monitorPointList, the collection the tree is bound to. Saving
' renumbers LED card IDs, builds each sensor's read command with a CRC, writes the JSON settings
' file, then pushes the LED card list and the SQL copy.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports CalleTro.Common
Imports CalleTro.DigitalFactory.iPCP.MonitorPointModels.MonitorPoint
Imports CalleTro.DigitalFactory.iPCP.MonitorPointModels.MonitorStation
Imports CalleTro.DigitalFactory.iPCP.SensorDeviceModels.SensorDevice
Imports CalleTro.Log
Imports Newtonsoft.Json
Imports Panuon.UI.Silver

''' <summary>
''' monitorPointList is the one source the tree binds to. ThePreviousSelectTreeViewItem and
''' hTreeViewItems hold UI state shared by the selection handler and the collapse handler.
''' </summary>
Public Class MonitorPointInforAndSensorInforViews

    ''' <summary>
    ''' 上一次选择的TreeViewItem
    ''' </summary>
    Private ThePreviousSelectTreeViewItem As TreeViewItem = Nothing

    ''' <summary>
    ''' Stack Panel页面上显示树形控件里所有的Item
    ''' </summary>
    Private hTreeViewItems As New List(Of TreeViewItem)

    Public Property dUIData As Object

    ''' <summary>
    ''' Bound as the tree's ItemsSource in the constructor, so adding, clearing or reordering it
    ''' updates the tree directly; every handler below finds points in it by ID.
    ''' </summary>
    Public Property monitorPointList As ObservableCollection(Of MonitorPointInfor)

    Public Sub New(height As Double)
        InitializeComponent()
        ' Assigning Resources replaces the whole dictionary with the Panuon.UI.Silver control
        ' styles for this page; it runs after InitializeComponent, so resources set on this
        ' element in XAML do not survive it.
        Me.Resources = New ResourceDictionary() With {
            .Source = New Uri("pack://application:,,,/Panuon.UI.Silver;component/Control.xaml")
        }

        monitorPointList = New ObservableCollection(Of MonitorPointInfor)
        Me.tv_MainMenu.ItemsSource = monitorPointList
        ' The tree's border takes the caller's height minus a fixed 110, e.g. a height of 700
        ' gives a 590 tall border.
        Me.border_MainMenu.Height = height - 110
    End Sub

    ''' <summary>
    ''' 保存按钮点击事件
    ''' </summary>
    Private Sub Save_Click(sender As Object, e As RoutedEventArgs)
        SaveSettings()
    End Sub

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        ' Points are appended one by one on Loaded rather than assigned as a new list, so the
        ' existing binding to monitorPointList stays in place and the tree receives one add
        ' notification per point.
        Dim hMonitorPoints As List(Of MonitorPointInfor) = getMonitorPoints()
        If hMonitorPoints.Count > 0 Then
            For hIndex As Integer = 0 To hMonitorPoints.Count - 1
                monitorPointList.Add(hMonitorPoints.Item(hIndex))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs on each tree selection. It first makes sure every top-level container's expander button
    ''' is wired to AutoCollapseTreeview, then lets the selection move only if the previously
    ''' selected item is valid.
    ''' </summary>
    Private Sub tv_MainMenu_ItemSelected(sender As Object, e As RoutedEventArgs)
        ' The wiring step is skipped while the tree has no items.
        If Me.tv_MainMenu.Items.Count > 0 Then

            ' Only top-level (monitor point) containers are tracked. The list is rebuilt when
            ' the containers change, after detaching the handlers from the old containers.
            If Me.tv_MainMenu.Items.Count <> hTreeViewItems.Count OrElse hTreeViewItems.Any(Function(h) Me.tv_MainMenu.ItemContainerGenerator.ContainerFromItem(h.DataContext) IsNot h) Then

                If hTreeViewItems.Count > 0 Then
                    For hIndex = 0 To hTreeViewItems.Count - 1
                        Dim hToggleButton As ToggleButton = TryCast(hTreeViewItems.Item(hIndex).Template.FindName("Expander", hTreeViewItems.Item(hIndex)), ToggleButton)
                        RemoveHandler hToggleButton.Click, AddressOf AutoCollapseTreeview
                    Next
                End If

                hTreeViewItems = New List(Of TreeViewItem)()
                For Each item In Me.tv_MainMenu.Items
                    Dim treeItem = CType(Me.tv_MainMenu.ItemContainerGenerator.ContainerFromItem(item), TreeViewItem)
                    hTreeViewItems.Add(treeItem)
                Next
            End If

            If hTreeViewItems.Count > 0 Then
                For hIndex = 0 To hTreeViewItems.Count - 1
                    ' Removing before adding leaves exactly one subscription per button, since
                    ' this block runs on every selection and AddHandler alone would stack
                    ' duplicate handlers.
                    Dim hToggleButton As ToggleButton = TryCast(hTreeViewItems.Item(hIndex).Template.FindName("Expander", hTreeViewItems.Item(hIndex)), ToggleButton)
                    RemoveHandler hToggleButton.Click, AddressOf AutoCollapseTreeview
                    AddHandler hToggleButton.Click, AddressOf AutoCollapseTreeview
                Next
            End If

        End If

        ' The routed event's OriginalSource is the TreeViewItem that was selected; any other
        ' source is ignored.
        Dim selectItem As TreeViewItem = TryCast(e.OriginalSource, TreeViewItem)
        If selectItem Is Nothing = False Then

            If ThePreviousSelectTreeViewItem Is Nothing = False Then
                ' Validation applies only when the previous item's data is one of the two model
                ' types; any other previous item lets the selection move freely.
                If ThePreviousSelectTreeViewItem.DataContext.GetType() Is GetType(MonitorPointInfor) OrElse ThePreviousSelectTreeViewItem.DataContext.GetType() Is GetType(SensorDeviceInfor) Then
                    ' ID is resolved late-bound on both DataContext objects; reselecting the same
                    ' item just rebuilds its detail page without validating.
                    If selectItem.DataContext.ID = ThePreviousSelectTreeViewItem.DataContext.ID Then
                        main_Menu(selectItem.DataContext)
                    Else
                        Dim hObject = ThePreviousSelectTreeViewItem.DataContext
                        Select Case hObject.GetType()
                            Case GetType(MonitorPointInfor)
                                ' An incomplete monitor point blocks the move: the old item is
                                ' reselected, the new one deselected and the old page rebuilt,
                                ' then a warning is shown over the SettingsViews window.
                                If CheckMonitorPointInforIsComplete(hObject) = False Then
                                    ThePreviousSelectTreeViewItem.IsSelected = True
                                    selectItem.IsSelected = False

                                    main_Menu(ThePreviousSelectTreeViewItem.DataContext)

                                    MessageBoxX.Show("请把必要信息填写完整！", "警告", getSettingsWindow(), MessageBoxButton.OK, "WarningTheme")
                                Else
                                    main_Menu(selectItem.DataContext)
                                    ' ThePreviousSelectTreeViewItem advances only where a
                                    ' selection is accepted, so it names the last accepted item.
                                    ThePreviousSelectTreeViewItem = selectItem
                                End If
                            ' The duplicate flag is recomputed from the current list before the
                            ' checks, comparing this sensor's RS485Address with the other sensors
                            ' under the point whose ID equals its ParentID.
                            Case GetType(SensorDeviceInfor)
                                ' Repeated when another sensor of the same monitor point has this RS485 address.
                                hObject.RS485IsRepeat = monitorPointList.Any(Function(p) p.ID = hObject.ParentID AndAlso p.SensorDeviceList.Any(Function(s) s IsNot hObject AndAlso s.RS485Address = hObject.RS485Address))
                                ' Completeness is tested before duplication, so an incomplete
                                ' sensor shows the fill-in warning even when its address is also
                                ' repeated.
                                If CheckSensorDeviceInforIsComplete(hObject) = False Then
                                    ThePreviousSelectTreeViewItem.IsSelected = True
                                    selectItem.IsSelected = False

                                    main_Menu(ThePreviousSelectTreeViewItem.DataContext)

                                    MessageBoxX.Show("请把必要信息填写完整！", "警告", getSettingsWindow(), MessageBoxButton.OK, "WarningTheme")
                                ElseIf hObject.RS485IsRepeat = True Then
                                    ThePreviousSelectTreeViewItem.IsSelected = True
                                    selectItem.IsSelected = False

                                    main_Menu(ThePreviousSelectTreeViewItem.DataContext)

                                    MessageBoxX.Show("RS485地址重复，请重新输入！", "错误", getSettingsWindow(), MessageBoxButton.OK, "ErrorTheme")
                                Else
                                    main_Menu(selectItem.DataContext)
                                    ThePreviousSelectTreeViewItem = selectItem
                                End If
                        End Select
                    End If
                Else
                    main_Menu(selectItem.DataContext)
                    ThePreviousSelectTreeViewItem = selectItem
                End If

            Else
                ' With no earlier selection, as on the first click after loading, the page opens
                ' without any check.
                main_Menu(selectItem.DataContext)
                ThePreviousSelectTreeViewItem = selectItem
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scans the application's open windows for the first SettingsViews instance to own the message
    ''' boxes; returns Nothing if none is open.
    ''' </summary>
    Private Function getSettingsWindow() As Window
        Dim hWindowCollection As WindowCollection = Application.Current.Windows
        For Each hWindow In hWindowCollection
            If hWindow.GetType() Is GetType(SettingsViews) Then
                Return hWindow
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Rebuilds the detail pane for the given data object. It detaches the handlers from an old
    ''' MonitorPointViews so the discarded page no longer drives this list, clears the grid and adds
    ''' a new view bound to the object. An object of neither model type leaves the pane empty.
    ''' </summary>
    Private Sub main_Menu(selectItem As Object)
        If Me.grid_SettingsPage.Children.Count > 0 Then
            ' Only the first child is inspected; the grid holds at most one page because it is
            ' cleared before each add.
            Dim ThePreviousPage As MonitorPointViews = TryCast(Me.grid_SettingsPage.Children.Item(0), MonitorPointViews)
            If ThePreviousPage IsNot Nothing Then
                RemoveHandler ThePreviousPage.EnableValueIsChanged, AddressOf EnableAllSensorDevice
                RemoveHandler ThePreviousPage.OrderIsChanged, AddressOf updateMonitorPointOrder
            End If
            Me.grid_SettingsPage.Children.Clear()
        End If

        If selectItem.GetType() Is GetType(MonitorPointInfor) Then
            Dim Page As MonitorPointViews = New MonitorPointViews()
            Page.DataContext = selectItem
            ' EnableValueIsChanged carries the point's enable switch down to its sensors, and
            ' OrderIsChanged re-sorts the tree and rewrites the settings file.
            AddHandler Page.EnableValueIsChanged, AddressOf EnableAllSensorDevice
            AddHandler Page.OrderIsChanged, AddressOf updateMonitorPointOrder
            Me.grid_SettingsPage.VerticalAlignment = VerticalAlignment.Top
            Me.grid_SettingsPage.HorizontalAlignment = HorizontalAlignment.Left
            Me.grid_SettingsPage.Margin = New Thickness(5, 5, 5, 5)
            Me.grid_SettingsPage.Children.Add(Page)
        End If

        If selectItem.GetType() Is GetType(SensorDeviceInfor) Then
            Dim Page As SensorDeviceViews = New SensorDeviceViews()
            Page.DataContext = selectItem
            ' A sensor's enable change recalculates the parent point's aggregate state through
            ' updateSensorDeviceInfor.
            AddHandler Page.EnableIsChanged, AddressOf updateSensorDeviceInfor
            Me.grid_SettingsPage.VerticalAlignment = VerticalAlignment.Top
            Me.grid_SettingsPage.HorizontalAlignment = HorizontalAlignment.Left
            Me.grid_SettingsPage.Margin = New Thickness(5, 5, 5, 5)
            Me.grid_SettingsPage.Children.Add(Page)
        End If
    End Sub

    ''' <summary>
    ''' Derives the parent point's SensorActiveState and IsEnable from how many of its sensors are
    ''' enabled: with 3 sensors, 0 enabled gives IsNothing and a disabled point, 3 gives IsAll and 2
    ''' gives IsPart, and the last two both enable the point. A point with no sensors counts 0
    ''' enabled and becomes IsNothing.
    ''' </summary>
    Friend Sub updateSensorDeviceInfor(SettingsValue As SensorDeviceInfor)
        For index = 0 To monitorPointList.Count - 1
            If monitorPointList.Item(index).ID = SettingsValue.ParentID Then
                Dim hValue As Integer = 0
                For hIndex = 0 To monitorPointList.Item(index).SensorDeviceList.Count - 1
                    If monitorPointList.Item(index).SensorDeviceList.Item(hIndex).IsEnable = True Then
                        hValue += 1
                    End If
                Next

                If hValue = 0 Then
                    monitorPointList.Item(index).SensorActiveState = Enums.SensorDeviceActiveState.IsNothing
                    monitorPointList.Item(index).IsEnable = False
                ElseIf hValue = monitorPointList.Item(index).SensorDeviceList.Count Then
                    monitorPointList.Item(index).SensorActiveState = Enums.SensorDeviceActiveState.IsAll
                    monitorPointList.Item(index).IsEnable = True
                Else
                    monitorPointList.Item(index).SensorActiveState = Enums.SensorDeviceActiveState.IsPart
                    monitorPointList.Item(index).IsEnable = True
                End If

                ' IDs are treated as unique; only the first matching point is updated.
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Renumbers LEDDisplayCardID from 1 in list order, so the card ID follows the tree position,
    ''' e.g. the third point gets 3. The result is the next free ID: count + 1, or 1 for an empty
    ''' list.
    ''' </summary>
    Private Function calLEDDisplayCardID() As Integer
        If monitorPointList.Count > 0 Then
            For index = 0 To monitorPointList.Count - 1
                monitorPointList.Item(index).LEDDisplayCardID = index + 1
            Next
            Return monitorPointList.Count + 1
        End If
        Return 1
    End Function

    ''' <summary>
    ''' The file write and later steps run only when the converted list is non-empty, so saving with
    ''' no points leaves any existing settings file as it was.
    ''' </summary>
    Private Sub SaveSettings()
        Try
            '计算每个监测点的LED显示屏卡号
            calLEDDisplayCardID()

            Dim hMonitorPointList As List(Of MonitorPointInfor) = New List(Of MonitorPointInfor)()
            If Me.tv_MainMenu.ItemsSource IsNot Nothing Then
                For Each item In Me.tv_MainMenu.Items
                    ' Each item is a bound MonitorPointInfor itself, so the fields set below
                    ' change the live data behind the page.
                    Dim monitorPoint As MonitorPointInfor = item
                    If monitorPoint.SensorDeviceList.Count > 0 Then
                        For hIndex = 0 To monitorPoint.SensorDeviceList.Count - 1
                            If String.IsNullOrEmpty(monitorPoint.SensorDeviceList.Item(hIndex).DataCodeFormat.DefMeasureDataSize) = False Then
                                ' The reply length is 3 + the number strHexToDec gives for
                                ' DefMeasureDataSize + 2; if that number is 4, the length is 9.
                                monitorPoint.SensorDeviceList.Item(hIndex).DataCodeFormat.datasLength = 3 + UnitConversion.Programmer.strHexToDec(monitorPoint.SensorDeviceList.Item(hIndex).DataCodeFormat.DefMeasureDataSize) + 2
                            End If
                            ' A command is built only for a sensor with an RS485 address of 0 or
                            ' more and both register fields filled; And, unlike AndAlso, evaluates
                            ' all three tests each time.
                            If monitorPoint.SensorDeviceList.Item(hIndex).RS485Address > -1 And String.IsNullOrEmpty(monitorPoint.SensorDeviceList.Item(hIndex).DeviceCommand.RegisterAddress) = False And String.IsNullOrEmpty(monitorPoint.SensorDeviceList.Item(hIndex).DeviceCommand.DataAmount) = False Then
                                ' The command text joins the address from DecTostrHex, the literal
                                ' "03", RegisterAddress and DataAmount. CRC16 of that text is
                                ' appended before the whole string becomes the CommandCode bytes.
                                Dim CmdString As String = $"{UnitConversion.Programmer.DecTostrHex(monitorPoint.SensorDeviceList.Item(hIndex).RS485Address)}{"03"}{monitorPoint.SensorDeviceList.Item(hIndex).DeviceCommand.RegisterAddress}{monitorPoint.SensorDeviceList.Item(hIndex).DeviceCommand.DataAmount}"
                                monitorPoint.SensorDeviceList.Item(hIndex).DeviceCommand.CommandCode = UnitConversion.Programmer.strHexToByte($"{CmdString}{CRC16.CalCRC16Code(CmdString)}")
                            End If
                        Next
                    End If
                    hMonitorPointList.Add(monitorPoint)
                Next
            End If

            ' The MonitorPointInforX list from this conversion is what gets serialized and what
            ' the LED card list is built from.
            Dim SettingsValue As List(Of MonitorPointInforX) = ConvertMonitorPointToMonitorPointX(hMonitorPointList)

            If SettingsValue.Count > 0 Then
                Dim json As String = JsonConvert.SerializeObject(SettingsValue)
                Dim directoryName As String = System.IO.Path.GetDirectoryName(ConfigFilePath.MonitorPointInforSettingsPath.LocalPath)
                If Directory.Exists(directoryName) = False Then
                    Directory.CreateDirectory(directoryName)
                End If
                ' Any existing file is deleted, then the whole list is written as one JSON text.
                If File.Exists(ConfigFilePath.MonitorPointInforSettingsPath.LocalPath) Then
                    System.IO.File.Delete(ConfigFilePath.MonitorPointInforSettingsPath.LocalPath)
                End If
                File.WriteAllText(ConfigFilePath.MonitorPointInforSettingsPath.LocalPath, json)

                ' Only points with the LED display enabled get a card entry, carrying the ID set
                ' by calLEDDisplayCardID, the card type and the display IP.
                Dim hList As List(Of EQ2008_DLL.CardInfor) = New List(Of EQ2008_DLL.CardInfor)
                For hIndex = 0 To SettingsValue.Count - 1
                    Dim hMonitorPoint = SettingsValue.Item(hIndex)
                    If hMonitorPoint.LEDDisplayIsEnable = True Then
                        hList.Add(New EQ2008_DLL.CardInfor() With {.CardId = hMonitorPoint.LEDDisplayCardID, .CardType = (Function(value As String) As Enums.DisplayCardType
                                                                                                                            ' Maps the stored card type text to the enum by
                                                                                                                            ' comparing it with the names EQ2011 and EQ2023; any
                                                                                                                            ' other text leaves hCardType at the enum's default
                                                                                                                            ' value.
                                                                                                                            Dim hCardType As Enums.DisplayCardType
                                                                                                                            If value = Enums.DisplayCardType.EQ2011.ToString() Then
                                                                                                                                hCardType = Enums.DisplayCardType.EQ2011
                                                                                                                            ElseIf value = Enums.DisplayCardType.EQ2023.ToString() Then
                                                                                                                                hCardType = Enums.DisplayCardType.EQ2023
                                                                                                                            End If
                                                                                                                            Return hCardType
                                                                                                                        End Function)(hMonitorPoint.LEDDisplayCardType), .CardIp = hMonitorPoint.IPAddressOfLEDDisplay})
                    End If
                Next
                ' The card list goes to EQ2008_DLL in one call, even when no point has its LED
                ' display enabled.
                EQ2008_DLL.SaveEQ2008_Dll_Set(hList)

                ' The client display panels read their point's settings from SQL Server: the
                ' activated points with their enabled sensors, read back from the file just written,
                ' as the station polls and sends them.
                Dim connection = SQLHelper.ConnectSQL(DataBaseModules.dataBaseInfor.getSQlConnectCMD)
                ' If ConnectSQL returns Nothing, the SQL step is skipped without a message; by
                ' then the file and card settings are already saved.
                If connection IsNot Nothing Then
                    DataBaseModules.SQLDataBase.SaveSettingsToSQL(connection, getActivatedMonitorPoints())
                    SQLHelper.closeSQL(connection)
                End If
            End If

        Catch ex As Exception
            ' Every failure is logged and shown to the user. Commands built before the failure
            ' remain on the in-memory items.
            ErrorLog.WriteErrorLog("0x0005", ex.Message, "数字工厂")
            MessageBoxX.Show("保存失败！" & ex.Message, "错误", getSettingsWindow(), MessageBoxButton.OK, "ErrorTheme")
        End Try
    End Sub

    ''' <summary>
    ''' A point is complete when it has a name and the settings of each enabled output. The LED
    ''' display needs a positive send cycle, a card type and an IP; the client display needs an IP
    ''' and a port whose Val is above 0. Outputs that are switched off are not checked.
    ''' </summary>
    Private Function CheckMonitorPointInforIsComplete(itemData As MonitorPointInfor) As Boolean
        If String.IsNullOrEmpty(itemData.Name) Then
            Return False
        End If

        If itemData.LEDDisplayIsEnable Then
            If itemData.DataSendCycleOfLEDDisplay <= 0 Then
                Return False
            End If

            If String.IsNullOrEmpty(itemData.LEDDisplayCardType) Then
                Return False
            End If

            If String.IsNullOrEmpty(itemData.IPAddressOfLEDDisplay) Then
                Return False
            End If
        End If

        If itemData.ClientDisplayIsEnable Then
            If String.IsNullOrEmpty(itemData.IPAddressOfClientDisplay) Then
                Return False
            End If

            If Val(itemData.PortOfClientDisplay) <= 0 Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' A sensor is complete only with a name, a category, an RS485 address of 0 or more, and
    ''' positive valid-data range, criterion range and tolerance. It also needs non-empty register
    ''' address, data amount and measure data size, the three inputs SaveSettings uses to build the
    ''' command and the reply length.
    ''' </summary>
    Private Function CheckSensorDeviceInforIsComplete(itemData As SensorDeviceInfor) As Boolean
        If String.IsNullOrEmpty(itemData.Name) Then
            Return False
        End If

        If itemData.MaxRangeOfValidData <= 0 Then
            Return False
        End If

        If itemData.MaxRangeOfCriterionData <= 0 Then
            Return False
        End If

        If String.IsNullOrEmpty(itemData.Category) Then
            Return False
        End If

        If itemData.RS485Address < 0 Then
            Return False
        End If

        If itemData.ToleranceOfData <= 0 Then
            Return False
        End If

        If String.IsNullOrEmpty(itemData.DeviceCommand.RegisterAddress) Then
            Return False
        End If

        If String.IsNullOrEmpty(itemData.DeviceCommand.DataAmount) Then
            Return False
        End If

        If String.IsNullOrEmpty(itemData.DataCodeFormat.DefMeasureDataSize) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Applies a point's enable switch to all of its sensors and sets the aggregate state to IsAll
    ''' or IsNothing to match. Only changes whose source is ManualChange are applied. Unlike
    ''' updateSensorDeviceInfor, a point with no sensors still becomes IsAll when enabled.
    ''' </summary>
    Private Sub EnableAllSensorDevice(id As String, IsEnable As Boolean, source As Enums.OperationSource)
        If source = Enums.OperationSource.ManualChange Then

            If monitorPointList.Count > 0 Then
                For index = 0 To monitorPointList.Count - 1
                    If id = monitorPointList.Item(index).ID Then
                        If monitorPointList.Item(index).SensorDeviceList.Count > 0 Then
                            For hIndex = 0 To monitorPointList.Item(index).SensorDeviceList.Count - 1
                                monitorPointList.Item(index).SensorDeviceList.Item(hIndex).IsEnable = IsEnable
                            Next
                        End If
                        If IsEnable Then
                            monitorPointList.Item(index).SensorActiveState = Enums.SensorDeviceActiveState.IsAll
                        Else
                            monitorPointList.Item(index).SensorActiveState = Enums.SensorDeviceActiveState.IsNothing
                        End If

                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the new Index on the point with the given ID, sorts the whole list by Index and refills
    ''' the bound collection so the tree shows the new order. It then writes the settings file at
    ''' once, without the card renumbering or command building of SaveSettings. List.Sort is not
    ''' stable, so points with equal Index may change places.
    ''' </summary>
    Private Sub updateMonitorPointOrder(id As String, index As Integer)
        If monitorPointList.Count > 0 Then
            For hIndex = 0 To monitorPointList.Count - 1
                If id = monitorPointList.Item(hIndex).ID Then
                    monitorPointList.Item(hIndex).Index = index
                    Exit For
                End If
            Next
        End If
        Dim hList As List(Of MonitorPointInfor) = monitorPointList.ToList
        hList.Sort(Function(x, y) x.Index.CompareTo(y.Index))
        ' Clearing and re-adding makes the tree generate new containers; tv_MainMenu_ItemSelected
        ' sees the changed containers and rewires hTreeViewItems on the next selection.
        monitorPointList.Clear()
        For hIndex = 0 To hList.Count - 1
            monitorPointList.Add(hList.Item(hIndex))
        Next

        Dim SettingsValue As List(Of MonitorPointInforX) = ConvertMonitorPointToMonitorPointX(monitorPointList)

        If SettingsValue.Count > 0 Then
            ' Same write sequence as in SaveSettings; with no points nothing is written.
            Dim json As String = JsonConvert.SerializeObject(SettingsValue)
            Dim directoryName As String = System.IO.Path.GetDirectoryName(ConfigFilePath.MonitorPointInforSettingsPath.LocalPath)
            If Directory.Exists(directoryName) = False Then
                Directory.CreateDirectory(directoryName)
            End If
            If File.Exists(ConfigFilePath.MonitorPointInforSettingsPath.LocalPath) Then
                System.IO.File.Delete(ConfigFilePath.MonitorPointInforSettingsPath.LocalPath)
            End If
            File.WriteAllText(ConfigFilePath.MonitorPointInforSettingsPath.LocalPath, json)
        End If
    End Sub


    ''' <summary>
    ''' Clicking any top-level expander collapses every tracked point, then walks up the visual tree
    ''' from the clicked element to the nearest TreeViewItem and expands it. At most one tracked
    ''' point is left open, and clicking an open point's expander keeps it open.
    ''' </summary>
    Private Sub AutoCollapseTreeview(sender As Object, e As RoutedEventArgs)
        For hIndex = 0 To hTreeViewItems.Count - 1
            hTreeViewItems.Item(hIndex).IsExpanded = False
        Next
        Dim depObj As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
        ' GetType() Is GetType(TreeViewItem) matches only that exact type, so a subclass of
        ' TreeViewItem would be walked past.
        While Not depObj Is Nothing AndAlso depObj.GetType() IsNot GetType(TreeViewItem)
            depObj = VisualTreeHelper.GetParent(depObj)
        End While
        If depObj Is Nothing = False Then
            Dim hTreeViewItem As TreeViewItem = TryCast(depObj, TreeViewItem)
            hTreeViewItem.IsExpanded = True
        End If
    End Sub
End Class
