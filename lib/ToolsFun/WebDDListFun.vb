Namespace ToolsFun

    ''' <summary>
    ''' Filling and searching drop-down lists.
    ''' </summary>
    Public Module WebDDListFun

        ''' <summary>
        ''' Returns nothing; fills parDDL from parDT, the first column as each item's value and the
        ''' second as its text. parFirstText, when given, comes first as an item of value
        ''' parFirstValue ("" when not given). parShowValue puts the value before each item's text.
        ''' parKeepValue selects again the value that was selected before the list was refilled.
        ''' </summary>
        Public Sub SetItems(ByVal parDDL As DropDownList, _
                            ByVal parDT As DataTable, _
                            Optional ByVal parFirstText As String = Nothing, _
                            Optional ByVal parFirstValue As String = Nothing, _
                            Optional ByVal parShowValue As Boolean = False, _
                            Optional ByVal parKeepValue As Boolean = False)
            Dim strOldValue As String = parDDL.SelectedValue
            Dim strValue, strText As String

            parDDL.Items.Clear()
            If parFirstText IsNot Nothing Then
                parDDL.Items.Add(New ListItem(parFirstText, parFirstValue & ""))
            End If
            For Each objRow As DataRow In parDT.Rows
                strValue = objRow(0) & ""
                If parDT.Columns.Count > 1 Then
                    strText = objRow(1) & ""
                Else
                    strText = strValue
                End If
                If parShowValue Then
                    strText = strValue & " " & strText
                End If
                parDDL.Items.Add(New ListItem(strText, strValue))
            Next

            If parKeepValue Then
                parDDL.SelectedIndex = FindIdx(parDDL.Items, strOldValue)
            End If
        End Sub

        ''' <summary>
        ''' Returns the index of the first item whose value (or, with parByText, whose text) is
        ''' parValue, or -1 when there is none.
        ''' </summary>
        Public Function FindIdx(ByVal parItems As ListItemCollection, _
                                ByVal parValue As String, _
                                Optional ByVal parByText As Boolean = False) As Integer
            Dim intI As Integer
            For intI = 0 To parItems.Count - 1
                If parByText Then
                    If parItems(intI).Text = parValue & "" Then Return intI
                Else
                    If parItems(intI).Value = parValue & "" Then Return intI
                End If
            Next
            Return -1
        End Function

    End Module

End Namespace
