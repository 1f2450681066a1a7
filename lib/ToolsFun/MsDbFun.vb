Imports System.Configuration

Namespace ToolsFun

    ''' <summary>
    ''' Database helpers through System.Data.SqlClient. The connection string is the
    ''' one named "DBConn" in the site's configuration.
    ''' </summary>
    Public Module MsDbFun

        ''' <summary>
        ''' Returns a new connection, not yet open, from the connection string named parConnName
        ''' ("DBConn" when not given); parDbName, when given, replaces the database it opens.
        ''' </summary>
        Public Function NewConn(Optional ByVal parConnName As String = Nothing, _
                                Optional ByVal parDbName As String = Nothing) As SqlConnection
            If parConnName = "" Then
                parConnName = "DBConn"
            End If
            Dim objBuilder As New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings(parConnName).ConnectionString)
            If parDbName <> "" Then
                objBuilder.InitialCatalog = parDbName
            End If
            Return New SqlConnection(objBuilder.ConnectionString)
        End Function

        ''' <summary>
        ''' Returns nothing; closes the connection when it is open.
        ''' </summary>
        Public Sub CloseConn(ByVal parConn As SqlConnection)
            If parConn IsNot Nothing AndAlso parConn.State <> ConnectionState.Closed Then
                parConn.Close()
            End If
        End Sub

        ''' <summary>
        ''' Returns the rows of the statement as a DataTable, with its columns even when no row
        ''' comes back. Without parConn it runs on a connection of its own, which it closes.
        ''' </summary>
        Public Function GetDbTable(ByVal parSql As String, _
                                   Optional ByVal parConn As SqlConnection = Nothing, _
                                   Optional ByVal parTrans As SqlTransaction = Nothing, _
                                   Optional ByVal parParams As SqlParameter() = Nothing, _
                                   Optional ByVal parTimeOut As Integer = -1) As DataTable
            Return RunCommand(parSql, parConn, parTrans, parParams, parTimeOut, Function(objCmd) GetDbTable(objCmd))
        End Function

        ''' <summary>
        ''' Returns the rows of the command as a DataTable, with its columns even when no row comes
        ''' back. The command keeps its own connection and transaction; parConn and parTrans are
        ''' used only when it has none. A closed connection is opened for the read and closed
        ''' again; an open one stays open.
        ''' </summary>
        Public Function GetDbTable(ByVal parCmd As SqlCommand, _
                                   Optional ByVal parConn As SqlConnection = Nothing, _
                                   Optional ByVal parTrans As SqlTransaction = Nothing, _
                                   Optional ByVal parTimeOut As Integer = -1) As DataTable
            Dim objDT As New DataTable
            If parCmd.Connection Is Nothing Then
                parCmd.Connection = parConn
            End If
            If parCmd.Transaction Is Nothing AndAlso parTrans IsNot Nothing Then
                parCmd.Transaction = parTrans
            End If
            If parTimeOut >= 0 Then
                parCmd.CommandTimeout = parTimeOut
            End If
            Dim objDA As New SqlDataAdapter(parCmd)
            Try
                objDA.Fill(objDT)
            Finally
                objDA.Dispose()
            End Try
            Return objDT
        End Function

        ''' <summary>
        ''' Returns the first column of the first row of the statement, or Nothing when no row
        ''' comes back.
        ''' </summary>
        Public Function GetDbVal(ByVal parSql As String, _
                                 Optional ByVal parConn As SqlConnection = Nothing, _
                                 Optional ByVal parTrans As SqlTransaction = Nothing, _
                                 Optional ByVal parParams As SqlParameter() = Nothing, _
                                 Optional ByVal parTimeOut As Integer = -1) As Object
            Return RunCommand(parSql, parConn, parTrans, parParams, parTimeOut, Function(objCmd) objCmd.ExecuteScalar())
        End Function

        ''' <summary>
        ''' Returns the number of rows the statement changed.
        ''' </summary>
        Public Function GetDbExec(ByVal parSql As String, _
                                  Optional ByVal parConn As SqlConnection = Nothing, _
                                  Optional ByVal parTrans As SqlTransaction = Nothing, _
                                  Optional ByVal parParams As SqlParameter() = Nothing, _
                                  Optional ByVal parTimeOut As Integer = -1) As Integer
            Return RunCommand(parSql, parConn, parTrans, parParams, parTimeOut, Function(objCmd) objCmd.ExecuteNonQuery())
        End Function

        ''' <summary>
        ''' Returns what parWork gives for a command of the statement on parConn (or on a new
        ''' connection, opened for it and closed after), with the transaction, parameters and
        ''' time-out when given.
        ''' </summary>
        Private Function RunCommand(ByVal parSql As String, _
                                    ByVal parConn As SqlConnection, _
                                    ByVal parTrans As SqlTransaction, _
                                    ByVal parParams As SqlParameter(), _
                                    ByVal parTimeOut As Integer, _
                                    ByVal parWork As Func(Of SqlCommand, Object)) As Object
            Dim objCmd As New SqlCommand
            With objCmd
                .CommandText = parSql
                .CommandType = CommandType.Text
                If parConn Is Nothing Then
                    .Connection = NewConn()
                Else
                    .Connection = parConn
                End If
                If parTrans IsNot Nothing Then
                    .Transaction = parTrans
                End If
                If parParams IsNot Nothing Then
                    .Parameters.AddRange(parParams)
                End If
                If parTimeOut >= 0 Then
                    .CommandTimeout = parTimeOut
                End If
                Try
                    If .Connection.State = ConnectionState.Closed Then
                        .Connection.Open()
                    End If
                    Return parWork(objCmd)
                Finally
                    .Parameters.Clear()
                    If parConn Is Nothing Then
                        CloseConn(.Connection)
                    End If
                    .Dispose()
                End Try
            End With
        End Function

    End Module

End Namespace
