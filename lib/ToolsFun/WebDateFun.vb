Imports System.Globalization

Namespace ToolsFun

    ''' <summary>
    ''' Dates as the pages show and store them: typed as ROC dates ("113/01/05"), stored as western
    ''' date text ("2024/01/05").
    ''' </summary>
    Public Module WebDateFun

        ''' <summary>
        ''' Returns the western date text "yyyy/MM/dd" of the date text parDate ("113/01/05" gives
        ''' "2024/01/05"), or Nothing when it is not a date. With parType 0 the year is a ROC year;
        ''' with any other value it is already a western year.
        ''' </summary>
        Public Function StrToDate(ByVal parDate As String, Optional ByVal parType As Integer = 0) As String
            Dim arrPart() As String = Split(Trim(parDate & ""), "/")
            Dim intYear, intMonth, intDay As Integer
            If UBound(arrPart) <> 2 Then
                Return Nothing
            End If
            If Not Integer.TryParse(arrPart(0), intYear) OrElse _
               Not Integer.TryParse(arrPart(1), intMonth) OrElse _
               Not Integer.TryParse(arrPart(2), intDay) Then
                Return Nothing
            End If
            If parType = 0 Then
                intYear = intYear + 1911
            End If
            If intYear < 1 OrElse intYear > 9999 OrElse intMonth < 1 OrElse intMonth > 12 OrElse _
               intDay < 1 OrElse intDay > Date.DaysInMonth(intYear, intMonth) Then
                Return Nothing
            End If
            Return New Date(intYear, intMonth, intDay).ToString("yyyy\/MM\/dd", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Returns the working ROC year: the year of parDate (today when not given) minus 1911,
        ''' plus parAddYear.
        ''' </summary>
        Public Function GetWorkCYear(Optional ByVal parDate As Object = Nothing, _
                                     Optional ByVal parAddYear As Integer = 0) As Integer
            Dim datWork As Date = Today
            If parDate & "" <> "" Then
                datWork = CDate(parDate)
            End If
            Return datWork.Year - 1911 + parAddYear
        End Function

    End Module

End Namespace
