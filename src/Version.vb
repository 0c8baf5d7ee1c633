''' <summary>
''' Product identity constants; only ComplileTime is set per instance.
''' </summary>
Public Class Version
    ''' <summary>
    ''' 产品名称
    ''' </summary>
    Public Const ProductName As String = "数字工厂"
    ''' <summary>
    ''' 产品编号
    ''' </summary>
    Public Const ProductCode As String = "DigitalFactory"
    ''' <summary>
    ''' 产品数据库名称
    ''' </summary>
    Public Const ProductDBaseName As String = "DigitalFactory"
    ''' <summary>
    ''' 开发公司
    ''' </summary>
    Public Const Company As String = "drasarix"
    ''' <summary>
    ''' 备注
    ''' </summary>
    Public Const Description As String = "CalleTro"
    ''' <summary>
    ''' 版本号
    ''' </summary>
    Public Const AppVersion As String = "4.0.15"
    ''' <summary>
    ''' 编译时间
    ''' </summary>
    ''' <remarks></remarks>
    Public ComplileTime As String
    Public Const FileVersion = "4.0.15"
    Sub New()
        ' ComplileTime is the last write time of the running assembly file, formatted with the
        ' current culture, so rewriting the file changes it.
        Dim dt = IO.File.GetLastWriteTime(Me.GetType.Assembly.Location)    '获取文本最后更改时间
        ComplileTime = dt.ToString '获取文本最后更改时间
    End Sub
End Class
