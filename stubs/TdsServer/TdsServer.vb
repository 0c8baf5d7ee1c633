' Stand-in for SQL Server (a server that cannot be had on these machines): a small TDS 7.4 server
' on 127.0.0.1. It answers PRELOGIN without encryption, checks LOGIN7 against one user and password,
' and runs SQL batches and sp_executesql RPCs through SqlEngine, on tables made from the schema the
' project ships. Data stays in memory.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class TdsServer
    Private ReadOnly _listener As TcpListener
    Private ReadOnly _user As String
    Private ReadOnly _password As String
    Private ReadOnly _engine As SqlEngine

    ''' <summary>Collation SQL_Latin1_General_CP1_CI_AS, sent to the client after login.</summary>
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    ''' <summary>Listens on 127.0.0.1 at the port (0: any free port) for the one account, with the schema's tables.</summary>
    Public Sub New(port As Integer, user As String, password As String, schema As String)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _user = user
        _password = password
        _engine = New SqlEngine(schema)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        _listener.Start()
        Dim acceptThread As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        acceptThread.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Stop()
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim client = _listener.AcceptTcpClient()
                Dim clientThread As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                clientThread.Start()
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream = client.GetStream()
                Dim loggedIn = False
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    If message Is Nothing Then Return
                    ' Message types not listed, such as transaction manager requests, get no reply
                    ' at all, while SQL Server answers them; a client waiting on one hangs.
                    Select Case type
                        Case &H12 : Send(stream, PreLoginResponse())
                        Case &H10
                            loggedIn = Login(message)
                            Send(stream, If(loggedIn, LoginResponse(message), ErrorResponse(18456, 14, $"Login failed for user '{LoginText(message, 40)}'.")))
                            If Not loggedIn Then Return
                        Case &H1, &H3
                            If Not loggedIn Then Return
                            Send(stream, If(type = &H1, RunBatch(message), RunRpc(message)))
                        Case &H6 : Send(stream, Done(&HFD, &H20, 0, 0))
                    End Select
                Loop
            End Using
        Catch ex As IOException
            ' The client went away.
        End Try
    End Sub

#Region "Packets"
    ''' <summary>The payload of one message (packets up to the end-of-message status), or Nothing at end of stream.</summary>
    Private Shared Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim length = header(2) * 256 + header(3) - 8
            message.Write(ReadExactly(stream, length), 0, length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Shared Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim read = 0
        Do While read < count
            Dim n = stream.Read(buffer, read, count - read)
            If n = 0 Then Return Nothing
            read += n
        Loop
        Return buffer
    End Function

    ''' <summary>Sends a tabular response in packets of at most 4096 bytes.</summary>
    Private Shared Sub Send(stream As Stream, payload As Byte())
        ' Packets are at most 4096 bytes whatever packet size the client asked for at login, while
        ' SQL Server uses the negotiated size and reports it in an ENVCHANGE.
        Const Size = 4096 - 8
        Dim offset = 0
        Dim packetId As Byte = 1
        Do
            Dim length = Math.Min(Size, payload.Length - offset)
            Dim last = offset + length >= payload.Length
            Dim header As Byte() = {&H4, CByte(If(last, 1, 0)), CByte((length + 8) >> 8), CByte((length + 8) And &HFF), 0, 0, packetId, 0}
            stream.Write(header, 0, 8)
            stream.Write(payload, offset, length)
            offset += length
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub
#End Region

