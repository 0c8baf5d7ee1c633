' Stand-in for the maker's CalleTro.Common library (not served by any registry): NetworkHelper.
Imports System.Net.NetworkInformation

Public Class NetworkHelper
    ''' <summary>True when the host answers a ping; a server name's port (',') or instance ('\') is left out.</summary>
    Public Shared Function IsNetworkConnect(ip As String) As Boolean
        Try
            Using ping As New Ping()
                Return ping.Send(ip.Split(","c, "\"c)(0), 1000).Status = IPStatus.Success
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
