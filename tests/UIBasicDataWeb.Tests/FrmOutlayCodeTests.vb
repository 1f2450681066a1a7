''' <summary>The jobs of FrmOutlayCode.aspx?MenuID=5: outlay codes of the session year 115.</summary>
Public Class FrmOutlayCodeTests
    ''' <summary>
    ''' Menu 5 admits the page. Tests below show that no menu, or unknown menu 999, refuses it.
    ''' </summary>
    Private Const PagePath As String = "FrmOutlayCode.aspx?MenuID=5"

    ''' <summary>
    ''' Year defaults to 115, the year these tests read back through Stored.
    ''' </summary>
    Private Shared Function AddRow(ByVal parPage As WebForm, ByVal parCode As String, ByVal parName As String, ByVal parLevel As String, Optional ByVal parYear As String = "115") As WebForm
        parPage.Click("BtnAdd")
        parPage.Fields("TBYear") = parYear : parPage.Fields("TBID") = parCode
        parPage.Fields("TBName") = parName : parPage.Fields("TBLevel") = parLevel
        Return parPage.Click("BtnSave")
    End Function

    ' A form field's value, also while it is disabled.

    ' Searches by name prefix, so that a test sees only its own rows, on one page.
    Private Shared Function Filter(ByVal parPage As WebForm, ByVal parName As String) As WebForm
        parPage.Click("BtnSearch")
        parPage.Fields("TBName") = parName
        Return parPage.Click("BtnSearch")
    End Function

    ''' <summary>
    ''' Column 2 holds the code (0 is the mark, 1 the year). Single fails the test when the code is
    ''' shown zero times or more than once.
    ''' </summary>
    Private Shared Function Row(ByVal parPage As WebForm, ByVal parCode As String) As List(Of String)
        Return parPage.Rows().Single(Function(r) r(2) = parCode)
    End Function

    ' Columns "a, b" of the stored row, as "a|b".
    Private Shared Function Stored(ByVal parColumn As String, ByVal parCode As String, Optional ByVal parTable As String = "codOutlayCode") As String
        ' Replaces each ", " with SQL concatenation, so "a, b" selects a || '|' || b. Appending ""
        ' turns a missing row into "", which tests use to prove a code is absent. For example,
        ' Stored("oulOutlayCode", "X") with no row gives "".
        Return TestDb.Exec("select " & parColumn.Replace(", ", " || '|' || ") & " from " & parTable & " where codCodeVer = 115 and oulOutlayCode = @p0", parCode) & ""
    End Function

    <Theory>
    <InlineData("FrmOutlayCode.aspx")>
    <InlineData("FrmOutlayCode.aspx?MenuID=999")>
    Public Sub WithoutMenuThePageIsRefused(ByVal parPath As String)
        Dim objPage As WebForm = New WebForm().Open(parPath)
        Assert.Equal({"您沒有權限進入此單元。"}, objPage.Alerts)
        ' A refused page carries the alert but no form.
        Assert.DoesNotContain("<form", objPage.Html)
    End Sub

    <Fact>
    Public Sub BrowseIndentsByLevelAndSelectsARow()
        Dim objPage As WebForm = New WebForm().Open(PagePath)
        AddRow(objPage, "BR1", "瀏覽一", "1")
        AddRow(objPage, "BR12", "瀏覽二", "2")
        AddRow(objPage, "BR121", "瀏覽三", "3")
        Filter(objPage, "瀏覽")
        ' Names are indented with one full-width space for each level below 1: level 2 gets one
        ' space, level 3 gets two.
        Assert.Contains("<td>　瀏覽二</td>", objPage.Html)
        Assert.Contains("<td>　　瀏覽三</td>", objPage.Html)
        objPage.SelectRow("BR12")
        Assert.Equal("V", Row(objPage, "BR12")(0))
        Assert.Equal({"BR12", "瀏覽二", "2"}, {"TBID", "TBName", "TBLevel"}.Select(Function(f) objPage.Shown(f)))
    End Sub

    <Fact>
    Public Sub SaveRecomputesLevelEndAndChildCount()
        Dim objPage As WebForm = New WebForm().Open(PagePath)
        AddRow(objPage, "LE1", "層一", "1")
        AddRow(objPage, "LE12", "層二", "2")
        ' Column 8 shows 99 for a code with no codes below it.
        Assert.Equal("99", Row(objPage, "LE12")(8))
        AddRow(objPage, "LE121", "層三", "3")
        AddRow(objPage, "LE122", "層四", "3")
        Filter(objPage, "層")
        Dim arrCodes As String() = {"LE1", "LE12", "LE121", "LE122"}
        ' After children exist, a parent shows its own level (LE1 → 1, LE12 → 2) and leaves keep
        ' 99.
        Assert.Equal({"1", "2", "99", "99"}, arrCodes.Select(Function(c) Row(objPage, c)(8)))
        ' Child counts cover every code below, not just direct children: LE1 counts LE12, LE121
        ' and LE122, which makes 3.
        Assert.Equal({"3", "2", "0", "0"}, arrCodes.Select(Function(c) Stored("oulChildCnt", c)))
    End Sub

    <Fact>
    Public Sub PagingKeepsTheSearchFilter()
        Dim objPage As WebForm = New WebForm().Open(PagePath)
        For intI As Integer = 1 To 11
            ' Eleven level-1 codes fill page 1 and put PG11 on page 2.
            AddRow(objPage, "PG" & intI.ToString("00"), "頁碼" & intI.ToString("00"), "1")
        Next
        Filter(objPage, "頁碼")
        Assert.Equal(10, objPage.Rows().Count)
        objPage.GoToPage(2)
        ' The search filter still holds on page 2, which shows only PG11 and marks it into the
        ' form.
        Assert.Equal({"PG11"}, objPage.Rows().Select(Function(r) r(2)))
        Assert.Equal("PG11", objPage.Shown("TBID"))
    End Sub

    <Fact>
    Public Sub AddAndEditStoreEveryField()
        ' OC1 gives the plan category dropdown a value to choose.
        TestDb.Exec("insert or ignore into codPlanCategory (plnCateCode, plnCateName) values ('OC1', '類別一')")
        Dim objPage As WebForm = New WebForm().Open(PagePath)
        objPage.Click("BtnAdd")
        ' Add mode defaults the create date to 01/01 of the current year minus 1911.
        Assert.Equal((Today.Year - 1911) & "/01/01", objPage.Fields("TBCreateDate"))
        objPage.Fields("TBID") = "AE1" : objPage.Fields("TBName") = "新增" : objPage.Fields("TBLevel") = "1"
        objPage.Fields("TBNo") = "N1" : objPage.Fields("TBAliasName") = "簡一" : objPage.Fields("TBCheckNo") = "C1"
        objPage.Fields("DDLAccKind") = "2" : objPage.Fields("DDLOulType") = "1" : objPage.Fields("DDLFinalLevel") = "N"
        objPage.Fields("DDLMapPlan") = "Y" : objPage.Fields("DDLPlanCateName") = "OC1" : objPage.Fields("TBCreateDate") = "113/01/05"
        objPage.Click("BtnSave")
        ' Grid: mark, year, code, name, level, create date, stop shown as N, empty stop date, and
        ' 99 for a code with nothing below it.
        Assert.Equal({"V", "115", "AE1", "新增", "1", "113/01/05", "N", "", "99"}, Row(objPage, "AE1"))
        ' DDLOulType is stored in oulCodeKind, DDLFinalLevel in oulCodeFinal and DDLPlanCateName
        ' in oulCategory. 113/01/05 is stored as 2024/01/05.
        Assert.Equal("N1|簡一|C1|2|1|N|Y|OC1|2024/01/05", Stored("oulAliasNo, oulAliasName, oulCheckNo, oulAccKind, oulCodeKind, oulCodeFinal, oulMapPlanCode, oulCategory, oulCreateDate", "AE1"))

        objPage.Click("BtnEdit")
        Assert.False(objPage.IsEnabled("TBID"))
        ' Edit mode refills every dropdown from the stored values.
        Assert.Equal({"2", "1", "N", "Y", "OC1"}, {"DDLAccKind", "DDLOulType", "DDLFinalLevel", "DDLMapPlan", "DDLPlanCateName"}.Select(Function(f) objPage.Fields(f)))
        objPage.Fields("TBName") = "修改" : objPage.Fields("TBNo") = "N2" : objPage.Fields("TBAliasName") = "簡二"
        objPage.Fields("DDLAccKind") = "1" : objPage.Fields("DDLStop") = "1" : objPage.Fields("TBStopDate") = "114/02/03"
        objPage.Click("BtnSave")
        ' Stop flag "1" shows as Y in the grid. 114/02/03 is stored as 2025/02/03.
        Assert.Equal({"V", "115", "AE1", "修改", "1", "113/01/05", "Y", "114/02/03", "99"}, Row(objPage, "AE1"))
        Assert.Equal("N2|簡二|1|1|2025/02/03", Stored("oulAliasNo, oulAliasName, oulAccKind, oulStopFlag, oulStopDate", "AE1"))
        ' A fresh page shows the alias read back from the table, not from this page's state.
        Assert.Equal("簡二", New WebForm().Open(PagePath).SelectRow("AE1").Shown("TBAliasName"))
    End Sub

    <Fact>
    Public Sub AddUnderSearchKeepsTheFilterThroughCancel()
        ' AF00 to AF10 go in directly. Only AF10 is named 篩選一, so the filter narrows eleven rows
        ' to one.
        TestDb.Exec("delete from codOutlayCode where oulOutlayCode like 'AF%'")
        For intI As Integer = 0 To 10
            TestDb.Exec("insert into codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) values (115, @p0, @p1, 1)", "AF" & intI.ToString("00"), If(intI = 10, "篩選一", "其他"))
        Next
        Dim objPage As WebForm = Filter(New WebForm().Open(PagePath), "篩選")
        AddRow(objPage, "AF11", "篩選二", "1")
        ' The new row joins the filtered rows and is marked.
        Assert.Equal({"AF10", "AF11"}, objPage.Rows().Select(Function(r) r(2)))
        Assert.Equal("V", Row(objPage, "AF11")(0))
        objPage.Click("BtnAdd").Click("BtnCancel")
        ' Add then Cancel still keeps the same filtered list.
        Assert.Equal({"AF10", "AF11"}, objPage.Rows().Select(Function(r) r(2)))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheSelectedRow()
        Dim objPage As WebForm = New WebForm().Open(PagePath)
        AddRow(objPage, "DL1", "刪除", "1")
        ' A use in another year does not keep the code.
        TestDb.Exec("insert into bgtBudget (bgtOutlayYear, bgtOutlayCode) values (114, 'DL1')")
        ' The delete button carries a browser confirm, which this harness clicks through.
        Assert.Contains("return confirm(", objPage.Html)
        objPage.Click("BtnDelete")
        Assert.Empty(objPage.Alerts)
        Assert.DoesNotContain(objPage.Rows(), Function(r) r(2) = "DL1")
        ' "" from Stored shows the row is gone from year 115.
        Assert.Equal("", Stored("oulOutlayCode", "DL1"))
    End Sub

    ''' <summary>
    ''' The use is in year 115, the page's year, in a budget, a visa or a pay visa. Both visa tables
    ''' use the acv column prefix, so the column names are built from the prefix.
    ''' </summary>
    <Theory>
    <InlineData("bgtBudget", "bgt", "IU1")>
    <InlineData("actVisa", "acv", "IU2")>
    <InlineData("actPayVisa", "acv", "IU3")>
    Public Sub DeleteIsRefusedForACodeInUse(ByVal parTable As String, ByVal parPrefix As String, ByVal parCode As String)
        ' Clearing the code first lets AddRow succeed on reruns. The use row is written before the
        ' code exists.
        TestDb.Exec("delete from codOutlayCode where codCodeVer = 115 and oulOutlayCode = @p0", parCode)
        TestDb.Exec("insert into " & parTable & " (" & parPrefix & "OutlayYear, " & parPrefix & "OutlayCode) values (115, @p0)", parCode)
        Dim objPage As WebForm = AddRow(New WebForm().Open(PagePath), parCode, "使用中", "1")
        objPage.Click("BtnDelete")
        Assert.Equal({"此用途別已經使用中，無法刪除。"}, objPage.Alerts)
        Assert.Equal(parCode, Stored("oulOutlayCode", parCode))
    End Sub

    <Fact>
    Public Sub CancelLeavesAddEditAndSearch()
        Dim objPage As WebForm = AddRow(New WebForm().Open(PagePath), "CN1", "取消", "1")
        objPage.Click("BtnAdd").Fields("TBID") = "CN2"
        objPage.Click("BtnCancel")
        objPage.Click("BtnEdit").Fields("TBName") = "改過"
        objPage.Click("BtnCancel")
        Assert.Equal("取消", objPage.Shown("TBName"))
        objPage.Click("BtnSearch")
        ' Search mode shows LightYellow in the page.
        Assert.Contains("LightYellow", objPage.Html)
        objPage.Click("BtnCancel")
        Assert.Contains("value=""查詢""", objPage.Html)
        ' Back in browse mode, Add is enabled and the code box is locked.
        Assert.True(objPage.IsEnabled("BtnAdd") AndAlso Not objPage.IsEnabled("TBID"))
        ' CN1 keeps its name and CN2 was never stored, giving "取消|".
        Assert.Equal("取消|", Stored("oulOutlayName", "CN1") & "|" & Stored("oulOutlayCode", "CN2"))
    End Sub

    <Fact>
    Public Sub SearchByCodeOrNamePrefix()
        Dim objPage As WebForm = New WebForm().Open(PagePath)
        AddRow(objPage, "SR1", "搜尋甲", "1")
        AddRow(objPage, "SR2", "搜尋乙", "1")
        objPage.Click("BtnSearch")
        objPage.Fields("TBID") = "SR2"
        ' The code search narrows the grid to SR2.
        objPage.Click("BtnSearch")
        Assert.Equal({"SR2"}, objPage.Rows().Select(Function(r) r(2)))
        Filter(objPage, "搜尋")
        Assert.Equal({"SR1", "SR2"}, objPage.Rows().Select(Function(r) r(2)))
    End Sub

    <Fact>
    Public Sub JumpSelectsTheCodeOrShowsNotFound()
        Dim objPage As WebForm = New WebForm().Open(PagePath)
        AddRow(objPage, "JP1", "跳一", "1")
        AddRow(objPage, "JP2", "跳二", "1")
        objPage.Fields("TBSearchSql") = "JP1"
        objPage.PostBack("TBSearchSql")
        Assert.Equal("V", Row(objPage, "JP1")(0))
        Assert.Equal("跳一", objPage.Shown("TBName"))
        objPage.Fields("TBSearchSql") = "JPNONE"
        objPage.PostBack("TBSearchSql")
        Assert.Equal({"找不到該筆資料。"}, objPage.Alerts)
    End Sub

    <Fact>
    Public Sub ImportCopiesLastYearIntoAnEmptyYear()
        ' Clearing 114 and 115 leaves year 115 empty, as import needs, and year 114 holding only
        ' the IM codes.
        TestDb.Exec("delete from codOutlayCode where codCodeVer in (114, 115)")
        Dim objPage As WebForm = New WebForm().Open(PagePath)
        objPage.Click("BtnEdit")
        ' With nothing marked, Edit asks for a row.
        Assert.Equal({"請點選一筆資料。"}, objPage.Alerts)
        AddRow(objPage, "IM1", "匯入一", "1", "114")
        AddRow(objPage, "IM12", "匯入二", "2", "114")
        objPage.Click("BtnImport")
        Assert.Equal({"匯入成功。"}, objPage.Alerts)
        ' Imported copies get year 115 and a create date of 115/01/01; columns 1, 2 and 5 are
        ' year, code and create date.
        Assert.Equal({"115|IM1|115/01/01", "115|IM12|115/01/01"}, objPage.Rows().Select(Function(r) r(1) & "|" & r(2) & "|" & r(5)))
        Assert.Equal("匯入二", Stored("oulOutlayName", "IM12"))
    End Sub

    <Fact>
    Public Sub ImportIsRefusedWhenTheYearHasCodes()
        Dim objPage As WebForm = AddRow(New WebForm().Open(PagePath), "IR1", "已有", "1")
        objPage.Click("BtnImport")
        ' Import stops because year 115 already holds IR1.
        Assert.Equal({"本年度資料已存在，無法將上年度資料轉入今年度。如要匯入資料，請將本年度資料刪除。"}, objPage.Alerts)
    End Sub

    <Fact>
    Public Sub GbaImportGoesToTheGbaPage()
        Dim objPage As WebForm = New WebForm().Open(PagePath).Click("BtnImportGBA")
        ' The GBA button redirects to the import page of another application.
        Assert.EndsWith("/UI.GBA.Web/FrmImportOutlay.aspx", objPage.Location)
    End Sub

    ''' <summary>
    ''' Each case breaks one field of an otherwise valid add: no year, a code of one space (which
    ''' counts as missing), a level that is not a number, month 13, or February 30.
    ''' </summary>
    <Theory>
    <InlineData("TBYear", "", "請輸入年份。")>
    <InlineData("TBID", " ", "請輸入代碼。")>
    <InlineData("TBName", "", "請輸入名稱。")>
    <InlineData("TBLevel", "x", "級別尚未輸入或是格式錯誤。")>
    <InlineData("TBCreateDate", "113/13/01", "建立日期格式錯誤。")>
    <InlineData("TBStopDate", "113/02/30", "停用日期格式錯誤。")>
    Public Sub SaveChecksTheInput(ByVal parField As String, ByVal parValue As String, ByVal parMessage As String)
        Dim objPage As WebForm = New WebForm().Open(PagePath).Click("BtnAdd")
        objPage.Fields("TBID") = "CK1" : objPage.Fields("TBName") = "檢查" : objPage.Fields("TBLevel") = "1"
        objPage.Fields(parField) = parValue
        objPage.Click("BtnSave")
        Assert.Equal({parMessage}, objPage.Alerts)
        ' A refused save stores nothing.
        Assert.Equal("", Stored("oulOutlayCode", "CK1"))
    End Sub

    <Fact>
    Public Sub MenuTableNameChoosesTheTable()
        ' WHERE 1 = 0 copies the columns but no rows.
        TestDb.Exec("create table if not exists codOutlayCodeT as select * from codOutlayCode where 1 = 0")
        ' Menu 95's mode string names codOutlayCodeT, so a page opened through it reads and writes
        ' that table.
        TestDb.Exec("insert or replace into sysMenu (PK_MnuNo, mnuUrl, mnuMode) values (95, 'FrmOutlayCode.aspx', 'mod=1&tablename=codOutlayCodeT')")
        TestDb.Exec("delete from codOutlayCodeT where oulOutlayCode = 'MT1'")
        Dim objPage As WebForm = AddRow(New WebForm().Open("FrmOutlayCode.aspx?MenuID=95"), "MT1", "別表", "1")
        Assert.Equal("V", Row(objPage, "MT1")(0))
        Assert.Equal("別表", Stored("oulOutlayName", "MT1", "codOutlayCodeT"))
        ' The default table stays untouched.
        Assert.Equal("", Stored("oulOutlayName", "MT1"))
    End Sub
End Class
