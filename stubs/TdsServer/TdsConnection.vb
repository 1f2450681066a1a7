' Stands in for SQL Server, which cannot be had here: one client connection, from PRELOGIN and
' LOGIN7 to its SQL batches, its RPC calls of sp_executesql and its transaction requests.
Imports System.Net.Sockets
Imports System.Text

Public Class TdsConnection
    Private Const MsgSqlBatch As Byte = &H1
    Private Const MsgRpc As Byte = &H3
    Private Const MsgReply As Byte = &H4
    Private Const MsgAttention As Byte = &H6
    Private Const MsgTransaction As Byte = &HE
    Private Const MsgLogin7 As Byte = &H10
    Private Const MsgPrelogin As Byte = &H12

    Private Const ProcSpExecuteSql As Integer = 10

    Private ReadOnly _client As TcpClient
    Private ReadOnly _dbPath As String
    Private ReadOnly _spid As Integer
    Private _io As TdsPacketStream
    Private _runner As SqliteRunner

    Public Sub New(client As TcpClient, dbPath As String, spid As Integer)
        _client = client
        _dbPath = dbPath
        _spid = spid
    End Sub

    Private Sub Log(text As String)
        Console.WriteLine("[{0}] {1}", _spid, text)
    End Sub

    Public Sub Run()
        Try
            _client.NoDelay = True
            _io = New TdsPacketStream(_client.GetStream(), _spid)
            Do
                Dim msg As TdsMessage = _io.ReadMessage()
                If msg Is Nothing Then Exit Do
                Dim w As New TdsWriter()
                If (msg.Status And TdsMessage.ResetConnection) <> 0 AndAlso _runner IsNot Nothing Then
                    ' A pooled connection taken again: an open transaction is rolled back.
                    If (msg.Status And TdsMessage.ResetConnectionSkipTran) = 0 AndAlso _runner.InTransaction Then
                        ' A reset here only rolls back the open transaction, while SQL Server also
                        ' resets the rest of the session state, such as SET options and temporary
                        ' tables.
                        _runner.Rollback()
                        Log("reset: rolled back")
                    End If
                End If
                Select Case msg.MessageType
                    Case MsgPrelogin : Prelogin(msg.Payload, w)
                    Case MsgLogin7 : Login(msg.Payload, w)
                    Case MsgSqlBatch, MsgRpc, MsgTransaction
                        If _runner Is Nothing Then Exit Do
                        Try
                            If msg.MessageType = MsgSqlBatch Then
                                SqlBatch(msg.Payload, w)
                            ElseIf msg.MessageType = MsgRpc Then
                                Rpc(msg.Payload, w)
                            Else
                                TransactionRequest(msg.Payload, w)
                            End If
                        Catch ex As Exception When Not (TypeOf ex Is IO.IOException OrElse TypeOf ex Is SocketException)
                            ' Whatever went wrong inside is the client's error, not a lost connection.
                            Log("failed: " & ex.Message)
                            w = New TdsWriter()
                            w.Message(True, 50000, 1, 16, ex.Message, "TdsServer")
                            w.Done(If(msg.MessageType = MsgRpc, TdsWriter.TokenDoneProc, TdsWriter.TokenDone), TdsWriter.DoneError, 0, 0)
                        End Try
                    Case MsgAttention
                        Log("attention")
                        w.Done(TdsWriter.TokenDone, TdsWriter.DoneAttention, 0, 0)
                    Case Else
                        Log("unknown message type " & msg.MessageType)
                        Exit Do
                End Select
                _io.WriteMessage(MsgReply, w.ToArray())
            Loop
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            ' The client went away.
        Catch ex As Exception
            Log("closing after: " & ex.ToString())
        Finally
            If _runner IsNot Nothing Then _runner.Dispose()
            _client.Close()
            Log("closed")
        End Try
    End Sub

    ''' <summary>
    ''' The client's PRELOGIN options are never read, so every client gets the same answer, while
    ''' SQL Server weighs the client's encryption setting against its own.
    ''' </summary>
    Private Sub Prelogin(payload As Byte(), w As TdsWriter)
        ' Options: VERSION, ENCRYPTION (2 = not supported, so no TLS), INSTOPT, THREADID, MARS (off).
        Dim options As New List(Of Tuple(Of Byte, Byte()))
        options.Add(Tuple.Create(CByte(0), New Byte() {15, 0, &H7, &HD0, 0, 0}))
        options.Add(Tuple.Create(CByte(1), New Byte() {2}))
        options.Add(Tuple.Create(CByte(2), New Byte() {0}))
        options.Add(Tuple.Create(CByte(3), BitConverter.GetBytes(_spid)))
        options.Add(Tuple.Create(CByte(4), New Byte() {0}))
        Dim offset As Integer = options.Count * 5 + 1
        For Each o In options
            w.U8(o.Item1)
            w.U8(offset >> 8) : w.U8(offset)
            w.U8(o.Item2.Length >> 8) : w.U8(o.Item2.Length)
            offset += o.Item2.Length
        Next
        w.U8(&HFF)
        For Each o In options
            w.Raw(o.Item2)
        Next
        Log("prelogin")
    End Sub

    Private Shared Function LoginString(payload As Byte(), at As Integer) As String
        Dim offset As Integer = payload(at) Or (CInt(payload(at + 1)) << 8)
        Dim chars As Integer = payload(at + 2) Or (CInt(payload(at + 3)) << 8)
        If chars = 0 OrElse offset + chars * 2 > payload.Length Then Return ""
        Return Encoding.Unicode.GetString(payload, offset, chars * 2)
    End Function

    Private Sub Login(payload As Byte(), w As TdsWriter)
        Dim tdsVersion As UInteger = BitConverter.ToUInt32(payload, 4)
        Dim packetSize As Integer = BitConverter.ToInt32(payload, 8)
        Dim user As String = LoginString(payload, 40)
        Dim app As String = LoginString(payload, 48)
        Dim database As String = LoginString(payload, 68)
        If database = "" Then database = "master"
        ' Answer with the version the client asked for, when it is one that TDS 7.2 to 7.4 knows.
        Dim answerVersion As UInteger = &H74000004UI
        Select Case tdsVersion
            Case &H72090002UI, &H730A0003UI, &H730B0003UI, &H74000004UI : answerVersion = tdsVersion
        End Select
        If packetSize < 512 OrElse packetSize > 32767 Then packetSize = 4096

        ' Any user and password are accepted and the named database is never checked, since every
        ' connection works on the one file at _dbPath, while SQL Server authenticates the login
        ' and refuses a database it does not have.
        _runner = New SqliteRunner(_dbPath)

        w.EnvChange(1, database, "master")
        w.Message(False, 5701, 2, 0, "Changed database context to '" & database & "'.", "TdsServer")
        w.EnvChangeBytes(7, TdsWriter.Collation, New Byte() {})
        w.EnvChange(2, "us_english", "")
        w.LoginAck(answerVersion, "TdsServer")
        w.EnvChange(4, packetSize.ToString(), _io.PacketSize.ToString())
        w.Done(TdsWriter.TokenDone, 0, 0, 0)
        _io.PacketSize = packetSize
        Log(String.Format("login user={0} app={1} db={2} tds={3:X8} packet={4}", user, app, database, tdsVersion, packetSize))
    End Sub

    Private Sub SqlBatch(payload As Byte(), w As TdsWriter)
        Dim r As New TdsReader(payload)
        r.SkipAllHeaders()
        Dim sql As String = Encoding.Unicode.GetString(payload, r.Pos, payload.Length - r.Pos)
        Log("batch: " & SqliteRunner.OneLine(sql))
        _runner.Run(sql, Nothing, w, TdsWriter.TokenDone, True)
    End Sub

    Private Sub Rpc(payload As Byte(), w As TdsWriter)
        Dim r As New TdsReader(payload)
        r.SkipAllHeaders()
        Dim nameLength As Integer = r.U16()
        Dim procName As String
        Dim procId As Integer = 0
        If nameLength = &HFFFF Then
            procId = r.U16()
            procName = "proc " & procId
        Else
            procName = r.Ucs2(nameLength)
        End If
        r.U16()   ' option flags
        Dim values As New List(Of Object)
        Dim names As New List(Of String)
        Try
            While Not r.AtEnd
                Dim b As Integer = payload(r.Pos)
                ' Only the first RPC of a request is run and any that follow are dropped, while
                ' SQL Server runs each of them.
                If b = &H80 OrElse b = &HFF OrElse b = &HFE Then Exit While   ' the next RPC of a batch
                names.Add(r.BVarChar())
                ' Output flags are ignored, so no output parameter value is sent back as SQL
                ' Server would.
                r.U8()   ' status flags
                values.Add(r.TypedValue())
            End While
        Catch ex As NotSupportedException
            Log("rpc: " & ex.Message)
            w.Message(True, 8016, 1, 16, ex.Message, "TdsServer")
            w.Done(TdsWriter.TokenDoneProc, TdsWriter.DoneError, 0, 0)
            Return
        End Try

        If Not (procId = ProcSpExecuteSql OrElse String.Equals(procName, "sp_executesql", StringComparison.OrdinalIgnoreCase)) OrElse values.Count = 0 Then
            Log("rpc: unsupported " & procName)
            w.Message(True, 2812, 62, 16, "Could not find stored procedure '" & procName & "'.", "TdsServer")
            w.Done(TdsWriter.TokenDoneProc, TdsWriter.DoneError, 0, 0)
            Return
        End If

        ' sp_executesql: the statement, the declaration list, then the values by name.
        Dim sql As String = CStr(values(0))
        Dim params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' The declaration list at index 1 is never read, so the values are not checked against
        ' declared names and types as SQL Server checks them.
        For i As Integer = 2 To values.Count - 1
            Dim name As String = names(i)
            If Not name.StartsWith("@") Then name = "@" & name
            params(name) = values(i)
        Next
        Log(SqliteRunner.OneLine("rpc: " & SqliteRunner.OneLine(sql) & "  " & String.Join(", ", params.Select(Function(p) p.Key & "=" & ShowValue(p.Value))), 400))
        Dim ok As Boolean = _runner.Run(sql, params, w, TdsWriter.TokenDoneInProc, False)
        If ok Then w.ReturnStatus(0)
        w.Done(TdsWriter.TokenDoneProc, If(ok, 0, TdsWriter.DoneError), 0, 0)
    End Sub

    Private Shared Function ShowValue(v As Object) As String
        If v Is Nothing Then Return "NULL"
        If TypeOf v Is String Then Return "'" & SqliteRunner.OneLine(CStr(v), 40) & "'"
        If TypeOf v Is DateTime Then Return SqliteRunner.DateText(CDate(v))
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub TransactionRequest(payload As Byte(), w As TdsWriter)
        Dim r As New TdsReader(payload)
        r.SkipAllHeaders()
        Dim requestType As Integer = r.U16()
        Try
            ' The isolation level and transaction name in the request are not read, and only
            ' begin, commit and rollback are handled, while SQL Server also takes save points and
            ' a commit or rollback that starts a new transaction.
            Select Case requestType
                Case 5   ' begin
                    Dim descriptor As Long = _runner.BeginTransaction()
                    w.EnvChangeBytes(8, BitConverter.GetBytes(descriptor), New Byte() {})
                    Log("begin transaction " & descriptor)
                Case 7, 8   ' commit, rollback
                    Dim descriptor As Long = _runner.Transaction
                    If requestType = 7 Then _runner.Commit() Else _runner.Rollback()
                    w.EnvChangeBytes(If(requestType = 7, 9, 10), New Byte() {}, BitConverter.GetBytes(descriptor))
                    Log(If(requestType = 7, "commit ", "rollback ") & descriptor)
                Case Else
                    Throw New TdsError(8525, 16, "Transaction request " & requestType & " is not supported.")
            End Select
            w.Done(TdsWriter.TokenDone, 0, 0, 0)
        Catch ex As TdsError
            Log("transaction error: " & ex.Message)
            w.Message(True, ex.Number, 1, ex.Severity, ex.Message, "TdsServer")
            w.Done(TdsWriter.TokenDone, TdsWriter.DoneError, 0, 0)
        End Try
    End Sub
End Class
