' Stand-in for the maker's CalleTro.Common library (not served by any registry): SQLHelper.
Imports System.Data.SqlClient

Public Class SQLHelper
    Public Class DataBaseInfor
        Public Property DataBaseName As String
        Public Property IPaddress As String
        Public Property UserName As String
        Public Property PassWord As String
    End Class

    ''' <summary>SQL Server login connection string for the given server, database and account.</summary>
    Public Shared Function getSQLConnectCommand(infor As DataBaseInfor) As String
        Dim builder As New SqlConnectionStringBuilder With {
            .DataSource = infor.IPaddress,
            .InitialCatalog = infor.DataBaseName,
            .UserID = infor.UserName,
            .Password = infor.PassWord,
            .ConnectTimeout = 5
        }
        Return builder.ConnectionString
    End Function

    ''' <summary>An open connection, or Nothing when it cannot be opened.</summary>
    Public Shared Function ConnectSQL(connectCommand As String) As SqlConnection
        Dim connection As SqlConnection = Nothing
        Try
            connection = New SqlConnection(connectCommand)
            connection.Open()
            Return connection
        Catch ex As Exception
            If connection IsNot Nothing Then connection.Dispose()
            Return Nothing
        End Try
    End Function

    Public Shared Sub closeSQL(connection As SqlConnection)
        If connection IsNot Nothing Then
            connection.Close()
            connection.Dispose()
        End If
    End Sub

    Public Shared Function IsConnectSQL(connectCommand As String) As Boolean
        Dim connection = ConnectSQL(connectCommand)
        closeSQL(connection)
        Return connection IsNot Nothing
    End Function
End Class
