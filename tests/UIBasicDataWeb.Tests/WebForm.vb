Imports System.Net
Imports System.Net.Http

''' <summary>
''' Drives one page of the site as a browser does: a GET, then postbacks that send back the
''' form's enabled fields with the page's own hidden fields and the clicked button or link.
''' The cookie container keeps the ASP.NET session between requests.
''' </summary>
Public Class WebForm
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("BASE_URL"), "http://127.0.0.1:8080/")

    Private ReadOnly objClient As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer(), .AllowAutoRedirect = False})
    Private strPath As String

    Public Html As String = ""
    Public Location As String
    Public ReadOnly Fields As New Dictionary(Of String, String)
    Public ReadOnly Checks As New Dictionary(Of String, Boolean)

    ''' <summary>Opens the page, e.g. "FrmPlanCode.aspx?MenuID=6".</summary>
    Public Function Open(ByVal parPath As String) As WebForm
        strPath = parPath
        Return Take(objClient.GetAsync(BaseUrl & parPath).Result)
    End Function

    ''' <summary>Posts the form back as a click on the button named parButton.</summary>
    Public Function Click(ByVal parButton As String) As WebForm
        Return Post(New KeyValuePair(Of String, String)(parButton, ButtonText(parButton)), "", "")
    End Function

    ''' <summary>Posts the form back through __doPostBack(parTarget, parArgument).</summary>
    Public Function PostBack(ByVal parTarget As String, Optional ByVal parArgument As String = "") As WebForm
        Return Post(Nothing, parTarget, parArgument)
    End Function

    ''' <summary>Clicks the grid's select link on the row whose cells include parCellText (none on the row already selected).</summary>
    Public Function SelectRow(ByVal parCellText As String, Optional ByVal parGrid As String = "DataGrid1") As WebForm
        For Each strRow As String In RowHtml(parGrid)
            If Cells(strRow).Contains(parCellText) Then
                If Not strRow.Contains("__doPostBack") Then Return Me
                Return PostBack(Regex.Match(strRow, "__doPostBack\(&#39;([^&]+)&#39;|__doPostBack\('([^']+)'").Groups.Cast(Of Group).Skip(1).First(Function(g) g.Success).Value)
            End If
        Next
        Throw New Exception("no row with " & parCellText)
    End Function

    ''' <summary>Clicks the pager link whose text is parPage.</summary>
    Public Function GoToPage(ByVal parPage As Integer, Optional ByVal parGrid As String = "DataGrid1") As WebForm
        Dim objMatch As Match = Regex.Match(Html, "__doPostBack\((?:&#39;|')(" & parGrid & "\$[^&']+)(?:&#39;|')[^>]*>" & parPage & "</a>")
        Return PostBack(objMatch.Groups(1).Value)
    End Function

    ''' <summary>The messages that the page shows with alert().</summary>
    Public ReadOnly Property Alerts As List(Of String)
        Get
            Return Regex.Matches(Html, "alert\('((?:[^'\\]|\\.)*)'\)").Select(Function(m) Regex.Unescape(m.Groups(1).Value)).ToList()
        End Get
    End Property

    ''' <summary>The text of each cell of each data row of a grid (header and pager left out).</summary>
    Public Function Rows(Optional ByVal parGrid As String = "DataGrid1") As List(Of List(Of String))
        Return RowHtml(parGrid).Select(Function(r) Cells(r)).ToList()
    End Function

    ''' <summary>The value and text of each option of a drop-down list.</summary>
    Public Function Options(ByVal parName As String) As List(Of KeyValuePair(Of String, String))
        Dim objSelect As Match = Regex.Match(Html, "<select[^>]*name=""" & Regex.Escape(parName) & """[^>]*>(.*?)</select>", RegexOptions.Singleline)
        Return Regex.Matches(objSelect.Groups(1).Value, "<option[^>]*value=""([^""]*)""[^>]*>(.*?)</option>", RegexOptions.Singleline) _
            .Select(Function(m) New KeyValuePair(Of String, String)(WebUtility.HtmlDecode(m.Groups(1).Value), WebUtility.HtmlDecode(m.Groups(2).Value))).ToList()
    End Function

    ''' <summary>The value that the input with this id shows, enabled or not.</summary>
    Public Function Shown(ByVal parId As String) As String
        Dim objTag As Match = Regex.Match(Html, "<input[^>]*id=""" & Regex.Escape(parId) & """[^>]*>")
        Return If(Attr(objTag.Value, "value"), "")
    End Function

    ''' <summary>The cells of the grid's row marked V, the selected one.</summary>
    Public Function MarkedRow(Optional ByVal parGrid As String = "DataGrid1") As List(Of String)
        Return Rows(parGrid).Single(Function(r) r(0) = "V")
    End Function

    ''' <summary>Whether the control with this id is rendered enabled.</summary>
    Public Function IsEnabled(ByVal parId As String) As Boolean
        Dim objTag As Match = Regex.Match(Html, "<(input|select|textarea)[^>]*id=""" & Regex.Escape(parId) & """[^>]*>")
        Return objTag.Success AndAlso Not objTag.Value.Contains("disabled=")
    End Function

    Private Function Post(ByVal parButton As KeyValuePair(Of String, String)?, ByVal parTarget As String, ByVal parArgument As String) As WebForm
        Dim lstForm As New List(Of KeyValuePair(Of String, String))
        For Each kv In Fields
            If kv.Key <> "__EVENTTARGET" AndAlso kv.Key <> "__EVENTARGUMENT" Then lstForm.Add(kv)
        Next
        For Each kv In Checks
            If kv.Value Then lstForm.Add(New KeyValuePair(Of String, String)(kv.Key, "on"))
        Next
        lstForm.Add(New KeyValuePair(Of String, String)("__EVENTTARGET", parTarget))
        lstForm.Add(New KeyValuePair(Of String, String)("__EVENTARGUMENT", parArgument))
        If parButton.HasValue Then lstForm.Add(parButton.Value)
        Dim strAction As String = WebUtility.HtmlDecode(Regex.Match(Html, "<form[^>]*action=""([^""]*)""").Groups(1).Value)
        Dim strUrl As String = BaseUrl & If(strAction.StartsWith("./"), strAction.Substring(2), If(strAction = "", strPath, strAction))
        Return Take(objClient.PostAsync(strUrl, New FormUrlEncodedContent(lstForm)).Result)
    End Function

    ' Keeps the answer and reads the enabled fields of its form as a browser would send them.
    Private Function Take(ByVal parAnswer As HttpResponseMessage) As WebForm
        Html = parAnswer.Content.ReadAsStringAsync().Result
        Location = If(parAnswer.Headers.Location Is Nothing, Nothing, parAnswer.Headers.Location.ToString())
        Fields.Clear()
        Checks.Clear()
        For Each objTag As Match In Regex.Matches(Html, "<input[^>]*>")
            Dim strName As String = Attr(objTag.Value, "name")
            Dim strType As String = If(Attr(objTag.Value, "type"), "text").ToLower()
            If strName Is Nothing OrElse objTag.Value.Contains("disabled=") Then Continue For
            If strType = "checkbox" Then
                Checks(strName) = objTag.Value.Contains("checked=")
            ElseIf strType <> "submit" AndAlso strType <> "button" AndAlso strType <> "image" Then
                Fields(strName) = If(Attr(objTag.Value, "value"), "")
            End If
        Next
        For Each objSelect As Match In Regex.Matches(Html, "<select([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            Dim strName As String = Attr(objSelect.Groups(1).Value, "name")
            If strName Is Nothing OrElse objSelect.Groups(1).Value.Contains("disabled=") Then Continue For
            Dim objOption As Match = Regex.Match(objSelect.Groups(2).Value, "<option[^>]*selected=""selected""[^>]*value=""([^""]*)""")
            If Not objOption.Success Then objOption = Regex.Match(objSelect.Groups(2).Value, "<option[^>]*value=""([^""]*)""")
            If objOption.Success Then Fields(strName) = WebUtility.HtmlDecode(objOption.Groups(1).Value)
        Next
        For Each objArea As Match In Regex.Matches(Html, "<textarea([^>]*)>(.*?)</textarea>", RegexOptions.Singleline)
            Dim strName As String = Attr(objArea.Groups(1).Value, "name")
            If strName IsNot Nothing AndAlso Not objArea.Groups(1).Value.Contains("disabled=") Then Fields(strName) = WebUtility.HtmlDecode(objArea.Groups(2).Value.TrimStart(ChrW(13), ChrW(10)))
        Next
        Return Me
    End Function

    Private Function ButtonText(ByVal parName As String) As String
        Dim objTag As Match = Regex.Match(Html, "<input[^>]*name=""" & Regex.Escape(parName) & """[^>]*>")
        If Not objTag.Success Then Throw New Exception("no button " & parName)
        If objTag.Value.Contains("disabled=") Then Throw New Exception("button " & parName & " is disabled")
        Return If(Attr(objTag.Value, "value"), "")
    End Function

    Private Function RowHtml(ByVal parGrid As String) As List(Of String)
        Dim objTable As Match = Regex.Match(Html, "<table[^>]*id=""" & parGrid & """[^>]*>(.*?)</table>", RegexOptions.Singleline)
        Return Regex.Matches(objTable.Groups(1).Value, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline).Select(Function(m) m.Groups(1).Value) _
            .Where(Function(r) Not Regex.IsMatch(r, "^\s*<td[^>]*colspan") AndAlso (Regex.IsMatch(r, "__doPostBack\((?:&#39;|')" & parGrid & "\$ctl\d+\$ctl00") OrElse r.Contains(">V<"))).ToList()
    End Function

    Private Shared Function Cells(ByVal parRow As String) As List(Of String)
        Return Regex.Matches(parRow, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline) _
            .Select(Function(m) WebUtility.HtmlDecode(Regex.Replace(m.Groups(1).Value, "<[^>]+>", "")).Trim()).ToList()
    End Function

    Private Shared Function Attr(ByVal parTag As String, ByVal parName As String) As String
        Dim objMatch As Match = Regex.Match(parTag, "\s" & parName & "=""([^""]*)""")
        Return If(objMatch.Success, WebUtility.HtmlDecode(objMatch.Groups(1).Value), Nothing)
    End Function
End Class
