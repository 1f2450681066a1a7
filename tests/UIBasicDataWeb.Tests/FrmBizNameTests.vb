''' <summary>Business units per year (codBizName) on FrmBizName.aspx; the session year is 115.</summary>
Public Class FrmBizNameTests
    ''' <summary>
    ''' One HHmmss stamp, fixed for the whole class, is appended to every code. This keeps rows left
    ''' in codBizName by earlier runs from colliding with this run's codes.
    ''' </summary>
    Private Shared ReadOnly strRun As String = DateTime.Now.ToString("HHmmss")

    Private Shared Function Code(ByVal parTag As String) As String
        Return parTag & strRun
    End Function

    ''' <summary>
    ''' Only year, code and name are filled. Every other field keeps whatever the add mode put
    ''' there.
    ''' </summary>
    Private Shared Function AddRow(ByVal parPage As WebForm, ByVal parYear As String, ByVal parCode As String, ByVal parName As String) As WebForm
        parPage.Click("BtnAdd")
        parPage.Fields("TBYear") = parYear
        parPage.Fields("TBID") = parCode
        parPage.Fields("TBName") = parName
        Return parPage.Click("BtnSave")
    End Function

    ' The value of a text box, also when it is rendered disabled.

    Private Shared Function Codes(ByVal parPage As WebForm) As List(Of String)
        ' Column 2 of a grid row is the code. Column 1 is the year and column 0 is the V marker.
        Return parPage.Rows().Select(Function(r) r(2)).ToList()
    End Function

    <Fact>
    Public Sub BrowsePagesThroughTheYearAndSelectionFillsTheForm()
        ' Emptying year 115 makes the twelve rows added below the whole listing: ten on page 1,
        ' and BR20 and BR21 on page 2.
        TestDb.Exec("delete from codBizName where codCodeVer = 115")
        Dim objPage As WebForm = New WebForm().Open("FrmBizName.aspx")
        For intI As Integer = 10 To 21
            AddRow(objPage, "115", Code("BR" & intI), "瀏覽" & intI)
        Next
        ' Reopening the page marks its first row and fills the form from it.
        objPage.Open("FrmBizName.aspx")
        Assert.Equal(10, objPage.Rows().Count)
        Assert.Equal(Code("BR10"), objPage.MarkedRow()(2))
        Assert.Equal("瀏覽10", objPage.Shown("TBName"))
        objPage.GoToPage(2)
        Assert.Equal({Code("BR20"), Code("BR21")}, Codes(objPage))
        objPage.SelectRow(Code("BR21"))
        Assert.Equal(Code("BR21"), objPage.MarkedRow()(2))
        Assert.Equal("瀏覽21", objPage.Shown("TBName"))
        ' Every listed row belongs to the session year.
        Assert.All(objPage.Rows(), Sub(r) Assert.Equal("115", r(1)))
    End Sub

    <Fact>
    Public Sub AddSavesEveryFieldAndMovesToTheNewRow()
        Dim objPage As WebForm = New WebForm().Open("FrmBizName.aspx")
        ' A year-114 row with the same code is saved first. The year-115 add below then shows that
        ' a code may repeat across years.
        AddRow(objPage, "114", Code("AD"), "去年")
        objPage.Click("BtnAdd")
        ' Add mode proposes 1 January of the current year, written with the year less 1911.
        Assert.Equal((Date.Today.Year - 1911) & "/01/01", objPage.Fields("TBCreateDate"))
        objPage.Fields("TBYear") = "115"
        objPage.Fields("TBID") = Code("AD")
        objPage.Fields("TBName") = "新增"
        objPage.Fields("TBNo") = "A1"
        objPage.Fields("TBAlias") = "簡"
        objPage.Fields("TBCreateDate") = "115/03/04"
        objPage.Fields("DDLStop") = "1"
        objPage.Fields("TBStopDate") = "115/12/31"
        objPage.Click("BtnSave")
        Assert.Empty(objPage.Alerts)
        ' The marked row reads marker, year, code, name, create date, stop flag and stop date.
        ' DDLStop 1 shows as Y.
        Assert.Equal({"V", "115", Code("AD"), "新增", "115/03/04", "Y", "115/12/31"}, objPage.MarkedRow())
        Assert.All(objPage.Rows(), Sub(r) Assert.Equal("115", r(1)))
        Assert.Equal("A1", objPage.Shown("TBNo"))
        Assert.Equal("簡", objPage.Shown("TBAlias"))
        ' A second year-115 row with the same code is refused with one alert that names the table.
        ' The stored name stays 新增.
        AddRow(objPage, "115", Code("AD"), "重複")
        Assert.Contains("codBizName", Assert.Single(objPage.Alerts))
        Assert.Equal("新增", CStr(TestDb.Exec("select bizName from codBizName where codCodeVer = 115 and bizCode = @p0", Code("AD"))))
    End Sub

    <Fact>
    Public Sub ImportCopiesLastYearIntoTheSessionYearOnce()
        TestDb.Exec("delete from codBizName where codCodeVer = 115")
        Dim objPage As WebForm = New WebForm().Open("FrmBizName.aspx")
        ' With year 115 empty nothing is marked, so Edit asks for a row.
        Assert.Equal({"請點選一筆資料。"}, objPage.Click("BtnEdit").Alerts)
        AddRow(objPage, "114", Code("IM1"), "匯入一")
        objPage.Click("BtnAdd")
        objPage.Fields("TBYear") = "114"
        objPage.Fields("TBID") = Code("IM2")
        objPage.Fields("TBName") = "匯入二"
        objPage.Fields("DDLStop") = "1"
        objPage.Click("BtnSave")
        ' Both rows were saved under 114, so the year-115 listing is still empty and import is
        ' allowed.
        Assert.Empty(objPage.Rows())
        Assert.Equal({"匯入成功。"}, objPage.Click("BtnImport").Alerts)
        Dim lstRow As List(Of String) = objPage.Rows().Single(Function(r) r(2) = Code("IM2"))
        ' The stopped IM2 arrives in 115 with create date 115/01/01 and flag N, so the import
        ' resets both values.
        Assert.Equal({"115", Code("IM2"), "匯入二", "115/01/01", "N"}, lstRow.Skip(1).Take(5))
        Assert.Contains(Code("IM1"), Codes(objPage))
        Assert.All(objPage.Rows(), Sub(r) Assert.Equal("115", r(1)))
        objPage.SelectRow(Code("IM2"))
        ' DDLStop 0 on the form matches the N shown in the grid for the imported row.
        Assert.Equal({"115", "0"}, {objPage.Shown("TBYear"), objPage.Fields("DDLStop")})
        AddRow(objPage, "115", Code("IM3"), "匯入後新增")
        Assert.Equal(Code("IM3"), objPage.MarkedRow()(2))
        Assert.All(objPage.Rows(), Sub(r) Assert.Equal("115", r(1)))
        ' Once year 115 has rows, import is refused.
        Assert.Equal({"本年度資料已存在，無法將上年度資料轉入今年度。如要匯入資料，請將本年度資料刪除。"}, objPage.Click("BtnImport").Alerts)
    End Sub

    <Fact>
    Public Sub SearchFiltersByNamePrefixOrElseExactCode()
        Dim objPage As WebForm = New WebForm().Open("FrmBizName.aspx")
        AddRow(objPage, "115", Code("SE1"), "查" & strRun & "甲")
        AddRow(objPage, "115", Code("SE2"), "查" & strRun & "乙")
        AddRow(objPage, "115", Code("SE3"), "別" & strRun)
        objPage.Click("BtnSearch")
        ' The first BtnSearch switches the button caption to 開始, which marks search mode. The next
        ' click runs the search.
        Assert.Equal("開始", Regex.Match(objPage.Html, "name=""BtnSearch""[^>]*value=""([^""]*)""").Groups(1).Value)
        objPage.Fields("TBName") = "查" & strRun
        objPage.Click("BtnSearch")
        ' The name prefix matches SE1 and SE2 but not SE3, whose name starts differently.
        Assert.Equal({Code("SE1"), Code("SE2")}, Codes(objPage))
        objPage.SelectRow(Code("SE2")).Click("BtnEdit")
        objPage.Fields("TBAlias") = "留"
        ' Saving an edit keeps the search filter, so the listing is still the two matches.
        Assert.Equal({Code("SE1"), Code("SE2")}, Codes(objPage.Click("BtnSave")))
        objPage.Click("BtnSearch")
        objPage.Fields("TBID") = Code("SE3")
        objPage.Click("BtnSearch")
        ' Searching by TBID returns only SE3.
        Assert.Equal({Code("SE3")}, Codes(objPage))
    End Sub

    <Fact>
    Public Sub EditKeepsYearAndCodeAndSavesTheOtherFields()
        Dim objPage As WebForm = AddRow(New WebForm().Open("FrmBizName.aspx"), "115", Code("ED"), "修改前")
        objPage.Click("BtnEdit")
        ' Year and code cannot be changed in edit mode; only the other fields are saved.
        Assert.False(objPage.IsEnabled("TBYear"))
        Assert.False(objPage.IsEnabled("TBID"))
        objPage.Fields("TBName") = "修改後"
        objPage.Fields("TBNo") = "E9"
        objPage.Fields("DDLStop") = "1"
        objPage.Fields("TBStopDate") = "115/06/30"
        objPage.Click("BtnSave")
        Assert.Empty(objPage.Alerts)
        Assert.Equal({"V", "115", Code("ED"), "修改後"}, objPage.MarkedRow().Take(4))
        ' Skip(5) passes over the create date, leaving stop flag Y and the stop date.
        Assert.Equal({"Y", "115/06/30"}, objPage.MarkedRow().Skip(5))
        Assert.Equal("E9", objPage.Shown("TBNo"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheSelectedRow()
        Dim objPage As WebForm = New WebForm().Open("FrmBizName.aspx")
        AddRow(objPage, "115", Code("DL1"), "刪除一")
        AddRow(objPage, "115", Code("DL2"), "刪除二")
        ' The delete button carries a confirm( prompt in its markup. The test only checks that the
        ' prompt is rendered.
        Assert.Contains("confirm(", Regex.Match(objPage.Html, "<input[^>]*name=""BtnDelete""[^>]*>").Value)
        objPage.SelectRow(Code("DL1")).Click("BtnDelete")
        Assert.Empty(objPage.Alerts)
        ' Only DL1 is removed; DL2 remains.
        Assert.Equal(0L, TestDb.Exec("select count(*) from codBizName where bizCode = @p0", Code("DL1")))
        Assert.Equal(1L, TestDb.Exec("select count(*) from codBizName where bizCode = @p0", Code("DL2")))
    End Sub

    <Fact>
    Public Sub CancelLeavesAddEditAndSearch()
        Dim objPage As WebForm = AddRow(New WebForm().Open("FrmBizName.aspx"), "115", Code("CA"), "取消")
        objPage.Click("BtnAdd")
        objPage.Fields("TBYear") = "115"
        objPage.Fields("TBID") = Code("CB")
        objPage.Fields("TBName") = "不存"
        ' Cancel in add mode writes nothing.
        objPage.Click("BtnCancel")
        Assert.Equal(0L, TestDb.Exec("select count(*) from codBizName where bizCode = @p0", Code("CB")))
        objPage.Click("BtnEdit")
        objPage.Fields("TBName") = "不改"
        objPage.Click("BtnCancel")
        ' Cancel in edit mode brings back the stored name.
        Assert.Equal("取消", objPage.Shown("TBName"))
        objPage.Click("BtnSearch").Click("BtnCancel")
        Assert.True(objPage.IsEnabled("BtnAdd"))
        Assert.False(objPage.IsEnabled("TBName"))
        ' After leaving search the form is in browse mode again: Add is enabled, the name box is
        ' disabled, and the caption is 查詢.
        Assert.Contains("value=""查詢""", Regex.Match(objPage.Html, "<input[^>]*name=""BtnSearch""[^>]*>").Value)
    End Sub

    <Fact>
    Public Sub JumpSelectsTheTypedCode()
        Dim objPage As WebForm = New WebForm().Open("FrmBizName.aspx")
        AddRow(objPage, "115", Code("JU"), "跳")
        objPage.Open("FrmBizName.aspx")
        objPage.Fields("TBSearchSql") = Code("JU")
        ' Posting TBSearchSql with a code marks that row and fills the form. An unknown code gets
        ' the not-found alert.
        objPage.PostBack("TBSearchSql")
        Assert.Equal(Code("JU"), objPage.MarkedRow()(2))
        Assert.Equal("跳", objPage.Shown("TBName"))
        objPage.Fields("TBSearchSql") = Code("JX")
        Assert.Equal({"找不到該筆資料。"}, objPage.PostBack("TBSearchSql").Alerts)
    End Sub

    <Theory>
    <InlineData("", "名", "", "", "請輸入代碼。")>
    <InlineData("IC", " ", "", "", "請輸入名稱。")>
    <InlineData("IC", "名", "115/13/01", "", "建立日期格式錯誤。")>
    <InlineData("IC", "名", "", "abc", "停用日期格式錯誤。")>
    Public Sub SaveChecksTheInput(ByVal parCode As String, ByVal parName As String, ByVal parCreate As String, ByVal parStop As String, ByVal parMessage As String)
        Dim objPage As WebForm = New WebForm().Open("FrmBizName.aspx").Click("BtnAdd")
        objPage.Fields("TBYear") = "115"
        ' An empty code must stay empty, because Code("") would be the bare stamp and would pass
        ' the code check.
        objPage.Fields("TBID") = If(parCode = "", "", Code(parCode))
        objPage.Fields("TBName") = parName
        objPage.Fields("TBCreateDate") = parCreate
        objPage.Fields("TBStopDate") = parStop
        ' Each case breaks exactly one field, and the alert names that field. A name of one space
        ' counts as missing, and 115/13/01 has month 13.
        Assert.Equal({parMessage}, objPage.Click("BtnSave").Alerts)
        ' Whatever the case, no IC row may be stored.
        Assert.Equal(0L, TestDb.Exec("select count(*) from codBizName where bizCode = @p0", Code("IC")))
    End Sub
End Class
