' Part of the SQL Server stand-in: one client connection speaking TDS 7.4 (MS-TDS), without encryption.

''' <summary>A parameter as a client sent it in an RPC request.</summary>
Public Class RpcParam
    Public Name As String
    Public Value As Object
    Public IsOutput As Boolean
    Public IsNumeric As Boolean
End Class

''' <summary>One result set: column names, rows of values.</summary>
Public Class ResultSet
    Public Columns As New List(Of String)
    Public ColumnTypes As New List(Of Type)
    Public Rows As New List(Of Object())
End Class

''' <summary>What a request gave: result sets, rows affected (-1 for none), and for a procedure its output parameters.</summary>
Public Class Outcome
    Public ResultSets As New List(Of ResultSet)
    Public RowsAffected As Integer = -1
    Public Outputs As New List(Of KeyValuePair(Of Integer, RpcParam))
End Class

Public Class TdsSession
    Private Const PacketSize As Integer = 4096
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly db As Database
    Private ReadOnly sessionId As Integer
    Private ReadOnly ansi As Encoding = Encoding.GetEncoding(1252)
    Private tranDepth As Integer

    Public Sub New(client As TcpClient, db As Database, sessionId As Integer)
        Me.client = client
        Me.stream = client.GetStream()
        Me.db = db
        Me.sessionId = sessionId
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim message = ReadMessage(type)
                If message Is Nothing Then Exit Do
                Dim reply As New TokenWriter()
                Select Case type
                    Case &H12 : Send(&H4, PreLoginReply()) : Continue Do
                    Case &H10 : Login(message, reply)
                    Case &H1 : SqlBatch(message, reply)
                    Case &H3 : Rpc(message, reply)
                    Case &HE : TransactionRequest(message, reply)
                    Case &H6 : reply.Done(&HFD, &H20, 0, 0)
                    Case Else : reply.Err("Unsupported TDS packet type " & type) : reply.Done(&HFD, 2, 0, 0)
                End Select
                reply.MarkLastDone()
                Send(&H4, reply.ToArray())
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine("session " & sessionId & ": " & ex.ToString())
        Finally
            ' As SQL Server does, a transaction still open when the connection ends is rolled back.
            Do While tranDepth > 0
                db.EndTransaction(sessionId, tranDepth, False)
                tranDepth -= 1
            Loop
            client.Close()
        End Try
    End Sub

    Private Function ReadExact(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim got = 0
        Do While got < count
            Dim n = stream.Read(buffer, got, count - got)
            If n <= 0 Then Return Nothing
            got += n
        Loop
        Return buffer
    End Function

    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim all As New MemoryStream()
        Do
            Dim header = ReadExact(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim length = (CInt(header(2)) << 8) Or header(3)
            Dim body = ReadExact(length - 8)
            If body Is Nothing Then Return Nothing
            all.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Return all.ToArray()
        Loop
    End Function

    Private Sub Send(type As Byte, payload As Byte())
        Dim offset = 0
        Dim packetId As Byte = 1
        Do
            Dim size = Math.Min(PacketSize - 8, payload.Length - offset)
            Dim last = offset + size >= payload.Length
            Dim packet(size + 7) As Byte
            packet(0) = type
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = packetId
            Buffer.BlockCopy(payload, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    Private Shared Function PreLoginReply() As Byte()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS; then their data.
        Dim options = {(CByte(0), New Byte() {15, 0, 0, 0, 0, 0}), (CByte(1), New Byte() {2}),
                       (CByte(2), New Byte() {0}), (CByte(3), New Byte() {}), (CByte(4), New Byte() {0})}
        ' Unlike SQL Server, which can negotiate TLS, this reply never offers encryption, so a
        ' client that insists on encryption cannot connect.
        Dim head As New List(Of Byte)
        Dim data As New List(Of Byte)
        Dim offset = options.Length * 5 + 1
        For Each o In options
            head.Add(o.Item1)
            head.Add(CByte((offset + data.Count) >> 8)) : head.Add(CByte((offset + data.Count) And &HFF))
            head.Add(0) : head.Add(CByte(o.Item2.Length))
            data.AddRange(o.Item2)
        Next
        head.Add(&HFF)
        head.AddRange(data)
        Return head.ToArray()
    End Function

    Private Sub Login(message As Byte(), reply As TokenWriter)
        ' Only the database name is read from the login. User name and password are never checked,
        ' and any database name is accepted, whereas SQL Server authenticates the login and
        ' rejects an unknown database.
        Dim dbOffset = BitConverter.ToUInt16(message, 68)
        Dim dbLength = BitConverter.ToUInt16(message, 70)
        Dim database = If(dbLength > 0, Encoding.Unicode.GetString(message, dbOffset, dbLength * 2), "master")
        reply.EnvChangeText(1, database, "master")
        reply.EnvChangeBytes(7, TokenWriter.Collation, New Byte() {})
        ' The packet size is always reported as 4096, and the size the client asked for is
        ' ignored. SQL Server agrees on the size the client requests.
        reply.EnvChangeText(4, PacketSize.ToString(), PacketSize.ToString())
        reply.LoginAck()
        reply.Done(&HFD, 0, 0, 0)
    End Sub

    Private Shared Function SkipHeaders(message As Byte()) As Integer
        Return CInt(BitConverter.ToUInt32(message, 0))
    End Function

    Private Sub SqlBatch(message As Byte(), reply As TokenWriter)
        Dim start = SkipHeaders(message)
        Dim sql = Encoding.Unicode.GetString(message, start, message.Length - start)
        Try
            WriteOutcome(reply, db.ExecuteSql(sql, New List(Of RpcParam)), False)
        Catch ex As Exception
            reply.Err(ex.Message)
            reply.Done(&HFD, 2, 0, 0)
        End Try
    End Sub

    Private Sub TransactionRequest(message As Byte(), reply As TokenWriter)
        ' Only begin, commit and rollback act. Any other transaction request type gets a bare DONE
        ' and nothing happens, unlike SQL Server, which serves those types too.
        Dim requestType = BitConverter.ToUInt16(message, SkipHeaders(message))
        Dim descriptor = BitConverter.GetBytes(CLng(sessionId) * 1000 + tranDepth + If(requestType = 5, 1, 0))
        Select Case requestType
            Case 5 ' begin
                tranDepth += 1
                db.BeginTransaction(sessionId, tranDepth)
                reply.EnvChangeBytes(8, descriptor, New Byte() {})
            Case 7, 8 ' commit, rollback
                If tranDepth > 0 Then
                    db.EndTransaction(sessionId, tranDepth, requestType = 7)
                    tranDepth -= 1
                End If
                reply.EnvChangeBytes(If(requestType = 7, 9, 10), New Byte() {}, descriptor)
        End Select
        reply.Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub Rpc(message As Byte(), reply As TokenWriter)
        Dim r As New ByteReader(message, ansi)
        r.Position = SkipHeaders(message)
        Do While r.Position < message.Length
            Dim nameLength = r.Word()
            Dim procName As String
            If nameLength = &HFFFF Then
                Dim procId = r.Word()
                ' Of the procedure ids SQL Server knows, only 10 is mapped to a name. Any other
                ' id, such as that of sp_prepare or sp_execute, becomes a "proc#" name passed to
                ' ExecuteProcedure.
                procName = If(procId = 10, "sp_executesql", "proc#" & procId)
            Else
                procName = r.Unicode(nameLength)
            End If
            r.Word() ' option flags
            Dim params As New List(Of RpcParam)
            Do While r.Position < message.Length AndAlso message(r.Position) <> &HFF AndAlso message(r.Position) <> &H80
                Dim p As New RpcParam With {.Name = r.Unicode(r.Byte())}
                p.IsOutput = (r.Byte() And 1) <> 0
                r.Value(p)
                params.Add(p)
            Loop
            If r.Position < message.Length Then r.Position += 1
            Try
                If procName = "sp_executesql" Then
                    ' The declaration list that sp_executesql takes as its second parameter is
                    ' dropped unread here, while SQL Server parses it to type the parameters.
                    WriteOutcome(reply, db.ExecuteSql(CStr(params(0).Value), params.Skip(2).ToList()), True)
                Else
                    WriteOutcome(reply, db.ExecuteProcedure(procName, params), True)
                End If
            Catch ex As Exception
                reply.Err(ex.Message)
                reply.Done(&HFE, 2, 0, 0)
            End Try
        Loop
    End Sub

    Private Sub WriteOutcome(reply As TokenWriter, outcome As Outcome, isProc As Boolean)
        Dim doneInner = If(isProc, &HFF, &HFD)
        For Each rs In outcome.ResultSets
            reply.ResultSet(rs)
            reply.Done(doneInner, &H11, &HC1, rs.Rows.Count)
        Next
        If isProc Then
            ' The return status is always 0, not the value the procedure returns, as SQL Server
            ' would send.
            reply.ReturnStatus(0)
            For Each o In outcome.Outputs
                reply.ReturnValue(o.Key, o.Value)
            Next
        End If
        If outcome.RowsAffected >= 0 Then
            reply.Done(If(isProc, &HFE, &HFD), &H10, &HC3, outcome.RowsAffected)
        Else
            reply.Done(If(isProc, &HFE, &HFD), 0, 0, 0)
        End If
    End Sub
End Class

''' <summary>Reads the parts of a client's message, little-endian.</summary>
Public Class ByteReader
    Public Position As Integer
    Private ReadOnly data As Byte()
    Private ReadOnly ansi As Encoding

    Public Sub New(data As Byte(), ansi As Encoding)
        Me.data = data
        Me.ansi = ansi
    End Sub

    Public Function [Byte]() As Byte
        Position += 1
        Return data(Position - 1)
    End Function
    Public Function Word() As Integer
        Position += 2
        Return BitConverter.ToUInt16(data, Position - 2)
    End Function
    Public Function Int() As Integer
        Position += 4
        Return BitConverter.ToInt32(data, Position - 4)
    End Function
    Public Function Bytes(count As Integer) As Byte()
        Dim b(count - 1) As Byte
        Buffer.BlockCopy(data, Position, b, 0, count)
        Position += count
        Return b
    End Function
    Public Function Unicode(chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(chars * 2))
    End Function

    ''' <summary>Reads a parameter's TYPE_INFO and value.</summary>
    Public Sub Value(p As RpcParam)
        Dim type = [Byte]()
        Select Case type
            Case &H30, &H34, &H38, &H7F, &H32 ' fixed-length integers and bit
                p.IsNumeric = type <> &H32
                p.Value = FixedNumber(type, Bytes(FixedLength(type)))
            Case &H3B, &H3E, &H3C, &H7A, &H3D, &H3A ' fixed floats, money, datetime
                p.IsNumeric = type <> &H3D AndAlso type <> &H3A
                p.Value = FixedNumber(type, Bytes(FixedLength(type)))
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 ' INTN, BITN, FLTN, MONEYN, DATETIMN, GUID
                [Byte]()
                p.IsNumeric = type = &H26 OrElse type = &H6D OrElse type = &H6E
                Dim length = [Byte]()
                If length = 0 Then p.Value = DBNull.Value : Exit Select
                Dim raw = Bytes(length)
                Select Case type
                    Case &H26 : p.Value = FixedNumber(Choose(Array.IndexOf({1, 2, 4, 8}, CInt(length)) + 1, &H30, &H34, &H38, &H7F), raw)
                    Case &H68 : p.Value = raw(0) <> 0
                    Case &H6D : p.Value = FixedNumber(If(length = 4, &H3B, &H3E), raw)
                    Case &H6E : p.Value = FixedNumber(If(length = 4, &H7A, &H3C), raw)
                    Case &H6F : p.Value = FixedNumber(If(length = 4, &H3A, &H3D), raw)
                    Case Else : p.Value = New Guid(raw).ToString()
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                [Byte]() : [Byte]()
                Dim scale = [Byte]()
                p.IsNumeric = True
                Dim length = [Byte]()
                If length = 0 Then p.Value = DBNull.Value : Exit Select
                Dim negative = [Byte]() = 0
                Dim magnitude(15) As Byte
                Buffer.BlockCopy(Bytes(length - 1), 0, magnitude, 0, length - 1)
                ' DECIMAL and NUMERIC parameters become Double, so digits beyond a Double's
                ' precision are lost, which SQL Server does not do.
                p.Value = CDbl(New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), negative, scale))
            Case &H28, &H29, &H2A, &H2B ' DATE, TIME, DATETIME2, DATETIMEOFFSET
                Dim scale = If(type = &H28, 0, CInt([Byte]()))
                Dim length = [Byte]()
                If length = 0 Then p.Value = DBNull.Value : Exit Select
                Dim raw = Bytes(length)
                Dim timeLength = If(type = &H28, 0, If(scale <= 2, 3, If(scale <= 4, 4, 5)))
                Dim ticks As Long = 0
                For i = timeLength - 1 To 0 Step -1
                    ticks = (ticks << 8) Or raw(i)
                Next
                ticks *= CLng(Math.Pow(10, 7 - scale))
                If type = &H29 Then p.Value = TimeSpan.FromTicks(ticks).ToString() : Exit Select
                Dim days = raw(timeLength) Or (CInt(raw(timeLength + 1)) << 8) Or (CInt(raw(timeLength + 2)) << 16)
                p.Value = New DateTime(1, 1, 1).AddDays(days).AddTicks(ticks)
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD ' var/char, nvar/nchar, var/binary
                Dim maxLength = Word()
                If type <> &HA5 AndAlso type <> &HAD Then Bytes(5)
                Dim raw As Byte()
                If maxLength = &HFFFF Then
                    raw = Plp()
                Else
                    Dim length = Word()
                    raw = If(length = &HFFFF, Nothing, Bytes(length))
                End If
                p.Value = Decode(type, raw)
            Case &H23, &H63, &H22 ' TEXT, NTEXT, IMAGE
                Int()
                If type <> &H22 Then Bytes(5)
                Dim length = Int()
                p.Value = Decode(type, If(length = -1, Nothing, Bytes(length)))
            Case &HF1 ' XML
                [Byte]()
                p.Value = Decode(&HE7, Plp())
            Case Else
                Throw New NotSupportedException("The SQL Server stand-in does not read parameter type 0x" & type.ToString("X2"))
        End Select
    End Sub

    Private Function Plp() As Byte()
        Dim total = BitConverter.ToUInt64(Bytes(8), 0)
        If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim all As New MemoryStream()
        Do
            Dim chunk = Int()
            If chunk = 0 Then Exit Do
            all.Write(Bytes(chunk), 0, chunk)
        Loop
        Return all.ToArray()
    End Function

    Private Function Decode(type As Byte, raw As Byte()) As Object
        If raw Is Nothing Then Return DBNull.Value
        Select Case type
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(raw)
            Case &HA7, &HAF, &H23 : Return ansi.GetString(raw)
            Case Else : Return raw
        End Select
    End Function

    Private Shared Function FixedLength(type As Byte) As Integer
        Select Case type
            Case &H30, &H32 : Return 1
            Case &H34 : Return 2
            Case &H38, &H3B, &H7A, &H3A : Return 4
            Case Else : Return 8
        End Select
    End Function

    Private Shared Function FixedNumber(type As Integer, raw As Byte()) As Object
        Select Case type
            Case &H30 : Return CLng(raw(0))
            Case &H32 : Return raw(0) <> 0
            Case &H34 : Return CLng(BitConverter.ToInt16(raw, 0))
            Case &H38 : Return CLng(BitConverter.ToInt32(raw, 0))
            Case &H7F : Return BitConverter.ToInt64(raw, 0)
            Case &H3B : Return CDbl(BitConverter.ToSingle(raw, 0))
            Case &H3E : Return BitConverter.ToDouble(raw, 0)
            Case &H7A : Return BitConverter.ToInt32(raw, 0) / 10000.0
            Case &H3C : Return ((CLng(BitConverter.ToInt32(raw, 0)) << 32) Or BitConverter.ToUInt32(raw, 4)) / 10000.0
            Case &H3A : Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(raw, 0)).AddMinutes(BitConverter.ToUInt16(raw, 2))
            Case Else ' datetime: days since 1900, then 1/300 seconds
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(raw, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(raw, 4) * 10 / 3.0))
        End Select
    End Function
End Class

''' <summary>Writes the tokens of a server's reply.</summary>
Public Class TokenWriter
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' SQL_Latin1_General_CP1_CI_AS
    Private ReadOnly buffer As New MemoryStream()
    Private lastDone As Integer = -1

    Public Function ToArray() As Byte()
        Return buffer.ToArray()
    End Function

    Private Sub B(value As Integer)
        buffer.WriteByte(CByte(value And &HFF))
    End Sub
    Private Sub Raw(bytes As Byte())
        buffer.Write(bytes, 0, bytes.Length)
    End Sub
    Private Sub U16(value As Integer)
        Raw(BitConverter.GetBytes(CUShort(value And &HFFFF)))
    End Sub
    Private Sub I32(value As Integer)
        Raw(BitConverter.GetBytes(value))
    End Sub
    Private Sub BVarChar(text As String)
        B(text.Length) : Raw(Encoding.Unicode.GetBytes(text))
    End Sub
    Private Sub UsVarChar(text As String)
        U16(text.Length) : Raw(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>A token whose USHORT length follows its type byte.</summary>
    Private Sub Sized(token As Integer, body As Action(Of TokenWriter))
        Dim inner As New TokenWriter()
        body(inner)
        Dim bytes = inner.ToArray()
        B(token) : U16(bytes.Length) : Raw(bytes)
    End Sub

    Public Sub EnvChangeText(type As Integer, newValue As String, oldValue As String)
        Sized(&HE3, Sub(w)
                        w.B(type) : w.BVarChar(newValue) : w.BVarChar(oldValue)
                    End Sub)
    End Sub

    Public Sub EnvChangeBytes(type As Integer, newValue As Byte(), oldValue As Byte())
        Sized(&HE3, Sub(w)
                        w.B(type) : w.B(newValue.Length) : w.Raw(newValue) : w.B(oldValue.Length) : w.Raw(oldValue)
                    End Sub)
    End Sub

    Public Sub LoginAck()
        Sized(&HAD, Sub(w)
                        w.B(1) : w.Raw({&H74, 0, 0, 4}) : w.BVarChar("SQL Server stand-in") : w.Raw({15, 0, 0, 0})
                    End Sub)
    End Sub

    Public Sub Err(message As String)
        Sized(&HAA, Sub(w)
                        ' Every error goes out as number 50000, state 1, severity 16, whatever its
                        ' cause, where SQL Server sends the actual error's number and severity.
                        w.I32(50000) : w.B(1) : w.B(16) : w.UsVarChar(message) : w.BVarChar("stand-in") : w.BVarChar("") : w.I32(1)
                    End Sub)
    End Sub

    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        If token <> &HFF Then lastDone = CInt(buffer.Length)
        B(token) : U16(status Or &H1) : U16(curCmd) : Raw(BitConverter.GetBytes(count))
    End Sub

    ''' <summary>Clears DONE_MORE on the last DONE or DONEPROC, which ends the reply.</summary>
    Public Sub MarkLastDone()
        If lastDone < 0 Then Exit Sub
        Dim bytes = buffer.GetBuffer()
        bytes(lastDone + 1) = CByte(bytes(lastDone + 1) And &HFE)
    End Sub

    Public Sub ReturnStatus(value As Integer)
        B(&H79) : I32(value)
    End Sub

    Private Enum Kind
        Text
        LongText
        Int
        BigInt
        Float
        Bit
        DateTime
        Binary
    End Enum

    Private Shared Function KindOf(values As IEnumerable(Of Object), declared As Type) As Kind
        Dim present = values.Where(Function(v) v IsNot Nothing AndAlso Not TypeOf v Is DBNull).ToList()
        If present.Count = 0 Then
            If declared Is GetType(Integer) OrElse declared Is GetType(Short) OrElse declared Is GetType(Byte) Then Return Kind.Int
            If declared Is GetType(Long) Then Return Kind.BigInt
            If declared Is GetType(Double) OrElse declared Is GetType(Decimal) OrElse declared Is GetType(Single) Then Return Kind.Float
            If declared Is GetType(Boolean) Then Return Kind.Bit
            If declared Is GetType(DateTime) Then Return Kind.DateTime
            Return Kind.Text
        End If
        If present.All(Function(v) TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse
                           (TypeOf v Is Long AndAlso CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue)) Then Return Kind.Int
        If present.All(Function(v) TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is Long) Then Return Kind.BigInt
        If present.All(Function(v) TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse
                           TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal) Then Return Kind.Float
        If present.All(Function(v) TypeOf v Is Boolean) Then Return Kind.Bit
        If present.All(Function(v) TypeOf v Is DateTime) Then Return Kind.DateTime
        If present.All(Function(v) TypeOf v Is Byte()) Then Return Kind.Binary
        If present.Any(Function(v) AsText(v).Length > 4000) Then Return Kind.LongText
        Return Kind.Text
    End Function

    Public Shared Function AsText(v As Object) As String
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.FFF", CultureInfo.InvariantCulture).TrimEnd("."c)
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is Byte() Then Return BitConverter.ToString(CType(v, Byte())).Replace("-", "")
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    Private Sub TypeInfo(kind As Kind)
        Select Case kind
            Case Kind.Text : B(&HE7) : U16(8000) : Raw(Collation)
            Case Kind.LongText : B(&HE7) : U16(&HFFFF) : Raw(Collation)
            Case Kind.Int : B(&H26) : B(4)
            Case Kind.BigInt : B(&H26) : B(8)
            Case Kind.Float : B(&H6D) : B(8)
            Case Kind.Bit : B(&H68) : B(1)
            Case Kind.DateTime : B(&H6F) : B(8)
            Case Kind.Binary : B(&HA5) : U16(&HFFFF)
        End Select
    End Sub

    Private Sub Value(kind As Kind, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case kind
            Case Kind.Text
                If isNull Then U16(&HFFFF) : Exit Select
                Dim bytes = Encoding.Unicode.GetBytes(AsText(v))
                U16(bytes.Length) : Raw(bytes)
            Case Kind.LongText, Kind.Binary
                If isNull Then Raw(BitConverter.GetBytes(&HFFFFFFFFFFFFFFFFUL)) : Exit Select
                Dim bytes = If(kind = Kind.Binary, CType(v, Byte()), Encoding.Unicode.GetBytes(AsText(v)))
                Raw(BitConverter.GetBytes(CLng(bytes.Length)))
                If bytes.Length > 0 Then I32(bytes.Length) : Raw(bytes)
                I32(0)
            Case Kind.Int
                If isNull Then B(0) Else B(4) : I32(CInt(v))
            Case Kind.BigInt
                If isNull Then B(0) Else B(8) : Raw(BitConverter.GetBytes(CLng(v)))
            Case Kind.Float
                If isNull Then B(0) Else B(8) : Raw(BitConverter.GetBytes(CDbl(v)))
            Case Kind.Bit
                If isNull Then B(0) Else B(1) : B(If(CBool(v), 1, 0))
            Case Kind.DateTime
                If isNull Then B(0) : Exit Select
                Dim d = CDate(v)
                B(8) : I32(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)) : I32(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
        End Select
    End Sub

    Public Sub ResultSet(rs As ResultSet)
        Dim kinds As New List(Of Kind)
        For i = 0 To rs.Columns.Count - 1
            Dim index = i
            ' Column types are guessed from the values, or from the declared .NET type when a
            ' column holds only nulls. Clients therefore see nvarchar, int, bigint, float, bit,
            ' datetime or varbinary(max), not the table's own SQL types as SQL Server reports
            ' them.
            kinds.Add(KindOf(rs.Rows.Select(Function(r) r(index)), If(i < rs.ColumnTypes.Count, rs.ColumnTypes(i), Nothing)))
        Next
        B(&H81) : U16(rs.Columns.Count)
        For i = 0 To rs.Columns.Count - 1
            I32(0) : U16(1) : TypeInfo(kinds(i)) : BVarChar(rs.Columns(i))
        Next
        For Each row In rs.Rows
            B(&HD1)
            For i = 0 To rs.Columns.Count - 1
                Value(kinds(i), row(i))
            Next
        Next
    End Sub

    Public Sub ReturnValue(ordinal As Integer, p As RpcParam)
        Dim kind = KindOf({p.Value}, If(p.IsNumeric, GetType(Double), GetType(String)))
        B(&HAC) : U16(ordinal) : BVarChar(p.Name) : B(1) : I32(0) : U16(1) : TypeInfo(kind) : Value(kind, p.Value)
    End Sub
End Class
