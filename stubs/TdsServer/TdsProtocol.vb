' Stands in for SQL Server, which cannot be had here: the TDS packet framing, the token
' writer for answers and the reader for the typed values that a client sends.
Imports System.IO
Imports System.Text

''' <summary>One TDS message, put together from its packets.</summary>
Public Class TdsMessage
    Public MessageType As Byte
    Public Status As Byte
    Public Payload As Byte()

    Public Const ResetConnection As Byte = &H8
    Public Const ResetConnectionSkipTran As Byte = &H10
End Class

''' <summary>Reads messages from and writes messages to one client stream.</summary>
Public Class TdsPacketStream
    Private ReadOnly _stream As Stream
    Public PacketSize As Integer = 4096
    Public Spid As Integer

    Public Sub New(stream As Stream, spid As Integer)
        _stream = stream
        Me.Spid = spid
    End Sub

    ''' <summary>The next whole message, or Nothing when the client has gone.</summary>
    Public Function ReadMessage() As TdsMessage
        Dim header(7) As Byte
        Dim body As New MemoryStream()
        Dim msg As TdsMessage = Nothing
        Do
            If Not ReadExact(header, 8) Then Return Nothing
            Dim length As Integer = (CInt(header(2)) << 8) Or header(3)
            If length < 8 Then Throw New InvalidDataException("bad packet length " & length)
            Dim part(length - 9) As Byte
            If length > 8 AndAlso Not ReadExact(part, length - 8) Then Return Nothing
            body.Write(part, 0, length - 8)
            If msg Is Nothing Then
                msg = New TdsMessage With {.MessageType = header(0), .Status = header(1)}
            End If
            If (header(1) And &H1) <> 0 Then Exit Do
        Loop
        msg.Payload = body.ToArray()
        Return msg
    End Function

    Private Function ReadExact(buffer As Byte(), count As Integer) As Boolean
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = _stream.Read(buffer, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>Sends a payload as one message, cut into packets of the agreed size.</summary>
    Public Sub WriteMessage(messageType As Byte, payload As Byte())
        Dim room As Integer = PacketSize - 8
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim n As Integer = Math.Min(room, payload.Length - offset)
            Dim last As Boolean = (offset + n >= payload.Length)
            Dim packet(n + 7) As Byte
            packet(0) = messageType
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte(((n + 8) >> 8) And &HFF)
            packet(3) = CByte((n + 8) And &HFF)
            packet(4) = CByte((Spid >> 8) And &HFF)
            packet(5) = CByte(Spid And &HFF)
            packet(6) = CByte(packetId And &HFF)
            packet(7) = 0
            Buffer.BlockCopy(payload, offset, packet, 8, n)
            _stream.Write(packet, 0, packet.Length)
            offset += n
            packetId += 1
            If last Then Exit Do
        Loop
        _stream.Flush()
    End Sub
End Class

''' <summary>The TDS type that a result column is sent as.</summary>
Public Enum ColumnKind
    NVarChar
    NVarCharMax
    Int8
    Int4
    Int2
    Int1
    Bit
    Float
    DateTime
End Enum

Public Class ResultColumn
    Public Name As String
    Public Kind As ColumnKind
End Class

