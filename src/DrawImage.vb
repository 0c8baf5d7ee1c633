' Builds a 128 by 96 LED image of a monitoring point's readings. DrawBasicImage paints the black
' background, the point name centred in the top band, up to three red sensor labels in the left
' half and a red bottom line. DrawDataImage then writes each value in the right half on the same
' rows, green when inside the sensor's criterion range and red otherwise. Both methods share the
' row count, row height and half-width constants, so labels and values line up. FontSize scales
' the point size by screen DPI.
Imports System.Drawing

Public Class DrawImage
    ''' <summary>
    ''' Caps how many sensors are shown; any beyond the third are not drawn.
    ''' </summary>
    Private Const txtRowCount As Integer = 3                   '行数 
    Private Const CanvasWidth As Integer = 128
    Private Const CanvasHeight As Integer = 96

    ''' <summary>
    ''' Row pitch in pixels: rows start at 20, 40 and 60, so the third ends at 80, just above the
    ''' bottom band at 82.
    ''' </summary>
    Private Const FontHeight As Integer = 20             '字体高度 
    Private Const sFontSize As Integer = 12                   '字体大小 
    Private Const FontName As String = "Microsoft YaHei UI"   '字体

    ''' <summary>
    ''' Splits the canvas at 64 pixels: labels sit in 0 to 63 and values in 64 to 127.
    ''' </summary>
    Private Const TitleWidth As Integer = CanvasWidth \ 2               '标题宽度 

    Private Shared ReadOnly InRangeColor As Brush = New SolidBrush(Color.FromArgb(0, 255, 0))      '文字颜色:绿色
    Private Shared ReadOnly OutRangeColor As Brush = New SolidBrush(Color.Red)                '文字颜色:红色

    ''' <summary>
    ''' Up to the first three entries of DataOfSensors are drawn, one a row. The returned bitmap
    ''' belongs to the caller, who must dispose it.
    ''' </summary>
    Public Shared Function DrawDataImage(monitorPointInfor As MonitorPointModels.MonitorPoint.MonitorPointInforX, monitorPointData As MonitorPointModels.MonitorPoint.DataOfMonitorPoint, BottomText As String, ImageType As Enums.LedImageType) As Bitmap
        ' The returned bitmap already carries the title, labels and bottom text, and values are
        ' added on top.
        Dim bmp As Bitmap = DrawBasicImage(monitorPointData, BottomText)

        Dim g As Graphics = Graphics.FromImage(bmp)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit  '文本抗锯齿模式
        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality       '图像平滑方式
        g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality  '图形合成质量
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic   '图像显示模式
        g.DrawImage(bmp, 0, 0, bmp.Width, bmp.Height)

        Using fnt As Font = New Font(FontName, FontSize() - 1.2), formatst As New StringFormat()   '字体样式，文字格式
            Dim forecolor As Brush = InRangeColor                       '文字颜色
            formatst.LineAlignment = StringAlignment.Center               '垂直居中
            formatst.Alignment = StringAlignment.Near                    '靠左

            Dim SensorData As SensorDeviceModels.SensorDevice.DataOfSensor
            Dim SensorDeviceInfor As SensorDeviceModels.SensorDevice.SensorDeviceInfor

            Dim intYlist As Integer = 0        '画布上的Y轴
            ' Math.Min limits the loop to three rows, and an empty sensor list draws no rows.
            For i As Integer = 0 To Math.Min(txtRowCount, monitorPointData.DataOfSensors.Count) - 1
                SensorData = monitorPointData.DataOfSensors(i)

                ' Find gives Nothing when no configured device has this sensor's ID, which the
                ' range test below allows for.
                SensorDeviceInfor = monitorPointInfor.SensorDeviceList.Find(Function(f As SensorDeviceModels.SensorDevice.SensorDeviceInfor) f.ID = SensorData.ID)

                ' Adding before drawing skips the title band, so the first value lands at y 20.
                intYlist += FontHeight
                Dim rect As RectangleF = New RectangleF(New Point(TitleWidth, intYlist), New Size(TitleWidth, FontHeight))         '数据显示位置
                Dim tempUnitName As String = Common.EnumHelper.GetDescriptionByEnum(SensorData.Unit)
                ' A unit whose description is 无 is shown with no unit text, leaving only the
                ' number and a trailing space.
                If tempUnitName = "无" Then tempUnitName = ""
                Dim tempContext As String = $"{SensorData.DataOfDec} {tempUnitName}"
                ' Values equal to MinRangeOfCriterionData or MaxRangeOfCriterionData count as in
                ' range. SensorDeviceInfor is Nothing when no device in SensorDeviceList has this
                ' sensor's ID; such a value has no range and is drawn as in range.
                If SensorDeviceInfor IsNot Nothing AndAlso (SensorData.DataOfDec > SensorDeviceInfor.MaxRangeOfCriterionData Or SensorData.DataOfDec < SensorDeviceInfor.MinRangeOfCriterionData) Then
                    forecolor = OutRangeColor
                    ' In normal mode the out-of-range value is drawn in red. In Exceeding mode an
                    ' empty string is drawn, so the slot stays blank. Any other ImageType draws
                    ' nothing there.
                    Select Case ImageType
                        Case Enums.LedImageType.normal
                            g.DrawString(tempContext, fnt, forecolor, rect, formatst)
                        Case Enums.LedImageType.Exceeding
                            g.DrawString("", fnt, forecolor, rect, formatst)
                    End Select
                Else
                    forecolor = InRangeColor
                    g.DrawString(tempContext, fnt, forecolor, rect, formatst)
                End If
            Next
        End Using

        ' Only the Graphics is released here; the bitmap goes to the caller.
        g.Dispose()
        Return bmp
    End Function

    Private Shared Function DrawBasicImage(monitorPointData As MonitorPointModels.MonitorPoint.DataOfMonitorPoint, BottomText As String) As Bitmap
        Dim bmp As Bitmap = New Bitmap(CanvasWidth, CanvasHeight)  '绘制一个新的图片

        Dim g As Graphics = Graphics.FromImage(bmp)
        ' Black is the background every later layer is drawn on.
        g.Clear(Color.Black)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit  '文本抗锯齿模式
        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality       '图像平滑方式
        g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality '图形合成质量
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic   '图像显示模式
        g.DrawImage(bmp, 0, 0, bmp.Width, bmp.Height)

        'Image定制化开始________________________________________________________-
        Using fnt As Font = New Font(FontName, FontSize()), formatst As New StringFormat()   '字体样式，文字设置对象
            Dim forecolor As Brush = InRangeColor         '文字颜色
            formatst.LineAlignment = StringAlignment.Center               '垂直居中
            formatst.Alignment = StringAlignment.Center                      '水平居中

            ' The title band spans the full width and the first row's height, with the name
            ' centred in it.
            Dim rect As RectangleF = New RectangleF(New Point(0, 0), New Size(CanvasWidth, FontHeight))         '文字绘制区域
            g.DrawString(monitorPointData.Name, fnt, forecolor, rect, formatst)          '绘制文字 参数：文本，字体，笔刷（文字的颜色），文本布局信息，文本格式
        End Using


        g.DrawImage(bmp, 0, 0, bmp.Width, bmp.Height)
        '文字2
        Using fnt As Font = New Font(FontName, FontSize() - 1.4), formatst As New StringFormat()
            Dim forecolor As Brush = OutRangeColor
            formatst.LineAlignment = StringAlignment.Center
            formatst.Alignment = StringAlignment.Far

            Dim intAstart As Integer = 0          '每一行的步进
            For i As Integer = 0 To Math.Min(txtRowCount, monitorPointData.DataOfSensors.Count) - 1
                ' Labels step by 21 pixels, giving 21, 42 and 63 against the values' 20, 40 and
                ' 60, so each label sits one pixel lower per row than its value.
                intAstart = intAstart + FontHeight + 1
                Dim rect As RectangleF = New RectangleF(New Point(0, intAstart), New Size(TitleWidth, FontHeight))
                ' Right alignment in the left half puts each label, ending in a full-width colon,
                ' against its value.
                g.DrawString(monitorPointData.DataOfSensors(i).Name & "：", fnt, forecolor, rect, formatst)
            Next

        End Using

        '文字3
        Using fnt As Font = New Font(FontName, FontSize() - 1.4), formatst As New StringFormat()  '文字3的字体样式，文字设置对象
            formatst.LineAlignment = StringAlignment.Center           '文字的垂直居中
            formatst.Alignment = StringAlignment.Center                              '文字水平居中

            ' The bottom band starts two pixels below the third row and spans the full width.
            Dim rect As RectangleF = New RectangleF(New Point(0, 82), New Size(CanvasWidth, 18))     '文字3绘制区域
            g.DrawString(BottomText, fnt, OutRangeColor, rect, formatst)  '绘制文字3
        End Using
        g.Dispose()
        Return bmp
    End Function

    Private Shared Function FontSize() As Single
        Using screen = Graphics.FromHwnd(IntPtr.Zero)
            ' Divides the nominal 12 points by the DPI ratio: at 96 DPI it stays 12, at 144 DPI it
            ' becomes 12 / 1.5 = 8.
            Return sFontSize / (screen.DpiX / 96)
        End Using
    End Function
End Class
