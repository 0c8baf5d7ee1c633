' Console start of the serial device server stand-in.
' Usage: SerialDeviceServer PORT [ADDRESS:REGISTER=VALUE ...]
' (decimal numbers; VALUE is the 16-bit register content). While it runs, each line typed on
' standard input in the same ADDRESS:REGISTER=VALUE form changes a register.
Public Module Program
    Public Sub Main(args As String())
        Dim server As New SerialDeviceServer(Integer.Parse(args(0)))
        For Each setting In args.Skip(1)
            Apply(server, setting)
        Next
        server.Start()
        Console.WriteLine("Serial device server stand-in listening on 127.0.0.1:{0}", server.Port)
        Dim line = Console.ReadLine()
        Do While line IsNot Nothing
            If line.Trim() <> "" Then Apply(server, line.Trim())
            line = Console.ReadLine()
        Loop
        server.Stop()
    End Sub

    Private Sub Apply(server As SerialDeviceServer, setting As String)
        Dim parts = setting.Split(":"c, "="c)
        server.SetRegister(Byte.Parse(parts(0)), Integer.Parse(parts(1)), UShort.Parse(parts(2)))
    End Sub
End Module