#Region "Login"
    ''' <summary>VERSION 11.0, ENCRYPTION not supported, INSTOPT 0, THREADID empty, MARS off.</summary>
    Private Shared Function PreLoginResponse() As Byte()
        ' ENCRYPTION is answered as not supported, while SQL Server can offer TLS; a client that
        ' requires encryption ends the connection on this answer.
        Dim options As Byte()() = {New Byte() {11, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim table As New MemoryStream
        Dim data As New MemoryStream
        Dim offset = options.Length * 5 + 1
        For token = 0 To options.Length - 1
            table.Write({CByte(token), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(options(token).Length)}, 0, 5)
            data.Write(options(token), 0, options(token).Length)
            offset += options(token).Length
        Next
        table.WriteByte(&HFF)
        data.WriteTo(table)
        Return table.ToArray()
    End Function

    ''' <summary>A text field of the LOGIN7 record, from its offset and character count at the given position.</summary>
    Private Shared Function LoginText(login As Byte(), position As Integer) As String
        Dim offset = BitConverter.ToUInt16(login, position)
        Return Encoding.Unicode.GetString(login, offset, BitConverter.ToUInt16(login, position + 2) * 2)
    End Function

    Private Function Login(record As Byte()) As Boolean
        ' The protocol sends the password with each byte's halves swapped and XORed with A5.
        Dim offset = BitConverter.ToUInt16(record, 44)
        Dim password(BitConverter.ToUInt16(record, 46) * 2 - 1) As Byte
        For i = 0 To password.Length - 1
            Dim b = record(offset + i) Xor &HA5
            password(i) = CByte(((b And &HF) << 4) Or (b >> 4))
        Next
        Return LoginText(record, 40) = _user AndAlso Encoding.Unicode.GetString(password) = _password
    End Function

    Private Shared Function LoginResponse(login As Byte()) As Byte()
        Dim tokens As New TokenWriter
        ' Any requested database name is accepted and reported back as current, while SQL Server
        ' refuses a login to a database that does not exist.
        Dim database = LoginText(login, 68)
        tokens.EnvChange(1, Encoding.Unicode.GetBytes(database), Encoding.Unicode.GetBytes("master"), True)
        tokens.EnvChange(7, Collation, New Byte() {}, False)
        Dim name = Encoding.Unicode.GetBytes("SQL Server stand-in")
        tokens.Write(CByte(&HAD))
        tokens.Write(CUShort(1 + 4 + 1 + name.Length + 4))
        tokens.Write(CByte(1))
        tokens.Write(New Byte() {&H74, 0, 0, &H4})
        tokens.BVarChar("SQL Server stand-in")
        tokens.Write(New Byte() {11, 0, 0, 0})
        tokens.Write(Done(&HFD, 0, 0, 0))
        Return tokens.ToArray()
    End Function
#End Region

