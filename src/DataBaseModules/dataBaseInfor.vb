Imports GalaSoft.MvvmLight

Namespace DataBaseModules
    Partial Public Class dataBaseInfor
        Inherits ViewModelBase

        ''' <summary>
        ''' User and server names start empty; the password starts as Nothing.
        ''' </summary>
        Public Property DataBaseUserName As String = String.Empty
        Public Property dataBaseServerName As String = String.Empty
        Public Property DataBasePassWord As String

        '信息存储周期(/min)
        Private _dataSaveCycle As Integer = 5
        ''' <summary>
        ''' Any nonzero value, including a negative one, is stored as is; 0 becomes 5, so assigning
        ''' 0 and reading back gives 5, and the field also starts at 5.
        ''' </summary>
        Public Property DataSaveCycle As Integer
            Get
                Return _dataSaveCycle
            End Get
            Set(value As Integer)
                If value <> 0 Then
                    _dataSaveCycle = value
                Else
                    _dataSaveCycle = 5
                End If

            End Set
        End Property


        Public Sub New()

        End Sub

    End Class
End Namespace
