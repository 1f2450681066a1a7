Imports System.Globalization

Namespace DB.BasicData.DAT

    ''' <summary>
    ''' Reads of the basic code tables. Each function builds one SELECT: parField, when given,
    ''' replaces the select list (it starts with "Select"); each value argument, when given, adds a
    ''' condition with a parameter; parWhereTxt (a fragment starting with " and ") is appended as
    ''' it is; parOrderTxt (the list after Order By), when given, replaces the order by the key
    ''' (for the tables kept per year: the newest year first, then the code).
    ''' A date argument keeps the rows active on that date: created on or before it (or with no
    ''' create date) and not stopped by then. A level argument above 0 keeps that level and the
    ''' levels below it (and rows with no level).
    ''' </summary>
    Public Class BasicDataDT

        ''' <summary>
        ''' Returns departments (codDepartName A): dptCode and dptName unless parField is given.
        ''' parLevel above 0 keeps levels from parLevel down; parStopFlag leaves out stopped rows.
        ''' </summary>
        Public Shared Function GetDepDT(Optional ByVal parField As String = Nothing, _
                                        Optional ByVal parID As String = Nothing, _
                                        Optional ByVal parName As String = Nothing, _
                                        Optional ByVal parDate As Object = Nothing, _
                                        Optional ByVal parLevel As Integer = 0, _
                                        Optional ByVal parStopFlag As Boolean = False, _
                                        Optional ByVal parWhereTxt As String = Nothing, _
                                        Optional ByVal parOrderTxt As String = Nothing) As DataTable
            Dim colParams As New List(Of SqlParameter)
            Dim strSql As String

            If Trim(parField) <> "" Then
                strSql = parField
            Else
                strSql = " Select A.dptCode, A.dptName "
            End If
            strSql &= " From codDepartName A Where 1 = 1 "
            strSql &= EqualCondition(colParams, "A.dptCode", "@parID", parID)
            strSql &= PrefixCondition(colParams, "A.dptName", "@parName", parName)
            strSql &= ActiveCondition(colParams, "A.dptCreateDate", "A.dptStopDate", parDate)
            strSql &= LevelCondition(colParams, "A.dptLevel", parLevel)
            If parStopFlag Then
                strSql &= " And Coalesce(A.dptStopFlag, '0') <> '1' "
            End If
            Return RunSelect(strSql, colParams, parWhereTxt, parOrderTxt, "A.dptCode")
        End Function

        ''' <summary>
        ''' Returns teams (codTeamName A): teaCode and teaName unless parField is given.
        ''' </summary>
        Public Shared Function GetTeamDT(Optional ByVal parField As String = Nothing, _
                                         Optional ByVal parID As String = Nothing, _
                                         Optional ByVal parName As String = Nothing, _
                                         Optional ByVal parDate As Object = Nothing, _
                                         Optional ByVal parWhereTxt As String = Nothing, _
                                         Optional ByVal parOrderTxt As String = Nothing) As DataTable
            Dim colParams As New List(Of SqlParameter)
            Dim strSql As String

            If Trim(parField) <> "" Then
                strSql = parField
            Else
                strSql = " Select A.teaCode, A.teaName "
            End If
            strSql &= " From codTeamName A Where 1 = 1 "
            strSql &= EqualCondition(colParams, "A.teaCode", "@parID", parID)
            strSql &= PrefixCondition(colParams, "A.teaName", "@parName", parName)
            strSql &= ActiveCondition(colParams, "A.teaCreateDate", "A.teaStopDate", parDate)
            Return RunSelect(strSql, colParams, parWhereTxt, parOrderTxt, "A.teaCode")
        End Function

        ''' <summary>
        ''' Returns plan codes (parTableName A, codPlanCode when not given): every column unless
        ''' parField is given; with parJoinFlag (e.g. ":") only "year:code" and plnPlanName, for a
        ''' list. A year of 0 or none means every year. parLevel above 0 keeps levels from parLevel
        ''' down; parStopFlag leaves out stopped rows; parCategory keeps that plan category.
        ''' </summary>
        Public Shared Function GetPlanDT(Optional ByVal parField As String = Nothing, _
                                         Optional ByVal parYear As String = Nothing, _
                                         Optional ByVal parID As String = Nothing, _
                                         Optional ByVal parName As String = Nothing, _
                                         Optional ByVal parLevel As Integer = 0, _
                                         Optional ByVal parDate As Object = Nothing, _
                                         Optional ByVal parJoinFlag As String = Nothing, _
                                         Optional ByVal parStopFlag As Boolean = False, _
                                         Optional ByVal parWhereTxt As String = Nothing, _
                                         Optional ByVal parOrderTxt As String = Nothing, _
                                         Optional ByVal parCategory As String = Nothing, _
                                         Optional ByVal parTableName As String = Nothing) As DataTable
            Dim colParams As New List(Of SqlParameter)
            Dim strSql As String

            If Trim(parTableName) = "" Then
                parTableName = "codPlanCode"
            End If
            If Trim(parField) <> "" Then
                strSql = parField
            ElseIf parJoinFlag <> "" Then
                strSql = " Select Convert(varchar, A.codCodeVer) + '" & Replace(parJoinFlag, "'", "''") & "' + A.plnPlanCode As plnPlanCode, A.plnPlanName "
            Else
                strSql = " Select A.* "
            End If
            strSql &= " From " & parTableName & " A Where 1 = 1 "
            strSql &= YearCondition(colParams, "A.codCodeVer", parYear)
            strSql &= EqualCondition(colParams, "A.plnPlanCode", "@parID", parID)
            strSql &= PrefixCondition(colParams, "A.plnPlanName", "@parName", parName)
            strSql &= LevelCondition(colParams, "A.plnLevel", parLevel)
            strSql &= ActiveCondition(colParams, "A.plnCreateDate", "A.plnStopDate", parDate)
            If parStopFlag Then
                strSql &= " And Coalesce(A.plnStopFlag, '0') <> '1' "
            End If
            strSql &= EqualCondition(colParams, "A.plnCategory", "@parCategory", parCategory)
            Return RunSelect(strSql, colParams, parWhereTxt, parOrderTxt, "A.codCodeVer Desc, A.plnPlanCode")
        End Function

        ''' <summary>
        ''' Returns outlay codes (parTableName A, codOutlayCode when not given): every column unless
        ''' parField is given. A year of 0 or none means every year. parLevel above 0 keeps levels
        ''' from parLevel down.
        ''' </summary>
        Public Shared Function GetOutlayDT(Optional ByVal parField As String = Nothing, _
                                           Optional ByVal parYear As String = Nothing, _
                                           Optional ByVal parID As String = Nothing, _
                                           Optional ByVal parName As String = Nothing, _
                                           Optional ByVal parLevel As Integer = 0, _
                                           Optional ByVal parDate As Object = Nothing, _
                                           Optional ByVal parWhereTxt As String = Nothing, _
                                           Optional ByVal parOrderTxt As String = Nothing, _
                                           Optional ByVal parTableName As String = Nothing) As DataTable
            Dim colParams As New List(Of SqlParameter)
            Dim strSql As String

            If Trim(parTableName) = "" Then
                parTableName = "codOutlayCode"
            End If
            If Trim(parField) <> "" Then
                strSql = parField
            Else
                strSql = " Select A.* "
            End If
            strSql &= " From " & parTableName & " A Where 1 = 1 "
            strSql &= YearCondition(colParams, "A.codCodeVer", parYear)
            strSql &= EqualCondition(colParams, "A.oulOutlayCode", "@parID", parID)
            strSql &= PrefixCondition(colParams, "A.oulOutlayName", "@parName", parName)
            strSql &= LevelCondition(colParams, "A.oulLevel", parLevel)
            strSql &= ActiveCondition(colParams, "A.oulCreateDate", "A.oulStopDate", parDate)
            Return RunSelect(strSql, colParams, parWhereTxt, parOrderTxt, "A.codCodeVer Desc, A.oulOutlayCode")
        End Function

        ''' <summary>
        ''' Returns business units (codBizName A): every column unless parField is given; with
        ''' parJoinFlag (e.g. ":") only "year:code" and bizName, for a list. A year of 0 or none
        ''' means every year.
        ''' </summary>
        Public Shared Function GetWorkUnitDT(Optional ByVal parField As String = Nothing, _
                                             Optional ByVal parYear As String = Nothing, _
                                             Optional ByVal parID As String = Nothing, _
                                             Optional ByVal parName As String = Nothing, _
                                             Optional ByVal parDate As Object = Nothing, _
                                             Optional ByVal parJoinFlag As String = Nothing, _
                                             Optional ByVal parWhereTxt As String = Nothing, _
                                             Optional ByVal parOrderTxt As String = Nothing) As DataTable
            Dim colParams As New List(Of SqlParameter)
            Dim strSql As String

            If Trim(parField) <> "" Then
                strSql = parField
            ElseIf parJoinFlag <> "" Then
                strSql = " Select Convert(varchar, A.codCodeVer) + '" & Replace(parJoinFlag, "'", "''") & "' + A.bizCode As bizCode, A.bizName "
            Else
                strSql = " Select A.* "
            End If
            strSql &= " From codBizName A Where 1 = 1 "
            strSql &= YearCondition(colParams, "A.codCodeVer", parYear)
            strSql &= EqualCondition(colParams, "A.bizCode", "@parID", parID)
            strSql &= PrefixCondition(colParams, "A.bizName", "@parName", parName)
            strSql &= ActiveCondition(colParams, "A.bizCreateDate", "A.bizStopDate", parDate)
            Return RunSelect(strSql, colParams, parWhereTxt, parOrderTxt, "A.codCodeVer Desc, A.bizCode")
        End Function

        ''' <summary>
        ''' Returns department-business unit links of codDepBiz (A), every column with dptName and
        ''' bizName unless parField is given. A year of 0 or none means every year.
        ''' </summary>
        Public Shared Function GetDepBizDT(Optional ByVal parField As String = Nothing, _
                                           Optional ByVal parYear As String = Nothing, _
                                           Optional ByVal parDepCode As String = Nothing, _
                                           Optional ByVal parWorkUnitCode As String = Nothing, _
                                           Optional ByVal parSDate As Object = Nothing, _
                                           Optional ByVal parWhereTxt As String = Nothing, _
                                           Optional ByVal parOrderTxt As String = Nothing) As DataTable
            Return GetLinkDT("codDepBiz", parField, parYear, parDepCode, parWorkUnitCode, parSDate, parWhereTxt, parOrderTxt)
        End Function

        ''' <summary>
        ''' Returns department-business unit links of codCtrlDepBiz (A), every column with dptName
        ''' and bizName unless parField is given. A year of 0 or none means every year.
        ''' </summary>
        Public Shared Function GetCtrlDepBizDT(Optional ByVal parField As String = Nothing, _
                                               Optional ByVal parYear As String = Nothing, _
                                               Optional ByVal parDepCode As String = Nothing, _
                                               Optional ByVal parWorkUnitCode As String = Nothing, _
                                               Optional ByVal parSDate As Object = Nothing, _
                                               Optional ByVal parWhereTxt As String = Nothing, _
                                               Optional ByVal parOrderTxt As String = Nothing) As DataTable
            Return GetLinkDT("codCtrlDepBiz", parField, parYear, parDepCode, parWorkUnitCode, parSDate, parWhereTxt, parOrderTxt)
        End Function

        ''' <summary>
        ''' Returns the links of the link table parTableName (A) joined to the department (D) and
        ''' the business unit of the same year (B), for GetDepBizDT and GetCtrlDepBizDT.
        ''' </summary>
        Private Shared Function GetLinkDT(ByVal parTableName As String, _
                                          ByVal parField As String, _
                                          ByVal parYear As String, _
                                          ByVal parDepCode As String, _
                                          ByVal parWorkUnitCode As String, _
                                          ByVal parSDate As Object, _
                                          ByVal parWhereTxt As String, _
                                          ByVal parOrderTxt As String) As DataTable
            Dim colParams As New List(Of SqlParameter)
            Dim strSql As String

            If Trim(parField) <> "" Then
                strSql = parField
            Else
                strSql = " Select A.*, D.dptName, B.bizName "
            End If
            strSql &= " From " & parTableName & " A " & _
                      " Left Join codDepartName D On D.dptCode = A.dpzDepCode " & _
                      " Left Join codBizName B On B.codCodeVer = A.codCodeVer And B.bizCode = A.dpzBizCode " & _
                      " Where 1 = 1 "
            strSql &= YearCondition(colParams, "A.codCodeVer", parYear)
            strSql &= EqualCondition(colParams, "A.dpzDepCode", "@parDepCode", parDepCode)
            strSql &= EqualCondition(colParams, "A.dpzBizCode", "@parWorkUnitCode", parWorkUnitCode)
            strSql &= ActiveCondition(colParams, "A.dpzCreateDate", "A.dpzStopDate", parSDate)
            Return RunSelect(strSql, colParams, parWhereTxt, parOrderTxt, "A.codCodeVer Desc, A.dpzDepCode, A.dpzBizCode")
        End Function

        ''' <summary>
        ''' Returns phrases (basPhrase A) with the department name as depName: every column unless
        ''' parField is given. With parSysUserNo only the phrases that user may see: the user's own,
        ''' those shared with everyone (kind 2), with the team parTeamCode (kind 1) and with the
        ''' department parDepCode (kind 3); by code, that user's own phrase first.
        ''' </summary>
        Public Shared Function GetPhraseDT(Optional ByVal parField As String = Nothing, _
                                           Optional ByVal parID As String = Nothing, _
                                           Optional ByVal parSysUserNo As String = Nothing, _
                                           Optional ByVal parName As String = Nothing, _
                                           Optional ByVal parTeamCode As String = Nothing, _
                                           Optional ByVal parWhereTxt As String = Nothing, _
                                           Optional ByVal parOrderTxt As String = Nothing, _
                                           Optional ByVal parDepCode As String = Nothing) As DataTable
            Dim colParams As New List(Of SqlParameter)
            Dim strSql As String

            If Trim(parField) <> "" Then
                strSql = parField
            Else
                strSql = " Select A.*, D.dptName As depName "
            End If
            strSql &= " From basPhrase A Left Join codDepartName D On D.dptCode = A.depCode Where 1 = 1 "
            With colParams
                strSql &= EqualCondition(colParams, "A.phaCode", "@parID", parID)
                strSql &= PrefixCondition(colParams, "A.phaData", "@parName", parName)
                If parSysUserNo <> "" Then
                    strSql &= " And (A.usrNo = @parSysUserNo Or A.phaShareKind = '2' "
                    .Add(New SqlParameter("@parSysUserNo", parSysUserNo))
                    If parTeamCode <> "" Then
                        strSql &= " Or (A.phaShareKind = '1' And A.teaCode = @parTeamCode) "
                        .Add(New SqlParameter("@parTeamCode", parTeamCode))
                    End If
                    If parDepCode <> "" Then
                        strSql &= " Or (A.phaShareKind = '3' And A.depCode = @parDepCode) "
                        .Add(New SqlParameter("@parDepCode", parDepCode))
                    End If
                    strSql &= ") "
                End If
            End With
            Return RunSelect(strSql, colParams, parWhereTxt, parOrderTxt, If(parSysUserNo <> "", "A.phaCode, Case When A.usrNo = @parSysUserNo Then 0 Else 1 End, A.usrNo, A.teaCode", "A.phaCode, A.usrNo, A.teaCode"))
        End Function

        ''' <summary>
        ''' Returns the condition that keeps the rows of year parYear in the column parYearCol, with
        ''' its parameter added to colParams; "" for a year of 0 or none (every year).
        ''' </summary>
        Friend Shared Function YearCondition(ByVal colParams As List(Of SqlParameter), _
                                             ByVal parYearCol As String, _
                                             ByVal parYear As String) As String
            If Val(parYear & "") = 0 Then
                Return ""
            End If
            colParams.Add(New SqlParameter("@parYear", CInt(Val(parYear & ""))))
            Return " And " & parYearCol & " = @parYear "
        End Function

        ''' <summary>
        ''' Returns the condition that keeps the rows whose column parCol is parValue, with its
        ''' parameter parParam added to colParams; "" when no value is given.
        ''' </summary>
        Friend Shared Function EqualCondition(ByVal colParams As List(Of SqlParameter), _
                                              ByVal parCol As String, _
                                              ByVal parParam As String, _
                                              ByVal parValue As String) As String
            If parValue = "" Then
                Return ""
            End If
            colParams.Add(New SqlParameter(parParam, parValue))
            Return " And " & parCol & " = " & parParam & " "
        End Function

        ''' <summary>
        ''' Returns the condition that keeps the rows whose column parCol begins with parValue,
        ''' with its parameter parParam added to colParams; "" when no value is given.
        ''' </summary>
        Friend Shared Function PrefixCondition(ByVal colParams As List(Of SqlParameter), _
                                               ByVal parCol As String, _
                                               ByVal parParam As String, _
                                               ByVal parValue As String) As String
            If parValue = "" Then
                Return ""
            End If
            colParams.Add(New SqlParameter(parParam, parValue & "%"))
            Return " And " & parCol & " Like " & parParam & " "
        End Function

        ''' <summary>
        ''' Returns the condition that keeps level parLevel and the levels below it (and rows with
        ''' no level) in the column parLevelCol, with its parameter added to colParams; "" for a
        ''' level of 0 or less.
        ''' </summary>
        Friend Shared Function LevelCondition(ByVal colParams As List(Of SqlParameter), _
                                              ByVal parLevelCol As String, _
                                              ByVal parLevel As Integer) As String
            If parLevel <= 0 Then
                Return ""
            End If
            colParams.Add(New SqlParameter("@parLevel", parLevel))
            Return " And (" & parLevelCol & " Is Null Or " & parLevelCol & " >= @parLevel) "
        End Function

        ''' <summary>
        ''' Returns the condition that keeps the rows active on parDate: created on or before it (or
        ''' with no create date) and not stopped by then, with its parameter added to colParams;
        ''' "" when no date is given.
        ''' </summary>
        Friend Shared Function ActiveCondition(ByVal colParams As List(Of SqlParameter), _
                                               ByVal parCreateCol As String, _
                                               ByVal parStopCol As String, _
                                               ByVal parDate As Object) As String
            If parDate & "" = "" Then
                Return ""
            End If
            colParams.Add(New SqlParameter("@parDate", CDate(parDate).ToString("yyyy\/MM\/dd", CultureInfo.InvariantCulture)))
            Return " And (" & parCreateCol & " Is Null Or " & parCreateCol & " <= @parDate) " & _
                   " And (" & parStopCol & " Is Null Or " & parStopCol & " > @parDate) "
        End Function

        ''' <summary>
        ''' Returns the rows of parSql with parWhereTxt appended, ordered by parOrderTxt when given,
        ''' else by parKeyOrder, read with the parameters of colParams, on parConn and parTrans when
        ''' given.
        ''' </summary>
        Friend Shared Function RunSelect(ByVal parSql As String, _
                                         ByVal colParams As List(Of SqlParameter), _
                                         ByVal parWhereTxt As String, _
                                         ByVal parOrderTxt As String, _
                                         ByVal parKeyOrder As String, _
                                         Optional ByVal parConn As SqlConnection = Nothing, _
                                         Optional ByVal parTrans As SqlTransaction = Nothing) As DataTable
            If Trim(parOrderTxt) = "" Then
                parOrderTxt = parKeyOrder
            End If
            Return ToolsFun.MsDbFun.GetDbTable(parSql & parWhereTxt & " Order By " & parOrderTxt, parConn, parTrans, colParams.ToArray())
        End Function

    End Class

End Namespace
