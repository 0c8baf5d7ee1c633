' Loads the monitor-point configuration from a JSON settings file and reshapes it for callers.
' Each read first makes sure the file exists by writing a bundled default resource when it is
' absent, then deserializes the whole file with Newtonsoft.Json into a list of either
' MonitorPointInfor or MonitorPointInforX. getActivatedMonitorPoints builds on the
' MonitorPointInforX read and keeps only enabled points and, within them, only enabled sensor
' devices. The two conversion overloads copy each MonitorPointInfor field by field into a new
' MonitorPointInforX and order both the points and their sensors by Index. No state is kept
' between calls, so every read goes back to disk.
Imports System.Collections.ObjectModel
Imports System.IO
Imports CalleTro.DigitalFactory.iPCP.SensorDeviceModels.SensorDevice
Imports Newtonsoft.Json

Namespace MonitorPointModels
    Public Class MonitorStation

#Region "监测站点读取和保存方法"


        ''' <summary>
        ''' 读取文件保存当前激活的监测站点
        ''' </summary>
        Shared Function getActivatedMonitorPoints() As List(Of MonitorPoint.MonitorPointInforX)

            ' Collects the enabled points in file order; an empty file list yields an empty
            ' result.
            Dim MonitorPointList_New As New List(Of MonitorPoint.MonitorPointInforX)
            ' A fresh read on every call, so the objects filtered below belong only to this call.
            Dim MonitorPointList = getMonitorPointsX()
            If MonitorPointList.Count > 0 Then
                For i = 0 To MonitorPointList.Count - 1
                                                    If MonitorPointList(i).IsEnable Then
                                                        Dim MonitorPointInforX_Enable = MonitorPointList(i)
                                                        Dim SensorDeviceList_Enable = New List(Of SensorDeviceInfor)
                                                        If MonitorPointInforX_Enable.SensorDeviceList.Count > 0 Then
                                                            For n = 0 To MonitorPointInforX_Enable.SensorDeviceList.Count - 1
                                                                                                                         ' Keeps only enabled devices and preserves their
                                                                                                                         ' original order.
                                                                                                                         If MonitorPointInforX_Enable.SensorDeviceList(n).IsEnable Then
                                                                                                                             SensorDeviceList_Enable.Add(MonitorPointInforX_Enable.SensorDeviceList(n))
                                                                                                                         End If
                                                                                                                     Next
                                                        End If
                                                        ' Replaces the device list on the point itself. For
                                                        ' example, devices [enabled, disabled, enabled]
                                                        ' leave a list of two.
                                                        MonitorPointInforX_Enable.SensorDeviceList = SensorDeviceList_Enable

                                                        ' A disabled point is dropped entirely, not just
                                                        ' emptied of its sensors.
                                                        MonitorPointList_New.Add(MonitorPointInforX_Enable)
                                                    End If
                                                Next
            End If

            Return MonitorPointList_New
        End Function

        ''' <summary>
        ''' 读取文件保存当前所有监测点
        ''' </summary>
        Shared Function getMonitorPointsX() As List(Of MonitorPoint.MonitorPointInforX)
            ' Runs before the read so that a first start gets the default settings rather than a
            ' missing-file exception.
            Create_DefaultMachineInforSetting()
            Dim result = File.ReadAllText(ConfigFilePath.MonitorPointInforSettingsPath.LocalPath)
            ' The file must hold a JSON array of points.
            Dim MonitorPointInforX As List(Of MonitorPoint.MonitorPointInforX) = JsonConvert.DeserializeObject(Of List(Of MonitorPoint.MonitorPointInforX))(result)
            Return MonitorPointInforX
        End Function

        ''' <summary>
        ''' 读取文件保存当前所有监测点
        ''' </summary>
        Shared Function getMonitorPoints() As List(Of MonitorPoint.MonitorPointInfor)
            ' Reads the same file as getMonitorPointsX but deserializes it into the base point
            ' type.
            Create_DefaultMachineInforSetting()
            Dim result = File.ReadAllText(ConfigFilePath.MonitorPointInforSettingsPath.LocalPath)
            Dim MonitorPointInfor As List(Of MonitorPoint.MonitorPointInfor) = JsonConvert.DeserializeObject(Of List(Of MonitorPoint.MonitorPointInfor))(result)
            Return MonitorPointInfor
        End Function

        ''' <summary>
        ''' 将观测点继承MonitorPointInfor的类转化为继承MonitorPointInforX的类
        ''' </summary>
        Shared Function ConvertMonitorPointToMonitorPointX(MonitorPointList As List(Of MonitorPoint.MonitorPointInfor)) As List(Of MonitorPoint.MonitorPointInforX)
            ' Builds new MonitorPointInforX objects; the source points are not modified.
            Dim MonitorPointListOfX As New List(Of MonitorPoint.MonitorPointInforX)
            If MonitorPointList.Count > 0 Then
                For i = 0 To MonitorPointList.Count - 1
                    ' Any field added to the point types must also be copied here and in the
                    ' ObservableCollection overload.
                    Dim MPX = New MonitorPoint.MonitorPointInforX With {
                    .IPAddressOfSerialServer = MonitorPointList(i).IPAddressOfSerialServer,
                    .PortOfSerialServer = MonitorPointList(i).PortOfSerialServer,
                    .DataSendCycleOfLEDDisplay = MonitorPointList(i).DataSendCycleOfLEDDisplay,
                    .LEDDisplayCardType = MonitorPointList(i).LEDDisplayCardType,
                    .LEDDisplayCardID = MonitorPointList(i).LEDDisplayCardID,
                    .LEDDisplayIsEnable = MonitorPointList(i).LEDDisplayIsEnable,
                    .ID = MonitorPointList(i).ID,
                    .Index = MonitorPointList(i).Index,
                    .IPAddressOfLEDDisplay = MonitorPointList(i).IPAddressOfLEDDisplay,
                    .IsEnable = MonitorPointList(i).IsEnable,
                    .Name = MonitorPointList(i).Name,
                    .SensorActiveState = MonitorPointList(i).SensorActiveState,
                    .SensorDeviceList = MonitorPointList(i).SensorDeviceList.ToList,
                    .Tag = MonitorPointList(i).Tag,
                    .TextOfLEDDisplay = MonitorPointList(i).TextOfLEDDisplay,
                    .IPAddressOfClientDisplay = MonitorPointList(i).IPAddressOfClientDisplay,
                    .ClientDisplayIsEnable = MonitorPointList(i).ClientDisplayIsEnable,
                    .PortOfClientDisplay = MonitorPointList(i).PortOfClientDisplay
                }
                    ' ToList above gives this point its own list, so sorting it does not reorder
                    ' the source's device collection. The device objects themselves are still
                    ' shared. Indices 3, 1, 2 end as 1, 2, 3.
                    MPX.SensorDeviceList.Sort(Function(x, y) x.Index.CompareTo(y.Index))
                    MonitorPointListOfX.Add(MPX)
                Next
                ' Sorts once, after every point has been added; an empty input skips both sorts.
                MonitorPointListOfX.Sort(Function(x, y) x.Index.CompareTo(y.Index))
            End If
            Return MonitorPointListOfX
        End Function

        ''' <summary>
        ''' 将观测点继承MonitorPointInfor的类转化为继承MonitorPointInforX的类
        ''' </summary>
        Shared Function ConvertMonitorPointToMonitorPointX(MonitorPointList As ObservableCollection(Of MonitorPoint.MonitorPointInfor)) As List(Of MonitorPoint.MonitorPointInforX)
            ' Does the same copy and sort as the List overload, taking an ObservableCollection
            ' instead.
            Dim MonitorPointListOfX As New List(Of MonitorPoint.MonitorPointInforX)
            If MonitorPointList.Count > 0 Then
                For i = 0 To MonitorPointList.Count - 1
                    Dim MPX = New MonitorPoint.MonitorPointInforX With {
                    .IPAddressOfSerialServer = MonitorPointList(i).IPAddressOfSerialServer,
                    .PortOfSerialServer = MonitorPointList(i).PortOfSerialServer,
                    .DataSendCycleOfLEDDisplay = MonitorPointList(i).DataSendCycleOfLEDDisplay,
                    .LEDDisplayCardType = MonitorPointList(i).LEDDisplayCardType,
                    .LEDDisplayCardID = MonitorPointList(i).LEDDisplayCardID,
                    .LEDDisplayIsEnable = MonitorPointList(i).LEDDisplayIsEnable,
                    .ID = MonitorPointList(i).ID,
                    .Index = MonitorPointList(i).Index,
                    .IPAddressOfLEDDisplay = MonitorPointList(i).IPAddressOfLEDDisplay,
                    .IsEnable = MonitorPointList(i).IsEnable,
                    .Name = MonitorPointList(i).Name,
                    .SensorActiveState = MonitorPointList(i).SensorActiveState,
                    .SensorDeviceList = MonitorPointList(i).SensorDeviceList.ToList,
                    .Tag = MonitorPointList(i).Tag,
                    .TextOfLEDDisplay = MonitorPointList(i).TextOfLEDDisplay,
                    .IPAddressOfClientDisplay = MonitorPointList(i).IPAddressOfClientDisplay,
                    .ClientDisplayIsEnable = MonitorPointList(i).ClientDisplayIsEnable,
                    .PortOfClientDisplay = MonitorPointList(i).PortOfClientDisplay
                }
                    ' Sorts the copied device list by ascending Index, leaving the source
                    ' collection's order unchanged.
                    MPX.SensorDeviceList.Sort(Function(x, y) x.Index.CompareTo(y.Index))
                    MonitorPointListOfX.Add(MPX)
                Next
                ' Orders the points by Index after the loop.
                MonitorPointListOfX.Sort(Function(x, y) x.Index.CompareTo(y.Index))
            End If
            Return MonitorPointListOfX
        End Function

        ''' <summary>
        ''' 设置传感器配置文件的默认值
        ''' </summary>
        Shared Sub Create_DefaultMachineInforSetting()
            ' Writes only when the file is missing, so an existing file, even an edited one, is
            ' never overwritten.
            If Not File.Exists(ConfigFilePath.MonitorPointInforSettingsPath.LocalPath) Then
                File.WriteAllText(ConfigFilePath.MonitorPointInforSettingsPath.LocalPath, My.Resources.MachineInforSettings)
            End If
        End Sub
#End Region

    End Class

End Namespace
