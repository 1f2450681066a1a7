' Stands in for SQL Server, which cannot be had here: runs the statements of one client
' connection on its own SQLite connection, so that each client has its own transaction, and
' turns what SQLite answers into result sets, row counts and errors.
Imports System.Globalization
Imports System.Threading
Imports Microsoft.Data.Sqlite
Imports SQLitePCL

''' <summary>An error to send to the client as an ERROR token.</summary>
Public Class TdsError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public ReadOnly Severity As Integer

    Public Sub New(number As Integer, severity As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
        Me.Severity = severity
    End Sub
End Class

Public Class SqliteRunner
    Implements IDisposable

    Private Const SQLITE_OK As Integer = 0
    Private Const SQLITE_ROW As Integer = 100
    Private Const SQLITE_DONE As Integer = 101

    Private Const CmdSelect As Integer = &HC1
    Private Const CmdInsert As Integer = &HC3
    Private Const CmdDelete As Integer = &HC4
    Private Const CmdUpdate As Integer = &HC5

    Private Shared _lastTransaction As Long
    Private ReadOnly _conn As SqliteConnection
    Private ReadOnly _db As sqlite3
    Private _schema As Dictionary(Of String, Dictionary(Of String, String))
    Private _schemaVersion As Long = -1

    ''' <summary>The descriptor of the open transaction, 0 when there is none.</summary>
    Public Transaction As Long

    Public Sub New(path As String)
        Dim csb As New SqliteConnectionStringBuilder With {
            .DataSource = path, .Mode = SqliteOpenMode.ReadWriteCreate, .Pooling = False}
        _conn = New SqliteConnection(csb.ToString())
        _conn.Open()
        _db = _conn.Handle
        raw.sqlite3_busy_timeout(_db, 15000)
        Query("PRAGMA foreign_keys = ON")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _conn.Dispose()
    End Sub

#Region "Transactions"

    Public ReadOnly Property InTransaction As Boolean
        Get
            Return Transaction <> 0 OrElse raw.sqlite3_get_autocommit(_db) = 0
        End Get
    End Property

    Public Function BeginTransaction() As Long
        If Transaction = 0 Then
            Query("BEGIN IMMEDIATE")
            Transaction = Interlocked.Increment(_lastTransaction)
        End If
        Return Transaction
    End Function

    Public Sub Commit()
        Transaction = 0
        If raw.sqlite3_get_autocommit(_db) = 0 Then Query("COMMIT")
    End Sub

    Public Sub Rollback()
        Transaction = 0
        If raw.sqlite3_get_autocommit(_db) = 0 Then Query("ROLLBACK")
    End Sub

#End Region

