''' <summary>The jobs of FrmDepBiz.aspx through MenuID 3 (codDepBiz) and MenuID 4 (codCtrlDepBiz).</summary>
Public Class FrmDepBizTests

    Private Shared Function Table(ByVal parMenu As Integer) As String
        ' MenuID 3 maps to codDepBiz and any other menu to codCtrlDepBiz. Both tables are read and
        ' written with the same columns, so each theory runs against either table.
        Return If(parMenu = 3, "codDepBiz", "codCtrlDepBiz")
    End Function

    ' Adds departments (through FrmDepCode) and units of 115, clears the test's links, opens the page.
    Private Shared Function Start(ByVal parMenu As Integer, ByVal parPrefix As String, ByVal parDeps As String(), ByVal parUnits As String()) As WebForm
        For Each strDep As String In parDeps
            ' Departments are created through the FrmDepCode page rather than the table, and its
            ' alerts are not checked.
            Dim objDep As WebForm = New WebForm().Open("FrmDepCode.aspx").Click("BtnAdd")
            objDep.Fields("TBID") = strDep : objDep.Fields("TBName") = "部門" & strDep
            objDep.Click("BtnSave")
        Next
        For Each strUnit As String In parUnits
            ' Units are written straight into codBizName for year 115 and named 業務 & code, which
            ' is the text the grid shows.
            TestDb.Exec("insert or replace into codBizName (codCodeVer, bizCode, bizName) values (115, @p0, @p1)", strUnit, "業務" & strUnit)
        Next
        ' LIKE prefix% clears only this test's links in the chosen table.
        TestDb.Exec("delete from " & Table(parMenu) & " where dpzDepCode like @p0", parPrefix & "%")
        Return New WebForm().Open("FrmDepBiz.aspx?MenuID=" & parMenu)
    End Function

    Private Shared Function AddLink(ByVal parPage As WebForm, ByVal parDep As String, ByVal parUnit As String, Optional ByVal parCreateDate As String = Nothing, Optional ByVal parClick As Boolean = True) As WebForm
        ' Passing parClick False reuses an add mode the caller already opened.
        ' AddSavesTheLinkAndSelectsIt does this so it can read the default create date first.
        If parClick Then parPage.Click("BtnAdd")
        ' The unit value carries the year as year:code.
        parPage.Fields("DDLDep") = parDep : parPage.Fields("DDLWorkUnit") = "115:" & parUnit
        ' Without a create date, the add mode's default of 115/01/01 is saved.
        If parCreateDate IsNot Nothing Then parPage.Fields("TBCreateDate") = parCreateDate
        Return parPage.Click("BtnSave")
    End Function

    ' A text box's value, also while it is disabled.

    ' The single items that the selected row put into the lists, as "dep|year:unit".
    Private Shared Function ShownLink(ByVal parPage As WebForm) As String
        ' Single throws unless a list holds exactly one item. So this also asserts that selecting
        ' a row narrows both lists to that row.
        Return parPage.Options("DDLDep").Single().Key & "|" & parPage.Options("DDLWorkUnit").Single().Key
    End Function

    ' Each 115 link of parDep to unit parDep & suffix as "create|flag|stop", "" when none.
    Private Shared Function Stored(ByVal parMenu As Integer, ByVal parDep As String, ParamArray parUnits() As String) As String()
        ' Each suffix u names unit parDep & u; for example, department DE3 with suffix 3 gives
        ' unit DE33. A missing link reads as an empty string through & "". Dates come back in the
        ' stored year, which is 115 + 1911.
        Return parUnits.Select(Function(u) CStr(TestDb.Exec("select dpzCreateDate || '|' || dpzStopFlag || '|' || ifnull(dpzStopDate, '') from " & Table(parMenu) &
                               " where codCodeVer = 115 and dpzDepCode = @p0 and dpzBizCode = @p1", parDep, parDep & u) & "")).ToArray()
    End Function

    <Theory>
    <InlineData("FrmDepBiz.aspx", "您沒有權限進入此單元。")>
    <InlineData("FrmDepBiz.aspx?MenuID=999", "您沒有權限進入此單元。")>
    <InlineData("FrmDepBiz.aspx?MenuID=306", "參數設定錯誤。")>
    Public Sub WithoutMenuOrTableNameThePageIsRefused(ByVal parPath As String, ByVal parMessage As String)
        ' Menu 306 is registered for this page with mnuMode mod=2. The page refuses it with 參數設定錯誤
        ' rather than the permission alert that a missing or unknown MenuID gets.
        TestDb.Exec("insert or replace into sysMenu (PK_MnuNo, mnuUrl, mnuMode) values (306, 'FrmDepBiz.aspx', 'mod=2')")
        Dim objPage As WebForm = New WebForm().Open(parPath)
        Assert.Equal({parMessage}, objPage.Alerts)
        ' A refused page renders no form at all.
        Assert.DoesNotContain("<form", objPage.Html)
    End Sub

    <Theory, InlineData(3), InlineData(4)>
    Public Sub BrowsePagesAndSelectionShowsTheRowsLink(ByVal parMenu As Integer)
        ' Codes starting with 0 put these links first among the session year's.
        Dim strDep As String = "0BR" & parMenu
        ' Eleven units give eleven links: ten on page 1 and the eleventh alone on page 2.
        Dim arrUnits As String() = Enumerable.Range(1, 11).Select(Function(i) strDep & i.ToString("00")).ToArray()
        Dim objPage As WebForm = Start(parMenu, strDep, {strDep}, arrUnits)
        For Each strUnit As String In arrUnits
            ' Only unit 02 gets its own create date, so selecting it shows a value other than the
            ' default.
            AddLink(objPage, strDep, strUnit, If(strUnit.EndsWith("02"), "115/02/03", Nothing))
        Next

        objPage = New WebForm().Open("FrmDepBiz.aspx?MenuID=" & parMenu)
        Assert.Equal(10, objPage.Rows().Count)
        ' Row 0 is marked and reads marker, department name, unit name, create date, stop flag N
        ' and an empty stop date.
        Assert.Equal({"V", "部門" & strDep, "業務" & arrUnits(0), "115/01/01", "N", ""}, objPage.Rows()(0))
        objPage.SelectRow("業務" & arrUnits(1))
        Assert.Equal("業務" & arrUnits(1), objPage.MarkedRow()(2))
        Assert.Equal(strDep & "|115:" & arrUnits(1), ShownLink(objPage))
        Assert.Equal("115/02/03", objPage.Shown("TBCreateDate"))

        objPage.GoToPage(2)
        objPage.SelectRow("業務" & arrUnits(10))
        Assert.Equal(strDep & "|115:" & arrUnits(10), ShownLink(objPage))
    End Sub

    <Theory, InlineData(3), InlineData(4)>
    Public Sub AddSavesTheLinkAndSelectsIt(ByVal parMenu As Integer)
        Dim strDep As String = "DA" & parMenu
        Dim objPage As WebForm = Start(parMenu, strDep, {strDep}, {strDep & "1"})
        objPage.Click("BtnAdd")
        ' Add mode proposes 115/01/01 as the create date.
        Assert.Equal("115/01/01", objPage.Shown("TBCreateDate"))
        AddLink(objPage, strDep, strDep & "1", parClick:=False)
        Assert.Empty(objPage.Alerts)
        Assert.Equal({"V", "部門" & strDep, "業務" & strDep & "1", "115/01/01", "N", ""}, objPage.MarkedRow())
        Assert.Equal(strDep & "|115:" & strDep & "1", ShownLink(objPage))
        ' The stored create date is the same day in the stored year, with flag 0 and no stop date.
        Assert.Equal({"2026/01/01|0|"}, Stored(parMenu, strDep, "1"))

        AddLink(objPage, strDep, strDep & "1")
        ' A second link between the same department and unit is refused with one alert, and the
        ' page stays in add mode.
        Assert.Single(objPage.Alerts)
        Assert.True(objPage.IsEnabled("BtnSave"))
    End Sub

    <Theory, InlineData(3), InlineData(4)>
    Public Sub EditChangesTheSelectedLink(ByVal parMenu As Integer)
        Dim strDep As String = "DE" & parMenu
        Dim objPage As WebForm = Start(parMenu, strDep, {strDep}, {strDep & "1", strDep & "2", strDep & "3"})
        AddLink(objPage, strDep, strDep & "1")
        AddLink(objPage, strDep, strDep & "2")
        objPage.SelectRow("業務" & strDep & "1").Click("BtnEdit")
        ' The edit moves the link from unit 1 to unit 3 and stops it.
        objPage.Fields("DDLWorkUnit") = "115:" & strDep & "3"
        objPage.Fields("DDLStop") = "1" : objPage.Fields("TBStopDate") = "115/06/30"
        objPage.Click("BtnSave")
        Assert.Empty(objPage.Alerts)
        Assert.Equal({"V", "部門" & strDep, "業務" & strDep & "3", "115/01/01", "Y", "115/06/30"}, objPage.MarkedRow())
        ' Unit 1's link is gone and unit 2's is untouched. Unit 3's link holds flag 1 and the stop
        ' date, stored in the stored year.
        Assert.Equal({"", "2026/01/01|0|", "2026/01/01|1|2026/06/30"}, Stored(parMenu, strDep, "1", "2", "3"))

        ' An add from the stopped row starts with an empty stop date.
        AddLink(objPage, strDep, strDep & "1")
        Assert.Equal({"2026/01/01|0|"}, Stored(parMenu, strDep, "1"))
    End Sub

    <Theory, InlineData(3), InlineData(4)>
    Public Sub DeleteRemovesTheSelectedLink(ByVal parMenu As Integer)
        Dim strDep As String = "DD" & parMenu
        Dim objPage As WebForm = Start(parMenu, strDep, {strDep}, {strDep & "1", strDep & "2"})
        AddLink(objPage, strDep, strDep & "1")
        AddLink(objPage, strDep, strDep & "2")
        ' Deleting the marked unit-1 link removes only that row. The unit-2 link keeps its stored
        ' values.
        objPage.SelectRow("業務" & strDep & "1").Click("BtnDelete")
        Assert.Empty(objPage.Alerts)
        Assert.Equal({"", "2026/01/01|0|"}, Stored(parMenu, strDep, "1", "2"))
        Assert.DoesNotContain(objPage.Rows(), Function(r) r(2) = "業務" & strDep & "1")
    End Sub

    <Theory, InlineData(3), InlineData(4)>
    Public Sub CancelLeavesAddAndSearch(ByVal parMenu As Integer)
        Dim strDep As String = "DC" & parMenu
        Dim objPage As WebForm = Start(parMenu, strDep, {strDep}, {strDep & "1", strDep & "2"})
        AddLink(objPage, strDep, strDep & "1")
        objPage.Click("BtnAdd")
        objPage.Fields("DDLDep") = strDep : objPage.Fields("DDLWorkUnit") = "115:" & strDep & "2"
        objPage.Click("BtnCancel")
        Assert.True(objPage.IsEnabled("BtnAdd"))
        Assert.False(objPage.IsEnabled("BtnSave"))
        ' Cancel in add mode writes no link to unit 2.
        Assert.Equal({""}, Stored(parMenu, strDep, "2"))

        objPage.Click("BtnSearch").Click("BtnCancel")
        Assert.Matches("name=""BtnSearch"" value=""查詢""", objPage.Html)
        ' LightYellow is present while search mode is on, as the search test asserts, so its
        ' absence shows that search was left.
        Assert.DoesNotContain("LightYellow", objPage.Html)
    End Sub

    <Theory, InlineData(3), InlineData(4)>
    Public Sub SearchFiltersByDepartmentAndUnit(ByVal parMenu As Integer)
        Dim strDep As String = "DS" & parMenu
        Dim objPage As WebForm = Start(parMenu, strDep, {strDep & "A", strDep & "B"}, {strDep & "1", strDep & "2"})
        AddLink(objPage, strDep & "A", strDep & "1")
        AddLink(objPage, strDep & "A", strDep & "2")
        AddLink(objPage, strDep & "B", strDep & "1")
        ' Each case gives department, unit and expected rows. An empty value leaves that list
        ' unfiltered.
        For Each arrCase As String() In {({strDep & "A", "", "A1 A2"}), ({"", "115:" & strDep & "1", "A1 B1"}), ({strDep & "B", "115:" & strDep & "1", "B1"})}
            objPage.Click("BtnSearch")
            Assert.Contains("LightYellow", objPage.Html)
            objPage.Fields("DDLDep") = arrCase(0) : objPage.Fields("DDLWorkUnit") = arrCase(1)
            objPage.Click("BtnSearch")
            ' Stripping the name prefixes leaves the department and unit suffixes. For example,
            ' 部門DS3A with 業務DS31 gives A1.
            Assert.Equal(arrCase(2), String.Join(" ", objPage.Rows().Select(Function(r) r(1).Substring(("部門" & strDep).Length) & r(2).Substring(("業務" & strDep).Length))))
        Next
    End Sub

    <Theory, InlineData(3), InlineData(4)>
    Public Sub JumpSelectsTheDepartmentsLink(ByVal parMenu As Integer)
        Dim strDep As String = "DJ" & parMenu
        Dim objPage As WebForm = Start(parMenu, strDep, {strDep & "A", strDep & "B"}, {strDep & "1"})
        AddLink(objPage, strDep & "A", strDep & "1")
        AddLink(objPage, strDep & "B", strDep & "1")
        objPage.Fields("TBSearchSql") = strDep & "A"
        ' Typing a department code marks that department's link and narrows both lists to it.
        objPage.PostBack("TBSearchSql")
        Assert.Equal("部門" & strDep & "A", objPage.MarkedRow()(1))
        Assert.Equal(strDep & "A|115:" & strDep & "1", ShownLink(objPage))

        objPage.Fields("TBSearchSql") = strDep & "Z"
        objPage.PostBack("TBSearchSql")
        Assert.Equal({"找不到該筆資料。"}, objPage.Alerts)
    End Sub

    <Theory, InlineData(3), InlineData(4)>
    Public Sub ImportCopiesLastYearsActiveLinks(ByVal parMenu As Integer)
        Dim strDep As String = "DI" & parMenu
        Dim objPage As WebForm = Start(parMenu, strDep, {strDep}, {})
        ' Both years are emptied across the whole table, so the import starts from exactly these
        ' three rows and is allowed.
        TestDb.Exec("delete from " & Table(parMenu) & " where codCodeVer in (114, 115)")
        For Each arrRow As String() In {({"1", "0", Nothing}), ({"2", "1", "2025/05/05"}), ({"3", Nothing, Nothing})}
            ' Values go in column order: year, department, unit, create date, stop flag, stop
            ' date. Row 2 is stopped, and row 3 has no flag.
            TestDb.Exec("insert into " & Table(parMenu) & " values (114, @p0, @p1, '2025/03/01', @p2, @p3)", strDep, strDep & arrRow(0), arrRow(1), arrRow(2))
        Next
        objPage.Click("BtnImport")
        Assert.Equal({"匯入成功。"}, objPage.Alerts)
        ' Only unstopped links are copied, which means units 1 and 3. Each copy gets the year's
        ' first day as create date and flag 0, while the stopped unit 2 stays behind.
        Assert.Equal({"2026/01/01|0|", "", "2026/01/01|0|"}, Stored(parMenu, strDep, "1", "2", "3"))
        Assert.Equal(2L, TestDb.Exec("select count(*) from " & Table(parMenu) & " where codCodeVer = 115"))

        objPage.Click("BtnImport")
        ' StartsWith checks only the first sentence of the refusal.
        Assert.StartsWith("本年度資料已存在，無法將上年度資料轉入今年度。", objPage.Alerts.Single())
    End Sub

    <Fact>
    Public Sub SaveChecksTheInput()
        ' No department and no unit of the session year to choose from.
        TestDb.Exec("delete from codDepartName")
        TestDb.Exec("delete from codBizName where codCodeVer = 115")
        Dim objPage As WebForm = Start(3, "DV", {}, {})
        ' With both lists empty, the department is the first thing checked.
        objPage.Click("BtnAdd").Click("BtnSave")
        Assert.Equal({"請選擇部門。"}, objPage.Alerts)

        ' DV3 is now a department but there is still no unit, so the unit alert comes next.
        objPage = Start(3, "DV", {"DV3"}, {})
        objPage.Click("BtnAdd").Click("BtnSave")
        Assert.Equal({"請選擇承辦業務。"}, objPage.Alerts)

        ' Department DV3 from the previous Start remains and unit DV3 is added, so both lists have
        ' a choice and the date checks are reached.
        objPage = Start(3, "DV", {}, {"DV3"})
        objPage.Click("BtnAdd")
        For Each arrCase As String() In {({"115/13/01", "", "建立日期格式錯誤。"}), ({"115/01/01", "115/02/30", "停用日期格式錯誤。"})}
            ' Month 13 and 30 February both fail. The first case leaves the stop date empty, and
            ' an empty stop date passes.
            objPage.Fields("TBCreateDate") = arrCase(0) : objPage.Fields("TBStopDate") = arrCase(1)
            objPage.Click("BtnSave")
            Assert.Equal({arrCase(2)}, objPage.Alerts)
        Next
        ' None of the refused saves stored a link from DV3 to unit DV3.
        Assert.Equal({""}, Stored(3, "DV3", ""))
    End Sub
End Class
