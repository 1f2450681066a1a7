Namespace DB.BasicData.DAT

    ''' <summary>
    ''' Department lists (codDepartName).
    ''' </summary>
    Public Class codDepartName

        ''' <summary>
        ''' How a department's name is shown in a list. DepOnly: the department's own name.
        ''' </summary>
        Public Enum ShowNameType
            DepOnly
        End Enum

        ''' <summary>
        ''' Returns departments for a list: dptCode as the value and the name as parShowType says,
        ''' by code, active on parDate when given; parID, parName, parLevel, parWhereTxt and
        ''' parOrderTxt as in BasicDataDT.GetDepDT.
        ''' </summary>
        Public Shared Function GetUserDepNameDT(Optional ByVal parID As String = Nothing, _
                                                Optional ByVal parName As String = Nothing, _
                                                Optional ByVal parDate As Object = Nothing, _
                                                Optional ByVal parLevel As Integer = 0, _
                                                Optional ByVal parWhereTxt As String = Nothing, _
                                                Optional ByVal parOrderTxt As String = Nothing, _
                                                Optional ByVal parShowType As ShowNameType = ShowNameType.DepOnly) As DataTable
            Return BasicDataDT.GetDepDT(" Select A.dptCode, A.dptName ", parID, parName, parDate, parLevel, False, parWhereTxt, parOrderTxt)
        End Function

    End Class

End Namespace
