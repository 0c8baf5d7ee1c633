Imports System.Drawing
Imports System.Text
Imports CalleTro.DigitalFactory.iPCP
Imports CalleTro.DigitalFactory.iPCP.Enums
Imports CalleTro.DigitalFactory.iPCP.MonitorPointModels
Imports CalleTro.DigitalFactory.iPCP.SensorDeviceModels.SensorDevice

''' <summary>
''' Checks two things: how LED board pictures are drawn, and the text that the EQ2008_DLL wrapper
''' writes to its log and settings files. The picture tests take the shipped point's readings from
''' Readings, draw them with DrawImage.DrawDataImage and count green and red pixels in fixed regions
''' using Colours and ValueArea. The board tests delete the log in the current directory first, so
''' that File.ReadAllLines returns only the calls made in that test. The constructor resets the
''' settings folder, so MonitorStation always serves the shipped point.
''' </summary>
Public Class LedBoardTests
    Public Sub New()
        Settings.Reset()
    End Sub

    ''' <summary>The shipped point's readings: 12 us and 45.6 %RH within their ranges, 50 ℃ above 10..35.</summary>
    Private Shared Function Readings() As MonitorPoint.DataOfMonitorPoint
        ' values(i) is paired with the i-th sensor through the indexed Select overload, so this
        ' order must follow SensorDeviceList; a point with more than three sensors would make
        ' values(i) throw IndexOutOfRangeException.
        Dim values = {12.0, 50.0, 45.6}
        Dim point = MonitorStation.getActivatedMonitorPoints()(0)
        Return New MonitorPoint.DataOfMonitorPoint With {.ID = point.ID, .Name = point.Name,
            .DataOfSensors = point.SensorDeviceList.Select(Function(s, i) New DataOfSensor With {.ID = s.ID, .Name = s.Name, .Unit = s.Unit, .DataOfDec = values(i)}).ToList()}
    End Function

    ''' <summary>Counts the green and the red pixels of a region.</summary>
    Private Shared Function Colours(bmp As Bitmap, area As Rectangle) As (Green As Integer, Red As Integer)
        Dim green = 0, red = 0
        ' Rectangle.Right and Bottom are exclusive, hence the -1; the area must lie inside the
        ' bitmap, or GetPixel throws.
        For x = area.Left To area.Right - 1
            For y = area.Top To area.Bottom - 1
                Dim c = bmp.GetPixel(x, y)
                ' Pixels where both channels are high, such as yellow (255,255,0), or both are
                ' low, such as black, count as neither, so (0,200,0) adds one to green and
                ' (255,255,0) adds nothing.
                If c.G > 100 AndAlso c.R < 80 Then green += 1
                If c.R > 100 AndAlso c.G < 80 Then red += 1
            Next
        Next
        Return (green, red)
    End Function

    ''' <summary>The value area of row i (0-based): the right half, 20 px high from y 20, 40, 60.</summary>
    Private Shared Function ValueArea(i As Integer) As Rectangle
        ' For example, i=1 gives Rectangle(66, 43, 60, 14), which probes x 66..125 and y 43..56, 3
        ' px inside the row that starts at y 40.
        Return New Rectangle(66, 20 * (i + 1) + 3, 60, 14)
    End Function

    <Fact>
    Public Sub DrawnPictureShowsNameLabelsAndValuesColouredByRange()
        Dim point = MonitorStation.getActivatedMonitorPoints()(0)
        Using bmp = DrawImage.DrawDataImage(point, Readings(), "", LedImageType.normal)
            ' Writes the picture into the per-run temporary roaming folder so it can be looked at
            ' after the test.
            bmp.Save(Path.Combine(Settings.Roaming, "led-normal.png"), Imaging.ImageFormat.Png)
            Assert.Equal(New Size(128, 96), bmp.Size)
            ' The top band, y 2..17 across the full width, must hold green pixels for the point
            ' name.
            Assert.True(Colours(bmp, New Rectangle(0, 2, 128, 16)).Green > 20, "point name")
            For i = 0 To 2
                ' For example, i=0 probes x 0..61 at y 24..37, and i=2 probes y 66..79; each label
                ' must contain red.
                Assert.True(Colours(bmp, New Rectangle(0, 21 * (i + 1) + 3, 62, 14)).Red > 10, $"label {i}")
            Next
            ' Row 0 holds 12, which is in range, so it is green with no red; row 1 holds 50, which
            ' is above 10..35, so it is red with no green; row 2 holds 45.6, which is green.
            Assert.True(Colours(bmp, ValueArea(0)).Green > 10)
            Assert.Equal(0, Colours(bmp, ValueArea(0)).Red)
            Assert.True(Colours(bmp, ValueArea(1)).Red > 10)
            Assert.Equal(0, Colours(bmp, ValueArea(1)).Green)
            Assert.True(Colours(bmp, ValueArea(2)).Green > 10)
        End Using
    End Sub

    <Fact>
    Public Sub ExceedingPictureLeavesTheOutOfRangeValueBlack()
        Dim point = MonitorStation.getActivatedMonitorPoints()(0)
        Using bmp = DrawImage.DrawDataImage(point, Readings(), "", LedImageType.Exceeding)
            ' In the Exceeding picture the out-of-range row has no coloured pixels at all, while
            ' the in-range row 0 is still drawn in green.
            Dim blank = Colours(bmp, ValueArea(1))
            Assert.Equal((0, 0), blank)
            Assert.True(Colours(bmp, ValueArea(0)).Green > 10)
        End Using
    End Sub

    <Fact>
    Public Sub APointOfTwoReadingsOneOfAnUnknownSensorIsStillDrawn()
        Dim point = MonitorStation.getActivatedMonitorPoints()(0)
        Dim data = Readings()
        ' After RemoveAt(1) the list holds 12 and 45.6; the second reading is then given an ID
        ' that no sensor of the point has.
        data.DataOfSensors.RemoveAt(1)
        data.DataOfSensors(1).ID = "S9"
        Using bmp = DrawImage.DrawDataImage(point, data, "", LedImageType.normal)
            Assert.True(Colours(bmp, ValueArea(0)).Green > 10)
            Assert.True(Colours(bmp, ValueArea(1)).Green > 10, "a reading with no range is drawn in range")
            ' Only two readings were passed, so row 2 must stay empty.
            Assert.Equal((0, 0), Colours(bmp, ValueArea(2)))
        End Using
    End Sub

    <Fact>
    Public Sub SendImageConnectsSendsA128By96FrameAndDisconnects()
        ' The wrapper's calls append lines to this log; File.Delete does nothing when the file is
        ' missing.
        Dim log = Path.Combine(Environment.CurrentDirectory, "EQ2008_Dll.log")
        File.Delete(log)
        ' The bitmap is 256x192, yet the log expects width 128 and height 96, so the sent size
        ' does not follow the bitmap.
        Using bmp As New Bitmap(256, 192)
            EQ2008_DLL.SendImage(3, bmp)
        End Using
        ' The order must be connect, send, disconnect, all on card 3.
        Assert.Equal({"User_RealtimeConnect card=3",
                      "User_RealtimeSendData card=3 x=0 y=0 width=128 height=96 bitmap=yes",
                      "User_RealtimeDisConnect card=3"}, File.ReadAllLines(log))
    End Sub

    <Fact>
    Public Sub TextAndProgramsReachTheBoardWithTheirFont()
        Dim log = Path.Combine(Environment.CurrentDirectory, "EQ2008_Dll.log")
        File.Delete(log)
        Dim board As New EQ2008_DLL()
        ' sendText wraps its single text send in its own connect and disconnect, as the first
        ' three expected lines show.
        board.sendText(2, "水质超标")
        ' Each AddProgram call logs the next index, 0 and then 1, and g_iProgramIndex ends holding
        ' the last index used.
        board.AddProgram(2)
        board.AddProgram(2)
        Assert.Equal({"User_RealtimeConnect card=2",
                      "User_RealtimeSendText card=2 x=0 y=82 width=128 height=96 font=宋体 size=10 color=0000FF text=水质超标",
                      "User_RealtimeDisConnect card=2",
                      "User_AddProgram card=2 wait=0 playtime=10 index=0",
                      "User_AddProgram card=2 wait=0 playtime=10 index=1"}, File.ReadAllLines(log))
        Assert.Equal(1, board.g_iProgramIndex)
    End Sub

    <Fact>
    Public Sub BoardSettingsFileHasOneSectionPerCardAndOneCanBeRemoved()
        ' Section lines end with StringBuilder.AppendLine's new line; the header with vbCrLf.
        Dim NewLine = Environment.NewLine
        Dim ini = Path.Combine(Environment.CurrentDirectory, "EQ2008_Dll_Set.ini")
        EQ2008_DLL.SaveEQ2008_Dll_Set(New List(Of EQ2008_DLL.CardInfor) From {
            New EQ2008_DLL.CardInfor With {.CardId = 1, .CardType = DisplayCardType.EQ2011, .CardIp = "127.0.0.11"},
            New EQ2008_DLL.CardInfor With {.CardId = 2, .CardType = DisplayCardType.EQ2023, .CardIp = "127.0.0.12"}})

        ' FF FE is the UTF-16 little-endian byte-order mark, which is why the text is read back
        ' with Encoding.Unicode.
        Assert.Equal({&HFF, &HFE}, File.ReadAllBytes(ini).Take(2).Select(Function(b) CInt(b)))
        Dim text = File.ReadAllText(ini, Encoding.Unicode)
        ' Sections are named by position in the list, 0 and 1, while CardAddress carries CardId;
        ' the IP address is split into four keys, IpAddress0..IpAddress3.
        Assert.Contains("[地址：0]" & vbCrLf & "CardType=7" & NewLine & "CardAddress=1" & NewLine, text)
        Assert.Contains("IpAddress0=127" & NewLine & "IpAddress1=0" & NewLine & "IpAddress2=0" & NewLine & "IpAddress3=11", text)
        Assert.Contains("[地址：1]" & vbCrLf & "CardType=22" & NewLine & "CardAddress=2" & NewLine, text)

        ' This removes the card whose CardAddress is 1; the remaining card keeps its section name
        ' [地址：1] and is not renumbered.
        EQ2008_DLL.DelEQ2008_Dll_Set(1)

        text = File.ReadAllText(ini, Encoding.Unicode)
        Assert.DoesNotContain("[地址：0]", text)
        Assert.DoesNotContain("IpAddress3=11", text)
        Assert.Contains("[地址：1]" & vbCrLf & "CardType=22" & NewLine & "CardAddress=2" & NewLine, text)
        Assert.Contains("IpAddress3=12", text)
    End Sub
End Class