#Region "Statements"
    Private Function RunBatch(message As Byte()) As Byte()
        Dim headers = BitConverter.ToInt32(message, 0)
        Dim sql = Encoding.Unicode.GetString(message, headers, message.Length - headers)
        ' The whole batch goes to the engine as one statement, so a batch of several statements
        ' fails here, while SQL Server runs each of them.
        Return Result(Function() _engine.Execute(sql, New Dictionary(Of String, Object)), False)
    End Function

    ''' <summary>Runs sp_executesql: its first parameter is the statement, the second their declarations, the rest the values.</summary>
    Private Function RunRpc(message As Byte()) As Byte()
        Dim reader As New BinaryReader(New MemoryStream(message))
        reader.ReadBytes(reader.ReadInt32() - 4)
        Dim nameLength = reader.ReadUInt16()
        Dim procedure = If(nameLength = &HFFFF, reader.ReadUInt16().ToString(), Encoding.Unicode.GetString(reader.ReadBytes(nameLength * 2)))
        reader.ReadUInt16()
        Dim values As New List(Of Object)
        Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Try
            Do While reader.BaseStream.Position < reader.BaseStream.Length
                Dim name = Encoding.Unicode.GetString(reader.ReadBytes(reader.ReadByte() * 2))
                reader.ReadByte()
                Dim value = ReadValue(reader)
                values.Add(value)
                If name <> "" Then parameters(name) = value
            Loop
        Catch ex As SqlStandInException
            Return ErrorResponse(8000, 16, ex.Message)
        End Try
        ' Only sp_executesql (by name or id 10) runs; other procedures, such as sp_prepare or
        ' sp_prepexec, get error 2812 here, while SQL Server runs them.
        If procedure <> "10" AndAlso procedure.ToLowerInvariant() <> "sp_executesql" Then Return ErrorResponse(2812, 16, $"Could not find stored procedure '{procedure}'.")
        Return Result(Function() _engine.Execute(CStr(values(0)), parameters), True)
    End Function

    ''' <summary>One RPC parameter value, by its TYPE_INFO: INTN, FLTN, DATETIMN, BITN and the character types.</summary>
    Private Shared Function ReadValue(reader As BinaryReader) As Object
        Dim type = reader.ReadByte()
        Select Case type
            Case &H26, &H6D, &H6F, &H68
                reader.ReadByte()
                Dim length = reader.ReadByte()
                If length = 0 Then Return Nothing
                Dim data = reader.ReadBytes(length)
                Select Case type
                    Case &H26 : Return If(length = 8, BitConverter.ToInt64(data, 0), If(length = 4, BitConverter.ToInt32(data, 0), If(length = 2, BitConverter.ToInt16(data, 0), CInt(data(0)))))
                    Case &H6D : Return If(length = 8, BitConverter.ToDouble(data, 0), BitConverter.ToSingle(data, 0))
                    Case &H6F : Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(BitConverter.ToUInt32(data, 4) / 0.3)
                    Case Else : Return data(0) <> 0
                End Select
            Case &HE7, &HEF, &HA7, &HAF
                Dim maxLength = reader.ReadUInt16()
                reader.ReadBytes(5)
                Dim data As Byte()
                If maxLength = &HFFFF Then
                    If reader.ReadUInt64() = ULong.MaxValue Then Return Nothing
                    Dim chunks As New MemoryStream
                    Dim chunk = reader.ReadInt32()
                    Do While chunk > 0
                        chunks.Write(reader.ReadBytes(chunk), 0, chunk)
                        chunk = reader.ReadInt32()
                    Loop
                    data = chunks.ToArray()
                Else
                    Dim length = reader.ReadUInt16()
                    If length = &HFFFF Then Return Nothing
                    data = reader.ReadBytes(length)
                End If
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(data), Encoding.GetEncoding(1252).GetString(data))
        End Select
        ' Other parameter types, such as decimal, GUID or binary, are refused here, while SQL
        ' Server takes them.
        Throw New SqlStandInException($"The stand-in does not take parameters of TDS type {type:X2}.")
    End Function

    ''' <summary>Column metadata and rows of a SELECT, then DONE (or DONEINPROC, RETURNSTATUS and DONEPROC for an RPC); an error token for a failure.</summary>
    Private Shared Function Result(run As Func(Of SqlResult), rpc As Boolean) As Byte()
        Dim outcome As SqlResult
        Try
            outcome = run()
        Catch ex As Exception When TypeOf ex Is SqlStandInException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException
            Return ErrorResponse(8000, 16, ex.Message)
        End Try
        Dim tokens As New TokenWriter
        If outcome.Columns IsNot Nothing Then
            tokens.ColumnMetadata(outcome.Columns)
            For Each row In outcome.Rows
                tokens.Row(outcome.Columns, row)
            Next
        End If
        If rpc Then
            tokens.Write(Done(&HFF, &H11, outcome.Command, outcome.Count))
            tokens.Write(CByte(&H79))
            tokens.Write(0)
            tokens.Write(Done(&HFE, 0, &HE0, 0))
        Else
            tokens.Write(Done(&HFD, &H10, outcome.Command, outcome.Count))
        End If
        Return tokens.ToArray()
    End Function

    Private Shared Function ErrorResponse(number As Integer, severity As Byte, text As String) As Byte()
        Dim tokens As New TokenWriter
        Dim server = "127.0.0.1"
        tokens.Write(CByte(&HAA))
        tokens.Write(CUShort(4 + 1 + 1 + 2 + text.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        tokens.Write(number)
        tokens.Write(CByte(1))
        tokens.Write(severity)
        tokens.Write(CUShort(text.Length))
        tokens.Write(Encoding.Unicode.GetBytes(text))
        tokens.BVarChar(server)
        tokens.BVarChar("")
        tokens.Write(1)
        tokens.Write(Done(&HFD, 2, 0, 0))
        Return tokens.ToArray()
    End Function

    ''' <summary>A DONE, DONEINPROC or DONEPROC token.</summary>
    Private Shared Function Done(token As Byte, status As UShort, command As Integer, count As Long) As Byte()
        Dim tokens As New TokenWriter
        tokens.Write(token)
        tokens.Write(status)
        tokens.Write(CUShort(command))
        tokens.Write(count)
        Return tokens.ToArray()
    End Function
