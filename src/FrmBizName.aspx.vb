' Maintains the year-versioned codBizName code table through a paged DataGrid plus an edit panel
' of text boxes. Page_Load reloads session defaults each request and, on first visit, loads the
' grid. LoadDataSet only assigns the data source and raises BindFlag, and Page_PreRender does the
' single bind, keeps the selection in range and refills the panel from the selected row. A
' ViewState status ("add", "edit", "search" or anything else) decides whether paging and row
' clicks are honoured, and BtnAddStatus, BtnSaveStatus and TxtSearchStatus switch which controls
' are enabled. Search criteria kept in ViewState become an extra SQL condition through
' FindWhereText, and every reload reuses it.
Imports DB.BasicData.DAT.BasicDataDT
Imports ToolsFun.WebMsgFun
Imports DB.Base.BIZ
Imports DB.SystemData.DAT.SystemCodeDT
Imports System.Data.SqlClient
Imports System.Drawing
Imports ComponentArt.Web.UI
Imports ToolsFun

Public Class FrmBizName
    Inherits System.Web.UI.Page
    Private designerPlaceholderDeclaration As System.Object
    ''' <summary>
    ''' Table produced by the latest LoadDataSet call and handed to the grid as its data source.
    ''' </summary>
    Private objMasterDT As New DataTable
    ''' <summary>
    ''' Set by LoadDataSet so that DataBind runs once in Page_PreRender, after every event handler
    ''' of the request has changed paging or data.
    ''' </summary>
    Private BindFlag As Boolean = False

    ''' <summary>
    ''' Code of a row inserted in this request. BtnSave_Click sets it and Page_PreRender reads and
    ''' clears it, so the grid jumps to the new row. As a page field it does not survive to the next
    ''' postback.
    ''' </summary>
    Private strAddID As String
    Private intDefYear As Integer '輸入的習辦年度
    Private intDefMonth As Integer
    Private strDefDepNo, strDefUserNo, strDefUserName, strDefDepName As String
    Private strDefRankNo As String '角色代號

    Private strAddYear, strAddNo As String
    Private strLoginDepName, strLoginUserName As String     '使用者
    Private strLoginDepNo, strLoginUserNo As String         '使用者

#Region " Web 表單設計工具產生的程式碼 "

    '此為 Web 表單設計工具所需的
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '於此置入自訂的初始化程式碼
        '呼叫 Web Form 設計工具所需的
        InitializeComponent()
    End Sub