''' <summary>Builds the token stream of an answer.</summary>
Public Class TdsWriter
    Private ReadOnly _ms As New MemoryStream()

    ' Chinese_Taiwan_Stroke_CI_AS: LCID 0x0404 (code page 950), case, kana and width insensitive.
    Public Shared ReadOnly Collation As Byte() = {&H4, &H4, &HD0, &H0, &H0}

    Public Const TokenDone As Byte = &HFD
    Public Const TokenDoneProc As Byte = &HFE
    Public Const TokenDoneInProc As Byte = &HFF

    Public Const DoneMore As Integer = &H1
    Public Const DoneError As Integer = &H2
    Public Const DoneCount As Integer = &H10
    Public Const DoneAttention As Integer = &H20

    Public ReadOnly Property Length As Long
        Get
            Return _ms.Length
        End Get
    End Property

    Public Function ToArray() As Byte()
        Return _ms.ToArray()
    End Function

    Public Sub Raw(bytes As Byte())
        _ms.Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub U8(v As Integer)
        _ms.WriteByte(CByte(v And &HFF))
    End Sub

    Public Sub U16(v As Integer)
        U8(v) : U8(v >> 8)
    End Sub

    Public Sub I32(v As Integer)
        Raw(BitConverter.GetBytes(v))
    End Sub

    Public Sub I64(v As Long)
        Raw(BitConverter.GetBytes(v))
    End Sub

    Public Sub F64(v As Double)
        Raw(BitConverter.GetBytes(v))
    End Sub

    Public Sub Ucs2(s As String)
        Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>B_VARCHAR: a length in characters in one byte, then UCS-2.</summary>
    Public Sub BVarChar(s As String)
        s = If(s, "")
        If s.Length > 255 Then s = s.Substring(0, 255)
        U8(s.Length) : Ucs2(s)
    End Sub

    ''' <summary>US_VARCHAR: a length in characters in two bytes, then UCS-2.</summary>
    Public Sub UsVarChar(s As String)
        s = If(s, "")
        If s.Length > 65535 Then s = s.Substring(0, 65535)
        U16(s.Length) : Ucs2(s)
    End Sub

    ''' <summary>A token whose body starts with its own two-byte length.</summary>
    Private Sub LengthToken(token As Byte, body As TdsWriter)
        Dim b As Byte() = body.ToArray()
        U8(token) : U16(b.Length) : Raw(b)
    End Sub

    Public Sub EnvChange(changeType As Integer, newValue As String, oldValue As String)
        Dim b As New TdsWriter()
        b.U8(changeType) : b.BVarChar(newValue) : b.BVarChar(oldValue)
        LengthToken(&HE3, b)
    End Sub

    Public Sub EnvChangeBytes(changeType As Integer, newValue As Byte(), oldValue As Byte())
        Dim b As New TdsWriter()
        b.U8(changeType)
        b.U8(newValue.Length) : b.Raw(newValue)
        b.U8(oldValue.Length) : b.Raw(oldValue)
        LengthToken(&HE3, b)
    End Sub

    Public Sub LoginAck(tdsVersion As UInteger, progName As String)
        Dim b As New TdsWriter()
        b.U8(1)
        ' The version goes high byte first.
        b.U8(CInt(tdsVersion >> 24)) : b.U8(CInt((tdsVersion >> 16) And &HFF))
        b.U8(CInt((tdsVersion >> 8) And &HFF)) : b.U8(CInt(tdsVersion And &HFF))
        b.BVarChar(progName)
        b.U8(15) : b.U8(0) : b.U8(&H7) : b.U8(&HD0)
        LengthToken(&HAD, b)
    End Sub

    Public Sub Message(isError As Boolean, number As Integer, state As Integer, severity As Integer, text As String, server As String)
        Dim b As New TdsWriter()
        b.I32(number) : b.U8(state) : b.U8(severity)
        ' The procedure name is always empty and the line number always 1, while SQL Server
        ' reports where the message arose.
        b.UsVarChar(text) : b.BVarChar(server) : b.BVarChar("") : b.I32(1)
        LengthToken(If(isError, CByte(&HAA), CByte(&HAB)), b)
    End Sub

    Public Sub Done(token As Byte, status As Integer, curCmd As Integer, rowCount As Long)
        U8(token) : U16(status) : U16(curCmd) : I64(rowCount)
    End Sub

    Public Sub ReturnStatus(value As Integer)
        U8(&H79) : I32(value)
    End Sub

    Public Sub ColMetadata(cols As IList(Of ResultColumn))
        U8(&H81) : U16(cols.Count)
        For Each c In cols
            I32(0)          ' user type
            ' Every column is marked nullable and nvarchar columns always claim 8000 bytes, while
            ' SQL Server reports each column's real nullability and length.
            U16(&H1)        ' flags: nullable
            Select Case c.Kind
                Case ColumnKind.NVarChar
                    U8(&HE7) : U16(8000) : Raw(Collation)
                Case ColumnKind.NVarCharMax
                    U8(&HE7) : U16(&HFFFF) : Raw(Collation)
                Case ColumnKind.Int8 : U8(&H26) : U8(8)
                Case ColumnKind.Int4 : U8(&H26) : U8(4)
                Case ColumnKind.Int2 : U8(&H26) : U8(2)
                Case ColumnKind.Int1 : U8(&H26) : U8(1)
                Case ColumnKind.Bit : U8(&H68) : U8(1)
                Case ColumnKind.Float : U8(&H6D) : U8(8)
                Case ColumnKind.DateTime : U8(&H6F) : U8(8)
            End Select
            BVarChar(c.Name)
        Next
    End Sub

    ''' <summary>One ROW token; each value already fits its column's kind (or is Nothing).</summary>
    Public Sub Row(cols As IList(Of ResultColumn), values As Object())
        U8(&HD1)
        For i As Integer = 0 To cols.Count - 1
            Dim v As Object = values(i)
            Select Case cols(i).Kind
                Case ColumnKind.NVarChar
                    If v Is Nothing Then
                        U16(&HFFFF)
                    Else
                        Dim b As Byte() = Encoding.Unicode.GetBytes(CStr(v))
                        U16(b.Length) : Raw(b)
                    End If
                Case ColumnKind.NVarCharMax
                    If v Is Nothing Then
                        I64(-1)
                    Else
                        Dim b As Byte() = Encoding.Unicode.GetBytes(CStr(v))
                        I64(b.Length)
                        If b.Length > 0 Then I32(b.Length) : Raw(b)
                        I32(0)
                    End If
                Case ColumnKind.Int8, ColumnKind.Int4, ColumnKind.Int2, ColumnKind.Int1
                    If v Is Nothing Then
                        U8(0)
                    Else
                        Dim n As Long = CLng(v)
                        Select Case cols(i).Kind
                            Case ColumnKind.Int8 : U8(8) : I64(n)
                            Case ColumnKind.Int4 : U8(4) : I32(CInt(n))
                            Case ColumnKind.Int2 : U8(2) : U16(CInt(n))
                            Case Else : U8(1) : U8(CInt(n))
                        End Select
                    End If
                Case ColumnKind.Bit
                    If v Is Nothing Then U8(0) Else U8(1) : U8(If(CLng(v) <> 0, 1, 0))
                Case ColumnKind.Float
                    If v Is Nothing Then U8(0) Else U8(8) : F64(CDbl(v))
                Case ColumnKind.DateTime
                    If v Is Nothing Then
                        U8(0)
                    Else
                        U8(8) : Raw(TdsDates.EncodeDateTime(CDate(v)))
                    End If
            End Select
        Next
    End Sub
