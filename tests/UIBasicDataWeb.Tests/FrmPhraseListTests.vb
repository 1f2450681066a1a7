''' <summary>Personal phrases (basPhrase) kept through FrmPhraseList.aspx, signed in as user 1 of team T01, department A01.</summary>
Public Class FrmPhraseListTests
    ' Only these tests keep phrases: each starts from an empty table so that its rows fill the grid's first page.
    Public Sub New()
        ' xUnit builds a new instance for each test, so the table is emptied before every test.
        TestDb.Exec("DELETE FROM basPhrase")
    End Sub

    ''' <summary>
    ''' parQuery includes its leading "?".
    ''' </summary>
    Private Shared Function OpenPage(Optional ByVal parQuery As String = "") As WebForm
        Return New WebForm().Open("FrmPhraseList.aspx" & parQuery)
    End Function

    ' Another user's phrase: user 2 of parTeam and parDep, shared, edited and deleted as the kinds say.
    Private Shared Sub AddOther(ByVal parCode As String, ByVal parTeam As String, ByVal parDep As String, ByVal parShare As String, _
                                Optional ByVal parEdit As String = "0", Optional ByVal parDel As String = "0")
        ' The user is always 2, never the signed-in user 1. The text is "他人" plus the code, so a
        ' text search for 他人 finds only these rows.
        TestDb.Exec("INSERT INTO basPhrase (teaCode, usrNo, phaCode, phaData, phaShareKind, phaEditKind, phaDelKind, depCode) " & _
                    "VALUES (@p0, '2', @p1, @p2, @p3, @p4, @p5, @p6)", parTeam, parCode, "他人" & parCode, parShare, parEdit, parDel, parDep)
    End Sub

    Private Shared Function AddRow(ByVal parPage As WebForm, ByVal parCode As String, ByVal parText As String, _
                                   Optional ByVal parShare As String = "0", Optional ByVal parEdit As String = "0", Optional ByVal parDel As String = "0") As WebForm
        parPage.Click("BtnAdd")
        parPage.Fields("TBID") = parCode
        parPage.Fields("TBName") = parText
        parPage.Fields("DDLShare") = parShare
        parPage.Fields("DDLEdit") = parEdit
        parPage.Fields("DDLDel") = parDel
        Return parPage.Click("BtnSave")
    End Function

    Private Shared Function Search(ByVal parPage As WebForm, ByVal parCode As String, ByVal parText As String) As WebForm
        parPage.Click("BtnSearch")
        parPage.Fields("TBID") = parCode
        parPage.Fields("TBName") = parText
        Return parPage.Click("BtnSearch")
    End Function

    Private Shared Function Jump(ByVal parPage As WebForm, ByVal parCode As String) As WebForm
        parPage.Fields("TBSearchSql") = parCode
        Return parPage.PostBack("TBSearchSql")
    End Function

    Private Shared Function Codes(ByVal parPage As WebForm) As String()
        Return parPage.Rows().Select(Function(r) r(1)).ToArray()
    End Function

    <Fact>
    Public Sub BrowseListsOwnPhrasesAndOthersByShareKind()
        TestDb.Exec("INSERT OR IGNORE INTO codDepartName (dptCode, dptName) VALUES ('PHB1', '片語部門')")
        ' For user 1 of T01 and A01, these six rows show which share kinds reach the grid: kind 0
        ' never; kind 1 from the same team (BRW11, not BRW12); kind 2 from anyone (BRW20); kind 3
        ' from the same department (BRW30, not BRW31).
        AddOther("BRW10", "T01", "A01", "0")
        AddOther("BRW11", "T01", "PHB1", "1")
        AddOther("BRW12", "T02", "A01", "1")
        AddOther("BRW20", "T02", "PHB1", "2")
        AddOther("BRW30", "T02", "A01", "3")
        AddOther("BRW31", "T01", "PHB1", "3")
        Dim objPage As WebForm = OpenPage()
        ' The other users' phrases the sign-in can see are BRW11, BRW20 and BRW30.
        Assert.Equal({"BRW11", "BRW20", "BRW30"}, Codes(objPage))
        ' Eight own rows plus three visible rows make eleven, listed by code, so page 2 holds only
        ' BRW48.
        For intI As Integer = 1 To 8
            AddRow(objPage, "BRW4" & intI, "自己" & intI)
        Next
        objPage.GoToPage(2)
        Assert.Equal({"BRW48"}, Codes(objPage))
        objPage.GoToPage(1).SelectRow("BRW20")
        ' Columns: mark, code, text, share, edit and delete kinds, department name looked up from
        ' PHB1, team, user.
        Assert.Equal({"V", "BRW20", "他人BRW20", "2", "0", "0", "片語部門", "T02", "2"}, objPage.MarkedRow())
        Assert.Equal("他人BRW20", objPage.Shown("TBName"))
    End Sub

    ''' <summary>
    ''' Edit and delete kinds follow the share rule: 2 allows anyone, 1 the same team, 3 the same
    ''' department, and 0 no other user. For example, edit 1 from T01 allows user 1 of T01 to edit.
    ''' </summary>
    <Theory>
    <InlineData("T02", "B01", "0", "2", False, True)>
    <InlineData("T01", "B01", "1", "3", True, False)>
    <InlineData("T02", "A01", "3", "1", True, False)>
    <InlineData("T01", "A01", "2", "0", True, False)>
    Public Sub OthersPhraseOffersEditAndDeleteByItsKinds(ByVal parTeam As String, ByVal parDep As String, ByVal parEdit As String, ByVal parDel As String, _
                                                         ByVal parCanEdit As Boolean, ByVal parCanDelete As Boolean)
        AddOther("PRM01", parTeam, parDep, "2", parEdit, parDel)
        ' User 1 saves an own phrase with the same code PRM01, so a code may repeat across users.
        ' The own row is marked and both buttons are enabled.
        Dim objPage As WebForm = AddRow(OpenPage(), "PRM01", "自己的", "2")
        Assert.True(objPage.IsEnabled("BtnEdit") And objPage.IsEnabled("BtnDelete"))
        ' Both rows share PRM01, so the other user's row is picked by its text.
        objPage.SelectRow("他人PRM01")
        Assert.Equal("他人PRM01", objPage.Shown("TBName"))
        Assert.Equal({parCanEdit, parCanDelete}, {objPage.IsEnabled("BtnEdit"), objPage.IsEnabled("BtnDelete")})
    End Sub

    <Fact>
    Public Sub AddSavesWithTheUsersTeamAndDepartment()
        Dim objPage As WebForm = AddRow(OpenPage(), "ADD01", "新增片語", "1", "2", "3")
        Assert.Empty(objPage.Alerts)
        ' Column 6, the department name, is skipped. Team T01, user 1 and department A01 are taken
        ' from the sign-in.
        Assert.Equal({"V", "ADD01", "新增片語", "1", "2", "3", "T01", "1"}, objPage.MarkedRow().Where(Function(c, i) i <> 6))
        Assert.Equal("T01|1|A01|1|2|3", CStr(TestDb.Exec("SELECT teaCode || '|' || usrNo || '|' || depCode || '|' || phaShareKind || '|' || phaEditKind || '|' || phaDelKind FROM basPhrase WHERE phaCode = 'ADD01'")))
    End Sub

    <Fact>
    Public Sub EditChangesOwnAndPermittedOthersPhrases()
        ' Edit kind 2 lets anyone change this phrase.
        AddOther("EDT02", "T02", "B01", "2", "2")
        Dim objPage As WebForm = AddRow(OpenPage(), "EDT01", "修改前")
        objPage.Click("BtnEdit")
        Assert.False(objPage.IsEnabled("TBID"))
        objPage.Fields("TBName") = "修改後"
        objPage.Fields("DDLShare") = "2"
        objPage.Click("BtnSave")
        Assert.Equal({"V", "EDT01", "修改後", "2", "0", "0", "T01", "1"}, objPage.MarkedRow().Where(Function(c, i) i <> 6))
        objPage.SelectRow("EDT02").Click("BtnEdit")
        objPage.Fields("TBName") = "他人改"
        objPage.Click("BtnSave")
        Assert.Empty(objPage.Alerts)
        ' Editing another user's phrase changes only its text and keeps its team, user and
        ' department.
        Assert.Equal("T02|2|B01|他人改", CStr(TestDb.Exec("SELECT teaCode || '|' || usrNo || '|' || depCode || '|' || phaData FROM basPhrase WHERE phaCode = 'EDT02'")))
    End Sub

    <Fact>
    Public Sub DeleteRemovesOwnAndPermittedOthersPhrases()
        ' Delete kind 2 lets anyone delete this phrase.
        AddOther("DEL02", "T02", "B01", "2", "0", "2")
        Dim objPage As WebForm = AddRow(OpenPage(), "DEL01", "刪除片語")
        ' Deleting the marked DEL01 leaves DEL02 marked, so the next Delete removes it.
        objPage.Click("BtnDelete")
        Assert.Equal({"DEL02"}, Codes(objPage))
        objPage.Click("BtnDelete")
        Assert.Empty(objPage.Rows())
        Assert.Equal(0L, TestDb.Exec("SELECT COUNT(*) FROM basPhrase"))
    End Sub

    <Fact>
    Public Sub CancelLeavesAddAndSearch()
        Dim objPage As WebForm = AddRow(OpenPage(), "CAN01", "取消前")
        objPage.Click("BtnAdd")
        objPage.Fields("TBID") = "CAN02"
        objPage.Fields("TBName") = "不存"
        objPage.Click("BtnCancel")
        Assert.True(objPage.IsEnabled("BtnAdd"))
        Assert.False(objPage.IsEnabled("BtnSave"))
        Assert.Equal("CAN01", objPage.Shown("TBID"))
        Assert.Equal(0L, TestDb.Exec("SELECT COUNT(*) FROM basPhrase WHERE phaCode = 'CAN02'"))
        objPage.Click("BtnSearch").Click("BtnCancel")
        Assert.Matches("name=""BtnSearch"" value=""查詢""", objPage.Html)
        Assert.True(objPage.IsEnabled("BtnAdd"))
    End Sub

    <Fact>
    Public Sub SearchByCodeOrTextPrefixKeepsSharedPhrases()
        ' A team-shared phrase of another user in the same team.
        AddOther("SCH03", "T01", "B01", "1")
        Dim objPage As WebForm = OpenPage()
        AddRow(objPage, "SCH01", "查詢甲")
        AddRow(objPage, "SCH02", "查詢乙")
        Search(objPage, "SCH02", "")
        Assert.Equal({"SCH02"}, Codes(objPage))
        Assert.Equal("查詢乙", objPage.Shown("TBName"))
        Search(objPage, "", "查詢甲")
        Assert.Equal({"SCH01"}, Codes(objPage))
        ' The text search also covers visible phrases of other users.
        Search(objPage, "", "他人")
        Assert.Equal({"SCH03"}, Codes(objPage))
    End Sub

    <Fact>
    Public Sub JumpSelectsTheCodeOrSaysNotFound()
        Dim objPage As WebForm = OpenPage()
        AddRow(objPage, "JMP01", "跳躍甲")
        AddRow(objPage, "JMP02", "跳躍乙")
        Jump(objPage, "JMP01")
        Assert.Empty(objPage.Alerts)
        Assert.Equal("JMP01", objPage.MarkedRow()(1))
        Assert.Equal("跳躍甲", objPage.Shown("TBName"))
        ' The jump works on the filtered rows as well.
        Search(objPage, "", "跳躍")
        Jump(objPage, "JMP02")
        Assert.Equal("JMP02", objPage.MarkedRow()(1))
        Jump(objPage, "JMPXX")
        Assert.Equal({"找不到該筆資料。"}, objPage.Alerts)
    End Sub

    <Theory>
    <InlineData("", "無代碼", "請輸入代碼。")>
    <InlineData("CHK01", "", "請輸入名稱。")>
    Public Sub InputChecksKeepTheFormInAdd(ByVal parCode As String, ByVal parText As String, ByVal parMessage As String)
        ' Either missing field keeps add mode and stores nothing.
        Dim objPage As WebForm = AddRow(OpenPage(), parCode, parText)
        Assert.Equal({parMessage}, objPage.Alerts)
        Assert.True(objPage.IsEnabled("BtnSave"))
        Assert.Equal(0L, TestDb.Exec("SELECT COUNT(*) FROM basPhrase"))
    End Sub

    <Fact>
    Public Sub BackButtonOnlyWithShowBtnReturnsToChoosePhrase()
        Assert.DoesNotContain("BtnBackChoosePhrase", OpenPage().Html)
        ' The back button is rendered only with ShowBtn=y in the query.
        Dim objPage As WebForm = OpenPage("?ShowBtn=y").Click("BtnBackChoosePhrase")
        Assert.EndsWith("/FrmChoosePhrase.aspx", objPage.Location)
    End Sub

    <Fact>
    Public Sub FirstLoadAddsTheDepartmentColumn()
        ' With depCode dropped, the first page load adds the column back, and the save fills it
        ' with the user's department A01.
        TestDb.Exec("ALTER TABLE basPhrase DROP COLUMN depCode")
        AddRow(OpenPage(), "COL01", "補欄位")
        Assert.Equal("A01", CStr(TestDb.Exec("SELECT depCode FROM basPhrase WHERE phaCode = 'COL01'")))
    End Sub
End Class
