' Code-behind for a page that lists, adds, edits, deletes, searches and imports links between
' departments and work units for a year, in a table chosen from the menu's parameters. Page_Load
' reads the table name and checks menu access. The grid is loaded through LoadDataSet and bound
' once in Page_PreRender, which also fills the detail controls from the selected row. A work
' status kept in ViewState ("add", "edit", "search" or other) decides whether the grid may change
' selection or page. Save, cancel, search and delete each end by reloading the grid with the
' search filter from GetFindWhereTxt, so the filter holds across postbacks until the next search.
Imports System.Web.UI.WebControls
Imports DB.SystemData.DAT
Imports DB.BasicData.DAT
Imports DB.Base.BIZ
Imports ToolsFun
Imports DB.BaseSql.DAT


Public Class FrmDepBiz
    Inherits System.Web.UI.Page

#Region " Web 表單設計工具產生的程式碼 "

    '此為 Web 表單設計工具所需的方法呼叫
    '請勿使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Rows from the last query; LoadDataSet sets it as the grid source for Page_PreRender to bind.
    ''' </summary>
    Dim objMasterDT As DataTable = New DataTable
    ''' <summary>
    ''' Set by LoadDataSet so that Page_PreRender binds the grid only once per request, after every
    ''' handler has run.
    ''' </summary>
    Dim BindFlag As Boolean = False
    ''' <summary>
    ''' Table read from the menu parameters; it chooses which data-layer query runs and is placed
    ''' directly into the SQL text of every insert, update, delete and import.
    ''' </summary>
    Dim strTableName As String
    ''' <summary>
    ''' The strAdd fields are plain page fields, so they keep values only within one request:
    ''' BtnSave_Click fills them and Page_PreRender reads them to find the saved row.
    ''' </summary>
    Dim strAddWorkUnitCode As String
    Dim strAddDepCode As String
    Dim strAddSDate As String
    Dim strAddYear As String
    ''' <summary>
    ''' Default working year from Session, used as the year for lists, reloads, imports and the
    ''' default create date.
    ''' </summary>
    Dim intDefYear As Integer

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        intDefYear = Session("Default_Year")

        Dim strMenuID As String
        Dim sl As SortedList
        Dim pmode As String
        Dim arr1() As String

        Dim i As Integer
        ' Access needs a MenuID whose menu record exists; without one the page shows a message and
        ' Response.End stops the request.
        strMenuID = Request.QueryString("MenuID")
        If strMenuID <> Nothing Then
            sl = SysDataDT.GetMenuModeDT(strMenuID, Nothing)
            If sl("PK_MnuNo") & "" = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                pmode = sl("mnuMode") & ""
                ' mnuMode is a query-style string such as "strTableName=codDepBiz&x=1": it is
                ' split on "&", each pair on "=", and only the key strTableName (in any case) is
                ' used.
                arr1 = Split(pmode, "&")
                For i = 0 To UBound(arr1)
                    '將引數代入
                    Select Case LCase(Split(arr1(i), "=")(0))
                        Case LCase("strTableName")
                            strTableName = Split(arr1(i), "=")(1)
                    End Select
                Next
                ' A menu record with no strTableName pair also ends the request, since every query
                ' needs the table.
                If Trim(strTableName) = "" Then
                    WebMsgFun.Show("參數設定錯誤。")
                    Response.End()
                End If
            End If
        Else
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If


        ' Exit and print buttons are hidden on every request, loaded or posted back.
        BtnExit.Visible = False
        BtnPrint.Visible = False

        If Not IsPostBack Then
            LoadDataSet(intDefYear, parWhereTxt:=GetFindWhereTxt())
            BtnSaveStatus()
            ' Delete asks twice in the browser; returning false from either confirm cancels the
            ' postback.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")

        End If
    End Sub


    ''' <summary>
    ''' Fills the department and work unit lists for today's date and the default year; search mode
    ''' (EmptyFlag True) adds a leading "......" item so no filter can be chosen. Work unit values
    ''' are read elsewhere as "year:code".
    ''' </summary>
    Private Sub LoadDDLData(Optional ByVal EmptyFlag As Boolean = False)
        If EmptyFlag = True Then
            WebDDListFun.SetItems(DDLDep, codDepartName.GetUserDepNameDT(Nothing, Nothing, Date.Today, Nothing, Nothing, Nothing, DB.BasicData.DAT.codDepartName.ShowNameType.DepOnly), "......", Nothing, False, False)
            WebDDListFun.SetItems(DDLWorkUnit, BasicDataDT.GetWorkUnitDT(Nothing, intDefYear, Nothing, Nothing, Date.Today, ":", Nothing, Nothing), "......", Nothing, False, False)

        Else
            WebDDListFun.SetItems(DDLDep, codDepartName.GetUserDepNameDT(Nothing, Nothing, Date.Today, Nothing, Nothing, Nothing, DB.BasicData.DAT.codDepartName.ShowNameType.DepOnly), Nothing, Nothing, False, True)
            WebDDListFun.SetItems(DDLWorkUnit, BasicDataDT.GetWorkUnitDT(Nothing, intDefYear, Nothing, Nothing, Date.Today, ":", Nothing, Nothing), Nothing, Nothing, False, True)

        End If

    End Sub


    ''' <summary>
    ''' Only the table name picks the query: "codCtrlDepBiz" uses GetCtrlDepBizDT and any other name
    ''' uses GetDepBizDT. The result is only assigned here, and Page_PreRender does the binding.
    ''' </summary>
    Private Sub LoadDataSet(Optional ByVal parField As String = Nothing, Optional ByVal parYear As Integer = 0, Optional ByVal parDepCode As String = Nothing, Optional ByVal parWorkUnitCode As String = Nothing, Optional ByVal parSDate As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        If Trim(strTableName) = "codCtrlDepBiz" Then
            objMasterDT = BasicDataDT.GetCtrlDepBizDT(Nothing, parYear, parDepCode, parWorkUnitCode, parSDate, parWhereTxt, parOrderTxt)
        Else
            objMasterDT = BasicDataDT.GetDepBizDT(Nothing, parYear, parDepCode, parWorkUnitCode, parSDate, parWhereTxt, parOrderTxt)

        End If

        DataGrid1.DataSource = objMasterDT
        BindFlag = True
    End Sub

    ''' <summary>
    ''' Replaces each list's items with a single item built from the row, so the detail shows the
    ''' record even when it is missing from the current lists. Delete and save read their keys back
    ''' from these items.
    ''' </summary>
    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
  
        Dim lt As New ListItem

        lt.Text = parRow("dptName") & ""
        lt.Value = parRow("dpzDepCode") & ""
        With DDLDep
            .Items.Clear()
            .Items.Add(lt)
        End With


        ' A new ListItem is needed, as the first one now belongs to DDLDep.
        lt = New ListItem
        lt.Text = parRow("BizName") & ""
        ' The value is "year:code", e.g. year 113 and code A01 give "113:A01", which save, edit
        ' and delete split on ":".
        lt.Value = parRow("codCodeVer") & ":" & parRow("dpzBizCode") & ""
        With DDLWorkUnit
            .Items.Clear()
            .Items.Add(lt)
        End With


        DDLStop.SelectedIndex = WebDDListFun.FindIdx(DDLStop.Items, parRow("dpzStopFlag") & "", False)
        TBStopDate.Text = BaseBiz.WDateToCDate(parRow("dpzStopDate") & "")
        TBCreateDate.Text = BaseBiz.WDateToCDate(parRow("dpzCreateDate") & "")

    End Sub

    ''' <summary>
    ''' Runs the same query as LoadDataSet with the given keys and shows only the first row
    ''' returned; no rows leaves the detail controls as they are. parSDate is not passed on.
    ''' </summary>
    Private Sub GetCurrentData(Optional ByVal parField As String = Nothing, Optional ByVal parYear As Integer = 0, Optional ByVal parDepCode As String = Nothing, Optional ByVal parWorkUnitCode As String = Nothing, Optional ByVal parSDate As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)

        Dim objdt As New DataTable
        objdt = If(Trim(strTableName) = "codCtrlDepBiz", BasicDataDT.GetCtrlDepBizDT(Nothing, parYear, parDepCode, parWorkUnitCode, Nothing, parWhereTxt, parOrderTxt), BasicDataDT.GetDepBizDT(Nothing, parYear, parDepCode, parWorkUnitCode, Nothing, parWhereTxt, parOrderTxt))
        With objdt
            If .Rows.Count > 0 Then
                ShowGridSelectData(.Rows(0))
            End If
            .Dispose()
        End With

    End Sub

    ''' <summary>
    ''' Finds a record in the full filtered list, not one page, then moves the grid to it. Its index
    ''' i gives the page and the row within it: with PageSize 10 and i = 23, the page index is 2 and
    ''' the selected index 3.
    ''' </summary>
    Private Sub MoveToCurrentData(Optional ByVal parField As String = Nothing, Optional ByVal parYear As Integer = 0, Optional ByVal parDepCode As String = Nothing, Optional ByVal parWorkUnitCode As String = Nothing, Optional ByVal parSDate As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim i As Integer
        Dim objdt As New DataTable
        objdt = If(Trim(strTableName) = "codCtrlDepBiz", BasicDataDT.GetCtrlDepBizDT(Nothing, 0, Nothing, Nothing, Nothing, parWhereTxt, parOrderTxt), BasicDataDT.GetDepBizDT(Nothing, 0, Nothing, Nothing, Nothing, parWhereTxt, parOrderTxt))
        ' A year of 0 is replaced by WebDateFun.GetWorkCYear before rows are matched on
        ' codCodeVer.
        If parYear = 0 Then
            parYear = WebDateFun.GetWorkCYear(Nothing, 0)
        End If

        With objdt
            If .Rows.Count > 0 Then
                ' With both keys given, a row must match department, work unit and year; otherwise
                ' only the department code is compared, as the quick search box does.
                If parDepCode <> Nothing And parWorkUnitCode <> Nothing Then
                    For i = 0 To .Rows.Count - 1
                        If .Rows(i)("dpzDepCode") = parDepCode And .Rows(i)("dpzBizCode") = parWorkUnitCode And .Rows(i)("codCodeVer") = parYear Then
                            ShowGridSelectData(.Rows(i))
                            ' The grid is bound here directly with the full table, so the page and
                            ' selection fit the row's position.
                            DataGrid1.DataSource = objdt
                            DataGrid1.SelectedIndex = i Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = i \ DataGrid1.PageSize
                            DataGrid1.DataBind()
                            Exit For
                        End If
                        ' Reached only when the last row did not match, because a match leaves the
                        ' loop first; so the message appears once, after every row has failed.
                        If i = .Rows.Count - 1 Then
                            WebMsgFun.Show("找不到該筆資料。")
                        End If
                    Next
                Else
                    For i = 0 To .Rows.Count - 1
                        If .Rows(i)("dpzDepCode") = parDepCode Then
                            ShowGridSelectData(.Rows(i))
                            DataGrid1.DataSource = objdt
                            DataGrid1.SelectedIndex = i Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = i \ DataGrid1.PageSize
                            DataGrid1.DataBind()
                            Exit For
                        End If
                        If i = .Rows.Count - 1 Then
                            WebMsgFun.Show("找不到該筆資料。")
                        End If
                    Next

                End If

            End If
            .Dispose()

        End With

    End Sub

    ''' <summary>
    ''' Runs after every event handler, so the grid shows whatever the last LoadDataSet call in this
    ''' request produced.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        If BindFlag Then
            DataGrid1.DataBind()
            BindFlag = False
        End If

        ' Outside add, edit and search, the selected index is held within the rows on this page
        ' and the detail is reloaded from that row (or from the record just saved), so the detail
        ' controls always match the grid selection.
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" AndAlso ViewState("strWorkStatus") <> "search" Then
            If DataGrid1.Items.Count > 0 Then
                If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                    DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
                ElseIf DataGrid1.SelectedIndex < 0 Then
                    DataGrid1.SelectedIndex = 0
                End If

                ' Set only in the request that saved a record, so the grid moves to that record,
                ' possibly on another page.
                If strAddDepCode <> Nothing And strAddWorkUnitCode <> Nothing Then
                    MoveToCurrentData(parYear:=strAddYear, parDepCode:=strAddDepCode, parWorkUnitCode:=strAddWorkUnitCode, parSDate:=strAddSDate, parWhereTxt:=GetFindWhereTxt())
                Else
                    ' The keys are read from hidden cells: 8 holds the year, 6 the department, 7
                    ' the unit and 3 the create date. An empty cell renders as "&nbsp;", and an
                    ' empty year falls back to the working year.
                    GetCurrentData(parYear:=Replace(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(8).Text, "&nbsp;", intDefYear), parDepCode:=Replace(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(6).Text, "&nbsp;", ""), parWorkUnitCode:=Replace(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(7).Text, "&nbsp;", ""), parSDate:=WebDateFun.StrToDate(Replace(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(3).Text, "&nbsp;", ""), 0))
                End If
                ' strAddYear is not cleared with the others; it is only read together with the two
                ' codes.
                strAddDepCode = Nothing
                strAddWorkUnitCode = Nothing
                strAddSDate = Nothing

                ' Column 0 marks the selected row with "V".
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            Else
                ' With no rows the detail is reset to defaults.
                TxtClear()
            End If

        Else
            ' During add, edit or search the detail is left alone; only the index is held within
            ' the rows so the "V" mark goes on a row that exists.
            If DataGrid1.Items.Count > 0 Then
                If DataGrid1.SelectedIndex <= DataGrid1.Items.Count - 1 And DataGrid1.SelectedIndex >= 0 Then
                    DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                ElseIf DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                    DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
                    DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                ElseIf DataGrid1.SelectedIndex < 0 Then
                    DataGrid1.SelectedIndex = 0
                    DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Stores page and row so DataGrid1_SelectedIndexChanged can restore the selection while a form
    ''' is being edited.
    ''' </summary>
    Private Sub GetCurrentIndex()
        ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub

    ''' <summary>
    ''' Builds the search filter from the department and work unit saved at the last search; each
    ''' part starts with " and " so it can be appended to a condition. Single quotes are doubled as
    ''' SQL string literals need. Example: "113:A01" adds codCodeVer = '113' and dpzBizCode = 'A01'.
    ''' With no saved filter it returns "".
    ''' </summary>
    Private Function GetFindWhereTxt() As String
        Dim strWhere As String = ""
        Dim strDep As String = ViewState("strFindDepCode") & ""
        Dim strWorkUnit As String = ViewState("strFindWorkUnit") & ""
        If strDep <> "" Then
            strWhere = " and A.dpzDepCode= '" & Replace(strDep, "'", "''") & "'"
        End If
        If strWorkUnit <> "" Then
            strWhere &= "  and A.codCodeVer = '" & Replace(Trim(strWorkUnit.Split(":")(0)), "'", "''") & "'" & _
                        " and A.dpzBizCode = '" & Replace(Trim(strWorkUnit.Split(":")(1)), "'", "''") & "'"
        End If
        Return strWhere
    End Function

    ''' <summary>
    ''' Quick lookup by department code within the current filter; the box is reset to its prompt
    ''' text afterwards, whatever was typed.
    ''' </summary>
    Private Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        If TBSearchSql.Text <> "" Then
            MoveToCurrentData(parDepCode:=TBSearchSql.Text, parWhereTxt:=GetFindWhereTxt())
        End If
        TBSearchSql.Text = "輸入部門代碼"
    End Sub

#Region "  BUTTON 狀態設定 "

    ''' <summary>
    ''' Used for both add and edit: only save and cancel stay usable and every detail field can be
    ''' changed.
    ''' </summary>
    Private Sub BtnAddStatus()
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Enabled = False
        DDLWorkUnit.Enabled = True
        DDLDep.Enabled = True
        TBCreateDate.Enabled = True
        TBStopDate.Enabled = True
        DDLStop.Enabled = True
        GetCurrentIndex()

    End Sub

    ''' <summary>
    ''' Browse state: the record buttons are on and the detail fields are read-only.
    ''' </summary>
    Private Sub BtnSaveStatus()
        BtnAdd.Enabled = True
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint.Enabled = True
        DDLDep.Enabled = False
        DDLDep.BackColor = Drawing.Color.White
        DDLWorkUnit.Enabled = False
        DDLWorkUnit.BackColor = Drawing.Color.White
        TBCreateDate.Enabled = False
        TBStopDate.Enabled = False
        DDLStop.Enabled = False
    End Sub


    ''' <summary>
    ''' Defaults for a new record: the create date is January 1 of the default year, e.g. 113 gives
    ''' "113/01/01", and no list item is selected.
    ''' </summary>
    Private Sub TxtClear()

        TBCreateDate.Text = intDefYear & "/01/01"
        TBStopDate.Text = ""

        DDLStop.SelectedIndex = -1
        DDLDep.SelectedIndex = -1
        DDLWorkUnit.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Search state: only department and work unit are editable and highlighted, and the lists are
    ''' reloaded with the blank "......" item so either filter can be left empty.
    ''' </summary>
    Private Sub TxtSearchStatus()
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = False
        BtnCancel.Enabled = True
        BtnSearch.Enabled = True
        BtnPrint.Enabled = False

        TxtClear()
        TBCreateDate.Enabled = False
        TBStopDate.Enabled = False
        DDLStop.Enabled = False
        DDLDep.Enabled = True
        DDLDep.BackColor = Drawing.Color.LightYellow
        DDLWorkUnit.Enabled = True
        DDLWorkUnit.BackColor = Drawing.Color.LightYellow
        GetCurrentIndex()
        LoadDDLData(True)
    End Sub
#End Region
    ''' <summary>
    ''' Clicking a row during add, edit or search is undone by restoring the index saved by
    ''' GetCurrentIndex.
    ''' </summary>
    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

        If ViewState("strWorkStatus") = "add" Or ViewState("strWorkStatus") = "edit" Or ViewState("strWorkStatus") = "search" Then
            DataGrid1.SelectedIndex = ViewState("intRecNo")
        End If
    End Sub

    ''' <summary>
    ''' Only data rows are formatted: columns 3 and 5 hold dates converted by WDateToCDate, and
    ''' column 4 shows "Y" for a stop flag of "1" and "N" for any other value.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then

            e.Item.Cells(3).Text = BaseBiz.WDateToCDate(e.Item.Cells(3).Text)
            e.Item.Cells(4).Text = IIf(e.Item.Cells(4).Text = "1", "Y", "N")

            e.Item.Cells(5).Text = BaseBiz.WDateToCDate(e.Item.Cells(5).Text)

        End If

    End Sub

    ''' <summary>
    ''' Paging is ignored while a form is open, so the selection stays on the record being edited.
    ''' </summary>
    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" AndAlso ViewState("strWorkStatus") <> "search" Then
            DataGrid1.CurrentPageIndex = e.NewPageIndex
            LoadDataSet(intDefYear, parWhereTxt:=GetFindWhereTxt())
        End If
    End Sub

    ''' <summary>
    ''' The status is set before the lists load so Page_PreRender leaves the cleared form alone.
    ''' </summary>
    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        BtnAddStatus()
        ViewState("strWorkStatus") = "add"
        LoadDDLData()
        TxtClear()

    End Sub
    ''' <summary>
    ''' Edit needs a selected row on the current page; the detail already holds its values from
    ''' Page_PreRender.
    ''' </summary>
    Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        If DataGrid1.Items.Count > 0 Then
            If (DataGrid1.SelectedIndex < 0) Or (DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1) Then
                WebMsgFun.Show("請點選一筆資料。")
            Else
                ViewState("strWorkStatus") = "edit"
                BtnAddStatus()
                LoadDDLData()
            End If
        Else
            WebMsgFun.Show("請點選一筆資料。")
        End If

    End Sub
    ''' <summary>
    ''' Any status other than add, edit or search lets Page_PreRender reload the detail from the
    ''' selected row, which drops unsaved changes.
    ''' </summary>
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click

        ViewState("strWorkStatus") = "cancel"
        LoadDataSet(intDefYear, parWhereTxt:=GetFindWhereTxt())
        BtnSaveStatus()
        BtnSearch.Text = "查詢"
    End Sub

    ''' <summary>
    ''' Input is checked first; a failed insert or update ("N") returns early and keeps the form in
    ''' add or edit mode so the user can correct it.
    ''' </summary>
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click

        Dim strErr As String
        strErr = CheckAllInputData()

        If strErr = "OK" Then

            If ViewState("strWorkStatus") = "edit" Then
                If UpdateEditData() = "N" Then Exit Sub

            ElseIf ViewState("strWorkStatus") = "add" Then
                If UpdateAddData() = "N" Then Exit Sub
            End If

            ' The saved keys are kept so Page_PreRender can find the record again after the
            ' reload.
            strAddYear = DDLWorkUnit.SelectedValue.Split(":")(0)
            strAddWorkUnitCode = DDLWorkUnit.SelectedValue.Split(":")(1)
            strAddDepCode = DDLDep.SelectedValue
            strAddSDate = WebDateFun.StrToDate(TBCreateDate.Text, 0)
            ' "save" is outside the form statuses, so Page_PreRender takes the reselect branch.
            ViewState("strWorkStatus") = "save"


            LoadDataSet(intDefYear, parWhereTxt:=GetFindWhereTxt())
            BtnSaveStatus()

        Else
            WebMsgFun.Show(strErr)
        End If

    End Sub

    ''' <summary>
    ''' The delete keys come from the detail lists, which hold the selected row's values.
    ''' </summary>
    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click

        If DataGrid1.Items.Count > 0 Then

            UpdateDeleteData()

            ViewState("strWorkStatus") = "Delete"

            ' When the only row on a later page is deleted, the grid goes back one page so it does
            ' not show an empty page.
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                DataGrid1.CurrentPageIndex -= 1
            End If

            LoadDataSet(parWhereTxt:=GetFindWhereTxt())

        Else
            WebMsgFun.Show("無資料可刪除")
        End If

    End Sub

    Private Sub BtnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnExit.Click


    End Sub

    ''' <summary>
    ''' The button's text holds its state: "查詢" enters search mode and changes to "開始"; the next
    ''' click applies the chosen filters.
    ''' </summary>
    Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click

        If sender.text = "查詢" Then

            ViewState("strWorkStatus") = "search"

            TxtSearchStatus()
            sender.text = "開始"
        Else
            DataGrid1.CurrentPageIndex = 0
            DataGrid1.SelectedIndex = -1
            ' The filter is kept in ViewState, so later reloads from paging, save, cancel and
            ' delete keep it through GetFindWhereTxt.
            ViewState("strFindDepCode") = DDLDep.SelectedValue
            ViewState("strFindWorkUnit") = DDLWorkUnit.SelectedValue

            ' The same filter text is also placed in TBFindSql.
            TBFindSql.Value = GetFindWhereTxt()

            LoadDataSet(parWhereTxt:=GetFindWhereTxt())

            sender.text = "查詢"
            BtnSaveStatus()
            ' Clearing the status returns the page to browse mode, where Page_PreRender selects
            ' the first row.
            ViewState("strWorkStatus") = ""

        End If

    End Sub

    ''' <summary>
    ''' "Print" counts as browse mode in Page_PreRender.
    ''' </summary>
    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        ViewState("strWorkStatus") = "Print"
    End Sub

    Private Sub BtnImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnImport.Click
        ImportLastYearData(intDefYear)
        LoadDataSet()
    End Sub

    ''' <summary>
    ''' Copies the previous year's rows into parYear, only if parYear has no rows yet. Example:
    ''' parYear 113 copies rows with year 112 whose stop flag is '0' or null, setting year 113,
    ''' create date '2024/01/01' (113 + 1911) and stop flag '0', and keeping each stop date.
    ''' </summary>
    Private Sub ImportLastYearData(ByVal parYear As Integer)

        Dim strsql As String
        Dim ComObj As New SqlClient.SqlCommand
        Dim ConnObj As SqlClient.SqlConnection = MsDbFun.NewConn(Nothing, Nothing)

        ConnObj.Open()

        Try

            With ComObj
                strsql = " Select * From " & strTableName & " Where codCodeVer=" & parYear & ""

                .Connection = ConnObj
                .CommandText = strsql
                .CommandType = CommandType.Text
                Dim objDT As DataTable = MsDbFun.GetDbTable(ComObj, Nothing, Nothing, -1)
                ' Exit Sub still runs Finally, so the connection is closed on this path too.
                If objDT.Rows.Count > 0 Then
                    WebMsgFun.Show("本年度資料已存在，無法將上年度資料轉入今年度。如要匯入資料，請將本年度資料刪除。")
                    Exit Sub
                End If

                strsql = "Insert Into " & strTableName & "( codCodeVer, dpzBizCode, dpzDepCode, dpzCreateDate, dpzStopFlag, dpzStopDate ) "

                strsql &= " SELECT " & parYear & " , dpzBizCode, dpzDepCode, convert( varchar, (" & parYear & " +1911)) + '/01/01' AS dpzCreateDate ,  '0' As dpzStopFlag , dpzStopDate  FROM " & strTableName & " Where codCodeVer= " & parYear - 1 & " And IsNull(dpzStopFlag,'0')='0'  "

                .CommandText = strsql
                .ExecuteNonQuery()
            End With
            WebMsgFun.Show("匯入成功。")

        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
        Finally
            ComObj.Dispose()
            MsDbFun.CloseConn(ConnObj)
        End Try
    End Sub

#Region " 檢查資料 "
    ''' <summary>
    ''' Returns "OK" or the first error message found; both lists need a value, and a blank date is
    ''' allowed, but a non-blank one must parse with StrToDate.
    ''' </summary>
    Private Function CheckAllInputData()

        If Trim(DDLDep.SelectedValue) = "" Then
            Return "請選擇部門。"
        End If
        If Trim(DDLWorkUnit.SelectedValue) = "" Then
            Return "請選擇承辦業務。"
        End If

        If Trim(TBCreateDate.Text) <> "" Then
            If WebDateFun.StrToDate(TBCreateDate.Text, 0) Is Nothing Then
                Return "建立日期格式錯誤。"
            End If
        End If
        If Trim(TBStopDate.Text) <> "" Then
            If WebDateFun.StrToDate(TBStopDate.Text, 0) Is Nothing Then
                Return "停用日期格式錯誤。"
            End If
        End If

        Return "OK"

    End Function

    Private Function CheckDataExistStatus(ByVal parID As String) As Integer

    End Function

#End Region

#Region "  UPDATE DATA "

    ''' <summary>
    ''' Deletes the record keyed by year, department and work unit, all taken from the detail lists.
    ''' Errors are shown, not raised, so the caller reloads either way.
    ''' </summary>
    Private Sub UpdateDeleteData()

        Dim strsql As String
        Dim ComObj As New SqlClient.SqlCommand

        strsql = "Delete From " & strTableName & " Where codCodeVer=@parcodCodeVer And dpzDepCode=@pardpzDepCode And  dpzBizCode=@pardpzBizCode  "

        With ComObj
            .Connection = MsDbFun.NewConn(Nothing, Nothing)
            .CommandType = CommandType.Text
            .CommandText = strsql
            With .Parameters

                .Add(New System.Data.SqlClient.SqlParameter("@parcodCodeVer", DDLWorkUnit.SelectedValue.Split(":")(0)))
                .Add(New System.Data.SqlClient.SqlParameter("@pardpzBizCode", DDLWorkUnit.SelectedValue.Split(":")(1)))
                .Add(New System.Data.SqlClient.SqlParameter("@pardpzDepCode", DDLDep.SelectedValue))

            End With
            Try
                .Connection.Open()
                .ExecuteNonQuery()
            Catch ex As Exception
                WebMsgFun.Show(ex.Message)
            Finally
                .Parameters.Clear()

                .Connection.Close()
            End Try
        End With

    End Sub

    ''' <summary>
    ''' The new values come from the detail controls and the old key from hidden grid cells 8, 7 and
    ''' 6 of the selected row, so the key itself can change. Blank or unparsable dates become NULL.
    ''' Returns "Y" on success and "N" after showing the error.
    ''' </summary>
    Private Function UpdateEditData() As String
        Dim ComObj As New SqlClient.SqlCommand

        With ComObj

            .CommandText = "  Update " & strTableName & " Set codCodeVer=@parcodCodeVer , dpzDepCode=@pardpzDepCode ,  dpzBizCode=@pardpzBizCode,  dpzCreateDate=@pardpzCreateDate, dpzStopFlag=@pardpzStopFlag, dpzStopDate=@pardpzStopDate"

            .CommandText &= " Where codCodeVer=@paroldcodCodeVer And dpzDepCode=@parolddpzDepCode And  dpzBizCode=@parolddpzBizCode"

            With .Parameters

                .Add(New System.Data.SqlClient.SqlParameter("@parcodCodeVer", DDLWorkUnit.SelectedValue.Split(":")(0)))
                .Add(New System.Data.SqlClient.SqlParameter("@pardpzBizCode", DDLWorkUnit.SelectedValue.Split(":")(1)))
                .Add(New System.Data.SqlClient.SqlParameter("@pardpzDepCode", DDLDep.SelectedValue))
                Dim strDate As String = WebDateFun.StrToDate(TBCreateDate.Text, 0)
                If strDate Is Nothing Then
                    .Add(New System.Data.SqlClient.SqlParameter("@pardpzCreateDate", System.DBNull.Value))
                Else
                    .Add(New System.Data.SqlClient.SqlParameter("@pardpzCreateDate", strDate))
                End If
                .Add(New System.Data.SqlClient.SqlParameter("@pardpzStopFlag", DDLStop.SelectedValue))
                strDate = WebDateFun.StrToDate(TBStopDate.Text, 0)
                If strDate Is Nothing Then
                    .Add(New System.Data.SqlClient.SqlParameter("@pardpzStopDate", System.DBNull.Value))
                Else
                    .Add(New System.Data.SqlClient.SqlParameter("@pardpzStopDate", strDate))
                End If

                .Add(New System.Data.SqlClient.SqlParameter("@paroldcodCodeVer", DataGrid1.Items(DataGrid1.SelectedIndex).Cells(8).Text))
                .Add(New System.Data.SqlClient.SqlParameter("@parolddpzBizCode", DataGrid1.Items(DataGrid1.SelectedIndex).Cells(7).Text))
                .Add(New System.Data.SqlClient.SqlParameter("@parolddpzDepCode", DataGrid1.Items(DataGrid1.SelectedIndex).Cells(6).Text))

            End With

            Try

                .Connection = MsDbFun.NewConn(Nothing, Nothing)

                .Connection.Open()
                .ExecuteNonQuery()
                Return "Y"

            Catch ex As Exception
                WebMsgFun.Show(ex.Message)
                Return "N"
            Finally
                .Parameters.Clear()

                ComObj.Dispose()

                .Connection.Close()
            End Try
        End With

    End Function

    ''' <summary>
    ''' Inserts the detail controls as a new record, with blank dates as NULL; returns "Y" or, after
    ''' showing the database or other error, "N" for BtnSave_Click.
    ''' </summary>
    Private Function UpdateAddData()

        Dim ComObj As New SqlClient.SqlCommand

        With ComObj

            .CommandText = " Insert Into " & strTableName & "  ( codCodeVer, dpzDepCode, dpzBizCode, dpzCreateDate, dpzStopFlag, dpzStopDate)  Values (@parcodCodeVer, @pardpzDepCode, @pardpzBizCode, @pardpzCreateDate, @pardpzStopFlag, @pardpzStopDate) "

            With .Parameters
                .Add(New System.Data.SqlClient.SqlParameter("@parcodCodeVer", DDLWorkUnit.SelectedValue.Split(":")(0)))
                .Add(New System.Data.SqlClient.SqlParameter("@pardpzBizCode", DDLWorkUnit.SelectedValue.Split(":")(1)))
                .Add(New System.Data.SqlClient.SqlParameter("@pardpzDepCode", DDLDep.SelectedValue))
                Dim strDate As String = WebDateFun.StrToDate(TBCreateDate.Text, 0)
                If strDate Is Nothing Then
                    .Add(New System.Data.SqlClient.SqlParameter("@pardpzCreateDate", System.DBNull.Value))
                Else
                    .Add(New System.Data.SqlClient.SqlParameter("@pardpzCreateDate", strDate))
                End If
                .Add(New System.Data.SqlClient.SqlParameter("@pardpzStopFlag", DDLStop.SelectedValue))
                strDate = WebDateFun.StrToDate(TBStopDate.Text, 0)
                If strDate Is Nothing Then
                    .Add(New System.Data.SqlClient.SqlParameter("@pardpzStopDate", System.DBNull.Value))
                Else
                    .Add(New System.Data.SqlClient.SqlParameter("@pardpzStopDate", strDate))
                End If


            End With
            Try

                .Connection = MsDbFun.NewConn(Nothing, Nothing)
                .Connection.Open()

                .ExecuteNonQuery()

                Return "Y"

            Catch ex As SqlClient.SqlException
                WebMsgFun.Show(ex.Message)

                Return "N"
            Catch ex As Exception
                WebMsgFun.Show(ex.Message)
                Return "N"
            Finally
                .Parameters.Clear()

                ComObj.Dispose()

                .Connection.Close()
            End Try
        End With
    End Function
#End Region

End Class
