' Loads the general settings file into a GeneralSettings object. getSensorCategorys first ensures
' the file exists, seeding it from the GeneralSettings text in My.Resources, then parses its JSON
' with Json.NET.
Imports System.IO
Imports GalaSoft.MvvmLight
Imports Newtonsoft.Json

Namespace GeneralModels
Public Class GeneralSettings
    Inherits ViewModelBase

    ''' <summary>
    ''' 设置参数---信号灯故障类型
    ''' </summary>
    ''' <returns></returns>
    <JsonConverter(GetType(JsonStringArrayConverter))>
    Public Property SensorCategory As String()
    Public Sub New()
    End Sub

    ''' <summary>
    ''' 获取配置文件
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function getSensorCategorys() As GeneralSettings

        ' Runs first, so on a first launch the read below finds a file instead of failing.
        Create_DefaultGeneralSetting()

        Return JsonConvert.DeserializeObject(Of GeneralSettings)(
        File.ReadAllText(GeneralSettingsPath.LocalPath))
    End Function

    ''' <summary>
    ''' 创建默认配置文件
    ''' </summary>
    Public Shared Sub Create_DefaultGeneralSetting()

        ' An existing file is left as it is; only a missing one gets the default text.
        If (Not File.Exists(GeneralSettingsPath.LocalPath)) Then
            File.WriteAllText(GeneralSettingsPath.LocalPath, My.Resources.GeneralSettings)
        End If

    End Sub


End Class
End Namespace
