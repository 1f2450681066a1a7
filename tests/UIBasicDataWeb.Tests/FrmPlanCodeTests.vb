''' <summary>Plan codes per year (FrmPlanCode.aspx?MenuID=6, codPlanCode), in the session year 115.</summary>
Public Class FrmPlanCodeTests
    ''' <summary>
    ''' The MenuID is required: without it, or with an unknown one, the page shows only a permission
    ''' refusal and no form.
    ''' </summary>
    Private Const Url As String = "FrmPlanCode.aspx?MenuID=6"

    ''' <summary>
    ''' Fills only code, name and level, and leaves every other field at the page's defaults. Click
    ''' throws if a button is missing or disabled, so Add must be enabled, which means the page
    ''' cannot be in edit mode.
    ''' </summary>
    Private Shared Function AddRow(ByVal parPage As WebForm, ByVal parCode As String, ByVal parName As String, ByVal parLevel As String) As WebForm
        parPage.Click("BtnAdd")
        parPage.Fields("TBID") = parCode
        parPage.Fields("TBName") = parName
        parPage.Fields("TBLevel") = parLevel
        Return parPage.Click("BtnSave")
    End Function

    ''' <summary>
    ''' Types the code into the jump box and posts back with that box as the event target, as its
    ''' change event would. The page then selects the row or alerts that it was not found.
    ''' </summary>
    Private Shared Function Jump(ByVal parPage As WebForm, ByVal parCode As String) As WebForm
        parPage.Fields("TBSearchSql") = parCode
        Return parPage.PostBack("TBSearchSql")
    End Function

    ''' <summary>
    ''' Reads one column of one plan row with ExecuteScalar. Appending "" turns a missing row into
    ''' "", so tests check a row is absent by comparing with "". parCol is put straight into the
    ''' SQL, so it can also be an expression such as substr(plnCreateDate,1,10).
    ''' </summary>
    Private Shared Function Db(ByVal parCol As String, ByVal parCode As String, Optional ByVal parYear As Integer = 115) As String
        Return TestDb.Exec("Select " & parCol & " From codPlanCode Where codCodeVer=@p0 And plnPlanCode=@p1", parYear, parCode) & ""
    End Function

    <Fact>
    Public Sub AddSavesEveryFieldAndRecomputesLevelEndAndChildCount()
        ' Each test clears and uses codes with its own first digit, so reruns and the other tests
        ' do not collide.
        TestDb.Exec("Delete From codPlanCode Where plnPlanCode Like '1%'")
        ' Insert Or Ignore lets the category row survive reruns without a duplicate error.
        TestDb.Exec("Insert Or Ignore Into codPlanCategory (plnCateCode, plnCateName) Values ('C1', '類別一')")
        Dim objPage As WebForm = New WebForm().Open(Url)
        Assert.Contains(New KeyValuePair(Of String, String)("C1", "類別一"), objPage.Options("DDLPlanCateName"))
        objPage.Click("BtnAdd")
        ' Add proposes 1 January of today's year as a ROC year, e.g. 2026 - 1911 = 115 gives
        ' "115/01/01".
        Assert.Equal((Today.Year - 1911) & "/01/01", objPage.Fields("TBCreateDate"))
        For Each kv In {("TBID", "1"), ("TBName", "總計畫"), ("TBLevel", "1"), ("TBNo", "A1"), ("TBAliasName", "總"), ("TBAliasNo1", "N1"),
                        ("TBAliasNo2", "N2"), ("TBCheckNo", "K9"), ("DDLDebit", "D"), ("DDLAccKind", "2"), ("DDLPlanKind", "1"), ("DDLPlanType", "2"),
                        ("DDLAbateKind", "Y"), ("DDLAbatedKind", "N"), ("DDLFinalLevel", "N"), ("DDLPlanCateName", "C1"), ("DDLStop", "1"),
                        ("TBCreateDate", "115/02/03"), ("TBStopDate", "115/12/31")}
            objPage.Fields(kv.Item1) = kv.Item2
        Next
        objPage.Click("BtnSave")
        Assert.Empty(objPage.Alerts)
        ' The ROC dates entered come back as western dates, e.g. 115/02/03 is stored as 2026/02/03
        ' (115 + 1911). substr keeps the first 10 characters.
        Assert.Equal("1|總計畫|1|A1|總|N1|N2|K9|D|2|1|2|Y|N|N|C1|1|2026/02/03|2026/12/31",
                     CStr(TestDb.Exec("Select plnPlanCode||'|'||plnPlanName||'|'||plnLevel||'|'||plnAliasNo||'|'||plnAliasName||'|'||plnAliasNo1||'|'||plnAliasNo2||'|'||plnCheckNo||'|'||plnCodeSide||'|'||plnAccKind||'|'||plnCodeKind||'|'||plnCodeType||'|'||plnAbateKind||'|'||plnAbatedKind||'|'||plnCodeFinal||'|'||plnCategory||'|'||plnStopFlag||'|'||substr(plnCreateDate,1,10)||'|'||substr(plnStopDate,1,10) From codPlanCode Where codCodeVer=115 And plnPlanCode='1'")))
        AddRow(objPage, "12", "分計畫", "2")
        AddRow(objPage, "1201", "子計畫", "3")
        ' The newly saved row is the one marked V. Its first five cells are marker, year, code,
        ' name and level.
        Assert.Equal({"V", "115", "1201", "子計畫", "3"}, objPage.Rows().First(Function(r) r(0) = "V").Take(5))
        ' The level-3 name is indented with two full-width spaces in the grid.
        Assert.Contains(">　　子計畫<", objPage.Html)
        Assert.Equal("子計畫", objPage.Shown("TBName"))
        ' 12 has one child, 1201. Code 1 also counts one child, 12 but not 1201. The leaf 1201 is
        ' expected to hold 99.
        Assert.Equal({"2", "1", "1", "2", "99"}, {Db("plnLevelEnd", "12"), Db("plnChildCnt", "12"), Db("plnLevelEnd", "1"), Db("plnChildCnt", "1"), Db("plnLevelEnd", "1201")})
    End Sub

    <Fact>
    Public Sub AddUnderSearchKeepsTheFilterThroughCancel()
        TestDb.Exec("Delete From codPlanCode Where plnPlanCode Like '7%'")
        ' This inserts eleven rows, 700 to 710. Only 710 carries the filter text, and eleven rows
        ' fill more than one grid page.
        For i As Integer = 0 To 10
            TestDb.Exec("Insert Into codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) Values (115, @p0, @p1, 1)", "7" & i.ToString("00"), If(i = 10, "篩選一", "其他"))
        Next
        Dim objPage As WebForm = New WebForm().Open(Url)
        ' The first Search click opens the search inputs and the second one runs the filter.
        objPage.Click("BtnSearch")
        objPage.Fields("TBName") = "篩選"
        objPage.Click("BtnSearch")
        AddRow(objPage, "711", "篩選二", "1")
        ' The new row 711 joins the filtered list while 700 to 709 stay out, so adding kept the
        ' filter. 711 is then the selected row.
        Assert.Equal({"710", "711"}, objPage.Rows().Select(Function(r) r(2)))
        Assert.Equal("711", objPage.MarkedRow()(2))
        ' Leaving Add with Cancel must still show only the filtered rows.
        objPage.Click("BtnAdd").Click("BtnCancel")
        Assert.Equal({"710", "711"}, objPage.Rows().Select(Function(r) r(2)))
    End Sub

    <Fact>
    Public Sub BrowsePagesAndSelectsWithinSearch()
        TestDb.Exec("Delete From codPlanCode Where plnPlanCode Like '2%'")
        Dim objPage As WebForm = New WebForm().Open(Url)
        For i As Integer = 0 To 10
            ' i.ToString("00") gives codes 200 to 210 and names 瀏覽00 to 瀏覽10.
            AddRow(objPage, "2" & i.ToString("00"), "瀏覽" & i.ToString("00"), "1")
        Next
        objPage.Click("BtnSearch")
        objPage.Fields("TBName") = "瀏覽"
        objPage.Click("BtnSearch")
        Assert.Equal(10, objPage.Rows().Count)
        ' Page 2 holds only the eleventh row, 210, so a page shows ten rows.
        objPage.GoToPage(2)
        Assert.Equal(1, objPage.Rows().Count)
        Assert.Equal("210", objPage.Rows()(0)(2))
        ' On page 1, 203 is the fourth row (index 3). Selecting it marks it V and loads it into
        ' the form.
        objPage.GoToPage(1).SelectRow("203")
        Assert.Equal("V", objPage.Rows()(3)(0))
        Assert.Equal("瀏覽03", objPage.Shown("TBName"))
    End Sub

    <Fact>
    Public Sub EditSavesChangesAndRecomputesLevelEnd()
        TestDb.Exec("Delete From codPlanCode Where plnPlanCode Like '3%'")
        Dim objPage As WebForm = New WebForm().Open(Url)
        AddRow(objPage, "3", "編修", "1")
        AddRow(objPage, "31", "編修子", "2")
        Jump(objPage, "31").Click("BtnEdit")
        objPage.Fields("TBName") = "編修後"
        ' The level goes from 2 to 4, and the parent 3's plnLevelEnd is expected to become 3 after
        ' the save.
        objPage.Fields("TBLevel") = "4"
        objPage.Click("BtnSave")
        Assert.Empty(objPage.Alerts)
        Assert.Equal({"編修後", "4", "3"}, {Db("plnPlanName", "31"), Db("plnLevel", "31"), Db("plnLevelEnd", "3")})
        ' After the save the page leaves edit mode, so Save is rendered disabled.
        Assert.False(objPage.IsEnabled("BtnSave"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesFreeCodeAndRefusesCodeInUse()
        TestDb.Exec("Delete From codPlanCode Where plnPlanCode Like '4%'")
        TestDb.Exec("Delete From bgtBudget Where bgtPlanCode Like '4%'")
        TestDb.Exec("Delete From actPayVisa Where acvPlanCode Like '4%'")
        Dim objPage As WebForm = New WebForm().Open(Url)
        AddRow(objPage, "4", "刪除", "1")
        AddRow(objPage, "41", "刪除子", "2")
        AddRow(objPage, "42", "預算用", "3")
        AddRow(objPage, "43", "核銷用", "3")
        ' These rows, written straight into other systems' tables for year 115, put 42 and 43 in
        ' use.
        TestDb.Exec("Insert Into bgtBudget (bgtOutlayYear, bgtPlanCode) Values (115, '42')")
        TestDb.Exec("Insert Into actPayVisa (acvOutlayYear, acvPlanCode) Values (115, '43')")
        For Each strCode As String In {"42", "43"}
            ' Each refused delete must alert and leave its row in place.
            Jump(objPage, strCode).Click("BtnDelete")
            Assert.Equal({"此計畫已經使用中，無法刪除。"}, objPage.Alerts)
            Assert.Equal(strCode, Db("plnPlanCode", strCode))
        Next
        Jump(objPage, "41").Click("BtnDelete")
        Assert.Empty(objPage.Alerts)
        Assert.Equal("", Db("plnPlanCode", "41"))
        ' With 42 and 43 still present, the level end of 4 is expected to stay 2.
        Assert.Equal("2", Db("plnLevelEnd", "4"))
    End Sub

    <Fact>
    Public Sub CancelLeavesAddWithoutSaving()
        TestDb.Exec("Delete From codPlanCode Where plnPlanCode Like '5%'")
        Dim objPage As WebForm = New WebForm().Open(Url)
        objPage.Click("BtnAdd")
        objPage.Fields("TBID") = "5"
        objPage.Fields("TBName") = "取消"
        objPage.Fields("TBLevel") = "1"
        ' Cancel discards the typed row: nothing is written, Add is enabled again and the code box
        ' is disabled.
        objPage.Click("BtnCancel")
        Assert.Equal("", Db("plnPlanCode", "5"))
        Assert.True(objPage.IsEnabled("BtnAdd"))
        Assert.False(objPage.IsEnabled("TBID"))
    End Sub

    <Fact>
    Public Sub SearchFiltersByCodeOrNamePrefix()
        TestDb.Exec("Delete From codPlanCode Where plnPlanCode Like '6%'")
        Dim objPage As WebForm = New WebForm().Open(Url)
        AddRow(objPage, "6", "搜尋甲", "1")
        AddRow(objPage, "61", "搜尋乙", "2")
        objPage.Click("BtnSearch")
        Assert.True(objPage.IsEnabled("TBName"))
        objPage.Fields("TBName") = "搜尋"
        objPage.Click("BtnSearch")
        Assert.Equal({"6", "61"}, objPage.Rows().Select(Function(r) r(2)))
        ' A new search that fills only the code box narrows the list to 61.
        objPage.Click("BtnSearch")
        objPage.Fields("TBID") = "61"
        objPage.Click("BtnSearch")
        Assert.Equal({"61"}, objPage.Rows().Select(Function(r) r(2)))
    End Sub

    <Fact>
    Public Sub JumpSelectsCodeOrSaysNotFound()
        TestDb.Exec("Delete From codPlanCode Where plnPlanCode Like '8%'")
        Dim objPage As WebForm = New WebForm().Open(Url)
        AddRow(objPage, "8", "跳轉", "1")
        AddRow(objPage, "81", "跳轉子", "2")
        ' Jumping to an existing code marks its row V and shows its name.
        Jump(objPage, "8")
        Assert.Equal("8", objPage.Rows().First(Function(r) r(0) = "V")(2))
        Assert.Equal("跳轉", objPage.Shown("TBName"))
        ' An unknown code selects nothing and alerts instead.
        Jump(objPage, "8999")
        Assert.Equal({"找不到該筆資料。"}, objPage.Alerts)
    End Sub

    <Fact>
    Public Sub ImportCopiesLastYearOnlyIntoEmptyYear()
        ' The whole of years 114 and 115 is cleared, because import copies only into an empty
        ' current year.
        TestDb.Exec("Delete From codPlanCode Where codCodeVer In (114, 115)")
        TestDb.Exec("Insert Into codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) Values (114, '9', '匯入', 1)")
        Dim objPage As WebForm = New WebForm().Open(Url)
        ' One year-114 row is copied into 115, with its create date set to 1 January 2026, the
        ' western form of ROC 115.
        objPage.Click("BtnImport")
        Assert.Equal({"匯入成功。"}, objPage.Alerts)
        Assert.Equal({"115|9|匯入"}, objPage.Rows().Select(Function(r) String.Join("|", r.Skip(1).Take(3))))
        Assert.Equal("2026/01/01", Db("substr(plnCreateDate,1,10)", "9"))
        ' The second import is refused, since year 115 now has rows.
        objPage.Click("BtnImport")
        Assert.Equal({"本年度資料已存在，無法將上年度資料轉入今年度。如要匯入資料，請將本年度資料刪除。"}, objPage.Alerts)
    End Sub

    <Theory>
    <InlineData("TBYear", "", "請輸入年份。")>
    <InlineData("TBID", " ", "請輸入代碼。")>
    <InlineData("TBName", "", "請輸入名稱。")>
    <InlineData("TBLevel", "x", "級別尚未輸入或是格式錯誤。")>
    <InlineData("TBCreateDate", "115/02/30", "建立日期格式錯誤。")>
    <InlineData("TBStopDate", "abc", "停用日期格式錯誤。")>
    Public Sub SaveRefusesBadInput(ByVal parField As String, ByVal parValue As String, ByVal parMsg As String)
        ' Each case starts from a valid row (code 0X, name, level 1) and spoils exactly one field.
        ' A blank code counts as missing, and 115/02/30 is a date that does not exist.
        Dim objPage As WebForm = New WebForm().Open(Url)
        objPage.Click("BtnAdd")
        objPage.Fields("TBID") = "0X"
        objPage.Fields("TBName") = "檢查"
        objPage.Fields("TBLevel") = "1"
        objPage.Fields(parField) = parValue
        objPage.Click("BtnSave")
        Assert.Equal({parMsg}, objPage.Alerts)
        ' A refused save writes nothing and stays in edit mode, so Save remains enabled.
        Assert.Equal("", Db("plnPlanCode", "0X"))
        Assert.True(objPage.IsEnabled("BtnSave"))
    End Sub
End Class