#End Region

    ''' <summary>Writes TDS tokens, little-endian.</summary>
    Private Class TokenWriter
        Inherits BinaryWriter

        Public Sub New()
            MyBase.New(New MemoryStream())
        End Sub

        Public Function ToArray() As Byte()
            Return CType(BaseStream, MemoryStream).ToArray()
        End Function

        Public Sub BVarChar(text As String)
            Write(CByte(text.Length))
            Write(Encoding.Unicode.GetBytes(text))
        End Sub

        Public Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte(), textValues As Boolean)
            Dim factor = If(textValues, 2, 1)
            Write(CByte(&HE3))
            Write(CUShort(3 + newValue.Length + oldValue.Length))
            Write(type)
            Write(CByte(newValue.Length \ factor))
            Write(newValue)
            Write(CByte(oldValue.Length \ factor))
            Write(oldValue)
        End Sub

        Public Sub ColumnMetadata(columns As List(Of SqlColumn))
            Write(CByte(&H81))
            Write(CUShort(columns.Count))
            For Each column In columns
                Write(0)
                ' Every column is sent nullable, as the N types are: the client reads a non-nullable INTN as fixed INT4.
                Write(CUShort(If(column.Identity, &H11, &H1)))
                Select Case column.Type
                    Case "int" : Write(New Byte() {&H26, 4})
                    Case "float" : Write(New Byte() {&H6D, 8})
                    Case "datetime" : Write(New Byte() {&H6F, 8})
                    Case Else
                        Write(CByte(&HE7))
                        Write(CUShort(If(column.Length < 0, &HFFFF, column.Length * 2)))
                        Write(Collation)
                End Select
                BVarChar(column.Name)
            Next
        End Sub

        Public Sub Row(columns As List(Of SqlColumn), values As Object())
            Write(CByte(&HD1))
            For i = 0 To columns.Count - 1
                Dim value = values(i)
                Select Case columns(i).Type
                    Case "int", "float", "datetime"
                        If value Is Nothing Then
                            Write(CByte(0))
                        ElseIf TypeOf value Is Integer Then
                            Write(CByte(4))
                            Write(CInt(value))
                        ElseIf TypeOf value Is Double Then
                            Write(CByte(8))
                            Write(CDbl(value))
                        Else
                            Dim time = CDate(value)
                            Write(CByte(8))
                            Write((time.Date - New Date(1900, 1, 1)).Days)
                            Write(CUInt(Math.Round(time.TimeOfDay.TotalMilliseconds * 0.3)))
                        End If
                    Case Else
                        Dim text = If(value Is Nothing, Nothing, Encoding.Unicode.GetBytes(CStr(value)))
                        If columns(i).Length < 0 Then
                            Write(If(text Is Nothing, ULong.MaxValue, CULng(text.Length)))
                            If text IsNot Nothing Then
                                If text.Length > 0 Then
                                    Write(text.Length)
                                    Write(text)
                                End If
                                Write(0)
                            End If
                        Else
                            Write(CUShort(If(text Is Nothing, &HFFFF, text.Length)))
                            If text IsNot Nothing Then Write(text)
                        End If
                End Select
            Next
        End Sub
    End Class
End Class