End Class

''' <summary>The DATETIME encoding: days since 1900-01-01 and 1/300 seconds since midnight.</summary>
Public Module TdsDates
    Public ReadOnly BaseDate As New DateTime(1900, 1, 1)

    Public Function EncodeDateTime(d As DateTime) As Byte()
        Dim days As Integer = CInt((d.Date - BaseDate).TotalDays)
        Dim ticks As Long = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
        If ticks >= 25920000 Then days += 1 : ticks = 0
        Dim b(7) As Byte
        Buffer.BlockCopy(BitConverter.GetBytes(days), 0, b, 0, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(CUInt(ticks)), 0, b, 4, 4)
        Return b
    End Function

    Public Function DecodeDateTime(b As Byte(), offset As Integer) As DateTime
        Dim days As Integer = BitConverter.ToInt32(b, offset)
        Dim ticks As UInteger = BitConverter.ToUInt32(b, offset + 4)
        Return BaseDate.AddDays(days).AddMilliseconds(Math.Round(ticks * 10.0 / 3.0))
    End Function
End Module

''' <summary>Reads the values inside a request payload.</summary>
Public Class TdsReader
    Private ReadOnly _b As Byte()
    Public Pos As Integer

    Public Sub New(payload As Byte(), Optional start As Integer = 0)
        _b = payload
        Pos = start
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= _b.Length
        End Get
    End Property

    Public Function U8() As Integer
        Dim v As Integer = _b(Pos)
        Pos += 1
        Return v
    End Function

    Public Function U16() As Integer
        Dim v As Integer = _b(Pos) Or (CInt(_b(Pos + 1)) << 8)
        Pos += 2
        Return v
    End Function

    Public Function I32() As Integer
        Dim v As Integer = BitConverter.ToInt32(_b, Pos)
        Pos += 4
        Return v
    End Function

    Public Function I64() As Long
        Dim v As Long = BitConverter.ToInt64(_b, Pos)
        Pos += 8
        Return v
    End Function

    Public Function U64() As ULong
        Dim v As ULong = BitConverter.ToUInt64(_b, Pos)
        Pos += 8
        Return v
    End Function

    Public Function Bytes(count As Integer) As Byte()
        Dim r(count - 1) As Byte
        Buffer.BlockCopy(_b, Pos, r, 0, count)
        Pos += count
        Return r
    End Function

    Public Function Ucs2(chars As Integer) As String
        Dim s As String = Encoding.Unicode.GetString(_b, Pos, chars * 2)
        Pos += chars * 2
        Return s
    End Function

    Public Function BVarChar() As String
        Return Ucs2(U8())
    End Function

    ''' <summary>Skips ALL_HEADERS, which SQL batches, RPC and transaction requests start with.</summary>
    Public Sub SkipAllHeaders()
        If _b.Length >= 4 Then
            ' The headers are skipped unread, so the transaction descriptor and request count they
            ' carry have no effect here, unlike in SQL Server.
            Dim total As Integer = BitConverter.ToInt32(_b, Pos)
            If total >= 4 AndAlso total <= _b.Length - Pos Then Pos += total
        End If
    End Sub

    ''' <summary>A partially length-prefixed value (the MAX types): chunks until a zero length.</summary>
    Private Function Plp() As Byte()
        Dim total As ULong = U64()
        If total = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n As Integer = I32()
            If n = 0 Then Exit Do
            ms.Write(_b, Pos, n)
            Pos += n
        Loop
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Reads a TYPE_INFO and the value after it, as sent in an RPC parameter. Returns Nothing
    ''' for NULL, else String, Long, Double, Decimal, Boolean, DateTime or Byte().
    ''' </summary>
    Public Function TypedValue() As Object
        Dim t As Integer = U8()
        Select Case t
            Case &H30 : Return CLng(U8())                          ' tinyint
            Case &H34 : Return CLng(CShort(U16()))                 ' smallint
            Case &H38 : Return CLng(I32())                         ' int
            Case &H7F : Return I64()                               ' bigint
            Case &H32 : Return U8() <> 0                           ' bit
            Case &H3B : Dim v = BitConverter.ToSingle(_b, Pos) : Pos += 4 : Return CDbl(v)
            Case &H3E : Dim v = BitConverter.ToDouble(_b, Pos) : Pos += 8 : Return v
            Case &H3D : Dim v = TdsDates.DecodeDateTime(_b, Pos) : Pos += 8 : Return v
            Case &H3A : Dim d = U16() : Dim m = U16() : Return TdsDates.BaseDate.AddDays(d).AddMinutes(m)
            Case &H3C : Return Money8()
            Case &H7A : Return CDec(I32()) / 10000D
            Case &H26, &H68, &H6D, &H6F, &H6E, &H24                ' INTN, BITN, FLTN, DATETIMN, MONEYN, GUID
                U8()
                Dim n As Integer = U8()
                If n = 0 Then Return Nothing
                Return FixedN(t, n)
            Case &H6A, &H6C                                        ' decimal, numeric
                U8()
                U8()
                Dim scale As Integer = U8()
                Dim n As Integer = U8()
                If n = 0 Then Return Nothing
                Return DecimalValue(n, scale)
            Case &H28                                              ' date
                Dim n As Integer = U8()
                If n = 0 Then Return Nothing
                Return Date3()
            Case &H29, &H2A, &H2B                                  ' time, datetime2, datetimeoffset
                Dim scale As Integer = U8()
                Dim n As Integer = U8()
                If n = 0 Then Return Nothing
                Dim timeLen As Integer = If(scale <= 2, 3, If(scale <= 4, 4, 5))
                Dim tb(7) As Byte
                Buffer.BlockCopy(_b, Pos, tb, 0, timeLen)
                Pos += timeLen
                Dim time As TimeSpan = TimeSpan.FromTicks(CLng(BitConverter.ToUInt64(tb, 0) * Math.Pow(10, 7 - scale)))
                If t = &H29 Then Return DateTime.MinValue.Add(time)
                Dim d As DateTime = Date3().Add(time)
                If t = &H2B Then
                    Dim offsetMinutes As Integer = CShort(U16())
                    ' The offset is added to the value and then dropped, so the result carries no
                    ' offset, unlike a SQL Server datetimeoffset.
                    d = d.AddMinutes(offsetMinutes)
                End If
                Return d
            Case &HE7, &HEF, &HA7, &HAF                            ' nvarchar, nchar, varchar, char
                Dim maxLen As Integer = U16()
                Dim coll As Byte() = Bytes(5)
                Dim data As Byte()
                If maxLen = &HFFFF Then
                    data = Plp()
                Else
                    Dim n As Integer = U16()
                    If n = &HFFFF Then Return Nothing
                    data = Bytes(n)
                End If
                If data Is Nothing Then Return Nothing
                If t = &HE7 OrElse t = &HEF Then Return Encoding.Unicode.GetString(data)
                Return CodePageOf(coll).GetString(data)
            Case &HA5, &HAD                                        ' varbinary, binary
                Dim maxLen As Integer = U16()
                If maxLen = &HFFFF Then Return Plp()
                Dim n As Integer = U16()
                If n = &HFFFF Then Return Nothing
                Return Bytes(n)
            Case Else
                ' Types such as xml, sql_variant, user-defined types and table-valued parameters
                ' end up here, though SQL Server accepts them.
                Throw New NotSupportedException("parameter type 0x" & t.ToString("X2") & " is not supported")
        End Select
    End Function

    Private Function FixedN(t As Integer, n As Integer) As Object
        Select Case t
            Case &H26
                Select Case n
                    Case 1 : Return CLng(U8())
                    Case 2 : Return CLng(CShort(U16()))
                    Case 4 : Return CLng(I32())
                    Case Else : Return I64()
                End Select
            Case &H68 : Return U8() <> 0
            Case &H6D
                If n = 4 Then
                    Dim v = BitConverter.ToSingle(_b, Pos) : Pos += 4 : Return CDbl(v)
                End If
                Dim d = BitConverter.ToDouble(_b, Pos) : Pos += 8 : Return d
            Case &H6F
                If n = 4 Then
                    Dim d = U16() : Dim m = U16() : Return TdsDates.BaseDate.AddDays(d).AddMinutes(m)
                End If
                Dim v = TdsDates.DecodeDateTime(_b, Pos) : Pos += 8 : Return v
            Case &H6E
                If n = 4 Then Return CDec(I32()) / 10000D
                Return Money8()
            Case Else
                Return New Guid(Bytes(16)).ToString()
        End Select
    End Function

    Private Function Money8() As Decimal
        Dim hi As Integer = I32()
        Dim lo As UInteger = CUInt(I32() And &HFFFFFFFFL)
        Return CDec((CLng(hi) << 32) Or lo) / 10000D
    End Function

    Private Function DecimalValue(n As Integer, scale As Integer) As Decimal
        Dim positive As Boolean = U8() = 1
        Dim mag(15) As Byte
        Buffer.BlockCopy(_b, Pos, mag, 0, n - 1)
        Pos += n - 1
        Return New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), Not positive, CByte(scale))
    End Function

    Private Function Date3() As DateTime
        Dim days As Integer = _b(Pos) Or (CInt(_b(Pos + 1)) << 8) Or (CInt(_b(Pos + 2)) << 16)
        Pos += 3
        Return DateTime.MinValue.AddDays(days)
    End Function

    ''' <summary>The code page of a collation, for single-byte text parameters.</summary>
    Public Shared Function CodePageOf(coll As Byte()) As Encoding
        Dim lcid As Integer = (coll(0) Or (CInt(coll(1)) << 8) Or (CInt(coll(2)) << 16)) And &HFFFFF
        Dim cp As Integer
        Select Case lcid
            Case &H404, &HC04, &H1404 : cp = 950
            Case &H804, &H1004 : cp = 936
            Case &H411 : cp = 932
            Case &H412 : cp = 949
            ' Any other locale falls back to code page 1252, while SQL Server uses each
            ' collation's own code page.
            Case Else : cp = 1252
        End Select
        Try
            Return Encoding.GetEncoding(cp)
        Catch ex As Exception
            Return Encoding.Latin1
        End Try
    End Function
End Class
