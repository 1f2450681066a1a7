' Maintains a plan-code table through one ASP.NET page: a paged grid lists the codes for the
' session's default year, and a detail form shows the selected row. Every request first resolves
' the menu entry from the MenuID query string and may switch the table name. Button handlers then
' set a work status in ViewState, and PreRender uses that status to decide whether to refill the
' form from the grid. Add and edit write through a transaction and then recompute each code's end
' level and child count, while delete first checks the budget and voucher tables for use. Data is
' reloaded through LoadDataSet, which only sets BindFlag, so the grid is bound once, late in the
' request, in PreRender.
Imports ToolsFun
Imports ToolsFun.WebDateFun
Imports system.Threading
Imports ToolsFun.WebMsgFun
Imports ToolsFun.MsAppLogFun
Imports ToolsFun.MsNoFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDDListFun

Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Imports DB
Imports DB.Base.BIZ


Partial Class FrmPlanCode
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the rows last loaded by LoadDataSet; it is rebuilt on every request that loads data
    ''' and is not kept between postbacks.
    ''' </summary>
    Dim objMasterDT As New DataTable
    ''' <summary>
    ''' Set by LoadDataSet so that Page_PreRender binds DataGrid1 once, after every event handler of
    ''' the request has run, and then resets it.
    ''' </summary>
    Dim BindFlag As Boolean = False
    ''' <summary>
    ''' Lives only for one request: BtnSave_Click sets it after a successful insert, and
    ''' Page_PreRender reads and clears it in that same request to jump to the new row.
    ''' </summary>
    Dim strAddID As String               '新增的計畫代碼
    Dim strModFlag As String
    ''' <summary>
    ''' Read from Session("Default_Year") on every load and passed as the year to each LoadDataSet
    ''' and to the import.
    ''' </summary>
    Dim intDefYear As Integer
    '參數設定
    Dim strDefTableName As String = "codPlanCode"

    ''' <summary>
    ''' Runs before every event handler, so the access check and the table name override below apply
    ''' to all later SQL built from strDefTableName.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '按鈕顯示於前端試圖
        BtnExit.Visible = False
        BtnPrint.Visible = False
        Dim strMenuID As String
        ' Converted implicitly from the session value; if the session key is missing, the year
        ' becomes 0.
        intDefYear = Session("Default_Year")

        '======================================================================
        strMenuID = Request.QueryString("MenuID")
        ' A request without MenuID is refused and ended before any page logic runs.
        If strMenuID <> Nothing Then
            Dim sl As SortedList
            sl = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(strMenuID, Nothing)

            ' The menu lookup counts as failed when PK_MnuNo is empty or missing; Response.End
            ' stops the request so no handler runs.
            If sl.Item("PK_MnuNo") & "" = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                ' mnuMode is read as "&"-separated key=value pairs, for example
                ' "mod=1&TableName=codPlanCode2"; keys are compared case-insensitively and unknown
                ' keys are ignored.
                Dim sMode As String() = Split(sl.Item("mnuMode") & "", "&")
                '取Mode
                Dim i As Integer
                For i = 0 To UBound(sMode)
                    If LCase(Split(sMode(i), "=")(0)) = "mod" Then
                        strModFlag = Split(sMode(i), "=")(1)
                    ElseIf LCase(Split(sMode(i), "=")(0)) = LCase("TableName") Then
                        ' Replaces the default table, so every SELECT, INSERT, UPDATE and DELETE
                        ' on this page targets the table named by the menu entry.
                        strDefTableName = Split(sMode(i), "=")(1)
                    End If
                Next

            End If
        Else
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        '=====================================================================
        If Page.IsPostBack = False Then

            ' On the first visit the filter is empty, because the strFindID and strFindName
            ' ViewState keys are not set yet.
            LoadDataSet(intDefYear, Nothing, Nothing, 1, Nothing, GetFindSql())
            BtnSaveStatus()
            ' Deletion needs two browser confirmations; cancelling either one returns false, and
            ' the click does not post back.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")

            LoadDDlPlanCateData()

        End If


    End Sub

    '載入計畫科目列表
    Private Sub LoadDDlPlanCateData()
        Dim strCommand As String = " Select  plnCateCode, plnCateName, plnLevel " & _
                                    " From codPlanCategory "
        Dim objDT As DataTable = GetDbTable(strCommand)

        ' The category list bound to the dropdown comes from codPlanCategory.GetSelectData; the
        ' table read just above is replaced by it.
        objDT = DB.BaseSql.DAT.codPlanCategory.GetSelectData()
        SetItems(DDLPlanCateName, objDT, "......")
    End Sub

    '取得符合條件的DataTable => objMasterDT
    '該TABLE含有"Exist欄位可知道那些資料存在於分攤檔,刪除時如檢查有存在則警告不可刪除
    Private Sub LoadDataSet(Optional ByVal parYear As String = Nothing, Optional ByVal parID As String = Nothing, Optional ByVal parName As String = Nothing, Optional ByVal parLevel As Integer = 1, Optional ByVal parDate As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)

        ' Loads the rows for the year, with the search fragment from GetFindSql passed as extra
        ' WHERE text and the configured table name passed last.
        objMasterDT = DB.BasicData.DAT.BasicDataDT.GetPlanDT("", parYear, parID, parName, parLevel, parDate, Nothing, False, parWhereTxt, parOrderTxt, Nothing, strDefTableName)
        DataGrid1.DataSource = objMasterDT
        ' Binding is deferred: PreRender calls DataBind, so a handler that changes
        ' CurrentPageIndex after this call still gets the right page.
        BindFlag = True

    End Sub

    '由查詢條件組出篩選字串
    Private Function GetFindSql() As String
        ' Both criteria live in ViewState and are set only when a search is started, so the filter
        ' survives paging, saving and deleting until the next search replaces it.
        Dim strID As String = Me.ViewState("strFindID")
        Dim strName As String = Me.ViewState("strFindName")
        Dim strFind As String = ""
        If strID <> "" Then
            ' The code must match exactly; single quotes are doubled, so O'K becomes ' And
            ' plnPlanCode= ''O''''K''' as the literal 'O''K'.
            strFind = " And plnPlanCode= '" & Replace(strID, "'", "''") & "'"
        End If
        If strName <> "" Then
            ' The name matches as a prefix: "Road" gives " And plnPlanName like 'Road%'". With
            ' both criteria empty, the function returns an empty string and no filter applies.
            strFind += " And plnPlanName like '" & Replace(strName, "'", "''") & "%'"
        End If
        Return strFind
    End Function

    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
        With parRow

            TBYear.Text = parRow("codCodeVer")
            ' Appending "" turns a DBNull column into an empty string before it is assigned to the
            ' text box.
            TBID.Text = parRow("plnPlanCode") & ""
            TBNo.Text = parRow("plnAliasNo") & ""
            TBAliasName.Text = parRow("plnAliasName") & ""
           
            TBName.Text = parRow("plnPlanName") & ""
            TBLevel.Text = parRow("plnLevel") & ""
            TBEndLevel.Text = parRow("plnLevelEnd") & ""
            TBCheckNo.Text = parRow("plnCheckNo") & ""
            TBAliasNo1.Text = parRow("plnAliasNo1") & ""
            TBAliasNo2.Text = parRow("plnAliasNo2") & ""
            ' Each dropdown is positioned by looking up the trimmed stored value with FindIdx, so
            ' padded values in char columns still match their items.
            DDLAccKind.SelectedIndex = FindIdx(DDLAccKind.Items, Trim(parRow("plnAccKind") & ""))
            DDLDebit.SelectedIndex = FindIdx(DDLDebit.Items, Trim(parRow("plnCodeSide") & ""))
            DDLFinalLevel.SelectedIndex = FindIdx(DDLFinalLevel.Items, Trim(parRow("plnCodeFinal") & ""))
            DDLPlanKind.SelectedIndex = FindIdx(DDLPlanKind.Items, Trim(parRow("plnCodeKind") & ""))
            DDLPlanType.SelectedIndex = FindIdx(DDLPlanType.Items, Trim(parRow("plnCodeType") & ""))
            DDLAbatedKind.SelectedIndex = FindIdx(DDLAbatedKind.Items, Trim(parRow("plnAbatedKind") & ""))
            DDLAbateKind.SelectedIndex = FindIdx(DDLAbateKind.Items, Trim(parRow("plnAbateKind") & ""))
            DDLPlanCateName.SelectedIndex = FindIdx(DDLPlanCateName.Items, Trim(parRow("plnCategory") & ""))
            DDLStop.SelectedIndex = FindIdx(DDLStop.Items, Trim(parRow("plnStopFlag") & ""))
            ' Stored dates are converted with WDateToCDate for display; CheckAllInputData and the
            ' save methods convert them back with StrToDate.
            TBStopDate.Text = BaseBiz.WDateToCDate(parRow("plnStopDate") & "")
            TBCreateDate.Text = BaseBiz.WDateToCDate(parRow("plnCreateDate") & "")

        End With
    End Sub

    '取得目前選定資料由DataRow => HeadData
    Private Sub GetCurrentData(ByVal parYear As String, ByVal parID As String, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        ' With no year given, the working year from GetWorkCYear is used.
        If parYear = Nothing Then
            parYear = GetWorkCYear()
        End If
        Dim objTable As New DataTable

        ' Fetches the selected code within the current search filter, and the form is refilled
        ' only when a row comes back; if none does, the form keeps whatever it showed.
        objTable = DB.BasicData.DAT.BasicDataDT.GetPlanDT("", parYear, parID, Nothing, 1, Nothing, Nothing, False, GetFindSql(), Nothing, Nothing, strDefTableName)    'False代表只取一筆
        With objTable
            If .Rows.Count > 0 Then
                ShowGridSelectData(objTable.Rows(0))
            End If
            .Dispose()
        End With
    End Sub

    '移動到要更新的目前資料
    Private Sub MoveToCurrentData(ByVal parYear As String, ByVal parID As String, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        If parYear = Nothing Then
            parYear = GetWorkCYear()
        End If
        Dim objTable As New DataTable
        Dim i As Integer

        '取得資料
        objTable = DB.BasicData.DAT.BasicDataDT.GetPlanDT("", parYear, Nothing, Nothing, 1, Nothing, Nothing, False, parWhereTxt, parOrderTxt, Nothing, strDefTableName)    'False代表只取一筆
        ' The whole filtered list is loaded instead of a single row, because the row's position in
        ' the list is needed to find its page.
        With objTable
            If .Rows.Count > 0 Then
                For i = 0 To .Rows.Count - 1
                    ' A row matches only when both the version year and the plan code are equal to
                    ' the requested ones.
                    If .Rows(i)("codCodeVer") = parYear And .Rows(i)("plnPlanCode") = parID Then
                        ShowGridSelectData(objTable.Rows(i))
                        DataGrid1.DataSource = objTable
                        ' The list position is split into page and row: with PageSize 10, position
                        ' 23 gives page 23 \ 10 = 2 and selected row 23 Mod 10 = 3.
                        DataGrid1.SelectedIndex = (i Mod DataGrid1.PageSize)
                        DataGrid1.CurrentPageIndex = (i \ DataGrid1.PageSize)
                        DataGrid1.DataBind()
                        Exit For
                    Else
                        ' The not-found message appears only after the last row has been checked;
                        ' an empty table shows no message.
                        If i = .Rows.Count - 1 Then
                            WebMsgFun.Show("找不到該筆資料。")
                        End If
                    End If
                Next
            End If
            .Dispose()
        End With

    End Sub

    ''' <summary>
    ''' Runs after every handler, so it sees the final work status and the final grid page for the
    ''' request.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender

        ' Binds once per request, and only when LoadDataSet ran during it.
        If BindFlag = True Then
            DataGrid1.DataBind()
            BindFlag = False
        End If
        ' Any status other than add, edit or search (including cancel, save, Delete, Print and
        ' empty) counts as browsing, and in browsing the form is refilled from the selected grid
        ' row.
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then

            ' Clamps the selection into the rows of the current page: after a delete leaves 4
            ' rows, a selection of 7 becomes 3, and -1 becomes 0.
            If DataGrid1.Items.Count > 0 Then
                '決定DataGrid1.SelectedIndex 
                If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                    DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
                ElseIf DataGrid1.SelectedIndex < 0 Then
                    DataGrid1.SelectedIndex = 0
                End If
                '取得Detail資料
                If strAddID <> Nothing Then     '新增時才會進來
                    ' Only right after a successful add: the grid moves to the page that holds the
                    ' new code, and the form shows that code.
                    MoveToCurrentData(Session("Default_Year"), strAddID, GetFindSql())
                    strAddID = Nothing
                Else
                    ' Cell 2 of a grid row holds the plan code, and the form is reloaded from the
                    ' database for that code.
                    GetCurrentData(Session("Default_Year"), DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text)      '更新目前資料
                End If
                '標示目前資料列
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"

            Else
                ' An empty grid leaves nothing to show, so the form is reset to defaults.
                TxtClear()
            End If
        Else
            ' While adding, editing or searching, the form is not refilled, so the user's typing
            ' survives the postback; only the row marker is kept in range.
            If DataGrid1.Items.Count > 0 Then
                '決定DataGrid1.SelectedIndex 
                If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                    DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
                ElseIf DataGrid1.SelectedIndex < 0 Then
                    DataGrid1.SelectedIndex = 0
                End If
                '標示目前資料列
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            End If
        End If


    End Sub
    ''' <summary>
    ''' Saves the page and row so that DataGrid1_SelectedIndexChanged can restore the row if the
    ''' user clicks another row while a form is open.
    ''' </summary>
    Private Sub GetCurrentIndex()
        Me.ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        Me.ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub

    ''' <summary>
    ''' Fires on postback when the quick-jump box was changed; a typed code moves the grid and the
    ''' form to that code within the current filter.
    ''' </summary>
    Private Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        If TBSearchSql.Text <> "" Then
            MoveToCurrentData(Session("Default_Year"), TBSearchSql.Text, GetFindSql())
        End If
        ' The box is refilled with its prompt text, so the next code typed raises TextChanged
        ' again.
        TBSearchSql.Text = "請輸入計畫代碼"
    End Sub

    '新增、修改時的欄位狀態(有些欄位是不允許更改)、自動設定之欄位填入預設值
    Private Sub BtnAddStatus()

        ' Only Save and Cancel remain usable while a form is open, so paging, searching and
        ' deleting cannot run against unsaved input.
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Enabled = False

        ' TBEndLevel is the only field left disabled, because plnLevelEnd is never written from
        ' the form and is recomputed by UpdateLevelEnd after each save.
        TBYear.Enabled = True
        TBNo.Enabled = True
        TBID.Enabled = True
        TBAliasName.Enabled = True
        TBLevel.Enabled = True
        TBName.Enabled = True
        DDLDebit.Enabled = True
        DDLAccKind.Enabled = True
        DDLPlanKind.Enabled = True
        DDLPlanType.Enabled = True
        DDLFinalLevel.Enabled = True
        TBCheckNo.Enabled = True
        TBCreateDate.Enabled = True
        DDLStop.Enabled = True
        TBStopDate.Enabled = True
        TBAliasNo1.Enabled = True
        TBAliasNo2.Enabled = True
        DDLAbatedKind.Enabled = True
        DDLAbateKind.Enabled = True
        DDLPlanCateName.Enabled = True

        ' Records the current row before editing starts, so clicks on other rows can be undone.
        GetCurrentIndex()
    End Sub

    Private Sub BtnSaveStatus()

        ' Browse mode: actions enabled, every input field read-only.
        BtnAdd.Enabled = True
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint.Enabled = True

        TBYear.Enabled = False
        TBNo.Enabled = False
        TBID.Enabled = False

        TBAliasName.Enabled = False
        TBLevel.Enabled = False
        ' Disabled in every mode because its value always comes from the database.
        TBEndLevel.Enabled = False
        TBName.Enabled = False
        DDLDebit.Enabled = False
        DDLAccKind.Enabled = False
        DDLPlanKind.Enabled = False
        DDLPlanType.Enabled = False
        DDLFinalLevel.Enabled = False
        TBCheckNo.Enabled = False
        TBCreateDate.Enabled = False
        DDLStop.Enabled = False
        TBStopDate.Enabled = False
        TBAliasNo1.Enabled = False
        TBAliasNo2.Enabled = False
        DDLAbatedKind.Enabled = False
        DDLAbateKind.Enabled = False
        DDLPlanCateName.Enabled = False

        ' Clears the yellow background that TxtSearchStatus puts on the two search fields.
        TBID.BackColor = System.Drawing.Color.White
        TBName.BackColor = System.Drawing.Color.White

    End Sub
    ''' <summary>
    ''' Resets the form for a new entry or a search; fields not listed here keep their previous
    ''' values.
    ''' </summary>
    Private Sub TxtClear()
        TBLevel.Text = ""
        ' The default creation date is 1 January of the server's current calendar year, passed
        ' through WDateToCDate for display.
        TBCreateDate.Text = BaseBiz.WDateToCDate(Date.Today.Year & "/01/01")
        TBID.Text = ""
        TBName.Text = ""
        TBNo.Text = ""
        TBStopDate.Text = ""
        TBYear.Text = Session("Default_Year")
        DDLStop.SelectedIndex = 0
        TBAliasNo1.Text = ""
        TBAliasNo2.Text = ""
        ' SelectedIndex -1 leaves these dropdowns without a selection, so SelectedValue is empty
        ' and the save methods store NULL for them.
        DDLAbatedKind.SelectedIndex = -1
        DDLAbateKind.SelectedIndex = -1
        DDLPlanCateName.SelectedIndex = -1
    End Sub

    '查詢時的欄位狀態(有些欄位是不允許查詢的、查詢欄位必須清空、查詢欄位顏色...)
    Private Sub TxtSearchStatus()


        ' Cancel and the search button (relabelled "開始") stay enabled, so the user can either run
        ' the search or leave search mode.
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = False
        BtnCancel.Enabled = True
        BtnSearch.Enabled = True
        BtnPrint.Enabled = False
        TxtClear()

        TBCreateDate.Enabled = False
        ' Only the code and the name can be entered, because GetFindSql builds its filter from
        ' these two fields alone.
        TBID.Enabled = True
        TBID.BackColor = Drawing.Color.LightYellow
        TBLevel.Enabled = False
        TBName.Enabled = True
        TBName.BackColor = Drawing.Color.LightYellow

        TBNo.Enabled = False

        TBStopDate.Enabled = False
        TBYear.Enabled = False
        DDLStop.Enabled = False

        TBAliasNo1.Enabled = False
        TBAliasNo2.Enabled = False

        ' Saves the position so that the selection can be restored while searching.
        GetCurrentIndex()
    End Sub

    ''' <summary>
    ''' ASP.NET has already moved the selection when this fires, so during add, edit or search the
    ''' index saved by GetCurrentIndex is put back and the form stays on the row being worked on.
    ''' </summary>
    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DataGrid1.SelectedIndexChanged

        If Me.ViewState("strWorkStatus") = "add" Or Me.ViewState("strWorkStatus") = "edit" Or Me.ViewState("strWorkStatus") = "search" Then
            DataGrid1.SelectedIndex = Me.ViewState("intRecNo")
        End If

    End Sub


    ''' <summary>
    ''' Formats each data row as it is bound; header, footer and pager rows are skipped.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        Dim NewStr As String

        If e.Item.ItemType = ListItemType.AlternatingItem Or _
           e.Item.ItemType = ListItemType.Item Or _
           e.Item.ItemType = ListItemType.SelectedItem Then

            Dim i As Integer
            NewStr = ""
            ' Cell 4 holds the level, and the name gets one full-width space for each level above
            ' 1; level 3 loops for i = 2 and 3 and adds two spaces, while a blank level gives Val
            ' 0 and no indent.
            For i = 2 To Val(e.Item.Cells(4).Text)
                NewStr = NewStr + "　"
            Next
            ' Prefixing the name cell shows the hierarchy in the grid; the underlying data row is
            ' not changed.
            e.Item.Cells(3).Text = NewStr + e.Item.Cells(3).Text

            e.Item.Cells(5).Text = BaseBiz.WDateToCDate(e.Item.Cells(5).Text)
            ' A stop flag of "1" is shown as Y, and any other value, empty included, as N.
            e.Item.Cells(6).Text = IIf(e.Item.Cells(6).Text = "1", "Y", "N")
            e.Item.Cells(7).Text = BaseBiz.WDateToCDate(e.Item.Cells(7).Text)

        End If


    End Sub
    '---------PageChange------------
    ' '換頁處理
    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        ' Paging is ignored while a form is open; otherwise the new page is set before
        ' LoadDataSet, and PreRender binds and selects a row on that page.
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then
            '換頁
            DataGrid1.CurrentPageIndex = e.NewPageIndex
            '設定DataGrid1之SqlSelect和SelectedIndex值
            LoadDataSet(intDefYear, Nothing, Nothing, 1, Nothing, GetFindSql())
        End If

    End Sub

    '  '建立DataGrid1中資料列的處理事件=>含 '換頁動作時會執行
    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        ' The pager row is built as one cell, and this sets its colspan attribute to 9.
        If e.Item.ItemType = ListItemType.Pager Then
            CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 9)
        End If
    End Sub


    '--------------傳票處理 Start-----------

    '更新子目數
    Sub UpdateChildCnt()
        ' Runs over every row of the table, for all years: plnChildCnt becomes the number of rows
        ' of the same version whose code starts with the row's code, minus the row itself. For
        ' codes 01, 0101, 0102 and 010201, 01 gets 3, 0102 gets 1 and the rest get 0, so all
        ' deeper descendants are counted. A NULL version on either side matches any version.
        Dim strSQL As String = " UPDATE " & strDefTableName & "  SET " & vbCrLf & _
                                            "       plnChildCnt=ISNULL((SELECT COUNT(*) FROM " & strDefTableName & "  Z  " & vbCrLf & _
                                            "   WHERE(ISNULL(Z.codCodeVer, " & strDefTableName & ".codCodeVer) = ISNULL(" & strDefTableName & ".codCodeVer, Z.codCodeVer)) " & vbCrLf & _
                                            "       AND  ISNULL(Z.plnPlanCode,'') LIKE ISNULL(" & strDefTableName & ".plnPlanCode,'')+'%'" & vbCrLf & _
                                            "   ),1)-1 "


        ' Runs on its own, outside the transaction that saved the row.
        ToolsFun.MsDbFun.GetDbExec(strSQL)
    End Sub

    ''' <summary>
    ''' Enters add mode; PreRender then leaves the cleared form alone because the status is "add".
    ''' </summary>
    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click

        BtnAddStatus()
        Me.ViewState("strWorkStatus") = "add"
        TxtClear()

    End Sub

    '按下編修紐時...
    Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        ' Editing needs a selected row on the current page, since UpdateEditData takes the old key
        ' from that grid row.
        If DataGrid1.Items.Count > 0 Then
            ' The row must already be selected before the status changes, so the key stays fixed
            ' while editing.
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > (DataGrid1.Items.Count - 1) Then
                WebMsgFun.Show("請點選一筆資料。")
            Else
                Me.ViewState("strWorkStatus") = "edit"
                BtnAddStatus()
            End If
        Else
            WebMsgFun.Show("請點選一筆資料。")
        End If
    End Sub

    '----------取消編修紐時--------
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        ' "cancel" is not an editing status, so PreRender refills the form from the selected row
        ' and discards the user's input.
        Me.ViewState("strWorkStatus") = "cancel"
        LoadDataSet(intDefYear, Nothing, Nothing, 1, Nothing, GetFindSql())
        BtnSaveStatus()
        ' Resets the search button label, because Cancel can also end a search.
        BtnSearch.Text = "查詢"
    End Sub

    '-----------儲存編修資料時----------
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        ' Nothing is written unless CheckAllInputData returns "OK"; any other return is its
        ' message.
        Dim strErrMsg As String
        strErrMsg = CheckAllInputData()
        ' If the status is neither edit nor add, the child count is still refreshed and the grid
        ' reloaded.
        If strErrMsg = "OK" Then
            If Me.ViewState("strWorkStatus") = "edit" Then
                ' "N" means the transaction was rolled back and the error was shown, so the form
                ' stays open for correction.
                If UpdateEditData() = "N" Then Exit Sub
            ElseIf Me.ViewState("strWorkStatus") = "add" Then
                If UpdateAddData() = "N" Then
                    Exit Sub
                Else
                    '儲存新增計畫代碼
                    Me.ViewState("strAddFinish") = Trim(TBID.Text)
                    ' Passed on to PreRender in the same request to move the grid to the new code.
                    strAddID = Trim(TBID.Text)
                End If
            End If

            '更新子目數
            UpdateChildCnt()

            ' Returning to a browse status lets PreRender refill the form from the database.
            Me.ViewState("strWorkStatus") = "save"
            LoadDataSet(intDefYear, Nothing, Nothing, 1, Nothing, GetFindSql())
            BtnSaveStatus()
        Else
            WebMsgFun.Show(strErrMsg)
        End If
    End Sub
    '--------------------------------------------------------------
    '                    按下"刪除"按鈕
    '1.顧客隨時會刪除,警告.
    '2.既有型態不可刪除.
    '--------------------------------------------------------------
    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click

        ' The delete acts on the selected grid row, not on the form fields.
        If DataGrid1.Items.Count > 0 Then
            UpdateDeleteData()
            Me.ViewState("strWorkStatus") = "Delete"
            ' If the only row on a later page is removed, going back one page stops the grid from
            ' landing on an empty page.
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                DataGrid1.CurrentPageIndex -= 1
            End If
            LoadDataSet(intDefYear, Nothing, Nothing, 1, Nothing, GetFindSql())
        Else
            WebMsgFun.Show("無資料可刪除")
        End If


    End Sub

    '-----------------------------------------------------
    '                  按下"離開"按鈕
    '-----------------------------------------------------
    Private Sub BtnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnExit.Click
    End Sub

    '----------------------------------------------------------
    '                  按下"查詢"按鈕
    '---------------------------------------------------------
    Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        ' The button toggles by its label: the first click opens the search form, and the second
        ' runs the search.
        If sender.text = "查詢" Then                 '句出入查詢狀態
            Me.ViewState("strWorkStatus") = "search"
            TxtSearchStatus()
            sender.text = "開始"
        Else                                ' 開始搜尋資料
            ' A new search starts on the first page, and PreRender selects row 0.
            DataGrid1.CurrentPageIndex = 0
            DataGrid1.SelectedIndex = -1
            ' The typed criteria are stored in ViewState, and GetFindSql keeps using them on later
            ' postbacks until the next search.
            Me.ViewState("strFindID") = TBID.Text
            Me.ViewState("strFindName") = TBName.Text
            ' The same filter text is also placed in the TBFindSql hidden field for the browser
            ' side.
            TBFindSql.Value = GetFindSql()

            LoadDataSet(intDefYear, Nothing, Nothing, 1, Nothing, GetFindSql())
            sender.text = "查詢"

            '查詢完要重設欄位狀態
            BtnSaveStatus()
            ' An empty status lets PreRender treat the page as browsing and load the form from the
            ' results.
            Me.ViewState("strWorkStatus") = ""
        End If
    End Sub

    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        ' Only records the status; PreRender treats it as browsing.
        Me.ViewState("strWorkStatus") = "Print"
    End Sub

    '定義CheckAllInputData石錯誤訊息
    Private Function CheckAllInputData()

        ' Checks run in order, and the first failure's message is returned, so only one problem is
        ' reported at a time.
        If Not IsNumeric(TBYear.Text) Then
            Return "請輸入年份。"
        ElseIf Trim(TBID.Text) = "" Then
            Return "請輸入代碼。"
        ElseIf Trim(TBName.Text) = "" Then
            Return "請輸入名稱。"
        ElseIf Not IsNumeric(TBLevel.Text) Then
            Return "級別尚未輸入或是格式錯誤。"
        Else
            ' Empty dates pass, and the save methods store them as NULL; non-empty text must parse
            ' with StrToDate.
            If Trim(TBCreateDate.Text) <> "" Then
                If StrToDate(TBCreateDate.Text) Is Nothing Then
                    Return "建立日期格式錯誤。"
                End If
            End If
            If Trim(TBStopDate.Text) <> "" Then
                If StrToDate(TBStopDate.Text) Is Nothing Then
                    Return "停用日期格式錯誤。"
                End If
            End If
            ' The "OK" sentinel is what BtnSave_Click compares against.
            Return "OK"
        End If

    End Function

    ''' <summary>
    ''' Returns 1 when the selected grid row's year and code appear in bgtBudget or actPayVisa, and
    ''' 0 otherwise; each query is tried only if the one before found nothing.
    ''' </summary>
    Private Function CheckDataExistStatus(ByVal parplancode As String) As Integer
        Dim strSQL As String
        Dim obj As Object

        ' The year from cell 1 goes into the SQL unquoted and must be numeric; the code from cell
        ' 2 has its quotes doubled.
        strSQL = "Select * from bgtBudget where bgtOutlayYear =" & DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text & " and  bgtPlanCode='" & Replace(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, "'", "''") & "'"
        obj = ToolsFun.MsDbFun.GetDbVal(strSQL)
        ' GetDbVal's result is appended to "", so no row (Nothing) and a NULL value both count as
        ' unused.
        If obj & "" = "" Then
            strSQL = " Select * from actPayVisa where acvOutlayYear =" & DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text & " and  acvPlanCode='" & Replace(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, "'", "''") & "'"
            obj = ToolsFun.MsDbFun.GetDbVal(strSQL)
            If obj & "" = "" Then
                strSQL = " Select * from actPayVisa where acvOutlayYear =" & DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text & " and  acvPlanCode='" & Replace(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, "'", "''") & "'"
                obj = ToolsFun.MsDbFun.GetDbVal(strSQL)
                If obj & "" = "" Then
                    Return 0
                Else
                    Return 1
                End If
            Else
                Return 1
            End If
        Else
            Return 1
        End If

    End Function

    '刪除「計畫代碼」資料
    Private Sub UpdateDeleteData()
        Dim strSQL As String
        Dim objCmd As New SqlCommand

        ' A code already used in budgets or payment vouchers is refused, and the user is told it
        ' is in use.
        If CheckDataExistStatus(Trim(TBID.Text)) < 1 Then
            strSQL = "Delete From " & strDefTableName & " " & _
                     "Where codCodeVer=@parOldcodCodeVer and plnPlanCode=@parOldplnPlanCode "

            With objCmd

                With .Parameters
                    ' The key comes from the selected grid row, the same row checked by
                    ' CheckDataExistStatus.
                    .Add(New SqlParameter("@parOldcodCodeVer", DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text))
                    .Add(New SqlParameter("@parOldplnPlanCode", DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text))
                End With

                ' The delete and the level update run on one connection without a transaction, so
                ' a failed level update leaves the row deleted.
                .Connection = NewConn()
                .CommandType = CommandType.Text
                .CommandText = strSQL

                Try
                    .Connection.Open()
                    .ExecuteNonQuery()

                    ' The same command and open connection are reused to recompute plnLevelEnd for
                    ' the deleted code's ancestors, which may have lost their last child.
                    UpdateLevelEnd(objCmd, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text))

                Catch ex As Exception
                    WebMsgFun.Show(ex.Message)
                Finally
                    .Parameters.Clear()
                    .Connection.Close()
                End Try

            End With
        Else
            WebMsgFun.Show("此計畫已經使用中，無法刪除。")
        End If
    End Sub

    '更新「計畫代碼」資料
    Private Function UpdateEditData() As String

        ' The UPDATE and the later UpdateLevelEnd share one transaction, so either both persist or
        ' neither does.
        Dim Conn As SqlConnection = ToolsFun.MsDbFun.NewConn()
        Dim tranCTF As SqlTransaction
        Dim objCmd As SqlCommand

        With Conn
            .Open()
            tranCTF = .BeginTransaction
            objCmd = .CreateCommand
            With objCmd
                .CommandType = CommandType.Text
                .Connection = Conn
                .Transaction = tranCTF
            End With
        End With

        With objCmd
            ' Year and code are in the SET list too; the WHERE uses the old key from the grid row,
            ' so a row's key can change.
            .CommandText = " Update " & strDefTableName & "  Set codCodeVer=@parcodCodeVer, plnPlanCode=@parplnPlanCode, plnPlanName=@parplnPlanName" & _
                            " , plnLevel=@parplnLevel, plnCreateDate=@parplnCreateDate, plnStopFlag=@parplnStopFlag" & _
                            " , plnStopDate=@parplnStopDate , plnAliasNo=@parplnAliasNo, plnCodeSide=@parplnCodeSide" & _
                            " , plnAccKind=@parplnAccKind, plnCodeKind=@parplnCodeKind, plnCodeType=@parplnCodeType" & _
                            " , plnCodeFinal=@parplnCodeFinal, plnCheckNo=@parplnCheckNo, plnAliasName=@parplnAliasName " & _
                            " , plnAliasNo1=@parplnAliasNo1, plnAbateKind=@parplnAbateKind, plnAbatedKind= @parplnAbatedKind, plnCategory=@parplnCategory, plnAliasNo2=@parplnAliasNo2" & vbCrLf & _
                            " Where codCodeVer=@parOldcodCodeVer and plnPlanCode=@parOldplnPlanCode "
            With .Parameters
                ' Parameters are added by name, so their order need not follow the SQL text.
                .Add(New SqlParameter("@parcodCodeVer", TBYear.Text))
                .Add(New SqlParameter("@parplnPlanCode", TBID.Text))
                .Add(New SqlParameter("@parplnPlanName", TBName.Text))
                .Add(New SqlParameter("@parplnLevel", TBLevel.Text))
                ' An empty or unparseable date is sent as DBNull; CheckAllInputData has already
                ' rejected non-empty text that does not parse.
                If StrToDate(TBCreateDate.Text) Is Nothing Then
                    .Add(New SqlParameter("@parplnCreateDate", DBNull.Value))
                Else
                    .Add(New SqlParameter("@parplnCreateDate", StrToDate(TBCreateDate.Text)))
                End If
                .Add(New SqlParameter("@parplnStopFlag", DDLStop.SelectedValue))
                If StrToDate(TBStopDate.Text) Is Nothing Then
                    .Add(New SqlParameter("@parplnStopDate", DBNull.Value))
                Else
                    .Add(New SqlParameter("@parplnStopDate", StrToDate(TBStopDate.Text)))
                End If
                ' Empty optional text and empty dropdown values are stored as NULL rather than as
                ' empty strings.
                .Add(New SqlParameter("@parplnAliasNo", IIf(Trim(TBNo.Text) = "", DBNull.Value, Trim(TBNo.Text))))
                .Add(New SqlParameter("@parplnCodeSide", IIf(DDLDebit.SelectedValue = "", DBNull.Value, DDLDebit.SelectedValue)))
                .Add(New SqlParameter("@parplnAccKind", IIf(DDLAccKind.SelectedValue = "", DBNull.Value, DDLAccKind.SelectedValue)))
                .Add(New SqlParameter("@parplnCodeKind", IIf(DDLPlanKind.SelectedValue = "", DBNull.Value, DDLPlanKind.SelectedValue)))
                .Add(New SqlParameter("@parplnCodeType", IIf(DDLPlanType.SelectedValue = "", DBNull.Value, DDLPlanType.SelectedValue)))
                ' The final-level dropdown, check number and stop flag are sent as they are, even
                ' when empty.
                .Add(New SqlParameter("@parplnCodeFinal", DDLFinalLevel.SelectedValue))
                .Add(New SqlParameter("@parplnCheckNo", TBCheckNo.Text))
                .Add(New SqlParameter("@parplnAliasName", IIf(Trim(TBAliasName.Text) = "", DBNull.Value, Trim(TBAliasName.Text))))
                ' The old key comes from the selected grid row, which
                ' DataGrid1_SelectedIndexChanged has held in place since Edit was pressed.
                .Add(New SqlParameter("@parOldcodCodeVer", DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text))
                .Add(New SqlParameter("@parOldplnPlanCode", DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text))
                .Add(New SqlParameter("@parplnAliasNo1", IIf(Trim(TBAliasNo1.Text) = "", DBNull.Value, Trim(TBAliasNo1.Text))))
                .Add(New SqlParameter("@parplnAliasNo2", IIf(Trim(TBAliasNo2.Text) = "", DBNull.Value, Trim(TBAliasNo2.Text))))
                .Add(New SqlParameter("@parplnAbateKind", IIf(DDLAbateKind.SelectedValue = "", DBNull.Value, DDLAbateKind.SelectedValue)))
                .Add(New SqlParameter("@parplnAbatedKind", IIf(DDLAbatedKind.SelectedValue = "", DBNull.Value, DDLAbatedKind.SelectedValue)))
                .Add(New SqlParameter("@parplnCategory", IIf(DDLPlanCateName.SelectedValue = "", DBNull.Value, DDLPlanCateName.SelectedValue)))
            End With

            ' UpdateLevelEnd runs inside this Try, so a failure there also rolls back the edit.
            Try
                .ExecuteNonQuery()
                ' UpdateLevelEnd clears this command's parameters and reuses it, keeping its
                ' connection and transaction.
                UpdateLevelEnd(objCmd)
                tranCTF.Commit()
                UpdateEditData = "Y"
            Catch exp1 As SqlException
                WebMsgFun.Show(exp1.Message)
                tranCTF.Rollback()
                UpdateEditData = "N"
            Catch ex As Exception
                WebMsgFun.Show(ex.Message)
                tranCTF.Rollback()
                UpdateEditData = "N"
            Finally
                ' The connection is closed in every case, after a commit or after a rollback.
                .Parameters.Clear()
                objCmd.Dispose()
                .Connection.Close()
            End Try
        End With

    End Function

    '新增「計畫代碼」資料
    Private Function UpdateAddData()

        ' Same transactional pattern as UpdateEditData: insert, then level update, then commit,
        ' with "Y" or "N" returned.
        Dim Conn As SqlConnection = ToolsFun.MsDbFun.NewConn()
        Dim tranCTF As SqlTransaction
        Dim objCmd As SqlCommand

        With Conn
            .Open()
            tranCTF = .BeginTransaction
            objCmd = .CreateCommand
            With objCmd
                .CommandType = CommandType.Text
                .Connection = Conn
                .Transaction = tranCTF
            End With
        End With

        With objCmd
            ' Every column except plnLevelEnd and plnChildCnt is inserted; those two are filled
            ' afterwards by UpdateLevelEnd and UpdateChildCnt.
            .CommandText = " Insert Into " & strDefTableName & "  ( " & _
                           " codCodeVer, plnPlanCode, plnPlanName, plnLevel " & _
                           " , plnCreateDate, plnStopFlag, plnStopDate, plnAliasNo, plnCodeSide " & _
                           " , plnAccKind, plnCodeKind, plnCodeType, plnCodeFinal, plnCheckNo, plnAliasName" & _
                           " , plnAliasNo1, plnAbateKind, plnAbatedKind, plnCategory, plnAliasNo2 " & _
                           " ) Values ( " & _
                           "  @parcodCodeVer, @parplnPlanCode, @parplnPlanName, @parplnLevel" & _
                           ", @parplnCreateDate, @parplnStopFlag, @parplnStopDate, @parplnAliasNo, @parplnCodeSide " & _
                           ", @parplnAccKind, @parplnCodeKind, @parplnCodeType, @parplnCodeFinal, @parplnCheckNo, @parplnAliasName" & _
                           ", @parplnAliasNo1, @parplnAbateKind, @parplnAbatedKind, @parplnCategory, @parplnAliasNo2 " & _
                           " )"
            With .Parameters
                .Add(New SqlParameter("@parcodCodeVer", TBYear.Text))
                .Add(New SqlParameter("@parplnPlanCode", TBID.Text))
                .Add(New SqlParameter("@parplnPlanName", TBName.Text))
                .Add(New SqlParameter("@parplnLevel", TBLevel.Text))
                .Add(New SqlParameter("@parplnCodeSide", IIf(DDLDebit.SelectedValue = "", DBNull.Value, DDLDebit.SelectedValue)))
                .Add(New SqlParameter("@parplnAccKind", IIf(DDLAccKind.SelectedValue = "", DBNull.Value, DDLAccKind.SelectedValue)))
                .Add(New SqlParameter("@parplnCodeKind", IIf(DDLPlanKind.SelectedValue = "", DBNull.Value, DDLPlanKind.SelectedValue)))
                .Add(New SqlParameter("@parplnCodeType", IIf(DDLPlanType.SelectedValue = "", DBNull.Value, DDLPlanType.SelectedValue)))
                .Add(New SqlParameter("@parplnCodeFinal", DDLFinalLevel.SelectedValue))
                .Add(New SqlParameter("@parplnCheckNo", TBCheckNo.Text))
                .Add(New SqlParameter("@parplnAliasNo", IIf(Trim(TBNo.Text) = "", DBNull.Value, Trim(TBNo.Text))))
                .Add(New SqlParameter("@parplnAliasName", IIf(Trim(TBAliasName.Text) = "", DBNull.Value, Trim(TBAliasName.Text))))
                .Add(New SqlParameter("@parplnStopFlag", DDLStop.SelectedValue))
                ' StrToDate is evaluated twice, once for the test and once for the value.
                If StrToDate(TBCreateDate.Text) Is Nothing Then
                    .Add(New SqlParameter("@parplnCreateDate", DBNull.Value))
                Else
                    .Add(New SqlParameter("@parplnCreateDate", StrToDate(TBCreateDate.Text)))
                End If

                If StrToDate(TBStopDate.Text) Is Nothing Then
                    .Add(New SqlParameter("@parplnStopDate", DBNull.Value))
                Else
                    .Add(New SqlParameter("@parplnStopDate", StrToDate(TBStopDate.Text)))
                End If
                .Add(New SqlParameter("@parplnAliasNo1", IIf(Trim(TBAliasNo1.Text) = "", DBNull.Value, Trim(TBAliasNo1.Text))))
                .Add(New SqlParameter("@parplnAliasNo2", IIf(Trim(TBAliasNo2.Text) = "", DBNull.Value, Trim(TBAliasNo2.Text))))
                .Add(New SqlParameter("@parplnAbateKind", IIf(DDLAbateKind.SelectedValue = "", DBNull.Value, DDLAbateKind.SelectedValue)))
                .Add(New SqlParameter("@parplnAbatedKind", IIf(DDLAbatedKind.SelectedValue = "", DBNull.Value, DDLAbatedKind.SelectedValue)))
                .Add(New SqlParameter("@parplnCategory", IIf(DDLPlanCateName.SelectedValue = "", DBNull.Value, DDLPlanCateName.SelectedValue)))
            End With
            ' An insert that breaks a database constraint, such as a duplicate key, raises a
            ' SqlException, which is shown and rolled back.
            Try
                .ExecuteNonQuery()
                UpdateLevelEnd(objCmd)
                tranCTF.Commit()
                ' Returned through the function name; with no declared return type, BtnSave_Click
                ' compares this Object value with "N".
                UpdateAddData = "Y"
            Catch exp1 As SqlException
                WebMsgFun.Show(exp1.Message)
                tranCTF.Rollback()
                UpdateAddData = "N"
            Catch ex As Exception
                WebMsgFun.Show(ex.Message)
                tranCTF.Rollback()
                UpdateAddData = "N"
            Finally
                .Parameters.Clear()
                objCmd.Dispose()
                .Connection.Close()
            End Try
        End With

    End Function
    '更新最後層級數
    Private Sub UpdateLevelEnd(ByVal parSqlCm As SqlCommand, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parPlanYear As Integer = 0)
        ' Reuses the caller's command, so it runs on the caller's connection and in any
        ' transaction set on that command.
        With parSqlCm
            If .Parameters.Count > 0 Then
                ' Drops the caller's parameters, because this statement has its own.
                .Parameters.Clear()
            End If
            ' Updates the row whose code is a prefix of @parPlanCode (the code itself and its
            ' ancestors) in the same version. Each gets the level minus 1 of its first longer
            ' match by code order, since the unqualified plnLevel belongs to Z; with no longer
            ' code it gets 99. With 01 (level 1) and 0101 (level 2), 01 gets 2 - 1 = 1, and 0101
            ' gets 99 unless a longer code exists.
            .CommandText = " UPDATE " & strDefTableName & "  Set plnLevelEnd =  ISNULL(" & _
                            "( " & _
                            " SELECT TOP 1 plnLevel - 1 FROM " & strDefTableName & "  Z  WHERE  Z.plnPlanCode LIKE A.plnPlanCode + '_%' And Z.codCodeVer=A.codCodeVer " & _
                            " ORDER BY  Z.plnPlanCode " & _
                            " ), 99) " & _
                            " FROM " & strDefTableName & "  A " & _
                            " WHERE (@parPlanCode LIKE plnPlanCode + '%') and codCodeVer=@parPlanYear "
            With .Parameters
                ' Callers that know the key, such as delete, pass it in; otherwise the code and
                ' year are read from the form.
                If parPlanCode <> Nothing Then
                    .Add(New SqlParameter("@parPlanCode", parPlanCode))
                Else
                    .Add(New SqlParameter("@parPlanCode", Trim(TBID.Text)))
                End If
                ' A year of 0 is the marker for "not given", so Val of the year text box is used
                ' instead.
                If parPlanYear > 0 Then
                    .Add(New SqlParameter("@parPlanYear", parPlanYear))
                Else
                    .Add(New SqlParameter("@parPlanYear", Val(Trim(TBYear.Text))))
                End If
            End With

            .ExecuteNonQuery()
        End With
    End Sub


    ''' <summary>
    ''' Copies every row of year parYear - 1 into year parYear, but only when parYear has no rows
    ''' yet.
    ''' </summary>
    Private Sub ImportLastYearData(ByVal parYear As Integer)
        Dim strSQL As String
        Dim objCmd As New SqlCommand
        Dim conn As SqlConnection

        ' The connection is opened before the Try, and the Finally closes it on every path,
        ' including the early Exit Sub.
        conn = NewConn()
        conn.Open()
        Try
            '先檢查今年是否已有資料
            strSQL = " Select * From " & strDefTableName & "  Where codCodeVer=" & parYear & ""

            ' The query's DataTable also serves as the schema source: its columns give the column
            ' list even when it has no rows.
            With objCmd
                .Connection = conn
                .CommandText = strSQL
                .CommandType = CommandType.Text
                Dim dt As DataTable = ToolsFun.MsDbFun.GetDbTable(objCmd)

                ' Any existing row for the target year blocks the import, so codes are never
                ' copied into a year twice.
                If dt.Rows.Count > 0 Then
                    WebMsgFun.Show("本年度資料已存在，無法將上年度資料轉入今年度。如要匯入資料，請將本年度資料刪除。")
                    ' Exiting inside the Try still runs the Finally block.
                    Exit Sub
                Else
                    Dim str As String = ""

                    ' Builds a comma-separated list of every column name, in table order, used for
                    ' both the INSERT list and the SELECT list.
                    For i As Integer = 0 To dt.Columns.Count - 1
                        If str <> "" Then str += ", "
                        str = str & dt.Columns(i).ColumnName
                    Next
                    '將住年度資料複製成一筆新資料，欄位為複選出的欄位
                    strSQL = "Insert Into " & strDefTableName & "  ( " & vbCrLf & str & vbCrLf & ")" & vbCrLf
                    ' In the SELECT list, codCodeVer is replaced with the literal target year, and
                    ' plnCreateDate with January 1 of that year plus 1911. For parYear 113, that
                    ' gives codCodeVer 113 and plnCreateDate '2024/01/01', copied from the rows of
                    ' version 112.
                    strSQL = strSQL + " Select " & vbCrLf & str.Replace("codCodeVer", parYear).Replace("plnCreateDate", "Convert(varChar, (" & parYear & " +1911)) + '/01/01' AS  plnCreateDate") & vbCrLf + " From " & strDefTableName & " Where codCodeVer=" & parYear - 1

                    .CommandText = strSQL
                    .ExecuteNonQuery()

                    ' Reloads the grid for the default year, so imported rows appear when that is
                    ' the year imported.
                    LoadDataSet(intDefYear, Nothing, Nothing, 1, Nothing, GetFindSql())
                    WebMsgFun.Show("匯入成功。")
                End If
            End With
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
        Finally
            ' CloseConn closes the connection opened above, on success, on error and on early exit
            ' alike.
            objCmd.Dispose()
            CloseConn(conn)
        End Try
    End Sub

    ''' <summary>
    ''' Imports into the session's default year, taking the source rows from the year before it.
    ''' </summary>
    Private Sub BtnImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnImport.Click

        ImportLastYearData(intDefYear)

    End Sub

End Class
