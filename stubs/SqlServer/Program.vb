' Stand-in for SQL Server, which can't be had here: a small TDS 7.4 server (MS-TDS) that hands each
' statement it receives, rewritten where PostgreSQL needs it (TSql.vb), to a local PostgreSQL through
' Npgsql, with the values as parameters. It serves only what AgroNest's code sends.
'   dotnet SqlServer.dll <port> <Npgsql connection string> <schema.sql>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Threading
Imports Npgsql

Module Program
    Sub Main(args As String())
        Using db As New NpgsqlConnection(args(1))
            db.Open()
            Using count As New NpgsqlCommand("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = 'public'", db)
                If CLng(count.ExecuteScalar()) = 0 Then
                    Using create As New NpgsqlCommand(TSql.Schema(File.ReadAllText(args(2))), db)
                        create.ExecuteNonQuery()
                    End Using
                End If
            End Using
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on " & listener.LocalEndpoint.ToString())
        Do
            Dim session As New Session(listener.AcceptTcpClient(), args(1))
            Dim worker As New Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub
End Module

' One client connection, with its own PostgreSQL connection and transaction.
Class Session
    Private Const DoneMore As Short = &H1, DoneError As Short = &H2, DoneCount As Short = &H10
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly db As NpgsqlConnection
    Private tx As NpgsqlTransaction
    Private txId As Long

    Sub New(client As TcpClient, connectionString As String)
        Me.client = client
        stream = client.GetStream()
        db = New NpgsqlConnection(connectionString)
    End Sub

    Sub Run()
        Try
            db.Open()
            Do
                Dim type As Byte
                Dim data = Receive(type)
                If data Is Nothing Then Exit Do
                Dim reply As New Tokens()
                Select Case type
                    Case &H12 : PreLogin(reply)
                    Case &H10 : Login(data, reply)
                    Case 1 : Execute(Encoding.Unicode.GetString(data, AllHeaders(data), data.Length - AllHeaders(data)), Nothing, reply, False)
                    Case 3 : Rpc(data, reply)
                    Case 14 : Transaction(data, reply)
                    ' An attention packet is only answered with a DONE carrying the attention
                    ' flag. Nothing is cancelled, because each statement has already run to its
                    ' end before the next packet is read. SQL Server, by contrast, stops the
                    ' request in progress.
                    Case 6 : reply.Done(&HFD, &H20, 0)
                    Case Else : Throw New IOException("unsupported packet type " & type)
                End Select
                Send(reply.ToArray())
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            db.Dispose()
            client.Close()
        End Try
    End Sub

    ' A whole message: the payloads of its packets up to the one marked end of message.
    Private Function Receive(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(header) Then Return Nothing
            type = header(0)
            Dim payload(((CInt(header(2)) << 8) Or header(3)) - 9) As Byte
            If Not ReadFully(payload) Then Return Nothing
            message.Write(payload, 0, payload.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadFully(buffer As Byte()) As Boolean
        Dim done = 0
        While done < buffer.Length
            Dim n = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ' Sends a reply as tabular-result packets of at most 4096 bytes.
    Private Sub Send(data As Byte())
        Dim offset = 0, id = 1
        Do
            Dim size = Math.Min(4088, data.Length - offset)
            Dim last = offset + size = data.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = CByte(id And &HFF)
            Buffer.BlockCopy(data, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            id += 1
            If last Then Exit Do
        Loop
    End Sub

    Private Shared Function AllHeaders(data As Byte()) As Integer
        Return BitConverter.ToInt32(data, 0)
    End Function

    ' PRELOGIN: version, and encryption not supported, so the session runs without TLS.
    Private Sub PreLogin(reply As Tokens)
        Dim options As Byte()() = {New Byte() {16, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim tokens As Byte() = {0, 1, 2, 4}
        Dim offset = options.Length * 5 + 1
        For i = 0 To options.Length - 1
            reply.Byte1(tokens(i)) : reply.UInt16BE(offset) : reply.UInt16BE(options(i).Length)
            offset += options(i).Length
        Next
        reply.Byte1(&HFF)
        For Each o In options
            reply.Bytes(o)
        Next
    End Sub

    ''' <summary>
    ''' Any login is accepted. Only the requested packet size is read, and the user name and
    ''' password are never looked at, whereas SQL Server refuses a login it cannot authenticate.
    ''' </summary>
    Private Sub Login(data As Byte(), reply As Tokens)
        Dim packetSize = BitConverter.ToInt32(data, 8)
        reply.EnvChange(1, Tokens.BVarChar("AgroNest"), Tokens.BVarChar("master"))
        reply.EnvChange(7, Tokens.BVarByte(Tokens.Collation), Tokens.BVarByte({}))
        Dim ack As New Tokens()
        ack.Byte1(1) : ack.Bytes({&H74, 0, 0, 4}) : ack.Bytes(Tokens.BVarChar("Microsoft SQL Server")) : ack.Bytes({16, 0, 0, 0})
        reply.Byte1(&HAD) : reply.UInt16(ack.Length) : reply.Bytes(ack.ToArray())
        reply.EnvChange(4, Tokens.BVarChar(packetSize.ToString()), Tokens.BVarChar("4096"))
        reply.Done(&HFD, 0, 0)
    End Sub

    ' TM requests: begin, commit and roll back one PostgreSQL transaction.
    Private Sub Transaction(data As Byte(), reply As Tokens)
        Dim request = BitConverter.ToUInt16(data, AllHeaders(data))
        Dim descriptor = BitConverter.GetBytes(txId)
        Try
            ' Only begin, commit and rollback are served, and the isolation level and name that a
            ' begin request may carry are ignored. Other requests that SQL Server handles, such as
            ' save points, get an error here.
            Select Case request
                Case 5
                    tx = db.BeginTransaction()
                    txId += 1
                    reply.EnvChange(8, Tokens.BVarByte(BitConverter.GetBytes(txId)), Tokens.BVarByte({}))
                Case 7, 8
                    If request = 7 Then tx.Commit() Else tx.Rollback()
                    tx.Dispose()
                    tx = Nothing
                    reply.EnvChange(If(request = 7, 9, 10), Tokens.BVarByte({}), Tokens.BVarByte(descriptor))
                Case Else
                    Throw New NotSupportedException("transaction request " & request)
            End Select
            reply.Done(&HFD, 0, 0)
        Catch ex As Exception When TypeOf ex Is PostgresException OrElse TypeOf ex Is NotSupportedException
            reply.Error(ex.Message)
            reply.Done(&HFD, DoneError, 0)
        End Try
    End Sub

    ' RPC: sp_executesql with its statement, its parameter list and the parameters' values.
    Private Sub Rpc(data As Byte(), reply As Tokens)
        Dim r As New Reader(data, AllHeaders(data))
        If r.UInt16() <> &HFFFF OrElse r.UInt16() <> 10 Then Throw New IOException("only sp_executesql is served")
        r.UInt16()
        ' The statement and the declaration of the parameters come first, then the parameters' values.
        Dim values As New List(Of NpgsqlParameter)
        While r.Position < data.Length
            Dim name = r.BVarChar()
            r.Byte1()
            values.Add(New NpgsqlParameter(name, r.Value()))
        End While
        Execute(CStr(values(0).Value), values.Skip(2).ToList(), reply, True)
    End Sub

    ' Runs the statement and answers each result with its columns, rows and a DONE with its count.
    Private Sub Execute(sql As String, parameters As List(Of NpgsqlParameter), reply As Tokens, rpc As Boolean)
        Dim done As Byte = If(rpc, CByte(&HFF), CByte(&HFD))
        Dim status As Short = 0
        Try
            Using command As New NpgsqlCommand(TSql.Translate(sql), db, tx)
                If parameters IsNot Nothing Then command.Parameters.AddRange(parameters.ToArray())
                Using results = command.ExecuteReader()
                    Dim anyResult = False
                    Do
                        If results.FieldCount > 0 Then
                            anyResult = True
                            reply.Done(done, DoneMore Or DoneCount, reply.Result(results))
                        End If
                    Loop While results.NextResult()
                    results.Close()
                    If Not anyResult Then reply.Done(done, DoneMore Or DoneCount, Math.Max(results.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As PostgresException
            reply.Error(ex.MessageText)
            status = DoneError
        End Try
        If rpc Then
            reply.Byte1(&H79) : reply.Int32(0)
            reply.Done(&HFE, status, 0)
        Else
            reply.Done(&HFD, status, 0)
        End If
    End Sub
End Class

' Reads the typed values of an RPC request.
Class Reader
    Private ReadOnly data As Byte()
    Public Position As Integer

    Sub New(data As Byte(), position As Integer)
        Me.data = data
        Me.Position = position
    End Sub

    Function Byte1() As Byte
        Position += 1
        Return data(Position - 1)
    End Function

    Function UInt16() As Integer
        Position += 2
        Return BitConverter.ToUInt16(data, Position - 2)
    End Function

    Function Take(n As Integer) As Byte()
        Dim part(n - 1) As Byte
        Buffer.BlockCopy(data, Position, part, 0, n)
        Position += n
        Return part
    End Function

    Function BVarChar() As String
        Return Encoding.Unicode.GetString(Take(Byte1() * 2))
    End Function

    ' TYPE_INFO and value, as a .NET value (DBNull.Value for null).
    Function Value() As Object
        Dim type = Byte1()
        Select Case type
            Case &H26, &H68, &H6F
                Byte1()
                Dim length = Byte1()
                If length = 0 Then Return DBNull.Value
                Dim bytes = Take(length)
                If type = &H68 Then Return CShort(bytes(0))
                If type = &H26 Then Return If(length = 8, CObj(BitConverter.ToInt64(bytes, 0)), If(length = 4, BitConverter.ToInt32(bytes, 0), If(length = 2, BitConverter.ToInt16(bytes, 0), CInt(bytes(0)))))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(bytes, 0)).AddTicks(CLng(Math.Round(BitConverter.ToUInt32(bytes, 4) * 100000.0 / 3)))
            Case &H6A, &H6C
                Byte1()
                Byte1()
                Dim scale = Byte1()
                Dim length = Byte1()
                If length = 0 Then Return DBNull.Value
                Dim positive = Byte1() = 1
                Dim magnitude(11) As Byte
                Buffer.BlockCopy(Take(length - 1), 0, magnitude, 0, Math.Min(12, length - 1))
                Return New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), Not positive, scale)
            Case &HE7, &HEF
                Dim max = UInt16()
                Take(5)
                If max = &HFFFF Then Return Plp()
                Dim length = UInt16()
                If length = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(Take(length))
            Case Else
                Throw New IOException("unsupported parameter type " & type)
        End Select
    End Function

    Private Function Plp() As Object
        Dim total = BitConverter.ToUInt64(Take(8), 0)
        If total = ULong.MaxValue Then Return DBNull.Value
        Dim text As New MemoryStream()
        Do
            Dim chunk = BitConverter.ToInt32(Take(4), 0)
            If chunk = 0 Then Return Encoding.Unicode.GetString(text.ToArray())
            text.Write(Take(chunk), 0, chunk)
        Loop
    End Function
End Class

' The token stream of a reply.
Class Tokens
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly stream As New MemoryStream()

    ReadOnly Property Length As Integer
        Get
            Return CInt(stream.Length)
        End Get
    End Property

    Function ToArray() As Byte()
        Return stream.ToArray()
    End Function

    Sub Bytes(data As Byte())
        stream.Write(data, 0, data.Length)
    End Sub

    Sub Byte1(value As Integer)
        stream.WriteByte(CByte(value))
    End Sub

    Sub UInt16(value As Integer)
        Bytes(BitConverter.GetBytes(CUShort(value)))
    End Sub

    Sub UInt16BE(value As Integer)
        Byte1(value >> 8) : Byte1(value And &HFF)
    End Sub

    Sub Int32(value As Integer)
        Bytes(BitConverter.GetBytes(value))
    End Sub

    Shared Function BVarChar(text As String) As Byte()
        Return {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function

    Shared Function BVarByte(data As Byte()) As Byte()
        Return {CByte(data.Length)}.Concat(data).ToArray()
    End Function

    Sub EnvChange(type As Integer, newValue As Byte(), oldValue As Byte())
        Byte1(&HE3) : UInt16(1 + newValue.Length + oldValue.Length) : Byte1(type)
        Bytes(newValue) : Bytes(oldValue)
    End Sub

    Sub Done(token As Byte, status As Short, count As Long)
        Byte1(token) : UInt16(status) : UInt16(0) : Bytes(BitConverter.GetBytes(count))
    End Sub

    ''' <summary>
    ''' Every error carries the same fixed number, state and class, whatever PostgreSQL reported.
    ''' Client code therefore sees one error number for all failures, whereas SQL Server gives each
    ''' error its own number and severity.
    ''' </summary>
    Sub [Error](message As String)
        Dim body As New Tokens()
        body.Int32(50000) : body.Byte1(1) : body.Byte1(16)
        body.UInt16(message.Length) : body.Bytes(Encoding.Unicode.GetBytes(message))
        body.Bytes(BVarChar("AgroNest")) : body.Bytes(BVarChar("")) : body.Int32(1)
        Byte1(&HAA) : UInt16(body.Length) : Bytes(body.ToArray())
    End Sub

    ' COLMETADATA and a ROW for each row of the current result; gives the number of rows.
    Function Result(results As NpgsqlDataReader) As Integer
        Dim rows As New List(Of Object())
        While results.Read()
            Dim row(results.FieldCount - 1) As Object
            results.GetValues(row)
            rows.Add(row)
        End While
        Dim schema = results.GetColumnSchema()
        Dim kinds(results.FieldCount - 1) As Char, scales(results.FieldCount - 1) As Byte
        Byte1(&H81) : UInt16(results.FieldCount)
        For i = 0 To results.FieldCount - 1
            Int32(0) : UInt16(1)
            Dim kind = results.GetFieldType(i)
            If kind Is GetType(Integer) OrElse kind Is GetType(Long) Then
                kinds(i) = "i"c : Byte1(&H26) : Byte1(4)
            ElseIf kind Is GetType(Short) Then
                kinds(i) = "s"c : Byte1(&H26) : Byte1(2)
            ElseIf kind Is GetType(Boolean) Then
                kinds(i) = "b"c : Byte1(&H68) : Byte1(1)
            ElseIf kind Is GetType(Decimal) Then
                Dim column = i
                scales(i) = CByte(If(schema(i).NumericScale, rows.Select(Function(r) If(TypeOf r(column) Is Decimal, (Decimal.GetBits(CDec(r(column)))(3) >> 16) And &HFF, 0)).DefaultIfEmpty(0).Max()))
                ' Precision is always reported as 38. The scale is the column's own or, failing
                ' that, the largest scale among the rows, whereas SQL Server reports the column's
                ' declared precision and scale.
                kinds(i) = "m"c : Byte1(&H6A) : Byte1(17) : Byte1(38) : Byte1(scales(i))
            ElseIf kind Is GetType(DateOnly) Then
                kinds(i) = "d"c : Byte1(&H28)
            ElseIf kind Is GetType(DateTime) Then
                kinds(i) = "t"c : Byte1(&H6F) : Byte1(8)
            Else
                ' Every other column type goes out as nvarchar(max) text written in invariant
                ' culture. Values that SQL Server would send in their own types, such as GUIDs,
                ' therefore reach the client as strings.
                kinds(i) = "n"c : Byte1(&HE7) : UInt16(&HFFFF) : Bytes(Collation)
            End If
            Bytes(BVarChar(results.GetName(i)))
        Next
        For Each row In rows
            Byte1(&HD1)
            For i = 0 To row.Length - 1
                WriteValue(kinds(i), scales(i), row(i))
            Next
        Next
        Return rows.Count
    End Function

    Private Sub WriteValue(kind As Char, scale As Byte, value As Object)
        Dim isNull = value Is Nothing OrElse TypeOf value Is DBNull
        Select Case kind
            Case "i"c : If isNull Then Byte1(0) Else Byte1(4) : Int32(CInt(value))
            Case "s"c : If isNull Then Byte1(0) Else Byte1(2) : UInt16(CShort(value))
            Case "b"c : If isNull Then Byte1(0) Else Byte1(1) : Byte1(If(CBool(value), 1, 0))
            Case "m"c
                If isNull Then Byte1(0) : Return
                Dim number = CDec(value), factor = 1D
                For k = 1 To scale
                    factor *= 10D
                Next
                Dim magnitude = New BigInteger(Decimal.Round(Math.Abs(number) * factor)).ToByteArray()
                Dim digits(15) As Byte
                Buffer.BlockCopy(magnitude, 0, digits, 0, Math.Min(16, magnitude.Length))
                Byte1(17) : Byte1(If(number < 0, 0, 1)) : Bytes(digits)
            Case "d"c
                If isNull Then Byte1(0) : Return
                Byte1(3) : Bytes(BitConverter.GetBytes(CType(value, DateOnly).DayNumber).Take(3).ToArray())
            Case "t"c
                If isNull Then Byte1(0) : Return
                Dim moment = CDate(value)
                Byte1(8) : Int32((moment.Date - New DateTime(1900, 1, 1)).Days)
                Bytes(BitConverter.GetBytes(CUInt(Math.Round(moment.TimeOfDay.Ticks * 3 / 100000.0))))
            Case Else
                If isNull Then Bytes(BitConverter.GetBytes(ULong.MaxValue)) : Return
                Dim text = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                Bytes(BitConverter.GetBytes(CULng(text.Length)))
                If text.Length > 0 Then Int32(text.Length) : Bytes(text)
                Int32(0)
        End Select
    End Sub
End Class
