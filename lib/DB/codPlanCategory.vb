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
            Dim colParams As New List(Of SqlParameter)
            Dim strSql As String

            If Trim(parField) <> "" Then
                strSql = parField
            Else
                strSql = " Select A.plnCateCode, A.plnCateName "
            End If
            strSql &= " From codPlanCategory A Where 1 = 1 "
            strSql &= DB.BasicData.DAT.BasicDataDT.EqualCondition(colParams, "A.plnCateCode", "@parCateCode", parCateCode)
            strSql &= DB.BasicData.DAT.BasicDataDT.PrefixCondition(colParams, "A.plnCateName", "@parCateName", parCateName)
            strSql &= DB.BasicData.DAT.BasicDataDT.LevelCondition(colParams, "A.plnLevel", parLevel)
            Return DB.BasicData.DAT.BasicDataDT.RunSelect(strSql, colParams, parWhereTxt, parOrderTxt, "A.plnCateCode", parConn, parTrans)
        End Function

    End Class

End Namespace