#Region "Running statements"

    ''' <summary>
    ''' Runs every statement of sql in order and writes each one's result set and DONE token
    ''' (doneToken: DONE for a batch, DONEINPROC inside an RPC). Stops at the first error, which is
    ''' written as an ERROR token. Returns False after an error.
    ''' </summary>
    Public Function Run(sql As String, params As IDictionary(Of String, Object), w As TdsWriter, doneToken As Byte, finalDone As Boolean) As Boolean
        Dim rest As String = New SqlRewriter(Schema(), params).Rewrite(sql)
        Dim pending As Integer() = Nothing   ' status, curCmd, and the count goes in pendingCount
        Dim pendingCount As Long = 0
        Dim flush = Sub(more As Boolean)
                        If pending IsNot Nothing Then
                            w.Done(doneToken, pending(0) Or If(more, TdsWriter.DoneMore, 0), pending(1), pendingCount)
                            pending = Nothing
                        End If
                    End Sub
        Try
            Do
                Dim stmt As sqlite3_stmt = Nothing
                Dim tail As String = Nothing
                Dim rc As Integer = raw.sqlite3_prepare_v2(_db, rest, stmt, tail)
                If rc <> SQLITE_OK Then Throw LastError(rest)
                If stmt Is Nothing OrElse stmt.IsInvalid Then
                    ' Only blanks, comments or an empty statement before the next one.
                    If tail Is Nothing OrElse tail.Length >= rest.Length OrElse tail.Trim().Length = 0 Then Exit Do
                    rest = tail
                    Continue Do
                End If
                Dim text As String = If(tail Is Nothing, rest, rest.Substring(0, rest.Length - tail.Length))
                Try
                    BindParameters(stmt, params)
                    flush(True)
                    Dim cmd As Integer = CommandOf(text)
                    If raw.sqlite3_column_count(stmt) > 0 Then
                        Dim count As Long = WriteResultSet(stmt, text, w)
                        pending = {TdsWriter.DoneCount, CmdSelect}
                        pendingCount = count
                    Else
                        Do
                            rc = raw.sqlite3_step(stmt)
                        Loop While rc = SQLITE_ROW
                        If rc <> SQLITE_DONE Then Throw LastError(text)
                        If cmd = CmdInsert OrElse cmd = CmdUpdate OrElse cmd = CmdDelete Then
                            pending = {TdsWriter.DoneCount, cmd}
                            pendingCount = raw.sqlite3_changes(_db)
                        Else
                            pending = {0, 0}
                            pendingCount = 0
                        End If
                    End If
                Finally
                    raw.sqlite3_finalize(stmt)
                End Try
                If tail Is Nothing OrElse tail.Trim().Length = 0 Then Exit Do
                rest = tail
            Loop
            If pending Is Nothing Then pending = {0, 0}
            flush(Not finalDone)
            Return True
        Catch ex As TdsError
            flush(True)
            w.Message(True, ex.Number, 1, ex.Severity, ex.Message, "TdsServer")
            w.Done(doneToken, TdsWriter.DoneError Or If(finalDone, 0, TdsWriter.DoneMore), 0, 0)
            Console.WriteLine("  error {0}: {1}", ex.Number, ex.Message)
            Return False
        End Try
    End Function

    Private Shared Function CommandOf(text As String) As Integer
        Dim first As SqlToken = SqlRewriter.Tokenize(text).FirstOrDefault(Function(t) t.Kind = TokKind.Ident)
        If first Is Nothing Then Return 0
        Select Case first.Text.ToUpperInvariant()
            Case "SELECT", "WITH" : Return CmdSelect
            Case "INSERT", "REPLACE" : Return CmdInsert
            Case "UPDATE" : Return CmdUpdate
            Case "DELETE" : Return CmdDelete
        End Select
        Return 0
    End Function

    Private Sub BindParameters(stmt As sqlite3_stmt, params As IDictionary(Of String, Object))
        Dim n As Integer = raw.sqlite3_bind_parameter_count(stmt)
        For i As Integer = 1 To n
            Dim name As String = raw.sqlite3_bind_parameter_name(stmt, i).utf8_to_string()
            Dim v As Object = Nothing
            If name Is Nothing OrElse params Is Nothing OrElse Not params.TryGetValue(name, v) Then
                Throw New TdsError(137, 15, String.Format("Must declare the scalar variable ""{0}"".", name))
            End If
            If v Is Nothing OrElse TypeOf v Is DBNull Then
                raw.sqlite3_bind_null(stmt, i)
            ElseIf TypeOf v Is String Then
                raw.sqlite3_bind_text(stmt, i, CStr(v))
            ElseIf TypeOf v Is DateTime Then
                raw.sqlite3_bind_text(stmt, i, DateText(CDate(v)))
            ElseIf TypeOf v Is Boolean Then
                raw.sqlite3_bind_int64(stmt, i, If(CBool(v), 1L, 0L))
            ElseIf TypeOf v Is Long Then
                raw.sqlite3_bind_int64(stmt, i, CLng(v))
            ElseIf TypeOf v Is Double OrElse TypeOf v Is Decimal Then
                ' A whole number (Val() gives Double) is bound as an integer, so that it is
                ' stored and compared as SQL Server would convert it ("3", not "3.0").
                Dim d As Double = CDbl(v)
                If d = Math.Floor(d) AndAlso Math.Abs(d) < 9.0E+15 Then
                    raw.sqlite3_bind_int64(stmt, i, CLng(d))
                Else
                    raw.sqlite3_bind_double(stmt, i, d)
                End If
            ElseIf TypeOf v Is Byte() Then
                ' A byte array is bound as the text 0x followed by hex digits, so it is stored and
                ' compared as a string, unlike SQL Server, which keeps varbinary values as bytes.
                raw.sqlite3_bind_text(stmt, i, "0x" & Convert.ToHexString(CType(v, Byte())))
            Else
                raw.sqlite3_bind_text(stmt, i, Convert.ToString(v, CultureInfo.InvariantCulture))
            End If
        Next
    End Sub

    ''' <summary>A date as the pages store it: yyyy/MM/dd, with the time only when it has one.</summary>
    Public Shared Function DateText(d As DateTime) As String
        If d.TimeOfDay = TimeSpan.Zero Then Return d.ToString("yyyy\/MM\/dd", CultureInfo.InvariantCulture)
        Return d.ToString("yyyy\/MM\/dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    Private Shared ReadOnly DateFormats As String() = {
        "yyyy/MM/dd", "yyyy/M/d", "yyyy-MM-dd", "yyyy-M-d",
        "yyyy/MM/dd HH:mm:ss", "yyyy/M/d H:mm:ss", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss",
        "yyyy/MM/dd HH:mm", "yyyy-MM-dd HH:mm", "yyyy/MM/dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss.fff",
        "yyyy-MM-ddTHH:mm:ss.fff", "yyyy/M/d tt hh:mm:ss"}

    Private Shared Function ParseDate(s As String, ByRef d As DateTime) As Boolean
        Return DateTime.TryParseExact(s.Trim(), DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, d)
    End Function

    ''' <summary>Steps through a SELECT, buffers its rows, then sends metadata and rows.</summary>
    Private Function WriteResultSet(stmt As sqlite3_stmt, text As String, w As TdsWriter) As Long
        Dim n As Integer = raw.sqlite3_column_count(stmt)
        Dim names(n - 1) As String
        Dim declared(n - 1) As String
        For i As Integer = 0 To n - 1
            names(i) = raw.sqlite3_column_name(stmt, i).utf8_to_string()
            declared(i) = raw.sqlite3_column_decltype(stmt, i).utf8_to_string()
        Next
        Dim rows As New List(Of Object())
        Do
            Dim rc As Integer = raw.sqlite3_step(stmt)
            If rc = SQLITE_DONE Then Exit Do
            If rc <> SQLITE_ROW Then Throw LastError(text)
            Dim values(n - 1) As Object
            For i As Integer = 0 To n - 1
                Select Case raw.sqlite3_column_type(stmt, i)
                    Case raw.SQLITE_INTEGER : values(i) = raw.sqlite3_column_int64(stmt, i)
                    Case raw.SQLITE_FLOAT : values(i) = raw.sqlite3_column_double(stmt, i)
                    Case raw.SQLITE_NULL : values(i) = Nothing
                    Case Else : values(i) = raw.sqlite3_column_text(stmt, i).utf8_to_string()
                End Select
            Next
            rows.Add(values)
        Loop
        Dim cols As New List(Of ResultColumn)
        For i As Integer = 0 To n - 1
            cols.Add(New ResultColumn With {.Name = If(names(i), ""), .Kind = ChooseKind(declared(i), rows, i)})
        Next
        w.ColMetadata(cols)
        For Each r In rows
            w.Row(cols, r)
        Next
        Return rows.Count
    End Function

    ''' <summary>
    ''' Picks the TDS type from the declared column type, or from the values when there is
    ''' none, and converts the column's values to it. A declared type that the stored values do
    ''' not fit falls back to a wider one, at last to text.
    ''' </summary>
    Private Shared Function ChooseKind(declared As String, rows As List(Of Object()), i As Integer) As ColumnKind
        ' Column types come from SQLite's declared type or, when there is none, from the values
        ' the rows happen to hold, so one query can report different types from call to call; SQL
        ' Server takes result column types from the query, not from the returned rows.
        Dim d As String = If(declared, "").ToLowerInvariant()
        Dim wanted As ColumnKind
        If d = "" Then
            wanted = ColumnKind.Int4
            For Each r In rows
                Dim v As Object = r(i)
                If v Is Nothing Then Continue For
                If TypeOf v Is Long Then
                    If (CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue) AndAlso wanted = ColumnKind.Int4 Then wanted = ColumnKind.Int8
                ElseIf TypeOf v Is Double Then
                    If wanted <> ColumnKind.NVarChar Then wanted = ColumnKind.Float
                Else
                    wanted = ColumnKind.NVarChar
                End If
            Next
            If rows.All(Function(r) r(i) Is Nothing) Then wanted = ColumnKind.NVarChar
        ElseIf d.Contains("date") OrElse d.Contains("time") Then
            wanted = ColumnKind.DateTime
        ElseIf d.Contains("char") OrElse d.Contains("text") OrElse d.Contains("clob") Then
            wanted = ColumnKind.NVarChar
        ElseIf d = "bit" Then
            wanted = ColumnKind.Bit
        ElseIf d.Contains("bigint") Then
            wanted = ColumnKind.Int8
        ElseIf d.Contains("smallint") Then
            wanted = ColumnKind.Int2
        ElseIf d.Contains("tinyint") Then
            wanted = ColumnKind.Int1
        ElseIf d.Contains("int") Then
            wanted = ColumnKind.Int4
        ElseIf d.Contains("real") OrElse d.Contains("floa") OrElse d.Contains("doub") OrElse d.Contains("dec") OrElse d.Contains("num") OrElse d.Contains("money") Then
            wanted = ColumnKind.Float
        Else
            wanted = ColumnKind.NVarChar
        End If

        Dim order As ColumnKind() = {wanted, ColumnKind.Int8, ColumnKind.Float, ColumnKind.NVarChar}
        For Each kind In order
            Dim converted As Object() = Nothing
            If TryConvertColumn(kind, rows, i, converted) Then
                For r As Integer = 0 To rows.Count - 1
                    rows(r)(i) = converted(r)
                Next
                If kind = ColumnKind.NVarChar AndAlso rows.Any(Function(x) x(i) IsNot Nothing AndAlso CStr(x(i)).Length > 4000) Then
                    Return ColumnKind.NVarCharMax
                End If
                Return kind
            End If
        Next
        Return ColumnKind.NVarChar
    End Function

    Private Shared Function TryConvertColumn(kind As ColumnKind, rows As List(Of Object()), i As Integer, ByRef converted As Object()) As Boolean
        converted = New Object(rows.Count - 1) {}
        For r As Integer = 0 To rows.Count - 1
            Dim v As Object = rows(r)(i)
            If v Is Nothing Then Continue For
            Select Case kind
                Case ColumnKind.NVarChar
                    If TypeOf v Is Double Then
                        converted(r) = CDbl(v).ToString("R", CultureInfo.InvariantCulture)
                    Else
                        converted(r) = Convert.ToString(v, CultureInfo.InvariantCulture)
                    End If
                Case ColumnKind.DateTime
                    Dim dt As DateTime
                    If TypeOf v Is String AndAlso ParseDate(CStr(v), dt) Then
                        converted(r) = dt
                    Else
                        Return False
                    End If
                Case ColumnKind.Float
                    Dim f As Double
                    If TypeOf v Is Long OrElse TypeOf v Is Double Then
                        converted(r) = CDbl(v)
                    ElseIf Double.TryParse(CStr(v), NumberStyles.Float, CultureInfo.InvariantCulture, f) Then
                        converted(r) = f
                    Else
                        Return False
                    End If
                Case Else
                    Dim l As Long
                    If TypeOf v Is Long Then
                        l = CLng(v)
                    ElseIf TypeOf v Is Double AndAlso CDbl(v) = Math.Floor(CDbl(v)) AndAlso Math.Abs(CDbl(v)) < 9.0E+18 Then
                        l = CLng(CDbl(v))
                    ElseIf TypeOf v Is String AndAlso Long.TryParse(CStr(v), NumberStyles.Integer, CultureInfo.InvariantCulture, l) Then
                    Else
                        Return False
                    End If
                    Dim fits As Boolean
                    Select Case kind
                        Case ColumnKind.Int4 : fits = l >= Integer.MinValue AndAlso l <= Integer.MaxValue
                        Case ColumnKind.Int2 : fits = l >= Short.MinValue AndAlso l <= Short.MaxValue
                        Case ColumnKind.Int1 : fits = l >= 0 AndAlso l <= 255
                        Case ColumnKind.Bit : fits = l = 0 OrElse l = 1
                        Case Else : fits = True
                    End Select
                    If Not fits Then Return False
                    converted(r) = l
            End Select
        Next
        Return True
    End Function

    ''' <summary>SQLite's last error as the SQL Server error number that the pages would see.</summary>
    Private Function LastError(text As String) As TdsError
        Dim message As String = raw.sqlite3_errmsg(_db).utf8_to_string()
        Dim code As Integer = raw.sqlite3_extended_errcode(_db)
        Console.WriteLine("  sql: {0}", OneLine(text))
        Select Case code
            ' Only the error number and severity follow SQL Server; the message text is SQLite's
            ' own wording, not SQL Server's.
            Case 1555, 2067 : Return New TdsError(2627, 14, message)    ' primary key, unique
            Case 1299 : Return New TdsError(515, 16, message)           ' not null
            Case 787, 275 : Return New TdsError(547, 16, message)       ' foreign key, check
        End Select
        If message.StartsWith("no such table") Then Return New TdsError(208, 16, message)
        If message.StartsWith("no such column") Then Return New TdsError(207, 16, message)
        If message.Contains("syntax error") Then Return New TdsError(102, 15, message)
        Return New TdsError(50000, 16, message)
    End Function

    Public Shared Function OneLine(text As String, Optional max As Integer = 160) As String
        Dim s As String = String.Join(" ", text.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries))
        If s.Length > max Then s = s.Substring(0, max) & "..."
        Return s
    End Function

#End Region

#Region "Schema"

    ''' <summary>Runs a statement that needs no parameters and returns its rows.</summary>
    Private Function Query(sql As String) As List(Of Object())
        Dim rows As New List(Of Object())
        Dim stmt As sqlite3_stmt = Nothing
        If raw.sqlite3_prepare_v2(_db, sql, stmt) <> SQLITE_OK Then Throw LastError(sql)
        Try
            Do
                Dim rc As Integer = raw.sqlite3_step(stmt)
                If rc = SQLITE_DONE Then Exit Do
                If rc <> SQLITE_ROW Then Throw LastError(sql)
                Dim n As Integer = raw.sqlite3_column_count(stmt)
                Dim values(n - 1) As Object
                For i As Integer = 0 To n - 1
                    values(i) = raw.sqlite3_column_text(stmt, i).utf8_to_string()
                Next
                rows.Add(values)
            Loop
        Finally
            raw.sqlite3_finalize(stmt)
        End Try
        Return rows
    End Function

    ''' <summary>Every table's and view's declared column types, read again when the schema changes.</summary>
    Private Function Schema() As Dictionary(Of String, Dictionary(Of String, String))
        Dim version As Long = CLng(Query("PRAGMA schema_version")(0)(0))
        If version <> _schemaVersion OrElse _schema Is Nothing Then
            Dim s As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
            For Each t In Query("SELECT name FROM sqlite_master WHERE type IN ('table', 'view')")
                Dim cols As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each c In Query("PRAGMA table_info(""" & CStr(t(0)).Replace("""", """""") & """)")
                    cols(CStr(c(1))) = If(CStr(c(2)), "").ToLowerInvariant()
                Next
                s(CStr(t(0))) = cols
            Next
            _schema = s
            _schemaVersion = version
        End If
        Return _schema
    End Function

#End Region

End Class
