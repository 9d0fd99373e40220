' Stand-in for SQL Server: the byte layouts of the TDS tokens and RPC parameter values.
Imports System.IO
Imports System.Numerics
Imports System.Text

Public Class TdsWriter
    Private ReadOnly out As New MemoryStream
    Public Sub [Byte](b As Integer)
        out.WriteByte(CByte(b And &HFF))
    End Sub
    Public Sub Bytes(data As Byte())
        out.Write(data, 0, data.Length)
    End Sub
    Public Sub U16(v As Integer)
        [Byte](v) : [Byte](v >> 8)
    End Sub
    Public Sub Int(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub [Long](v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub BVarChar(s As String)
        [Byte](s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        [Byte](&HE3) : U16(1 + 1 + newValue.Length * 2 + 1 + oldValue.Length * 2)
        [Byte](type) : BVarChar(newValue) : BVarChar(oldValue)
    End Sub
    ''' <summary>An ERROR token (class 16), as SQL Server reports a failed statement.</summary>
    Public Sub [Error](message As String)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        Dim server = "stand-in"
        [Byte](&HAA)
        U16(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4)
        Int(50000) : [Byte](1) : [Byte](16)
        U16(message.Length) : Bytes(Encoding.Unicode.GetBytes(message))
        BVarChar(server) : [Byte](0) : Int(1)
    End Sub
    Public Function ToArray() As Byte()
        Return out.ToArray()
    End Function
End Class

Public Class TdsReader
    Private ReadOnly data As Byte()
    Public Position As Integer
    Public Sub New(data As Byte())
        Me.data = data
    End Sub
    Public Function [Byte]() As Integer
        Position += 1
        Return data(Position - 1)
    End Function
    Public Function U16() As Integer
        Position += 2
        Return data(Position - 2) Or (CInt(data(Position - 1)) << 8)
    End Function
    Public Function Int() As Integer
        Position += 4
        Return BitConverter.ToInt32(data, Position - 4)
    End Function
    Public Function Take(count As Integer) As Byte()
        Dim result(count - 1) As Byte
        Array.Copy(data, Position, result, 0, count)
        Position += count
        Return result
    End Function
    Public Function Chars(count As Integer) As String
        Return Encoding.Unicode.GetString(Take(count * 2))
    End Function

    ''' <summary>TYPE_INFO followed by the value of one RPC parameter.</summary>
    Public Function Value() As Object
        Dim type = [Byte]()
        Select Case type
            Case &H30 : Return [Byte]()
            Case &H32 : Return [Byte]() <> 0
            Case &H34 : Return BitConverter.ToInt16(Take(2), 0)
            Case &H38 : Return Int()
            Case &H7F : Return BitConverter.ToInt64(Take(8), 0)
            Case &H3E : Return BitConverter.ToDouble(Take(8), 0)
            Case &H3B : Return BitConverter.ToSingle(Take(4), 0)
            Case &H3D : Return DateTimeValue(Take(8))
            Case &H26, &H68, &H6D, &H6F, &H6E
                [Byte]()
                Dim length = [Byte]()
                If length = 0 Then Return DBNull.Value
                Dim raw = Take(length)
                Select Case type
                    Case &H26
                        Select Case length
                            Case 1 : Return raw(0)
                            Case 2 : Return BitConverter.ToInt16(raw, 0)
                            Case 4 : Return BitConverter.ToInt32(raw, 0)
                            Case Else : Return BitConverter.ToInt64(raw, 0)
                        End Select
                    Case &H68 : Return raw(0) <> 0
                    Case &H6D : Return If(length = 4, CDbl(BitConverter.ToSingle(raw, 0)), BitConverter.ToDouble(raw, 0))
                    Case &H6F
                        If length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(raw, 0)).AddMinutes(BitConverter.ToUInt16(raw, 2))
                        Return DateTimeValue(raw)
                    Case Else
                        Dim money = If(length = 4, CLng(BitConverter.ToInt32(raw, 0)), (CLng(BitConverter.ToInt32(raw, 0)) << 32) Or BitConverter.ToUInt32(raw, 4))
                        Return money / 10000D
                End Select
            Case &H6A, &H6C
                [Byte]() : [Byte]()
                Dim scale = [Byte]()
                Dim length = [Byte]()
                If length = 0 Then Return DBNull.Value
                Dim positive = [Byte]() = 1
                Dim raw = Take(length - 1)
                Dim unsigned(raw.Length) As Byte
                Array.Copy(raw, unsigned, raw.Length)
                Dim number = CDec(New BigInteger(unsigned)) / CDec(Math.Pow(10, scale))
                Return If(positive, number, -number)
            Case &H28, &H29, &H2A, &H2B
                Dim scale = If(type = &H28, 0, [Byte]())
                Dim length = [Byte]()
                If length = 0 Then Return DBNull.Value
                Dim raw = Take(length)
                Dim timeLength = If(type = &H28, 0, If(scale <= 2, 3, If(scale <= 4, 4, 5)))
                Dim time As Long = 0
                For k = timeLength - 1 To 0 Step -1 : time = time * 256 + raw(k) : Next
                Dim days = raw(timeLength) Or (CInt(raw(timeLength + 1)) << 8) Or (CInt(raw(timeLength + 2)) << 16)
                Return New DateTime(1, 1, 1).AddDays(days).AddTicks(time * CLng(Math.Pow(10, 7 - scale)))
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD
                Dim maxLength = U16()
                Dim isText = type <> &HA5 AndAlso type <> &HAD
                If isText Then Take(5)
                Dim raw As Byte()
                If maxLength = &HFFFF Then
                    raw = Plp()
                Else
                    Dim length = U16()
                    raw = If(length = &HFFFF, Nothing, Take(length))
                End If
                If raw Is Nothing Then Return DBNull.Value
                If Not isText Then Return raw
                ' Non-Unicode text is decoded as Latin-1 whatever collation the five skipped bytes
                ' name, whereas SQL Server uses that collation's code page.
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(raw), Encoding.Latin1.GetString(raw))
            Case &H63, &H23
                Int() : Take(5)
                Dim length = Int()
                If length < 0 Then Return DBNull.Value
                Dim raw = Take(length)
                Return If(type = &H63, Encoding.Unicode.GetString(raw), Encoding.Latin1.GetString(raw))
            Case Else
                ' Types not listed here, such as uniqueidentifier or table-valued parameters,
                ' throw, whereas SQL Server accepts them.
                Throw New NotSupportedException("TDS type 0x" & type.ToString("X2"))
        End Select
    End Function

    Private Function Plp() As Byte()
        Dim total = BitConverter.ToInt64(Take(8), 0)
        If total = -1 Then Return Nothing
        Dim result As New MemoryStream
        Do
            Dim chunk = Int()
            If chunk = 0 Then Exit Do
            Dim part = Take(chunk)
            result.Write(part, 0, part.Length)
        Loop
        Return result.ToArray()
    End Function

    Private Shared Function DateTimeValue(raw As Byte()) As DateTime
        Dim days = BitConverter.ToInt32(raw, 0)
        Dim ticks = BitConverter.ToUInt32(raw, 4)
        Return New DateTime(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Round(ticks / 0.3))
    End Function
End Class
