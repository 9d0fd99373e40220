' Stand-in for SQL Server: one client connection speaking TDS 7.4 (PRELOGIN, LOGIN7, SQL batch,
' RPC), whose SQL runs on PostgreSQL through Npgsql.
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports Npgsql

Public Class TdsConnection
    Const PacketSize As Integer = 4096
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly database As Database
    Private resetPending As Boolean

    Public Sub New(client As TcpClient, database As Database)
        Me.client = client
        Me.stream = client.GetStream()
        Me.database = database
    End Sub

    Public Sub Run()
        Try
            Using client
                While True
                    Dim message = ReadMessage()
                    If message Is Nothing Then Exit While
                    Select Case message.Item1
                        Case &H12 : SendPrelogin()
                        Case &H10 : SendLogin()
                        Case &H1 : RunBatch(message.Item2)
                        Case &H3 : RunRpc(message.Item2)
                        ' An attention is answered at once with a DONE carrying the attention
                        ' flag. Batches here run to completion before the next message is read, so
                        ' nothing is cancelled, unlike SQL Server.
                        Case &H6 : Send(Done(&H20, 0))
                        Case Else : Send(Done(0, 0))
                    End Select
                End While
            End Using
        Catch ex As IOException
        Catch ex As SocketException
        End Try
    End Sub

    ''' <summary>One whole message: its type and the payload of all its packets.</summary>
    Private Function ReadMessage() As Tuple(Of Byte, Byte())
        Dim payload As New MemoryStream
        Dim type As Byte = 0
        Do
            Dim header = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            If (header(1) And &H8) <> 0 OrElse (header(1) And &H10) <> 0 Then resetPending = True
            Dim length = header(2) * 256 + header(3)
            Dim body = ReadExactly(length - 8)
            If body Is Nothing Then Return Nothing
            payload.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Exit Do
        Loop
        Return Tuple.Create(type, payload.ToArray())
    End Function

    Private Function ReadExactly(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim read = 0
        While read < count
            Dim n = stream.Read(buffer, read, count - read)
            If n = 0 Then Return Nothing
            read += n
        End While
        Return buffer
    End Function

    ''' <summary>Sends a reply as packets of type 4 (tabular result).</summary>
    Private Sub Send(data As Byte())
        Dim offset = 0
        Dim packetId As Byte = 1
        Do
            Dim size = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last = offset + size >= data.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = packetId
            Array.Copy(data, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

    Private Sub SendPrelogin()
        ' VERSION, ENCRYPTION (2 = not supported, so the login comes in clear text), INSTOPT,
        ' THREADID, MARS.
        Dim options = {(0, New Byte() {15, 0, 7, &HD0, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}),
                       (3, New Byte() {0, 0, 0, 0}), (4, New Byte() {0})}
        Dim out As New MemoryStream
        Dim offset = options.Length * 5 + 1
        For Each o In options
            out.WriteByte(CByte(o.Item1))
            out.WriteByte(CByte(offset >> 8)) : out.WriteByte(CByte(offset And &HFF))
            out.WriteByte(0) : out.WriteByte(CByte(o.Item2.Length))
            offset += o.Item2.Length
        Next
        out.WriteByte(&HFF)
        For Each o In options
            out.Write(o.Item2, 0, o.Item2.Length)
        Next
        Send(out.ToArray())
    End Sub

    ''' <summary>
    ''' The LOGIN7 payload is never read: any user, password and requested database are accepted,
    ''' and the session always reports database.Name. SQL Server checks the login and switches to
    ''' the database the client asked for.
    ''' </summary>
    Private Sub SendLogin()
        Dim w As New TdsWriter
        w.EnvChange(1, database.Name, "master")
        w.EnvChange(4, PacketSize.ToString(), PacketSize.ToString())
        ' SQL collation: Latin1_General_CI_AS.
        w.Byte(&HE3) : w.U16(1 + 1 + 5 + 1) : w.Byte(7) : w.Byte(5) : w.Bytes({9, 4, &HD0, 0, &H34}) : w.Byte(0)
        Dim name = "SQL Server stand-in"
        w.Byte(&HAD) : w.U16(1 + 4 + 1 + name.Length * 2 + 4)
        w.Byte(1) : w.Bytes({&H74, 0, 0, 4}) : w.BVarChar(name) : w.Bytes({15, 0, 7, &HD0})
        w.Bytes(Done(0, 0))
        Send(w.ToArray())
    End Sub

    Private Sub RunBatch(payload As Byte())
        Dim headers = BitConverter.ToInt32(payload, 0)
        Dim sql = Encoding.Unicode.GetString(payload, headers, payload.Length - headers)
        Dim w = StartReply()
        Execute(w, sql, Nothing, &HFD)
        Send(w.ToArray())
    End Sub

    Private Function StartReply() As TdsWriter
        Dim w As New TdsWriter
        If resetPending Then
            ' Acknowledges the client's connection reset.
            w.Byte(&HE3) : w.U16(3) : w.Byte(18) : w.Byte(0) : w.Byte(0)
            resetPending = False
        End If
        Return w
    End Function

    ''' <summary>Runs sp_executesql (its statement with its parameters) or a procedure by name.</summary>
    Private Sub RunRpc(payload As Byte())
        Dim r As New TdsReader(payload)
        r.Position = BitConverter.ToInt32(payload, 0)
        Dim nameLength = r.U16()
        Dim procName As String = Nothing
        If nameLength = &HFFFF Then
            r.U16()
        Else
            procName = r.Chars(nameLength)
        End If
        r.U16()
        Dim values As New List(Of Tuple(Of String, Object))
        While r.Position < payload.Length
            Dim name = r.Chars(r.Byte())
            ' The parameter's status flags are skipped, so an OUTPUT parameter is never sent back;
            ' SQL Server returns a RETURNVALUE token for each one.
            r.Byte()
            values.Add(Tuple.Create(name, r.Value()))
        End While
        Dim w = StartReply()
        Dim ok As Boolean
        If procName Is Nothing Then
            Dim parameters As New Dictionary(Of String, Object)
            For k = 2 To values.Count - 1
                parameters(values(k).Item1.ToLowerInvariant()) = values(k).Item2
            Next
            ok = Execute(w, CStr(values(0).Item2), parameters, &HFF)
        Else
            Dim parameters As New Dictionary(Of String, Object)
            For Each v In values
                parameters(If(v.Item1.StartsWith("@"), v.Item1, "@" & v.Item1).ToLowerInvariant()) = v.Item2
            Next
            Try
                ok = Execute(w, database.ProcedureBody(TSql.ObjectName(procName), parameters), parameters, &HFF)
            Catch ex As Exception
                w.Error(ex.Message)
            End Try
        End If
        ' The return status is 0 on success and 1 on failure, rather than the value of the
        ' procedure's RETURN statement that SQL Server sends.
        w.Byte(&H79) : w.Int(If(ok, 0, 1))
        w.Bytes(Done(If(ok, 0, 2), 0, &HFE))
        Send(w.ToArray())
    End Sub

    ''' <summary>Runs the T-SQL and writes its result sets, row counts or error.</summary>
    Private Function Execute(w As TdsWriter, sql As String, parameters As Dictionary(Of String, Object), doneToken As Byte) As Boolean
        Dim translated = TSql.Translate(sql, parameters)
        Try
            If database.CreateProcedure(sql) Then
                w.Bytes(Done(0, 0, doneToken))
                Return True
            End If
            Using conn = database.Open(), cmd As New NpgsqlCommand(translated, conn)
                Using reader = cmd.ExecuteReader()
                    Dim sets = 0
                    Do
                        If reader.FieldCount > 0 Then
                            Dim count = WriteResultSet(w, reader, sql)
                            w.Bytes(Done(&H10 Or &H1, count, doneToken))
                            sets += 1
                        End If
                    Loop While reader.NextResult()
                    If doneToken = &HFD Then
                        w.Bytes(Done(If(sets = 0, &H10, 0), Math.Max(reader.RecordsAffected, 0), &HFD))
                    ElseIf sets = 0 Then
                        w.Bytes(Done(&H10, Math.Max(reader.RecordsAffected, 0), doneToken))
                    End If
                End Using
            End Using
            Return True
        Catch ex As Exception
            Console.Error.WriteLine("Error: " & ex.Message & " in: " & translated)
            w.Error(ex.Message)
            If doneToken = &HFD Then w.Bytes(Done(&H2, 0))
            Return False
        End Try
    End Function

    Private Function WriteResultSet(w As TdsWriter, reader As NpgsqlDataReader, sql As String) As Integer
        Dim columns = reader.FieldCount
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(columns - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        End While
        Dim kinds(columns - 1) As ColumnType
        Dim tokens = TSql.Tokenize(sql)
        w.Byte(&H81) : w.U16(columns)
        For c = 0 To columns - 1
            kinds(c) = ColumnType.Of(reader.GetFieldType(c), rows, c)
            w.Int(0) : w.U16(1)
            kinds(c).WriteTypeInfo(w)
            w.BVarChar(TSql.Spelling(reader.GetName(c), tokens, database.Spellings))
        Next
        For Each row In rows
            w.Byte(&HD1)
            For c = 0 To columns - 1
                kinds(c).WriteValue(w, row(c))
            Next
        Next
        Return rows.Count
    End Function

    Private Shared Function Done(status As Integer, count As Long, Optional token As Byte = &HFD) As Byte()
        Dim w As New TdsWriter
        w.Byte(token) : w.U16(status) : w.U16(&HC1) : w.Long(count)
        Return w.ToArray()
    End Function

End Class

''' <summary>The TDS type a result column is sent as, chosen from its .NET type.</summary>
Public Class ColumnType
    Public Code As Byte
    Public Length As Byte
    Public Scale As Byte

    ''' <summary>
    ''' Strings, and any type not listed such as Guid or byte arrays, go out as nvarchar(max), and
    ''' decimals as precision 38 with the largest scale seen in the rows. SQL Server describes each
    ''' column by its declared type.
    ''' </summary>
    Public Shared Function [Of](type As Type, rows As List(Of Object()), column As Integer) As ColumnType
        Select Case type
            Case GetType(Short) : Return New ColumnType With {.Code = &H26, .Length = 2}
            Case GetType(Integer) : Return New ColumnType With {.Code = &H26, .Length = 4}
            Case GetType(Long) : Return New ColumnType With {.Code = &H26, .Length = 8}
            Case GetType(Boolean) : Return New ColumnType With {.Code = &H68, .Length = 1}
            Case GetType(Double) : Return New ColumnType With {.Code = &H6D, .Length = 8}
            Case GetType(Single) : Return New ColumnType With {.Code = &H6D, .Length = 4}
            Case GetType(DateTime) : Return New ColumnType With {.Code = &H6F, .Length = 8}
            Case GetType(Decimal)
                Dim scale = 0
                For Each row In rows
                    If TypeOf row(column) Is Decimal Then scale = Math.Max(scale, (Decimal.GetBits(CDec(row(column)))(3) >> 16) And &HFF)
                Next
                Return New ColumnType With {.Code = &H6A, .Length = 17, .Scale = CByte(scale)}
            Case Else : Return New ColumnType With {.Code = &HE7}
        End Select
    End Function

    Public Sub WriteTypeInfo(w As TdsWriter)
        w.Byte(Code)
        Select Case Code
            Case &HE7 : w.U16(&HFFFF) : w.Bytes({9, 4, &HD0, 0, &H34})
            Case &H6A : w.Byte(Length) : w.Byte(38) : w.Byte(Scale)
            Case Else : w.Byte(Length)
        End Select
    End Sub

    Public Sub WriteValue(w As TdsWriter, value As Object)
        Dim isNull = value Is Nothing OrElse value Is DBNull.Value
        If Code = &HE7 Then
            If isNull Then w.Long(-1) : Return
            Dim bytes = Encoding.Unicode.GetBytes(If(TypeOf value Is String, CStr(value), Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)))
            w.Long(bytes.Length)
            If bytes.Length > 0 Then w.Int(bytes.Length) : w.Bytes(bytes)
            w.Int(0)
            Return
        End If
        If isNull Then w.Byte(0) : Return
        w.Byte(Length)
        Select Case Code
            Case &H26
                Dim n = Convert.ToInt64(value)
                Select Case Length
                    Case 2 : w.Bytes(BitConverter.GetBytes(CShort(n)))
                    Case 4 : w.Int(CInt(n))
                    Case Else : w.Long(n)
                End Select
            Case &H68 : w.Byte(CByte(If(CBool(value), 1, 0)))
            Case &H6D
                If Length = 4 Then w.Bytes(BitConverter.GetBytes(CSng(value))) Else w.Bytes(BitConverter.GetBytes(CDbl(value)))
            Case &H6F
                Dim d = CDate(value)
                Dim days = (d.Date - New DateTime(1900, 1, 1)).Days
                Dim ticks = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                w.Int(days) : w.Int(CInt(ticks))
            Case &H6A
                Dim d = CDec(value)
                Dim bits = Decimal.GetBits(d)
                Dim unscaled = (New BigInteger(CUInt(bits(2))) << 64) + (New BigInteger(CUInt(bits(1))) << 32) + New BigInteger(CUInt(bits(0)))
                unscaled *= BigInteger.Pow(10, Scale - ((bits(3) >> 16) And &HFF))
                w.Byte(CByte(If(d < 0, 0, 1)))
                Dim raw = unscaled.ToByteArray()
                Dim fixed(15) As Byte
                Array.Copy(raw, fixed, Math.Min(raw.Length, 16))
                w.Bytes(fixed)
        End Select
    End Sub
End Class
