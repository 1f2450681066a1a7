Imports System.Net

''' <summary>FrmAccCode.aspx: the outlay codes that each department and plan of the session year may charge.</summary>
Public Class FrmAccCodeTests
    ''' <summary>
    ''' MenuID 1 opens the page over every department. OwnDep's MenuID 2 is checked at the end,
    ''' where it lists only department A01's pair. A missing or unknown MenuID gets the permission
    ''' alert.
    ''' </summary>
    Private Const AllDeps As String = "FrmAccCode.aspx?MenuID=1"
    Private Const OwnDep As String = "FrmAccCode.aspx?MenuID=2"

    ' A department (pre & "D"), plans and the outlay codes pre1..pre3 of year 115, and no account
    ' codes in year 115, so that the test's pairs are the grid's only rows.
    Private Shared Sub MakeCodes(ByVal parPre As String, ParamArray parPlans() As String)
        ' The import test needs year 115 empty before it clicks BtnImport, and this delete gives
        ' it that. Every test therefore starts with no pairs in the session year at all.
        TestDb.Exec("Delete From actAccCode Where accCodeVer = 115")
        ' Insert Or Replace lets a rerun, or a second call with another prefix, reuse the same
        ' keys instead of failing on them. Departments are never deleted here, so
        ' SearchFiltersByDepartmentAndPlan keeps XTD after its second MakeCodes call.
        TestDb.Exec("Insert Or Replace Into codDepartName (dptCode, dptName) Values (@p0, @p1)", parPre & "D", parPre & "部門")
        For Each strPlan As String In parPlans
            TestDb.Exec("Insert Or Replace Into codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) Values (115, @p0, @p1, 1)", strPlan, strPlan & "計畫")
        Next
        For intI As Integer = 1 To 3
            ' The codes are pre & 1..3, for example XN1, XN2 and XN3. No code is a prefix of
            ' another, so Tick's StartsWith match picks exactly one row per code.
            TestDb.Exec("Insert Or Replace Into codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) Values (115, @p0, @p1, 1)", parPre & intI, "用途" & intI)
        Next
    End Sub

    ' The saved rows of a pair in year 115: "code/stop flag/stop date", in code order.
    Private Shared Function Saved(ByVal parDep As String, ByVal parPlan As String) As String
        ' group_concat joins the ordered rows with single spaces, as in "-/0/ XN1/0/ XN3/1/"
        ' followed by today's date. A null stop flag or date shows as nothing between the slashes.
        ' With no rows the trailing & "" turns the result into an empty string, which the delete
        ' and cancel tests compare against.
        Return TestDb.Exec("Select group_concat(c, ' ') From (Select accOutlayCode || '/' || ifnull(accStopFlag, '') || '/' || ifnull(accStopDate, '') As c " &
                           "From actAccCode Where accCodeVer = 115 And accDepCode = @p0 And accPlanCode = @p1 Order By 1)", parDep, parPlan) & ""
    End Function

    ' The name shown in each row of DGSelect or DGUnSelect, with the name of the row's checkbox.
    Private Shared Function Listed(ByVal parPage As WebForm, ByVal parGrid As String) As Dictionary(Of String, String)
        ' This cuts out the inner HTML of the table whose id is parGrid. When the grid is not
        ' rendered the match fails and its group is an empty string, so Listed returns an empty
        ' dictionary. The select-all and remove-all asserts rely on that.
        Dim strTable As String = Regex.Match(parPage.Html, "<table[^>]*id=""" & parGrid & """[^>]*>(.*?)</table>", RegexOptions.Singleline).Groups(1).Value
        ' Each match is a self-closing input followed directly by a text cell. The decoded cell
        ' text becomes the key and the input's name becomes the value, so Tick can tick a box by
        ' its shown text. Two rows with the same text would make ToDictionary throw.
        Return Regex.Matches(strTable, "name=""([^""]+)""[^>]*/>\s*</td><td>([^<]*)</td>") _
            .ToDictionary(Function(m) WebUtility.HtmlDecode(m.Groups(2).Value), Function(m) m.Groups(1).Value)
    End Function

    Private Shared Function Names(ByVal parPage As WebForm, ByVal parGrid As String, ByVal parPre As String) As String
        ' Only rows of this test's prefix, plus the two fixed entries 全部 and 無用途別, are kept, so
        ' codes that other tests left in codOutlayCode do not disturb the asserts. The text is
        ' kept exactly as rendered, with or without a space between code and name.
        Return String.Join(",", Listed(parPage, parGrid).Keys.Where(Function(k) k.StartsWith(parPre) OrElse k = "全部" OrElse k = "無用途別"))
    End Function

    ' Ticks the rows whose shown name begins with one of the codes (or is one of the names).
    Private Shared Function Tick(ByVal parPage As WebForm, ByVal parGrid As String, ParamArray parCodes() As String) As WebForm
        For Each kv In Listed(parPage, parGrid)
            ' Prefix matching lets XN2 tick either "XN2 用途2" or "XN2用途2". Only the box's Checks
            ' entry is set here; the lists change when the caller clicks a button.
            If parCodes.Any(Function(c) kv.Key.StartsWith(c)) Then parPage.Checks(kv.Value) = True
        Next
        Return parPage
    End Function

    ' Picks department and plan as a browser does: each list posts back when it changes.
    Private Shared Function Pick(ByVal parPage As WebForm, ByVal parDep As String, ByVal parPlan As String) As WebForm
        parPage.Fields("DDLDep") = parDep
        parPage.PostBack("DDLDep")
        ' The plan option's value carries the year as year:code, matching the option keys asserted
        ' in BrowseShowsThePairsCodesAndPages.
        parPage.Fields("DDLPlan") = "115:" & parPlan
        Return parPage.PostBack("DDLPlan")
    End Function

    Private Shared Function AddPair(ByVal parPage As WebForm, ByVal parDep As String, ByVal parPlan As String, ParamArray parCodes() As String) As WebForm
        ' The steps run in order: add mode, then department and plan, then the ticked unselected
        ' codes move to DGSelect through BtnSelect, then BtnSave. The pair saved last becomes the
        ' marked row, which DeleteRemovesThePairsRows relies on.
        Pick(parPage.Click("BtnAdd"), parDep, parPlan)
        Return Tick(parPage, "DGUnSelect", parCodes).Click("BtnSelect").Click("BtnSave")
    End Function

    Private Shared Function Pairs(ByVal parPage As WebForm) As List(Of String)
        ' Each grid row becomes "V" for the marked row or nothing, followed by columns 3 to 5
        ' joined by slashes, for example VXVD/115/XV00.
        Return parPage.Rows().Select(Function(r) If(r(0) = "V", "V", "") & r(3) & "/" & r(4) & "/" & r(5)).ToList()
    End Function

    <Fact>
    Public Sub BrowseShowsThePairsCodesAndPages()
        ' Eleven plans, XV00 to XV10, give eleven pairs. That is one more than the ten rows on
        ' page 1, so page 2 shows only XV10.
        Dim lstPlans = Enumerable.Range(0, 11).Select(Function(i) "XV" & i.ToString("00")).ToArray()
        MakeCodes("XV", lstPlans)
        ' The first pair takes both fixed entries and XV1, and every other pair takes only XV2.
        ' Selecting a different row therefore visibly swaps the contents of the two lists.
        Dim objPage As WebForm = AddPair(New WebForm().Open(AllDeps), "XVD", "XV00", "全部", "無用途別", "XV1")
        For Each strPlan In lstPlans.Skip(1)
            AddPair(objPage, "XVD", strPlan, "XV2")
        Next

        objPage = New WebForm().Open(AllDeps)
        Assert.Equal(10, objPage.Rows().Count)
        Assert.Equal("VXVD/115/XV00", Pairs(objPage)(0))
        ' While a row is marked, each list holds just that row's department or plan, so Options
        ' returns a single item.
        Assert.Equal({New KeyValuePair(Of String, String)("XVD", "XV部門")}, objPage.Options("DDLDep"))
        Assert.Equal({New KeyValuePair(Of String, String)("115:XV00", "XV00 XV00計畫")}, objPage.Options("DDLPlan"))
        ' In this view DGSelect shows code and name joined without a space, while DGUnSelect shows
        ' them with one. The asserts pin both forms exactly.
        Assert.Equal("全部,無用途別,XV1用途1", Names(objPage, "DGSelect", "XV"))
        Assert.Equal("XV2 用途2,XV3 用途3", Names(objPage, "DGUnSelect", "XV"))

        objPage.SelectRow("XV01")
        Assert.Equal("VXVD/115/XV01", Pairs(objPage)(1))
        Assert.Equal("115:XV01", objPage.Options("DDLPlan").Single().Key)
        Assert.Equal("XV2用途2", Names(objPage, "DGSelect", "XV"))
        ' The fixed entries and XV1 return to DGUnSelect because they belong only to XV00's pair.
        Assert.Equal("全部,無用途別,XV1 用途1,XV3 用途3", Names(objPage, "DGUnSelect", "XV"))

        objPage.GoToPage(2)
        Assert.Equal({"VXVD/115/XV10"}, Pairs(objPage))
        Assert.Equal("115:XV10", objPage.Options("DDLPlan").Single().Key)
    End Sub

    <Fact>
    Public Sub AddMovesCodesBetweenTheListsAndSavesOneRowEach()
        MakeCodes("XN", "XNP")
        ' This year-114 row for the same pair must stay out of the grid. The assert after saving
        ' shows only the year-115 pair.
        TestDb.Exec("Insert Or Replace Into actAccCode (accCodeVer, accDepCode, accPlanCode, accOutlayCode) Values (114, 'XND', 'XNP', '')")
        ' Saving straight after Add, with no plan chosen, is refused with the plan alert.
        Dim objPage As WebForm = New WebForm().Open(AllDeps).Click("BtnAdd").Click("BtnSave")
        Assert.Equal({"請選擇計畫。"}, objPage.Alerts)

        Pick(objPage, "XND", "XNP")
        Tick(objPage, "DGUnSelect", "XN1", "XN2", "XN3").Click("BtnSelect")
        Assert.Equal("XN1 用途1,XN2 用途2,XN3 用途3", Names(objPage, "DGSelect", "XN"))
        Assert.Equal("全部,無用途別", Names(objPage, "DGUnSelect", "XN"))
        Tick(objPage, "DGSelect", "XN2").Click("BtnRemove")
        Assert.Equal("XN1 用途1,XN3 用途3", Names(objPage, "DGSelect", "XN"))
        Assert.Equal("全部,無用途別,XN2 用途2", Names(objPage, "DGUnSelect", "XN"))
        ' Select-all empties DGUnSelect, and remove-all below empties DGSelect. Listed then finds
        ' no checkbox rows in the emptied grid.
        objPage.Click("BtnSelectAll")
        Assert.Empty(Listed(objPage, "DGUnSelect"))
        Assert.Equal("全部,無用途別,XN1 用途1,XN2 用途2,XN3 用途3", Names(objPage, "DGSelect", "XN"))
        objPage.Click("BtnRemoveall")
        Assert.Empty(Listed(objPage, "DGSelect"))
        Assert.Equal("全部,無用途別,XN1 用途1,XN2 用途2,XN3 用途3", Names(objPage, "DGUnSelect", "XN"))

        Tick(objPage, "DGUnSelect", "XN1", "XN3", "無用途別").Click("BtnSelect")
        ' 無用途別 is stored with outlay code "-", which sorts before XN1. XN3 is still ticked in
        ' DGSelect when BtnSave is clicked, so it is stored with stop flag 1 and today's date. The
        ' others get flag 0 and no date.
        Tick(objPage, "DGSelect", "XN3").Click("BtnSave")
        Assert.Empty(objPage.Alerts)
        Assert.Equal("-/0/ XN1/0/ XN3/1/" & Date.Today.ToString("yyyy/MM/dd"), Saved("XND", "XNP"))
        Assert.Equal({"VXND/115/XNP"}, Pairs(objPage)) ' the session year's pairs only, as before saving
        ' A successful save leaves edit mode, so BtnSave is disabled again.
        Assert.False(objPage.IsEnabled("BtnSave"))
    End Sub

    <Fact>
    Public Sub EditReplacesThePairsCodes()
        MakeCodes("XE", "XEP")
        Dim objPage As WebForm = AddPair(New WebForm().Open(AllDeps), "XED", "XEP", "XE1", "XE2")

        ' Edit starts from the marked pair, the one AddPair just saved, and Pick chooses that same
        ' pair again.
        Pick(objPage.Click("BtnEdit"), "XED", "XEP")
        Tick(objPage, "DGSelect", "XE1").Click("BtnRemove")
        Tick(objPage, "DGUnSelect", "XE3").Click("BtnSelect").Click("BtnSave")
        Assert.Empty(objPage.Alerts)
        ' XE1 is gone and XE3 is present, so saving rewrites the pair's rows rather than adding to
        ' them.
        Assert.Equal("XE2/0/ XE3/0/", Saved("XED", "XEP"))
        Assert.Equal("XE2用途2,XE3用途3", Names(objPage, "DGSelect", "XE"))
        Assert.Equal({"VXED/115/XEP"}, Pairs(objPage))
    End Sub

    <Fact>
    Public Sub FailedEditKeepsTheOldRows()
        MakeCodes("XR", "XRP", "XRQ")
        Dim objPage As WebForm = AddPair(New WebForm().Open(AllDeps), "XRD", "XRP", "XR1")
        AddPair(objPage, "XRD", "XRQ", "XR1", "XR2")

        ' Moving XRP's codes onto XRQ, which already holds XR1, fails after XRP's rows are deleted.
        objPage.SelectRow("XRP")
        ' Saving XRP's codes under XRQ collides with XRQ's existing XR1 row and raises exactly one
        ' alert.
        Pick(objPage.Click("BtnEdit"), "XRD", "XRQ").Click("BtnSave")
        Assert.Single(objPage.Alerts)
        ' XRP still holding XR1 shows that the delete made before the failure was undone. XRQ is
        ' untouched, and BtnSave stays enabled so the edit can be changed and saved again.
        Assert.Equal("XR1/0/", Saved("XRD", "XRP"))
        Assert.Equal("XR1/0/ XR2/0/", Saved("XRD", "XRQ"))
        Assert.True(objPage.IsEnabled("BtnSave"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesThePairsRows()
        MakeCodes("XD", "XDP", "XDQ")
        Dim objPage As WebForm = AddPair(New WebForm().Open(AllDeps), "XDD", "XDP", "XD1")
        ' AddPair leaves XDQ as the marked row, so BtnDelete removes all of XDQ's rows and the
        ' grid falls back to XDP.
        AddPair(objPage, "XDD", "XDQ", "XD1", "XD2").Click("BtnDelete")
        Assert.Equal("", Saved("XDD", "XDQ"))
        Assert.Equal("XD1/0/", Saved("XDD", "XDP"))
        Assert.Equal({"VXDD/115/XDP"}, Pairs(objPage))
    End Sub

    <Fact>
    Public Sub CancelLeavesAddAndSearch()
        MakeCodes("XC", "XCP", "XCQ")
        Dim objPage As WebForm = AddPair(New WebForm().Open(AllDeps), "XCD", "XCP", "XC1")
        Pick(objPage.Click("BtnAdd"), "XCD", "XCQ")
        ' Cancel drops the moved XC2 before anything is written.
        Tick(objPage, "DGUnSelect", "XC2").Click("BtnSelect").Click("BtnCancel")
        Assert.Equal("", Saved("XCD", "XCQ"))
        Assert.True(objPage.IsEnabled("BtnAdd"))
        Assert.False(objPage.IsEnabled("BtnSave"))
        ' After cancel, the lists show the marked XCP pair again.
        Assert.Equal("XC1用途1", Names(objPage, "DGSelect", "XC"))

        ' Search followed by Cancel must return the button caption to 查詢 and leave the grid as it
        ' was.
        objPage.Click("BtnSearch").Click("BtnCancel")
        Assert.Contains("value=""查詢""", objPage.Html)
        Assert.Equal({"VXCD/115/XCP"}, Pairs(objPage))
    End Sub

    <Fact>
    Public Sub SearchFiltersByDepartmentAndPlan()
        MakeCodes("XT", "XTP")
        ' The second call clears year 115 again but keeps department XTD from the first call, so
        ' XTD can be paired with plan XSP.
        MakeCodes("XS", "XSP", "XSQ")
        Dim objPage As WebForm = AddPair(New WebForm().Open(AllDeps), "XSD", "XSP", "XS1")
        AddPair(objPage, "XSD", "XSQ", "XS1")
        AddPair(objPage, "XTD", "XSP", "XS2")

        ' The first BtnSearch opens search mode, and the second runs the search with the field set
        ' in between.
        objPage.Click("BtnSearch")
        objPage.Fields("DDLDep") = "XTD"
        objPage.Click("BtnSearch")
        Assert.Equal({"VXTD/115/XSP"}, Pairs(objPage))

        ' Paging and delete keep the plan filter; XZD/XSQ would come last without it.
        For intI As Integer = 0 To 10
            ' These departments, XU00 to XU10, are written straight into the table. Together with
            ' XSD and XTD they make thirteen XSP pairs.
            TestDb.Exec("Insert Into actAccCode (accCodeVer, accDepCode, accPlanCode, accOutlayCode) Values (115, @p0, 'XSP', '')", "XU" & intI.ToString("00"))
        Next
        TestDb.Exec("Insert Into actAccCode (accCodeVer, accDepCode, accPlanCode, accOutlayCode) Values (115, 'XZD', 'XSQ', '')")
        ' The expected rows below span several departments, so once search mode is reopened only
        ' the plan filter is in force.
        objPage.Click("BtnSearch")
        objPage.Fields("DDLPlan") = "115:XSP"
        objPage.Click("BtnSearch")
        Assert.Equal({"VXSD/115/XSP", "XTD/115/XSP", "XU00/115/XSP"}, Pairs(objPage).Take(3))
        ' Thirteen rows at ten per page leave XU08, XU09 and XU10 on page 2, with the first of
        ' them marked.
        objPage.GoToPage(2)
        Assert.Equal({"VXU08/115/XSP", "XU09/115/XSP", "XU10/115/XSP"}, Pairs(objPage))
        ' Deleting the marked XU08 keeps the filtered page-2 view, which now holds XU09 and XU10.
        objPage.Click("BtnDelete")
        Assert.Equal({"VXU09/115/XSP", "XU10/115/XSP"}, Pairs(objPage))
    End Sub

    <Fact>
    Public Sub ImportCopiesLastYearOnce()
        MakeCodes("XI", "XIP")
        TestDb.Exec("Delete From actAccCode Where accCodeVer = 114")
        ' The single year-114 row has stop flag 0, and the imported copy keeps that flag.
        TestDb.Exec("Insert Into actAccCode (accCodeVer, accDepCode, accPlanCode, accOutlayCode, accStopFlag) Values (114, 'XID', 'XIP', 'XI1', '0')")

        Dim objPage As WebForm = New WebForm().Open(AllDeps).Click("BtnImport")
        Assert.Equal({"匯入完成。"}, objPage.Alerts)
        Assert.Equal("XI1/0/", Saved("XID", "XIP"))
        Assert.Equal({"VXID/115/XIP"}, Pairs(objPage))

        ' Year 115 now has data, so a second import is refused.
        objPage.Click("BtnImport")
        Assert.Equal({"本年度資料已存在，無法將上年度資料轉入今年度。如要匯入資料，請將本年度資料刪除。"}, objPage.Alerts)
    End Sub

    <Fact>
    Public Sub OtherModeListsOnlyTheUsersDepartment()
        MakeCodes("XM", "XMP")
        ' Insert Or Ignore leaves any existing A01 row as it is.
        TestDb.Exec("Insert Or Ignore Into codDepartName (dptCode, dptName) Values ('A01', 'A01')")
        AddPair(New WebForm().Open(AllDeps), "XMD", "XMP", "XM1")
        ' In OwnDep mode the pair is saved under A01 rather than XMD.
        Dim objPage As WebForm = AddPair(New WebForm().Open(OwnDep), "A01", "XMP", "XM2")
        Assert.Equal("XM2/0/", Saved("A01", "XMP"))
        Assert.Equal({"VA01/115/XMP"}, Pairs(objPage))

        ' Each fresh page lists according to its mode: only A01's pair under OwnDep, and both
        ' pairs under AllDeps.
        Assert.Equal({"VA01/115/XMP"}, Pairs(New WebForm().Open(OwnDep)))
        Assert.Equal({"VA01/115/XMP", "XMD/115/XMP"}, Pairs(New WebForm().Open(AllDeps)))
        ' No MenuID and an unknown MenuID both get the permission alert.
        Assert.Equal({"您沒有權限進入此單元。"}, New WebForm().Open("FrmAccCode.aspx").Alerts)
        Assert.Equal({"您沒有權限進入此單元。"}, New WebForm().Open("FrmAccCode.aspx?MenuID=99").Alerts)
    End Sub
End Class
