' Console start of the SQL Server stand-in.
' Usage: TdsServer SCHEMA.sql [PORT [USER [PASSWORD]]]   (defaults: 1433, sa, 123456)
' It runs until standard input closes or Enter is pressed.
Public Module Program
    Public Sub Main(args As String())
        Dim server As New TdsServer(If(args.Length > 1, Integer.Parse(args(1)), 1433),
                                    If(args.Length > 2, args(2), "sa"),
                                    If(args.Length > 3, args(3), "123456"),
                                    IO.File.ReadAllText(args(0)))
        server.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}", server.Port)
        Console.ReadLine()
        server.Stop()
    End Sub
End Module
