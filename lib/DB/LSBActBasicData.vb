Namespace DB.LSBAct.DAT

    ''' <summary>
    ''' Reads of the account codes (actAccCode).
    ''' </summary>
    Public Class BasicData

        ''' <summary>
        ''' Returns account codes: actAccCode A joined to its department D (codDepartName), its
        ''' plan P (codPlanCode of the same year), its outlay code O (codOutlayCode of the same year)
        ''' and that code's parent O1 (one level up, whose code begins O's code). Every column of A
        ''' with dptName and plnPlanName unless parField is given; each value argument, when given,
        ''' adds a condition (a year of 0 means every year; parDate keeps the codes active on that
        ''' date); parWhereTxt is appended as it is; parOrderTxt, when given, replaces the order by
        ''' year (newest first), department and plan.
        ''' </summary>
        Public Shared Function GetactAccCodeDT(Optional ByVal parField As String = Nothing, _
                                               Optional ByVal parDepCode As String = Nothing, _
                                               Optional ByVal parPlanCode As String = Nothing, _
                                               Optional ByVal parYear As String = Nothing, _
                                               Optional ByVal parOutlayCode As String = Nothing, _
                                               Optional ByVal parDate As Object = Nothing, _
                                               Optional ByVal parWhereTxt As String = Nothing, _
                                               Optional ByVal parOrderTxt As String = Nothing) As DataTable
            Dim colParams As New List(Of SqlParameter)
            Dim strSql As String

            If Trim(parField) <> "" Then
                strSql = parField
            Else
                strSql = " Select A.*, D.dptName, P.plnPlanName "
            End If
            strSql &= " From actAccCode A " & _
                      " Left Join codDepartName D On D.dptCode = A.accDepCode " & _
                      " Left Join codPlanCode P On P.codCodeVer = A.accCodeVer And P.plnPlanCode = A.accPlanCode " & _
                      " Left Join codOutlayCode O On O.codCodeVer = A.accCodeVer And O.oulOutlayCode = A.accOutlayCode " & _
                      " Left Join codOutlayCode O1 On O1.codCodeVer = O.codCodeVer " & _
                      "      And O.oulOutlayCode Like O1.oulOutlayCode + '_%' And O.oulLevel = O1.oulLevel + 1 " & _
                      " Where 1 = 1 "
            strSql &= DB.BasicData.DAT.BasicDataDT.EqualCondition(colParams, "A.accDepCode", "@parDepCode", parDepCode)
            strSql &= DB.BasicData.DAT.BasicDataDT.EqualCondition(colParams, "A.accPlanCode", "@parPlanCode", parPlanCode)
            strSql &= DB.BasicData.DAT.BasicDataDT.YearCondition(colParams, "A.accCodeVer", parYear)
            strSql &= DB.BasicData.DAT.BasicDataDT.EqualCondition(colParams, "A.accOutlayCode", "@parOutlayCode", parOutlayCode)
            strSql &= DB.BasicData.DAT.BasicDataDT.ActiveCondition(colParams, "A.accCreateDate", "A.accStopDate", parDate)
            Return DB.BasicData.DAT.BasicDataDT.RunSelect(strSql, colParams, parWhereTxt, parOrderTxt, "A.accCodeVer Desc, A.accDepCode, A.accPlanCode")
        End Function

    End Class

End Namespace
