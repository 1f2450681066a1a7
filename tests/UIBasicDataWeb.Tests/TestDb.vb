Imports Microsoft.Data.Sqlite

' The pages' tests share one server and one database, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reads and prepares the test database (DB_FILE, the file behind the SQL Server stand-in) for
''' what a test cannot do through the pages: another user's rows, rows in use by other systems'
''' tables, a year emptied before an import.
''' </summary>
Public Module TestDb
    Public Function Exec(ByVal parSql As String, ParamArray parValues() As Object) As Object
        Using objCn As New SqliteConnection("Data Source=" & Environment.GetEnvironmentVariable("DB_FILE") & ";Default Timeout=30")
            objCn.Open()
            Using objCmd As SqliteCommand = objCn.CreateCommand()
                objCmd.CommandText = parSql
                For intI As Integer = 0 To parValues.Length - 1
                    objCmd.Parameters.AddWithValue("@p" & intI, If(parValues(intI), DBNull.Value))
                Next
                Return objCmd.ExecuteScalar()
            End Using
        End Using
    End Function
End Module