#End Region
    '啟程式運作

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '進入網頁時，隱藏不作用的退出、報表輸出按鈕
        BtnExit.Visible = False
        BtnPrint.Visible = False
        ' Page fields are rebuilt on every request, so the session defaults are read again on
        ' postbacks as well as on the first visit.
        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")
        strDefDepNo = Session("Default_UnitNo")
        strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName")
        strDefDepName = Session("Default_UnitName")
        strDefRankNo = Session("Default_RankNo")

        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo")
        strLoginUserNo = Session("Login_UserNo")
        If Not IsPostBack Then
            ' On the first visit ViewState holds no search criteria, so FindWhereText returns ""
            ' and the whole default year is loaded.
            LoadDataSet(intDefYear, , , 1, , , FindWhereText())
            BtnSaveStatus()

            '刪除時增加再確認機制
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")

        End If

    End Sub

    ''' <summary>
    ''' Fetches rows through GetWorkUnitDT and stores them as the grid source without binding.
    ''' Binding is left to Page_PreRender through BindFlag, so several reloads in one request still
    ''' produce a single DataBind.
    ''' </summary>
    Private Sub LoadDataSet(Optional ByVal parYear As String = Nothing, _
        Optional ByVal parID As String = Nothing, _
        Optional ByVal parName As String = Nothing, _
    Optional ByVal parLevel As Integer = 1, _
    Optional ByVal parDate As String = Nothing, _
        Optional ByVal parJoinFlag As String = Nothing, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing)

        objMasterDT = GetWorkUnitDT(, parYear, parID, parName, parDate, parJoinFlag, parWhereTxt, parOrderTxt)
        DataGrid1.DataSource = objMasterDT
        BindFlag = True
    End Sub

    ''' <summary>
    ''' Copies one data row into the edit panel. Appending "" turns DBNull into an empty string,
    ''' stored dates pass through WDateToCDate for display, and the stop-flag dropdown is positioned
    ''' with FindIdx.
    ''' </summary>
    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
        With parRow
            TBYear.Text = parRow("codCodeVer") & ""
            TBID.Text = parRow("BizCode") & ""
            TBNo.Text = parRow("bizAliasNo") & ""
            TBAlias.Text = parRow("bizAliasName") & ""
            TBName.Text = parRow("BizName") & ""

            DDLStop.SelectedIndex = FindIdx(DDLStop.Items, parRow("bizStopFlag") & "", False)

            TBStopDate.Text = WDateToCDate(parRow("bizStopDate") & "")
            TBCreateDate.Text = WDateToCDate(parRow("bizCreateDate") & "")

        End With

    End Sub

    ''' <summary>
    ''' Re-queries one code within a year, always under the current search filter from
    ''' FindWhereText, and shows the first matching row in the panel. If nothing matches, the panel
    ''' keeps its previous contents.
    ''' </summary>
    Private Sub GetCurrentData(ByVal parYear As String, _
        ByVal parID As String, _
    Optional ByVal parJoinFlag As String = Nothing, _
    Optional ByVal parWhereTxt As String = Nothing, _
    Optional ByVal parOrderTxt As String = Nothing)

        ' In VB, comparing a String to Nothing with = is also true for "", so both a missing year
        ' and an empty year fall back to GetWorkCYear.
        If parYear = Nothing Then
            parYear = GetWorkCYear(Nothing, 0)
        End If
        Dim objDT As New DataTable

        objDT = GetWorkUnitDT(, parYear, parID, , , , FindWhereText(), parOrderTxt)
        With objDT
            If .Rows.Count > 0 Then
                ShowGridSelectData(.Rows(0))
            End If
            .Dispose()
        End With
    End Sub

    ''' <summary>
    ''' Loads the full filtered list for the year and scans it for the code. When it finds a match,
    ''' it fills the panel, moves the grid to the page and row holding it, and binds at once.
    ''' </summary>
    Private Sub MoveToCurrentData(ByVal parYear As String, _
        ByVal parID As String, _
    Optional ByVal parWhereTxt As String = Nothing, _
    Optional ByVal parOrderTxt As String = Nothing)

        If parYear = Nothing Then
            parYear = GetWorkCYear(Nothing, 0)
        End If
        Dim intI As Integer
        Dim objDT As New DataTable

        objDT = GetWorkUnitDT(, parYear, , , , , parWhereTxt, parOrderTxt)
        With objDT
            If .Rows.Count > 0 Then
                For intI = 0 To .Rows.Count - 1
                    ' The "not found" message appears only when the last row has been checked
                    ' without a match. An empty table produces no message.
                    If .Rows(intI)("bizCode") = parID Then
                        ShowGridSelectData(.Rows(intI))
                        DataGrid1.DataSource = objDT
                        ' The row index is split into page and offset. For example, with PageSize
                        ' 10 a match at row 23 gives page 23 \ 10 = 2 and selected item 23 Mod 10
                        ' = 3.
                        DataGrid1.SelectedIndex = intI Mod DataGrid1.PageSize
                        DataGrid1.CurrentPageIndex = intI \ DataGrid1.PageSize
                        DataGrid1.DataBind()
                        Exit For
                    Else
                        If intI = .Rows.Count - 1 Then
                            Show("找不到該筆資料。")
                        End If
                    End If
                Next
            End If
            .Dispose()
        End With
    End Sub

    ''' <summary>
    ''' Runs after all postback handlers, so it sees the final paging and status. In browse states
    ''' it refreshes the panel from the selected row or from a newly added row. In add, edit and
    ''' search it leaves the typed values alone. In every case with rows, the selected row's first
    ''' cell is marked "V".
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        If BindFlag Then DataGrid1.DataBind() : BindFlag = False

        ' Any status other than these three, including "", "save", "cancel", "Delete" and "Print",
        ' counts as browsing.
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" AndAlso ViewState("strWorkStatus") <> "search" Then
            If DataGrid1.Items.Count > 0 Then
                ' The selection can point past the end of the page, for example after a delete or
                ' on a shorter last page. With 4 items, index 7 becomes 3 and index -1 becomes 0.
                If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                    DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
                ElseIf DataGrid1.SelectedIndex < 0 Then
                    DataGrid1.SelectedIndex = 0
                End If
                '如果是剛新增完按存檔
                If strAddID <> Nothing Then
                    MoveToCurrentData(intDefYear, strAddID)
                    strAddID = Nothing
                Else
                    ' Cell 2 of a grid row holds the code, and the panel is filled from a fresh
                    ' query rather than from the grid text.
                    GetCurrentData(intDefYear, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text)
                End If
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            Else
                ' With no rows on the page, the panel is cleared so it does not show a record that
                ' is no longer listed.
                TxtClear()
            End If
        Else
            If DataGrid1.Items.Count > 0 Then
                If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                    DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
                ElseIf DataGrid1.SelectedIndex < 0 Then
                    DataGrid1.SelectedIndex = 0
                End If
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            End If
        End If

    End Sub

    ''' <summary>
    ''' Snapshots the grid position before entering add, edit or search.
    ''' DataGrid1_SelectedIndexChanged restores intRecNo when the user clicks another row during
    ''' those modes.
    ''' </summary>
    Private Sub GetCurrentIndex()
        'Store Current DataGrid Index
        ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub

    ''' <summary>
    ''' Quick jump by code under the current search filter. The box is then reset to its prompt
    ''' text, so the next typed code raises TextChanged again.
    ''' </summary>
    Private Sub TBSearchSql_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        If TBSearchSql.Text <> "" Then
            MoveToCurrentData(Session("Default_Year"), TBSearchSql.Text, FindWhereText())
        End If
        TBSearchSql.Text = "輸入承辦業務代碼"
    End Sub


    ''' <summary>
    ''' Edit-panel state shared by add and edit. Only Save and Cancel stay usable, and all fields
    ''' open. BtnEdit_Click afterwards locks the year and code again.
    ''' </summary>
    Private Sub BtnAddStatus()
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Enabled = False

        TBYear.Enabled = True
        TBID.Enabled = True
        TBName.Enabled = True
        TBNo.Enabled = True
        TBAlias.Enabled = True
        TBCreateDate.Enabled = True

        DDLStop.Enabled = True
        TBStopDate.Enabled = True

        GetCurrentIndex()
    End Sub

    ''' <summary>
    ''' Browse state: the panel is read-only and the yellow highlight that TxtSearchStatus puts on
    ''' the code and name boxes is removed.
    ''' </summary>
    Private Sub BtnSaveStatus()
        BtnAdd.Enabled = True
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint.Enabled = True

        TBYear.Enabled = False
        TBID.Enabled = False
        TBName.Enabled = False

        TBNo.Enabled = False
        TBAlias.Enabled = False
        TBCreateDate.Enabled = False

        DDLStop.Enabled = False
        TBStopDate.Enabled = False

        TBID.BackColor = Color.White
        TBName.BackColor = Color.White
    End Sub
    ''' <summary>
    ''' Blanks the panel for a new entry. The create date defaults to January 1 of the current
    ''' calendar year, converted by WDateToCDate, and the stop dropdown goes back to its first item.
    ''' </summary>
    Private Sub TxtClear()
        TBYear.Text = ""
        TBID.Text = ""
        TBName.Text = ""
        TBNo.Text = ""
        TBAlias.Text = ""
        TBCreateDate.Text = WDateToCDate(Date.Today.Year & "/01/01")
        DDLStop.SelectedIndex = 0
        TBStopDate.Text = ""

    End Sub

    ''' <summary>
    ''' Only code and name can be typed as criteria. Search stays enabled because its second click
    ''' runs the query, and Cancel can abandon the search.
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

        TBID.Enabled = True
        TBID.BackColor = Color.LightYellow

        TBName.Enabled = True
        TBName.BackColor = Color.LightYellow

        TBNo.Enabled = False

        TBStopDate.Enabled = False
        DDLStop.Enabled = False

        GetCurrentIndex()
    End Sub


    ''' <summary>
    ''' While add, edit or search is in progress, a row click is undone by restoring the saved
    ''' index. Otherwise Save or Delete would act on a row other than the one being edited.
    ''' </summary>
    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DataGrid1.SelectedIndexChanged
        If ViewState("strWorkStatus") = "add" Or ViewState("strWorkStatus") = "edit" Or ViewState("strWorkStatus") = "search" Then
            DataGrid1.SelectedIndex = ViewState("intRecNo")
        End If
    End Sub
    ''' <summary>
    ''' Data rows only, not header, footer or pager. Columns 4 and 6 are shown as converted dates,
    ''' and column 5 shows "Y" when its value is "1" and "N" for anything else.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or _
            e.Item.ItemType = ListItemType.Item Or _
            e.Item.ItemType = ListItemType.SelectedItem Then
            e.Item.Cells(4).Text = WDateToCDate(e.Item.Cells(4).Text)
            e.Item.Cells(5).Text = IIf(e.Item.Cells(5).Text = "1", "Y", "N")
            e.Item.Cells(6).Text = WDateToCDate(e.Item.Cells(6).Text)
        End If
    End Sub

    ''' <summary>
    ''' Paging is ignored during add, edit or search. Otherwise the new page is set and the data
    ''' reloaded, and the bind in Page_PreRender shows that page.
    ''' </summary>
    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" AndAlso ViewState("strWorkStatus") <> "search" Then
            DataGrid1.CurrentPageIndex = e.NewPageIndex
            LoadDataSet(intDefYear, , , 1, , , FindWhereText())
        End If
    End Sub

    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        BtnAddStatus()
        ViewState("strWorkStatus") = "add"
        TxtClear()
    End Sub

    ''' <summary>
    ''' A valid selected row is required, because UpdateEditData takes the old key from that row's
    ''' cells 1 and 2.
    ''' </summary>
    Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        If DataGrid1.Items.Count > 0 Then
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                Show("請點選一筆資料。")
                Return
            End If
        Else
            Show("請點選一筆資料。")
            Return
        End If
        ViewState("strWorkStatus") = "edit"
        BtnAddStatus()
        '避免可以修改的到主鍵
        TBYear.Enabled = False
        TBID.Enabled = False
    End Sub


    ''' <summary>
    ''' Cancel can end any mode, including search, so the search button caption is reset to its
    ''' first-click label along with the reload.
    ''' </summary>
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        ViewState("strWorkStatus") = "cancel"
        LoadDataSet(intDefYear, , , 1, , , FindWhereText())
        BtnSaveStatus()
        BtnSearch.Text = "查詢"
    End Sub

    ''' <summary>
    ''' Runs CheckAllInputData first. The status chooses update or insert, and an "N" result returns
    ''' early so the page stays in edit or add mode with the user's input intact.
    ''' </summary>
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim strActResult As String
        strActResult = CheckAllInputData()
        If strActResult = "OK" Then
            If ViewState("strWorkStatus") = "edit" Then
                If UpdateEditData() = "N" Then
                    Return
                End If
            ElseIf ViewState("strWorkStatus") = "add" Then
                If UpdateAddData() = "N" Then
                    Return
                End If
                ViewState("strAddFinish") = Trim(TBID.Text)
                ' Page_PreRender sees this value in the same request and moves the grid to the
                ' page holding the new code.
                strAddID = Trim(TBID.Text)

            End If
            ' "save" is a browse status, so Page_PreRender refreshes the panel from the database
            ' after the reload.
            ViewState("strWorkStatus") = "save"
            LoadDataSet(intDefYear, , , 1, , , FindWhereText())
            BtnSaveStatus()
        Else
            Show(strActResult)
            Return
        End If

    End Sub

    ''' <summary>
    ''' Deletes the selected grid row and reloads. A database error is only shown, and the reload
    ''' still happens.
    ''' </summary>
    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click

        If DataGrid1.Items.Count > 0 Then
            UpdateDeleteData()

            ViewState("strWorkStatus") = "Delete"

            '該頁不是第一頁
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                DataGrid1.CurrentPageIndex -= 1
            End If
            LoadDataSet(intDefYear, , , 1, , , FindWhereText())
        Else
            Show("無資料可刪除")
        End If
    End Sub

    Private Sub BtnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnExit.Click
    End Sub


    ''' <summary>
    ''' One button with two steps, told apart by its caption. The first click enters search mode and
    ''' relabels it. The second click stores the criteria, returns to page 0 and runs the query. The
    ''' selection of -1 is raised to 0 by Page_PreRender.
    ''' </summary>
    Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        If sender.text = "查詢" Then
            ViewState("strWorkStatus") = "search"
            TxtSearchStatus()
            sender.text = "開始"
        Else
            DataGrid1.CurrentPageIndex = 0
            DataGrid1.SelectedIndex = -1
            '塞查詢條件
            ViewState("strFindID") = TBID.Text
            ViewState("strFindName") = TBName.Text

            LoadDataSet(intDefYear, , , 1, , , FindWhereText())
            sender.text = "查詢"

            BtnSaveStatus()
            ViewState("strWorkStatus") = ""
        End If
    End Sub

    ''' <summary>
    ''' Builds the extra condition from stored criteria, with name taking precedence over code. Name
    ''' is a prefix LIKE and code is an exact match, and single quotes are doubled, so O'B becomes "
    ''' and bizName like 'O''B%'". With no criteria it returns "".
    ''' </summary>
    Private Function FindWhereText() As String
        Dim strFindID As String = ViewState("strFindID")
        Dim strFindName As String = ViewState("strFindName")
        If strFindName <> "" Then
            Return " and bizName like '" & Replace(strFindName, "'", "''") & "%'"
        End If
        If strFindID <> "" Then
            Return " and  bizCode= '" & Replace(strFindID, "'", "''") & "'"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Only records the status. "Print" counts as browsing in Page_PreRender.
    ''' </summary>
    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        ViewState("strWorkStatus") = "Print"
    End Sub

    Private Sub BtnImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnImport.Click
        ImportLastYearData(intDefYear)
        LoadDataSet(intDefYear, , , 1, , , FindWhereText())
    End Sub

    ''' <summary>
    ''' Copies every row of year parYear - 1 into parYear with one INSERT ... SELECT, but only when
    ''' parYear has no rows yet. Stop flags reset to '0', stop dates are kept, and the create date
    ''' is built from parYear + 1911. For example, 113 gives '2024/01/01'.
    ''' </summary>
    Private Sub ImportLastYearData(ByVal parYear As Integer)
        Dim strSqlTxt As String
        Dim objDT As DataTable
        Dim objCmd As New SqlCommand
        Dim objCn As SqlConnection = NewConn(Nothing, Nothing)
        objCn.Open()

        Try
            strSqlTxt = " Select * From codBizName Where codCodeVer=" & parYear & ""
            With objCmd
                .Connection = objCn
                .CommandText = strSqlTxt
                .CommandType = CommandType.Text
                ' The same command and open connection are reused afterwards for the insert.
                objDT = GetDbTable(objCmd, Nothing, Nothing, -1)
            End With

            '檢查是否已匯入過該年度資料
            If objDT.Rows.Count > 0 Then
                Show("本年度資料已存在，無法將上年度資料轉入今年度。如要匯入資料，請將本年度資料刪除。")
                ' Leaving the Try here still runs Finally, so the command is disposed and the
                ' connection closed.
                Return
            End If

            strSqlTxt = "Insert Into codBizName( codCodeVer, BizCode, BizName, bizAliasNo, bizAliasName, bizCreateDate, " _
                & " bizStopFlag , bizStopDate )  "
            strSqlTxt = strSqlTxt & " SELECT " & parYear & " , BizCode, BizName, bizAliasNo, bizAliasName, convert( varchar, (" & parYear & " +1911)) + '/01/01' AS bizCreateDate , " _
                & " '0' As bizStopFlag , bizStopDate " _
                  & " FROM codBizName Where codCodeVer= " & parYear - 1 & " "

            With objCmd
                .CommandText = strSqlTxt
                .ExecuteNonQuery()
            End With

            Show("匯入成功。")
        Catch objErr As Exception
            Show(objErr.Message)
        Finally
            objCmd.Dispose()
            Call CloseConn(objCn)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "OK" or the message for the first failing check. Code and name are required, and
    ''' whitespace alone counts as empty. The dates are optional but must parse with StrToDate when
    ''' given.
    ''' </summary>
    Private Function CheckAllInputData()
        If Trim(TBID.Text) = "" Then
            Return "請輸入代碼。"
        End If

        If Trim(TBName.Text) = "" Then
            Return "請輸入名稱。"
        End If

        If Trim(TBCreateDate.Text) <> "" Then
            If StrToDate(TBCreateDate.Text, 0) Is Nothing Then
                Return "建立日期格式錯誤。"
            End If
        End If

        If Trim(TBStopDate.Text) <> "" Then
            If StrToDate(TBStopDate.Text, 0) Is Nothing Then
                Return "停用日期格式錯誤。"
            End If
        End If

        Return "OK"
    End Function

    Private Function CheckDataExistStatus(ByVal parID As String) As Integer
        Return 0

    End Function

    Private Sub UpdateDeleteData()
        Dim objCmd As New SqlCommand

        ' Deletion proceeds only when CheckDataExistStatus returns less than 1. Otherwise the
        ' in-use message is shown and nothing is run.
        If CheckDataExistStatus(Trim(TBID.Text)) < 1 Then
            With objCmd
                .CommandText = " Delete From  codBizName Where  codCodeVer=@parOldcodCodeVer and  bizCode=@paroldbizCode "
                With .Parameters
                    ' The key comes from the selected grid row, with cell 1 as the year and cell 2
                    ' as the code, not from the panel's text boxes.
                    .Add(New SqlParameter("@paroldcodCodeVer", DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text))
                    .Add(New SqlParameter("@paroldbizCode", DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text))
                End With
                Try
                    .Connection = NewConn(Nothing, Nothing)
                    .CommandType = CommandType.Text
                    .Connection.Open()
                    .ExecuteNonQuery()
                Catch objErr As Exception
                    Show(objErr.Message)
                Finally
                    .Parameters.Clear()
                    .Connection.Close()
                End Try
            End With
        Else
            Show("此承辦業務別已經使用中，無法刪除。")
        End If
    End Sub

    ''' <summary>
    ''' Rewrites every column of the row identified by the old key taken from the selected grid row.
    ''' Returns "Y" on success and "N" after showing the database error.
    ''' </summary>
    Private Function UpdateEditData() As String
        Dim objCmd As New SqlCommand

        With objCmd
            .CommandText = " Update codBizName Set codCodeVer=@parcodCodeVer, bizCode=@parbizCode, bizName=@parbizName , " _
                & "bizAliasNo=@parbizAliasNo, bizAliasName=@parbizAliasName, bizCreateDate=@parbizCreateDate , " _
                & "bizStopFlag=@parbizStopFlag, bizStopDate=@parbizStopDate  " _
                & "Where  codCodeVer=@paroldcodCodeVer and  bizCode=@paroldbizCode "

            With .Parameters
                .Add(New SqlParameter("@parcodCodeVer", TBYear.Text))
                .Add(New SqlParameter("@parbizCode", TBID.Text))
                .Add(New SqlParameter("@parbizName", TBName.Text))
                ' An empty alias number or alias name is stored as NULL rather than as an empty
                ' string.
                .Add(New SqlParameter("@parbizAliasNo", IIf(TBNo.Text = "", DBNull.Value, TBNo.Text)))
                .Add(New SqlParameter("@parbizAliasName", IIf(TBAlias.Text = "", DBNull.Value, TBAlias.Text)))
                .Add(New SqlParameter("@parbizStopFlag", DDLStop.SelectedValue))

                ' CheckAllInputData has already rejected unparsable non-empty dates, so Nothing
                ' here means the box was empty and the column becomes NULL.
                If StrToDate(TBCreateDate.Text, 0) Is Nothing Then
                    .Add(New SqlParameter("@parbizCreateDate", DBNull.Value))
                Else
                    .Add(New SqlParameter("@parbizCreateDate", StrToDate(TBCreateDate.Text, 0)))
                End If

                If StrToDate(TBStopDate.Text, 0) Is Nothing Then
                    .Add(New SqlParameter("@parbizStopDate", DBNull.Value))
                Else
                    .Add(New SqlParameter("@parbizStopDate", StrToDate(TBStopDate.Text, 0)))
                End If

                ' The old key is needed because the SET list also writes codCodeVer and bizCode.
                ' The WHERE clause has to match the row as it was.
                .Add(New SqlParameter("@paroldcodCodeVer", DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text))
                .Add(New SqlParameter("@paroldbizCode", DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text))

            End With

            Try
                .Connection = NewConn(Nothing, Nothing)
                .Connection.Open()
                .ExecuteNonQuery()
                ' Returning inside Try still runs Finally, which clears the parameters, disposes
                ' the command and closes the connection.
                Return "Y"
            Catch objErr As Exception
                Show(objErr.Message)
                Return "N"
            Finally
                .Parameters.Clear()
                objCmd.Dispose()
                .Connection.Close()
            End Try
        End With

    End Function

    ''' <summary>
    ''' Inserts the panel values with the same empty-to-NULL rules as UpdateEditData, but takes the
    ''' year and code from the text boxes. Returns "Y", or "N" after showing the error.
    ''' </summary>
    Private Function UpdateAddData()
        Dim objCmd As New SqlCommand

        With objCmd
            .CommandText = " Insert Into codBizName (  codCodeVer, bizCode, bizName, bizAliasNo, bizAliasName, bizCreateDate, " & _
                "bizStopFlag, bizStopDate " & _
                " ) Values ( " & _
                " @parcodCodeVer, @parbizCode, @parbizName, @parbizAliasNo, @parbizAliasName , @parbizCreateDate, " & _
                "@parbizStopFlag, @parbizStopDate " & _
                " ) "

            With .Parameters
                .Add(New SqlParameter("@parcodCodeVer", TBYear.Text))
                .Add(New SqlParameter("@parbizCode", TBID.Text))
                .Add(New SqlParameter("@parbizName", TBName.Text))
                .Add(New SqlParameter("@parbizAliasNo", IIf(TBNo.Text = "", DBNull.Value, TBNo.Text)))
                .Add(New SqlParameter("@parbizAliasName", IIf(TBAlias.Text = "", DBNull.Value, TBAlias.Text)))
                .Add(New SqlParameter("@parbizStopFlag", DDLStop.SelectedValue))

                If StrToDate(TBCreateDate.Text, 0) Is Nothing Then
                    .Add(New SqlParameter("@parbizCreateDate", DBNull.Value))
                Else
                    .Add(New SqlParameter("@parbizCreateDate", StrToDate(TBCreateDate.Text, 0)))
                End If

                If StrToDate(TBStopDate.Text, 0) Is Nothing Then
                    .Add(New SqlParameter("@parbizStopDate", DBNull.Value))
                Else
                    .Add(New SqlParameter("@parbizStopDate", StrToDate(TBStopDate.Text, 0)))
                End If
            End With

            Try
                .Connection = NewConn(Nothing, Nothing)
                .Connection.Open()
                .ExecuteNonQuery()
                Return "Y"
            Catch ex As SqlException
                Show(ex.Message)
                Return "N"
            Catch objErr As Exception
                Show(objErr.Message)
                Return "N"
            Finally
                .Parameters.Clear()
                objCmd.Dispose()
                .Connection.Close()
            End Try
        End With

    End Function

End Class
