Namespace DB.BasicData.DAT

    ''' <summary>
    ''' Year imports and table upkeep of the basic data.
    ''' </summary>
    Public Module BaseicDataMDL

        ''' <summary>
        ''' Returns "OK" after copying the account codes (parTableName, e.g. actAccCode) of year
        ''' parFromYear into year parToYear, each with the create date of 1 January of parToYear;
        ''' otherwise the message to show: the target year already has rows, the source year has
        ''' none, or the database's error.
        ''' </summary>
        Public Function ImportAccCodeData(ByVal parFromYear As Integer, _
                                          ByVal parToYear As Integer, _
                                          ByVal parTableName As String) As String
            Dim objCmd As New SqlCommand
            Dim objConn As SqlConnection = ToolsFun.MsDbFun.NewConn()

            Try
                objConn.Open()
                With objCmd
                    .Connection = objConn
                    .CommandType = CommandType.Text

                    .CommandText = " Select Count(*) From " & parTableName & " Where accCodeVer = @parYear "
                    .Parameters.Add(New SqlParameter("@parYear", parToYear))
                    If CInt(.ExecuteScalar()) > 0 Then
                        Return "本年度資料已存在，無法將上年度資料轉入今年度。如要匯入資料，請將本年度資料刪除。"
                    End If
                    .Parameters("@parYear").Value = parFromYear
                    If CInt(.ExecuteScalar()) = 0 Then
                        Return "上年度無資料，無法匯入。"
                    End If
                    .Parameters.Clear()

                    .CommandText = " Insert Into " & parTableName & " ( accTeaCode, accDepCode, accCodeVer, accPlanCode, accOutlayCode, accCreateDate, accStopFlag, accStopDate ) " & _
                                   " Select accTeaCode, accDepCode, @parToYear, accPlanCode, accOutlayCode, @parCreateDate, accStopFlag, accStopDate " & _
                                   " From " & parTableName & " Where accCodeVer = @parFromYear "
                    .Parameters.Add(New SqlParameter("@parToYear", parToYear))
                    .Parameters.Add(New SqlParameter("@parCreateDate", (parToYear + 1911) & "/01/01"))
                    .Parameters.Add(New SqlParameter("@parFromYear", parFromYear))
                    .ExecuteNonQuery()
                End With
                Return "OK"
            Catch ex As Exception
                Return ex.Message
            Finally
                objCmd.Parameters.Clear()
                objCmd.Dispose()
                ToolsFun.MsDbFun.CloseConn(objConn)
            End Try
        End Function

        ''' <summary>
        ''' Returns nothing; adds the column depCode to basPhrase when the table lacks it.
        ''' </summary>
        Public Sub ChkPhraseCol()
            Dim objDT As DataTable = ToolsFun.MsDbFun.GetDbTable(" Select * From basPhrase Where 1 = 2 ")
            If Not objDT.Columns.Contains("depCode") Then
                ToolsFun.MsDbFun.GetDbExec(" Alter Table basPhrase Add depCode varchar(20) ")
            End If
            objDT.Dispose()
        End Sub

    End Module

End Namespace
