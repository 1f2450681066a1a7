Namespace DB.SystemData.DAT

    ''' <summary>
    ''' Reads of the system tables.
    ''' </summary>
    Public Class SysDataDT

        ''' <summary>
        ''' Returns the columns of the menu row parMenuID of sysMenu (PK_MnuNo, mnuUrl, mnuMode) by
        ''' column name; an empty list when there is no such menu. It runs on parConn when given.
        ''' </summary>
        Public Shared Function GetMenuModeDT(ByVal parMenuID As String, _
                                             Optional ByVal parConn As SqlConnection = Nothing) As SortedList
            Dim slMenu As New SortedList(StringComparer.OrdinalIgnoreCase)
            Dim intMenuID As Integer
            If Not Integer.TryParse(Trim(parMenuID & ""), intMenuID) Then
                Return slMenu
            End If

            Dim objDT As DataTable = ToolsFun.MsDbFun.GetDbTable(" Select * From sysMenu Where PK_MnuNo = @parMnuNo ", parConn, Nothing, _
                                                                 New SqlParameter() {New SqlParameter("@parMnuNo", intMenuID)})
            If objDT.Rows.Count > 0 Then
                For Each objCol As DataColumn In objDT.Columns
                    slMenu(objCol.ColumnName) = objDT.Rows(0)(objCol)
                Next
            End If
            objDT.Dispose()
            Return slMenu
        End Function

    End Class

End Namespace
