Imports System.Globalization

Namespace DB.Base.BIZ

    ''' <summary>
    ''' Conversions shared by the business pages.
    ''' </summary>
    Public Module BaseBiz

        ''' <summary>
        ''' Returns the ROC date text "yyy/MM/dd" of a western date text ("2024/01/05", or a date's
        ''' own text such as "2024/1/5 上午 12:00:00" or "1/5/2024 12:00:00 AM" gives "113/01/05"),
        ''' or "" when the text is empty or not a date.
        ''' </summary>
        Public Function WDateToCDate(ByVal parDate As String) As String
            Dim strDate As String = Trim(parDate & "")
            Dim datValue As Date
            If strDate = "" Then
                Return ""
            End If
            If Not Date.TryParse(strDate, datValue) AndAlso _
               Not Date.TryParse(strDate, CultureInfo.InvariantCulture, DateTimeStyles.None, datValue) Then
                Try
                    If Not Date.TryParse(strDate, CultureInfo.GetCultureInfo("zh-TW"), DateTimeStyles.None, datValue) Then
                        Return ""
                    End If
                Catch ex As CultureNotFoundException
                    Return ""
                End Try
            End If
            Return (datValue.Year - 1911) & "/" & datValue.ToString("MM\/dd", CultureInfo.InvariantCulture)
        End Function

    End Module

End Namespace
