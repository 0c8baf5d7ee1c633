' Wraps a native LED controller library through Declare entries, and adds helpers that push images
' and text to a card in real-time mode and keep the INI settings file that describes each card.
' Each real-time helper connects, sends, then disconnects in a Finally block. SendImage also holds
' a shared lock for that whole sequence. AddProgram stores the program index that the Add*
' declarations take as their last argument. CardInfor lists feed SaveEQ2008_Dll_Set, which
' rewrites the whole INI file; DelEQ2008_Dll_Set cuts one card's section back out.
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports CalleTro.Log

Public Class EQ2008_DLL
    Private Const EQDLL As String = "EQ2008_Dll.dll"
    ''' <summary>
    ''' Colors are in Win32 COLORREF order, with red in the low byte, so &amp;H0000FF is red and
    ''' &amp;H00FFFF (red plus green) is yellow.
    ''' </summary>
    Public g_iGreen As Integer = &H00FF00
    Public g_iYellow As Integer = &H00FFFF
    Public g_iRed As Integer = &H0000FF
    Public g_iBlack As Integer = &H0
    ''' <summary>
    ''' Holds the value returned by the last AddProgram call on this instance; the Add* declarations
    ''' expect it as iProgramIndex.
    ''' </summary>
    Public g_iProgramIndex As Integer = 0
    Public g_iProgramCount As Integer = 0

    ''' <summary>
    ''' 添加节目，返回节目索引：</summary>
    ''' <param name="CardID"></param>
    ''' <param name="bWaitToEnd">是否等待该节目播放时间到，函数才返回：</param>
    ''' <param name="iPlayTime">每个节目播放时间（&lt;=10 表示10秒每轮播，0到-120*1000表示常驻播放）：</param>
    ''' <returns></returns>
    Public Declare Function User_AddProgram Lib "EQ2008_Dll.dll" (ByVal CardID As Integer, ByVal bWaitToEnd As Boolean, ByVal iPlayTime As Integer) As Integer
    ''' <summary>
    ''' 删除所有节目：
    ''' </summary>
    ''' <returns></returns>
    Public Declare Function User_DelAllProgram Lib "EQ2008_Dll.dll" (ByVal CardID As Integer) As Boolean
    ''' <summary>
    ''' Each Add* call passes its structure ByRef, so the native side receives a pointer to it, and
    ''' the Integer result comes straight back from the library.
    ''' </summary>
    Public Declare Function User_AddSingleText Lib "EQ2008_Dll.dll" (ByVal CardID As Integer, ByRef pSingleText As EQ2008_DataStruct.User_SingleText, ByVal iProgramIndex As Integer) As Integer
    Public Declare Function User_AddText Lib "EQ2008_Dll.dll" (ByVal CardID As Integer, ByRef pText As EQ2008_DataStruct.User_Text, ByVal iProgramIndex As Integer) As Integer
    Public Declare Function User_AddTime Lib "EQ2008_Dll.dll" (ByVal CardID As Integer, ByRef pdateTime As EQ2008_DataStruct.User_DateTime, ByVal iProgramIndex As Integer) As Integer
    Public Declare Function User_AddBmpZone Lib "EQ2008_Dll.dll" (ByVal CardID As Integer, ByRef pBmp As EQ2008_DataStruct.User_Bmp, ByVal iProgramIndex As Integer) As Integer
    ''' <summary>
    ''' Takes an in-memory GDI bitmap handle; User_AddBmpFile below takes a file path instead, and
    ''' both return Boolean rather than an index.
    ''' </summary>
    Public Declare Function User_AddBmp Lib "EQ2008_Dll.dll" (ByVal CardID As Integer, ByVal iBmpPartNum As Integer, ByVal hBitmap As IntPtr, ByRef pMoveSet As EQ2008_DataStruct.User_MoveSet, ByVal iProgramIndex As Integer) As Boolean
    Public Declare Function User_AddBmpFile Lib "EQ2008_Dll.dll" (ByVal CardID As Integer, ByVal iBmpPartNum As Integer, ByVal strFileName As String, ByRef pMoveSet As EQ2008_DataStruct.User_MoveSet, ByVal iProgramIndex As Integer) As Boolean
    Public Declare Function User_AddRTF Lib "EQ2008_Dll.dll" (ByVal CardID As Integer, ByRef pRTF As EQ2008_DataStruct.User_RTF, ByVal iProgramIndex As Integer) As Integer
    Public Declare Function User_AddTimeCount Lib "EQ2008_Dll.dll" (ByVal CardID As Integer, ByRef pTimeCount As EQ2008_DataStruct.User_Timer, ByVal iProgramIndex As Integer) As Integer
    Public Declare Function User_AddTemperature Lib "EQ2008_Dll.dll" (ByVal CardID As Integer, ByRef pTemperature As EQ2008_DataStruct.User_Temperature, ByVal iProgramIndex As Integer) As Integer
    Public Declare Function User_SendToScreen Lib "EQ2008_Dll.dll" (ByVal CardID As Integer) As Boolean
    ''' <summary>
    ''' 实时传输连接
    ''' </summary>
    ''' <param name="CardID"></param>
    ''' <returns></returns>
    Public Declare Function User_RealtimeConnect Lib "EQ2008_Dll.dll" (ByVal CardID As Integer) As Boolean
    ''' <summary>
    ''' Sends a GDI bitmap handle to the given rectangle. SendImage passes a handle from GetHbitmap
    ''' here and deletes it afterwards.
    ''' </summary>
    Public Declare Function User_RealtimeSendData Lib "EQ2008_Dll.dll" (ByVal CardID As Integer, ByVal x As Integer, ByVal y As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal hBitmap As IntPtr) As Boolean
    Public Declare Function User_RealtimeSendBmpData Lib "EQ2008_Dll.dll" (ByVal CardID As Integer, ByVal x As Integer, ByVal y As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal strFileName As String) As Boolean
    Public Declare Function User_RealtimeSendText Lib "EQ2008_Dll.dll" (ByVal CardID As Integer, ByVal x As Integer, ByVal y As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal strText As String, ByRef pFontInfo As EQ2008_DataStruct.User_FontSet) As Boolean
    ''' <summary>
    ''' 实时传输断开
    ''' </summary>
    ''' <param name="CardID"></param>
    ''' <returns></returns>
    Public Declare Function User_RealtimeDisConnect Lib "EQ2008_Dll.dll" (ByVal CardID As Integer) As Boolean
    Public Declare Function User_RealtimeScreenClear Lib "EQ2008_Dll.dll" (ByVal CardID As Integer) As Boolean
    Public Declare Function User_AdjustTime Lib "EQ2008_Dll.dll" (ByVal CardID As Integer) As Boolean
    ''' <summary>
    ''' 开启设备显示
    ''' </summary>
    ''' <param name="CardID"></param>
    ''' <returns></returns>
    Public Declare Function User_OpenScreen Lib "EQ2008_Dll.dll" (ByVal CardID As Integer) As Boolean
    Public Declare Function User_CloseScreen Lib "EQ2008_Dll.dll" (ByVal CardID As Integer) As Boolean
    ''' <summary>
    '''  调亮度：(只限于875S-B(幕连款)，对于别款都不支持调亮度；85C-Y(户外可调时改4行亮度代码)设亮度，小于100时有颜色设置才有效果，如黑色无效需用全局亮度时，发送灭亮度后，再发灭亮度或亮度30到90的任意值。）
    ''' </summary>
    ''' <param name="CardID"></param>
    ''' <param name="iLightDegreen"></param>
    ''' <returns></returns>
    Public Declare Function User_SetScreenLight Lib "EQ2008_Dll.dll" (ByVal CardID As Integer, ByVal iLightDegreen As Integer) As Boolean
    ''' <summary>
    ''' Takes the path of a settings file, such as the one SaveEQ2008_Dll_Set writes to
    ''' iniSettingsFilePath.
    ''' </summary>
    Public Declare Sub User_ReloadIniFile Lib "EQ2008_Dll.dll" (ByVal strEQ2008_Dll_Set_Path As String)

#Region "ShowText"

    ''' <summary>
    ''' Shared across all instances, so only one SendImage can run its connect-send-disconnect
    ''' sequence at a time in the process.
    ''' </summary>
    Private Shared LockState As New Object
    ''' <summary>
    ''' Resolved against the current directory when the class is first used, not when a save or
    ''' delete runs.
    ''' </summary>
    Private Shared iniSettingsFilePath As String = Path.Combine(Environment.CurrentDirectory, "EQ2008_Dll_Set.ini")

    Public Sub AddProgram(g_iCardID As Integer)
        ' With bWaitToEnd False and a play time of 10, the program rotates every 10 seconds per
        ' the declaration's own notes.
        g_iProgramIndex = EQ2008_DLL.User_AddProgram(g_iCardID, False, 10)
    End Sub

    ''' <summary>
    ''' The incoming image is scaled to the fixed 128x96 panel size. It is then saved to PNG in
    ''' memory and read back, which gives a fresh Bitmap to take a GDI handle from.
    ''' </summary>
    Public Shared Sub SendImage(CardID As Integer, bmp As Bitmap)
        SyncLock LockState
            Try
                If EQ2008_DLL.User_RealtimeConnect(CardID) = True Then
                    Dim iDestX = 0
                    Dim iDestY = 0
                    Dim iWidth = 128
                    Dim iHeight = 96
                    ' Reassigning bmp means the Dispose further down releases this resized copy,
                    ' not the caller's bitmap.
                    bmp = New Bitmap(bmp, New Size(iWidth, iHeight))
                    Dim ms = New IO.MemoryStream
                    bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                    Dim pngBitmap = New Bitmap(ms)
                    ' GetHbitmap creates an unmanaged GDI object that the garbage collector does
                    ' not track, so DeleteObject must release it after the send.
                    Dim hBitmap = pngBitmap.GetHbitmap()
                    EQ2008_DLL.User_RealtimeSendData(CardID, iDestX, iDestY, iWidth, iHeight, hBitmap)

                    pngBitmap.Dispose()
                    ms.Dispose()
                    bmp.Dispose()
                    EQ2008_DLL.DeleteObject(hBitmap)
                End If
            Catch ex As Exception
                ErrorLog.WriteErrorLog("0x030001", ex.Message + ex.StackTrace, "DigitalFactory")
            Finally
                ' Runs even when the connection attempt returned False or a step threw, so every
                ' attempt ends with a disconnect.
                EQ2008_DLL.User_RealtimeDisConnect(CardID)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Draws red text in the bottom strip of the 128x96 panel: starting at row 82, about 14 rows
    ''' remain for the 10-point font. This method runs without LockState.
    ''' </summary>
    Public Sub sendText(CardID As Integer, text As String)

        Try
            Dim pFontInfo As EQ2008_DataStruct.User_FontSet = FontInformation(g_iRed)
            Dim iDestX = 0
            Dim iDestY = 82
            Dim iWidth = 128
            Dim iHeight = 96
            ' The connect result is not checked here, so the send is attempted whatever it
            ' returns.
            EQ2008_DLL.User_RealtimeConnect(CardID)
            EQ2008_DLL.User_RealtimeSendText(CardID, iDestX, iDestY, iWidth, iHeight, text, pFontInfo)

        Catch ex As Exception
            ErrorLog.WriteErrorLog("0x030002", ex.Message + ex.StackTrace, "DigitalFactory")
        Finally
            EQ2008_DLL.User_RealtimeDisConnect(CardID)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the managed array into an unmanaged block of exactly bytes.Length bytes and returns
    ''' its address.
    ''' </summary>
    Private Function BytesToIntptr(bytes As Byte()) As IntPtr
        Dim size As Integer = bytes.Length
        Dim buffer As IntPtr = Marshal.AllocHGlobal(size)
        ' The caller owns the buffer and frees it with Marshal.FreeHGlobal; it is freed here only
        ' when the copy fails.
        Try

            Marshal.Copy(bytes, 0, buffer, size)
            Return buffer
        Catch
            Marshal.FreeHGlobal(buffer)
            Throw
        End Try
    End Function
    Private Function Bitmap2Byte(bitmap As Bitmap) As Byte()

        Using stream As New MemoryStream()
            bitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Bmp)
            ' VB array bounds are upper indexes, so Length - 1 gives exactly Length elements. For
            ' example, a 100-byte stream gives upper bound 99, which is 100 bytes.
            Dim data As Byte() = New Byte(CInt(stream.Length - 1)) {}
            ' Save leaves the position at the end, so the stream is rewound before Read copies it
            ' out.
            stream.Seek(0, SeekOrigin.Begin)
            stream.Read(data, 0, Convert.ToInt32(stream.Length))
            Return data
        End Using
    End Function

    ''' <summary>
    ''' Encodes the bitmap as BMP into a memory stream that the returned image reads from, so the
    ''' stream is left open.
    ''' </summary>
    Private Function ToBitmapImage(bmp As Bitmap) As Windows.Media.Imaging.BitmapImage

        Dim stream As New MemoryStream()

        bmp.Save(stream, System.Drawing.Imaging.ImageFormat.Bmp)
        ' The decoder reads from the current position, which Save left at the end.
        stream.Position = 0

        Dim image As New Windows.Media.Imaging.BitmapImage()

        image.BeginInit()

        image.StreamSource = stream
        image.EndInit()
        Return image

    End Function

    ''' <summary>
    ''' Converts a WPF image to a GDI+ bitmap by encoding it as BMP into memory and decoding that
    ''' with System.Drawing.
    ''' </summary>
    Private Function ToBitmap(source As Windows.Media.Imaging.BitmapSource) As Drawing.Bitmap
        Using ms As New IO.MemoryStream()

            Dim bmpEncoder As Windows.Media.Imaging.BitmapEncoder = New Windows.Media.Imaging.BmpBitmapEncoder()
            bmpEncoder.Frames.Add(Windows.Media.Imaging.BitmapFrame.Create(source))
            bmpEncoder.Save(ms)
            ' A copy, since a Bitmap read from a stream needs the stream, which closes here.
            Using streamBmp As New Bitmap(ms)
                Return New Bitmap(streamBmp)
            End Using

        End Using
    End Function

    ''' <summary>
    ''' Only the color varies between calls. The font name, size 10, horizontal alignment 1, and no
    ''' bold, italic or underline are fixed.
    ''' </summary>
    Private Function FontInformation(
        fontColor As Integer
        ) As EQ2008_DataStruct.User_FontSet


        Return New EQ2008_DataStruct.User_FontSet With {
            .bFontBold = False,
            .bFontItaic = False,
            .bFontUnderline = False,
            .colorFont = fontColor,
            .iFontSize = 10,
            .strFontName = "宋体",
            .iAlignStyle = 1,
            .iVAlignerStyle = 0,
            .iRowSpace = 0
            }


    End Function

    ''' <summary>
    ''' One card's settings for SaveEQ2008_Dll_Set. CardIp is expected as dot-separated text.
    ''' </summary>
    Public Class CardInfor
        Public Property CardId As Integer
        Public Property CardType As Integer
        Public Property CardIp As String
    End Class


    ''' <summary>
    ''' 保存配置文件
    ''' </summary>
    ''' <param name="CardInfors"></param>
    Public Shared Sub SaveEQ2008_Dll_Set(CardInfors As List(Of CardInfor))
        ' An empty list leaves any existing file untouched, instead of replacing it with an empty
        ' one.
        If CardInfors.Count > 0 Then
            Dim allContent = ""
            For i = 0 To CardInfors.Count - 1
                Dim card = CardInfors(i)

                ' Only a result with exactly four parts writes the IpAddress0-3 lines. Any other
                ' form drops the IP lines from that section but still writes the rest.
                Dim ips = card.CardIp.Split("."c)
                ' The section header uses CardId - 1, while CardAddress below keeps CardId. For
                ' example, CardId 3 gives header index 2 and CardAddress=3, and DelEQ2008_Dll_Set
                ' finds sections by the same CardId - 1 rule.
                Dim str_Address = String.Format("[地址：{0}]", card.CardId - 1)
                Dim sb = New System.Text.StringBuilder
                sb.AppendLine(String.Format("CardType={0}", card.CardType))         '卡类型(10=单双色同步屏B款)
                sb.AppendLine(String.Format("CardAddress={0}", card.CardId))      '卡地址(高位1，低位1)
                sb.AppendLine(String.Format("CommunicationMode={0}", "1"))             '通信方式(0-串口，1-网口)
                sb.AppendLine(String.Format("ScreemHeight={0}", "96"))           '屏高度(最高为255,最宽为255)(必须整数倍于hSetToLed的高度，最好整数倍于CardType)
                sb.AppendLine(String.Format("ScreemWidth={0}", "128"))              '屏宽度(最高为255,    最宽为255)(必须整数倍于hSetToLed的宽度，最好整数倍于CardType)
                sb.AppendLine(String.Format("SerialBaud={0}", "57600"))               '串口波特率9600/19200/57600/115200
                sb.AppendLine(String.Format("SerialNum={0}", "1"))                       '串口号：1=Com1，2=Com2
                sb.AppendLine(String.Format("NetPort={0}", "5005"))                        '端口号
                If ips.Count = 4 Then
                    sb.AppendLine(String.Format("IpAddress0={0}", ips(0)))                   '第1字段
                    sb.AppendLine(String.Format("IpAddress1={0}", ips(1)))                   '第2字段
                    sb.AppendLine(String.Format("IpAddress2={0}", ips(2)))                   '第3字段
                    sb.AppendLine(String.Format("IpAddress3={0}", ips(3)))                   '第4字段
                End If
                ' Every section written here ends with ColorStyle=1, which DelEQ2008_Dll_Set
                ' relies on to find where a section stops.
                sb.AppendLine(String.Format("ColorStyle={0}", "1"))                '色彩方式0-单色1-双色
                allContent += str_Address + vbCrLf + sb.ToString() + vbCrLf
            Next

            ' The file is always rebuilt from the list, so sections for cards not in CardInfors
            ' are lost.
            If IO.File.Exists(iniSettingsFilePath) Then
                IO.File.Delete(iniSettingsFilePath)
            End If
            Dim fs As IO.FileStream = IO.File.Create(iniSettingsFilePath)
            fs.Dispose()
            ' Encoding.Unicode writes UTF-16 with a byte-order mark.
            IO.File.WriteAllText(iniSettingsFilePath, allContent, System.Text.Encoding.Unicode)
        End If
    End Sub

    ''' <summary>
    ''' Removes the section for one card by rebuilding the same header SaveEQ2008_Dll_Set writes for
    ''' that CardID.
    ''' </summary>
    Public Shared Sub DelEQ2008_Dll_Set(CardID As Integer)
        Dim str_Address = String.Format("[地址：{0}]", CardID - 1)

        If IO.File.Exists(iniSettingsFilePath) Then
            Dim iniContent = IO.File.ReadAllText(iniSettingsFilePath, System.Text.Encoding.Default)

            If iniContent.IndexOf(str_Address) >= 0 Then
                Dim config = iniContent.Substring(iniContent.IndexOf(str_Address))
                If config IsNot String.Empty Then
                    ' Takes the text from the header through the end of "ColorStyle=1", which is
                    ' 12 characters long, hence the + 12. Replace then removes every identical
                    ' copy of that text from the file.
                    config = config.Substring(0, config.IndexOf("ColorStyle=1", 0) + 12)
                    IO.File.WriteAllText(iniSettingsFilePath, iniContent.Replace(config, ""), System.Text.Encoding.Unicode)
                End If
            End If
        End If

    End Sub

#End Region

    '调用DeleteObject函数删除自动产生的GDI对象，以免内存泄漏  
    <DllImport("gdi32.dll")>
    Public Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function

End Class


''' <summary>
''' Holds only the nested layout type below.
''' </summary>
Public Class LEDScreen
    ''' <summary>
    ''' An X/Y origin plus a width and height, the same four values the real-time send calls take.
    ''' </summary>
    Public Class LedContentGrid
        Public Property iX As Integer
        Public Property iY As Integer
        Public Property iWidth As Integer
        Public Property iHeight As Integer
    End Class
End Class
