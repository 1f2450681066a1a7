' Stands in for SQL Server, which cannot be had here: listens on 127.0.0.1 for the TDS protocol
' that System.Data.SqlClient speaks and hands each statement to a SQLite database.
'
'   TdsServer [--port 14330] [--db BasicData.db] [--schema schema.sql]
'
' When the database file does not exist it is created by running the schema file.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Program
    Function Main(args As String()) As Integer
        Dim port As Integer = 14330
        Dim dbPath As String = "BasicData.db"
        Dim schemaPath As String = Nothing
        Dim i As Integer = 0
        While i < args.Length
            Dim value As String = If(i + 1 < args.Length, args(i + 1), Nothing)
            Select Case args(i).ToLowerInvariant()
                Case "--port" : port = Integer.Parse(value) : i += 1
                Case "--db" : dbPath = value : i += 1
                Case "--schema" : schemaPath = value : i += 1
                Case Else
                    Console.Error.WriteLine("usage: TdsServer [--port N] [--db PATH] [--schema PATH]")
                    Return 2
            End Select
            i += 1
        End While
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        dbPath = Path.GetFullPath(dbPath)

        If Not File.Exists(dbPath) Then
            Try
                CreateDatabase(dbPath, schemaPath)
            Catch ex As Exception
                Console.Error.WriteLine("cannot create {0}: {1}", dbPath, ex.Message)
                SqliteConnection.ClearAllPools()
                If File.Exists(dbPath) Then File.Delete(dbPath)
                Return 1
            End Try
        End If

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("TdsServer listening on 127.0.0.1:{0}, database {1}", port, dbPath)
        Dim spid As Integer = 50
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            spid += 1
            Dim connection As New TdsConnection(client, dbPath, spid)
            Dim t As New Thread(AddressOf connection.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    ''' <summary>Creates the database file, running the schema file when one is given.</summary>
    Private Sub CreateDatabase(dbPath As String, schemaPath As String)
        Dim dir As String = Path.GetDirectoryName(dbPath)
        If dir <> "" Then Directory.CreateDirectory(dir)
        ' A journal or WAL file left beside a removed database would be replayed into the new one.
        For Each suffix In {"-wal", "-shm", "-journal"}
            If File.Exists(dbPath & suffix) Then File.Delete(dbPath & suffix)
        Next
        Using conn As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = dbPath, .Pooling = False}.ToString())
            conn.Open()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = "PRAGMA journal_mode = WAL"
                cmd.ExecuteNonQuery()
            End Using
            If schemaPath IsNot Nothing Then
                Using tx = conn.BeginTransaction(), cmd = conn.CreateCommand()
                    cmd.Transaction = tx
                    cmd.CommandText = File.ReadAllText(schemaPath)
                    cmd.ExecuteNonQuery()
                    tx.Commit()
                End Using
                Console.WriteLine("created {0} from {1}", dbPath, schemaPath)
            Else
                Console.WriteLine("created empty {0}", dbPath)
            End If
        End Using
    End Sub
End Module
