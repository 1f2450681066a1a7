''' <summary>Departments (codDepartName) kept through FrmDepCode.aspx.</summary>
Public Class FrmDepCodeTests
    ' Opens the page after removing the rows an earlier run left with this test's code prefix.
    Private Shared Function OpenPage(ByVal parPrefix As String) As WebForm
        ' Removing rows by prefix pattern (for example "BRW%") clears this test's leftovers from
        ' an earlier run, while rows of other tests with different prefixes stay in the table.
        TestDb.Exec("DELETE FROM codDepartName WHERE dptCode LIKE @p0", parPrefix & "%")
        ' The page is opened only after the delete, so its first grid load cannot contain the
        ' removed rows.
        Return New WebForm().Open("FrmDepCode.aspx")
    End Function

    ''' <summary>
    ''' Puts the page in add mode, fills code and name, and saves. The create date is typed only
    ''' when given, so otherwise the default that add mode fills in stays. The page is returned
    ''' after the save, so callers can read the alerts of a refused save.
    ''' </summary>
    Private Shared Function AddRow(ByVal parPage As WebForm, ByVal parCode As String, ByVal parName As String, _
                                   Optional ByVal parCreateDate As String = Nothing) As WebForm
        ' BtnAdd must come first: the form takes the typed fields only once it is in add mode.
        parPage.Click("BtnAdd")
        parPage.Fields("TBID") = parCode
        parPage.Fields("TBName") = parName
        If parCreateDate IsNot Nothing Then parPage.Fields("TBCreateDate") = parCreateDate
        Return parPage.Click("BtnSave")
    End Function

    ''' <summary>
    ''' Types the code into the jump box and posts that field back. The page then marks the row with
    ''' that code, or raises the not-found alert.
    ''' </summary>
    Private Shared Function Jump(ByVal parPage As WebForm, ByVal parCode As String) As WebForm
        parPage.Fields("TBSearchSql") = parCode
        Return parPage.PostBack("TBSearchSql")
    End Function

    ''' <summary>
    ''' The first BtnSearch click enters search mode and the second runs the search. An empty code
    ''' or name sets no condition on that field, so the call at the first browse test searches by
    ''' name only.
    ''' </summary>
    Private Shared Function Search(ByVal parPage As WebForm, ByVal parCode As String, ByVal parName As String) As WebForm
        parPage.Click("BtnSearch")
        parPage.Fields("TBID") = parCode
        parPage.Fields("TBName") = parName
        Return parPage.Click("BtnSearch")
    End Function

    <Fact>
    Public Sub BrowsePagesAndSelectFillsTheForm()
        Dim objPage As WebForm = OpenPage("BRW")
        For intI As Integer = 1 To 11
            ' Eleven rows BRW01 to BRW11, created 113/01/01 to 113/01/11 in the year-minus-1911
            ' form. That fills one page of ten and leaves one row for page 2.
            AddRow(objPage, "BRW" & intI.ToString("00"), "瀏覽部門" & intI.ToString("00"), "113/01/" & intI.ToString("00"))
        Next
        Search(objPage, "", "瀏覽部門")
        Assert.Equal(10, objPage.Rows().Count)
        ' After a search the first row of the first page is marked.
        Assert.Equal("BRW01", objPage.MarkedRow()(1))
        objPage.GoToPage(2)
        ' Page 2 holds only BRW11, and the form shows it: changing page marks that page's first
        ' row.
        Assert.Equal({"BRW11"}, objPage.Rows().Select(Function(r) r(1)))
        Assert.Equal("BRW11", objPage.Shown("TBID"))
        objPage.GoToPage(1)
        objPage.SelectRow("BRW04")
        ' Grid columns: mark, code, name, number (empty here), create date, budget flag (N by
        ' default), stop date (empty).
        Assert.Equal({"V", "BRW04", "瀏覽部門04", "", "113/01/04", "N", ""}, objPage.MarkedRow())
        Assert.Equal("瀏覽部門04", objPage.Shown("TBName"))
        Assert.Equal("113/01/04", objPage.Shown("TBCreateDate"))
    End Sub

    <Fact>
    Public Sub AddStoresWesternDatesAndMovesToTheNewRow()
        ' INSERT OR IGNORE lets reruns pass when the teams already exist. TOLD has a stop date,
        ' and the dropdown must leave it out.
        TestDb.Exec("INSERT OR IGNORE INTO codTeamName (teaCode, teaName) VALUES ('TADD', '新增隊')")
        TestDb.Exec("INSERT OR IGNORE INTO codTeamName (teaCode, teaName, teaStopDate) VALUES ('TOLD', '停用隊', '2020/01/01')")
        Dim objPage As WebForm = OpenPage("ADD").Click("BtnAdd")
        ' Add mode fills the create date with today's date in the year-minus-1911 form, built by
        ' BaseCDate.
        Assert.Equal(BaseCDate(Today), objPage.Shown("TBCreateDate"))
        Assert.Contains(New KeyValuePair(Of String, String)("TADD", "新增隊"), objPage.Options("DDLTeam"))
        Assert.DoesNotContain(objPage.Options("DDLTeam"), Function(o) o.Key = "TOLD")
        objPage.Fields("TBID") = "ADD01"
        objPage.Fields("TBName") = "新增部門"
        objPage.Fields("TBNo") = "A1"
        objPage.Fields("DDLTeam") = "TADD"
        objPage.Fields("DDLBgtFlag") = "Y"
        ' 113/01/05 is stored as the Western date 2024/01/05 (113 + 1911), as the query further
        ' down checks.
        objPage.Fields("TBCreateDate") = "113/01/05"
        ' A stop flag of "1" is stored as "1" and brings the stop date into the last grid column.
        objPage.Fields("DDLStop") = "1"
        objPage.Fields("TBStopDate") = "114/02/03"
        objPage.Click("BtnSave")
        Assert.Empty(objPage.Alerts)
        Assert.Equal({"V", "ADD01", "新增部門", "A1", "113/01/05", "Y", "114/02/03"}, objPage.MarkedRow())
        Assert.Equal("114/02/03", objPage.Shown("TBStopDate"))
        ' The lazy .*? with Singleline cuts out just the DDLTeam select element, even across
        ' lines. Inside it, TADD must be the selected option.
        Assert.Matches("selected=""selected"" value=""TADD""", Regex.Match(objPage.Html, "<select[^>]*id=""DDLTeam"".*?</select>", RegexOptions.Singleline).Value)
        Assert.Equal("2024/01/05", CStr(TestDb.Exec("SELECT dptCreateDate FROM codDepartName WHERE dptCode = 'ADD01'")))
        Assert.Equal("1", TestDb.Exec("SELECT dptStopFlag FROM codDepartName WHERE dptCode = 'ADD01'").ToString())
    End Sub

    <Fact>
    Public Sub EditKeepsTheCodeLocked()
        Dim objPage As WebForm = AddRow(OpenPage("EDT"), "EDT01", "修改前", "113/03/01")
        ' A team that is no longer offered stays the record's own.
        TestDb.Exec("UPDATE codDepartName SET teaCode = 'TGONE' WHERE dptCode = 'EDT01'")
        ' EDT01 now holds a team code the dropdown does not offer. The later query checks that
        ' saving the edit keeps TGONE.
        Jump(objPage, "EDT01").Click("BtnEdit")
        Assert.False(objPage.IsEnabled("TBID"))
        objPage.Fields("TBName") = "修改後"
        ' 112/12/31 becomes 2023/12/31 when stored.
        objPage.Fields("TBCreateDate") = "112/12/31"
        objPage.Click("BtnSave")
        Assert.Empty(objPage.Alerts)
        Assert.Equal({"V", "EDT01", "修改後", "", "112/12/31", "N", ""}, objPage.MarkedRow())
        Assert.Equal("2023/12/31|TGONE", CStr(TestDb.Exec("SELECT dptCreateDate || '|' || teaCode FROM codDepartName WHERE dptCode = 'EDT01'")))
        ' A search that finds nothing leaves no row marked, so Edit asks the user to pick a row.
        Search(objPage, "EDTXX", "").Click("BtnEdit")
        Assert.Equal({"請點選一筆資料。"}, objPage.Alerts)
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheRow()
        Dim objPage As WebForm = AddRow(OpenPage("DEL"), "DEL01", "刪除部門")
        ' No alert and the row gone from both grid and table show that the delete went through.
        Jump(objPage, "DEL01").Click("BtnDelete")
        Assert.Empty(objPage.Alerts)
        Assert.DoesNotContain(objPage.Rows(), Function(r) r(1) = "DEL01")
        Assert.Equal(0L, TestDb.Exec("SELECT COUNT(*) FROM codDepartName WHERE dptCode = 'DEL01'"))
    End Sub

    ''' <summary>
    ''' Each case stores a reference to the code in another table and column: a budget's department
    ''' code, a main record's work unit, or a payment's mark unit. Any one of them must block the
    ''' delete.
    ''' </summary>
    <Theory>
    <InlineData("USB01", "INSERT INTO bgtBudget (bgtOutlayYear, bgtDepCode) VALUES (115, @p0)")>
    <InlineData("USM01", "INSERT INTO actMain (acmMarkUnitNo, acmBgtUnitNo, acmWorkUnitNo) VALUES ('X', '', @p0)")>
    <InlineData("USP01", "INSERT INTO actPay (acpMarkUnitNo, acpBgtUnitNo) VALUES (@p0, '')")>
    Public Sub DeleteOfACodeInUseIsRefused(ByVal parCode As String, ByVal parUseSql As String)
        Dim objPage As WebForm = AddRow(OpenPage(parCode), parCode, "使用中部門")
        ' The code fills @p0 of the case's SQL.
        TestDb.Exec(parUseSql, parCode)
        Jump(objPage, parCode).Click("BtnDelete")
        Assert.Equal({"此部門已經使用中，無法刪除。"}, objPage.Alerts)
        ' The refused row stays marked.
        Assert.Equal(parCode, objPage.MarkedRow()(1))
        Assert.Equal(1L, TestDb.Exec("SELECT COUNT(*) FROM codDepartName WHERE dptCode = @p0", parCode))
    End Sub

    <Fact>
    Public Sub CancelLeavesAddAndSearch()
        Dim objPage As WebForm = AddRow(OpenPage("CAN"), "CAN01", "取消前")
        objPage.Click("BtnAdd")
        objPage.Fields("TBID") = "CAN02"
        objPage.Fields("TBName") = "不存"
        ' Cancel from add mode brings back browse mode with the previously marked CAN01. CAN02 is
        ' never written.
        objPage.Click("BtnCancel")
        Assert.True(objPage.IsEnabled("BtnAdd"))
        Assert.False(objPage.IsEnabled("BtnSave"))
        Assert.Equal("CAN01", objPage.Shown("TBID"))
        Assert.Equal(0L, TestDb.Exec("SELECT COUNT(*) FROM codDepartName WHERE dptCode = 'CAN02'"))
        ' Cancel also leaves search mode. The search button's caption returning to 查詢 shows the
        ' mode is gone.
        objPage.Click("BtnSearch").Click("BtnCancel")
        Assert.Matches("name=""BtnSearch"" value=""查詢""", objPage.Html)
        Assert.True(objPage.IsEnabled("BtnAdd"))
    End Sub

    <Fact>
    Public Sub SearchByCodeOrNamePrefix()
        Dim objPage As WebForm = OpenPage("SCH")
        AddRow(objPage, "SCH01", "查詢甲部門")
        AddRow(objPage, "SCH02", "查詢乙部門")
        ' A code search returns only the matching row and shows it in the form.
        Search(objPage, "SCH02", "")
        Assert.Equal({"SCH02"}, objPage.Rows().Select(Function(r) r(1)))
        Assert.Equal("SCH02", objPage.Shown("TBID"))
        ' 查詢甲 matches 查詢甲部門 as a name prefix and leaves out 查詢乙部門.
        Search(objPage, "", "查詢甲")
        Assert.Equal({"SCH01"}, objPage.Rows().Select(Function(r) r(1)))
        ' The filter stays for a save: the new row is shown among the filtered rows only.
        AddRow(objPage, "SCH03", "查詢甲二")
        Assert.Equal({"SCH01", "SCH03"}, objPage.Rows().Select(Function(r) r(1)))
        Assert.Equal("SCH03", objPage.MarkedRow()(1))
        ' An edit saved without changes also keeps the filter.
        objPage.Click("BtnEdit").Click("BtnSave")
        Assert.Empty(objPage.Alerts)
        Assert.Equal({"SCH01", "SCH03"}, objPage.Rows().Select(Function(r) r(1)))
    End Sub

    <Fact>
    Public Sub JumpSelectsTheCodeOrSaysNotFound()
        Dim objPage As WebForm = OpenPage("JMP")
        AddRow(objPage, "JMP01", "跳躍甲")
        AddRow(objPage, "JMP02", "跳躍乙")
        Jump(objPage, "JMP01")
        Assert.Equal("JMP01", objPage.MarkedRow()(1))
        Assert.Equal("跳躍甲", objPage.Shown("TBName"))
        Jump(objPage, "JMPXX")
        Assert.Equal({"找不到該筆資料。"}, objPage.Alerts)
    End Sub

    ''' <summary>
    ''' Each case leaves one required field empty, or puts 113/02/30 (February has no 30th) into one
    ''' date field. The save must show exactly that message and stay in add mode.
    ''' </summary>
    <Theory>
    <InlineData("", "無代碼", "", "請輸入代碼。")>
    <InlineData("CHK01", "", "", "請輸入名稱。")>
    <InlineData("CHK02", "建立日期錯", "TBCreateDate", "建立日期格式錯誤。")>
    <InlineData("CHK03", "停用日期錯", "TBStopDate", "停用日期格式錯誤。")>
    Public Sub InputChecksKeepTheFormInAdd(ByVal parCode As String, ByVal parName As String, ByVal parDateField As String, ByVal parMessage As String)
        Dim objPage As WebForm = OpenPage("CHK").Click("BtnAdd")
        objPage.Fields("TBID") = parCode
        objPage.Fields("TBName") = parName
        If parDateField <> "" Then objPage.Fields(parDateField) = "113/02/30"
        objPage.Click("BtnSave")
        Assert.Equal({parMessage}, objPage.Alerts)
        Assert.True(objPage.IsEnabled("BtnSave"))
        ' The check goes by name, because one case has no code.
        Assert.Equal(0L, TestDb.Exec("SELECT COUNT(*) FROM codDepartName WHERE dptName = @p0", parName))
    End Sub

    <Fact>
    Public Sub SecondAddOfTheSameCodeShowsTheDatabaseError()
        ' The second add of DUP01 passes the page's own checks and fails in the database. The raw
        ' error, which names dptCode, becomes the single alert.
        Dim objPage As WebForm = AddRow(OpenPage("DUP"), "DUP01", "重複甲")
        AddRow(objPage, "DUP01", "重複乙")
        Assert.Single(objPage.Alerts)
        Assert.Contains("dptCode", objPage.Alerts(0))
        Assert.True(objPage.IsEnabled("BtnSave"))
        ' The first row's name is unchanged.
        Assert.Equal("重複甲", CStr(TestDb.Exec("SELECT dptName FROM codDepartName WHERE dptCode = 'DUP01'")))
    End Sub

    ''' <summary>
    ''' The year minus 1911, then "/MM/dd" with the slashes escaped so they stay literal instead of
    ''' the culture's date separator. For example, 2024-01-05 gives "113/01/05".
    ''' </summary>
    Private Shared Function BaseCDate(ByVal parDate As Date) As String
        Return (parDate.Year - 1911) & parDate.ToString("\/MM\/dd")
    End Function
End Class
