' Stand-in for the serial-to-TCP device server and the RS485 sensors behind it (a device that is
' not to be had here). It answers Modbus RTU read-holding-registers frames from the register values
' it holds; like an RS485 line, it stays silent on a bad CRC or an address or register it lacks.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports CalleTro.Common

Public Class SerialDeviceServer
    Private ReadOnly _listener As TcpListener
    Private ReadOnly _registers As New ConcurrentDictionary(Of Integer, UShort)
    Private ReadOnly _clients As New ConcurrentBag(Of TcpClient)

    ''' <summary>Raised after each answer, with the RS485 address answered.</summary>
    Public Event Answered(address As Byte)

    ''' <summary>Listens on 127.0.0.1 at the port (0: any free port).</summary>
    Public Sub New(port As Integer)
        _listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Sets one holding register of one device; the device exists once it holds a register.</summary>
    Public Sub SetRegister(address As Byte, register As Integer, value As UShort)
        _registers(address * &H10000 + register) = value
    End Sub

    Public Sub Start()
        _listener.Start()
        Dim acceptThread As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        acceptThread.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Stop()
        For Each client In _clients
            client.Close()
        Next
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim client = _listener.AcceptTcpClient()
                _clients.Add(client)
                Dim clientThread As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                clientThread.Start()
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Dim stream = client.GetStream()
            Dim frame(7) As Byte
            Do
                Dim read = 0
                Do While read < frame.Length
                    Dim n = stream.Read(frame, read, frame.Length - read)
                    If n = 0 Then Return
                    read += n
                Loop
                Dim answer = AnswerTo(frame)
                If answer IsNot Nothing Then
                    stream.Write(answer, 0, answer.Length)
                    RaiseEvent Answered(frame(0))
                End If
            Loop
        Catch ex As Exception
            ' The connection was closed.
        Finally
            client.Close()
        End Try
    End Sub

    ''' <summary>The reply to one 8-byte request, or Nothing where the line stays silent.</summary>
    Public Function AnswerTo(frame As Byte()) As Byte()
        Dim text = UnitConversion.Programmer.byteToHexStr(frame)
        If frame(1) <> 3 OrElse CRC16.CalCRC16Code(text.Substring(0, 12)) <> text.Substring(12) Then Return Nothing
        Dim register = frame(2) * 256 + frame(3)
        Dim count = frame(4) * 256 + frame(5)
        Dim reply As New List(Of Byte) From {frame(0), 3, CByte(count * 2)}
        For i = 0 To count - 1
            Dim value As UShort
            If Not _registers.TryGetValue(frame(0) * &H10000 + register + i, value) Then Return Nothing
            reply.Add(CByte(value >> 8))
            reply.Add(CByte(value And &HFF))
        Next
        reply.AddRange(UnitConversion.Programmer.strHexToByte(CRC16.CalCRC16Code(UnitConversion.Programmer.byteToHexStr(reply.ToArray()))))
        Return reply.ToArray()
    End Function
End Class
