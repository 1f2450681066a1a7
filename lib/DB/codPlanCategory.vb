Namespace DB.BaseSql.DAT

    ''' <summary>
    ''' Plan categories (codPlanCategory).
    ''' </summary>
    Public Class codPlanCategory

        ''' <summary>
        ''' Returns plan categories for a list, by code: plnCateCode as the value and plnCateName
        ''' as the text unless parField is given. parCateCode, parCateName (a prefix) and parLevel
        ''' (above 0: that level, the levels below it and rows with no level) add a condition
        ''' each; parWhereTxt is appended as it is; parOrderTxt, when given, replaces the order by
        ''' code. It runs on parConn and parTrans when given.
        ''' </summary>
        Public Shared Function GetSelectData(Optional ByVal parField As String = Nothing, _
                                             Optional ByVal parCateCode As String = Nothing, _
                                             Optional ByVal parCateName As String = Nothing, _
                                             Optional ByVal parLevel As Integer = 0, _
                                             Optional ByVal parWhereTxt As String = Nothing, _
                                             Optional ByVal parOrderTxt As String = Nothing, _
                                             Optional ByVal parConn As SqlConnection = Nothing, _
                                             Optional ByVal parTrans As SqlTransaction = Nothing) As DataTable
            Dim colParams As New ArrayList
            Dim strSql As String

            If Trim(parField) <> "" Then
                strSql = parField
            Else
                strSql = " Select A.plnCateCode, A.plnCateName "
            End If
            strSql &= " From codPlanCategory A Where 1 = 1 "
            If parCateCode <> "" Then
                strSql &= " And A.plnCateCode = @parCateCode "
                colParams.Add(New SqlParameter("@parCateCode", parCateCode))
            End If
            If parCateName <> "" Then
                strSql &= " And A.plnCateName Like @parCateName "
                colParams.Add(New SqlParameter("@parCateName", parCateName & "%"))
            End If
            If parLevel > 0 Then
                strSql &= " And (A.plnLevel Is Null Or A.plnLevel >= @parLevel) "
                colParams.Add(New SqlParameter("@parLevel", parLevel))
            End If
            strSql &= parWhereTxt
            If Trim(parOrderTxt) <> "" Then
                strSql &= " Order By " & parOrderTxt
            Else
                strSql &= " Order By A.plnCateCode "
            End If

            Return ToolsFun.MsDbFun.GetDbTable(strSql, parConn, parTrans, colParams.ToArray(GetType(SqlParameter)))
        End Function

    End Class

End Namespace
