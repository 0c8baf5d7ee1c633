' Reads the transport timing and retry settings from a JSON file, falling back to a default-valued
' instance when the file is missing. Create_DefaultTransportRuleSetting separately writes the
' bundled default file, and only when no file exists.
Imports System.IO
Imports Newtonsoft.Json

Namespace TransportRuleModels
    Public Class TransportRule
        ''' <summary>
        ''' 数据发送总次数
        ''' </summary>
        Public Property DataSendNum As Integer
        ''' <summary>
        ''' 两次数据发送之间的间隔时间
        ''' </summary>
        Public Property DataSendSpan As Integer
        ''' <summary>
        ''' 数据校验等待时间
        ''' </summary>
        Public Property DataVerify As Integer
        ''' <summary>
        ''' 等待下位机响应时间
        ''' </summary>
        Public Property WaitForData As Integer

        Shared Function getTransportRule() As TransportRule
            Dim path As String = ConfigFilePath.comConfigPath.LocalPath
            ' A missing file leaves every setting at 0 and creates no file; getTransportRule never
            ' writes the default itself.
            If IO.File.Exists(path) Then
                Dim result = File.ReadAllText(ConfigFilePath.comConfigPath.LocalPath)
                Dim transport As TransportRule = JsonConvert.DeserializeObject(Of TransportRule)(result)
                Return transport
            Else
                Return New TransportRule
            End If
        End Function

        Shared Sub Create_DefaultTransportRuleSetting()
            If Not File.Exists(ConfigFilePath.comConfigPath.LocalPath) Then
                ' An existing file is never overwritten.
                File.WriteAllText(ConfigFilePath.comConfigPath.LocalPath, My.Resources.TransportRule)
            End If
        End Sub
    End Class
End Namespace
