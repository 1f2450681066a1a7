Imports DB.Base.BIZ
Imports DB.BasicData.DAT
Imports System.Drawing.Color
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDateFun
Imports System.Data.SqlClient
Imports ToolsFun.WebDDListFun
Imports ToolsFun.WebMsgFun


''' <summary>
''' Form Web class FrmDepCode
''' </summary>
Partial Class FrmDepCode
 Inherits System.Web.UI.Page

#Region " Web Form 設計工具產生的程式碼 "

    ' 這個呼叫為 Web Form 設計工具所需的。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    '注意: 下一行為 Web Form 設計工具所需的
    '如果已修改，請用程式碼編輯器來進行修改。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ' CODEGEN: 這個方法呼叫是 Web Form 設計工具所需的
        ' 請不要使用程式碼編輯器來進行修改。
        InitializeComponent()
    End Sub

#End Region
 Dim objMasterDT As New DataTable
 Dim BindFlag As Boolean = False
 Dim strAddID As String
 Dim intDefYear, intDefMonth As Integer

 '登入者資訊 變數
 Dim strDefDepNo, strDefUserNo, strDefUserName, strDefDepName, strDefRankNo As String '登入者--部門代號,使用者代號,使用者名稱,部門名稱

 '*******************************************************************************************
 '** Function: Page_Load
 '** Abstract: 進入點
 '** Input: ByVal sender As System.Object, ByVal e As System.EventArgs
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
  BtnExit.Visible = False
  BtnPrint.Visible = False

  '登入者資訊
  intDefYear = Session("Default_Year") : intDefMonth = Session("Default_Month")
  strDefDepNo = Session("Default_UnitNo") : strDefUserNo = Session("Default_UserNo")
  strDefUserName = Session("Default_UserName") : strDefDepName = Session("Default_UnitName")
  strDefRankNo = Session("Default_RankNo")

  If IsPostBack = False Then
   ' Only teams valid as of today are offered; ShowGridSelectData adds a record's teaCode that is
   ' no longer in the list, so a save keeps it.
   Call ToolsFun.WebDDListFun.SetItems(DDLTeam, DB.BasicData.DAT.BasicDataDT.GetTeamDT("", Nothing, Nothing, Today, Nothing, Nothing), Nothing, Nothing, False, False)
   ' On first load the filter comes from the hidden TBFindSql field, which BtnSearch_Click fills
   ' with the current search fragment.
   Call LoadDataSet(intDefYear, , , , , TBFindSql.Value)
   Call BtnSaveStatus()

   '設定刪除的確認訊息
   BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
  End If

 End Sub 'Page_Load

 '*******************************************************************************************
 '** Function: LoadDataSet
 '** Abstract: 載入資料
 '** Input: ByVal parYear As String = Nothing, _
 '**        ByVal parID As String = Nothing, _
 '**        ByVal parName As String = Nothing, _
 '**        ByVal parDate As String = Nothing)
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub LoadDataSet(Optional ByVal parYear As String = Nothing, _
                         Optional ByVal parID As String = Nothing, _
                         Optional ByVal parName As String = Nothing, _
                         Optional ByVal parLevel As Integer = 1, _
                         Optional ByVal parDate As String = Nothing, _
                         Optional ByVal parWhereTxt As String = Nothing, _
                         Optional ByVal parOrderTxt As String = Nothing)

  '取得部門資料
  objMasterDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(" Select *  ", parID, parName, parDate, 0, False, parWhereTxt, parOrderTxt)

  ' Binding is deferred to Page_PreRender through BindFlag. Handlers that change CurrentPageIndex
  ' after loading still take effect, and the grid binds only once.
  DataGrid1.DataSource = objMasterDT
  BindFlag = True

 End Sub ' LoadDataSet

 '*******************************************************************************************
 '** Function: ShowGridSelectData()
 '** Abstract: 顯示資料
 '** Input: ByVal parRow As DataRow()
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub ShowGridSelectData(ByVal parRow As DataRow)
  With parRow
   TBID.Text = .Item("dptCode") & "" '代碼
   TBNo.Text = .Item("dptAliasNo") & "" '代碼
   TBAliasName.Text = .Item("dptAliasName") & "" '代碼
   TBName.Text = .Item("dptName") & "" '內容
   TBLevel.Text = .Item("dptLevel") & ""

   DDLBgtFlag.SelectedIndex = FindIdx(DDLBgtFlag.Items, .Item("dptBgtFlag") & "", False) '預算部門別	dptBgtFlag
   DDLBizFlag.SelectedIndex = FindIdx(DDLBizFlag.Items, .Item("dptWorkFlag") & "", False) '業務部門別	dptWorkFlag
   DDLCtrlFlag.SelectedIndex = FindIdx(DDLCtrlFlag.Items, .Item("depCtrlAllFlag") & "", False) '列管部門別	depCtrlAllFlag
   DDLTeamFlag.SelectedIndex = FindIdx(DDLTeamFlag.Items, .Item("dptTeamFlag") & "", False) '隊別旗號	dptTeamFlag
   If FindIdx(DDLTeam.Items, .Item("teaCode") & "", False) < 0 Then DDLTeam.Items.Add(.Item("teaCode") & "")
   DDLTeam.SelectedIndex = FindIdx(DDLTeam.Items, .Item("teaCode") & "", False) '隊別代碼	teaCode
   DDLStop.SelectedIndex = FindIdx(DDLStop.Items, Trim(.Item("dptStopFlag") & ""), False) '停用註記	dptStopFlag
   TBStopDate.Text = BaseBiz.WDateToCDate(.Item("dptStopDate") & "") '停用日期	dptStopDate
   TBCreateDate.Text = BaseBiz.WDateToCDate(.Item("dptCreateDate") & "") '建立日期	dptCreateDate
  End With

 End Sub

 
 '*******************************************************************************************
 '** Function: GetCurrentData
 '** Abstract: 取目前資料
 '** Input: ByVal parYear As String
 '**        ByVal parID As String, _
 '**        ByVal parWhereTxt As String = Nothing, _
 '**        ByVal parOrderTxt As String = Nothing)
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub GetCurrentData(ByVal parYear As String, _
                            ByVal parID As String, _
                            Optional ByVal parWhereTxt As String = Nothing, _
                            Optional ByVal parOrderTxt As String = Nothing)


  If parYear = Nothing Then
   parYear = ToolsFun.WebDateFun.GetWorkCYear(Nothing, 0)
  End If

  Dim objDepDT As DataTable = New DataTable

  ' The current search filter is applied so the fields show the same record the grid row shows.
  objDepDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(" Select *  ", parID, Nothing, Nothing, 0, False, GetFindSql(), parOrderTxt)
  With objDepDT
   If .Rows.Count > 0 Then
    ShowGridSelectData(.Rows(0))
   End If
   ' The table is only a lookup source, so it is disposed once its row has been copied into the
   ' form.
   .Dispose()
  End With

 End Sub 'GetCurrentData

 '*******************************************************************************************
 '** Function: MoveToCurrentData
 '** Abstract: 移動到所取資料
 '** Input: ByVal parYear As String
 '**        ByVal parID As String, _
 '**        ByVal parWhereTxt As String = Nothing, _
 '**        ByVal parOrderTxt As String = Nothing)
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub MoveToCurrentData(ByVal parYear As String, _
                               ByVal parID As String, _
                            Optional ByVal parWhereTxt As String = Nothing, _
                            Optional ByVal parOrderTxt As String = Nothing)

  If parYear = Nothing Then
   parYear = ToolsFun.WebDateFun.GetWorkCYear(Nothing, 0)
  End If
  Dim objDepDT As DataTable = New DataTable
  Dim rowCount As Integer

  objDepDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(" Select *  ", Nothing, Nothing, Nothing, 0, False, parWhereTxt, parOrderTxt)

  With objDepDT

   If .Rows.Count > 0 Then
    For rowCount = 0 To .Rows.Count - 1
     If .Rows(rowCount).Item("dptCode") = parID Then
      ShowGridSelectData(.Rows(rowCount))
      ' The grid is rebound to this full table so the page index computed below refers to the same
      ' rows.
      DataGrid1.DataSource = objDepDT
      ' Maps the row's position in the whole filtered table to a page and a row on that page. With
      ' PageSize 10 and rowCount 23, the grid goes to page 2 (the third page) and row 3 on it.
      DataGrid1.SelectedIndex = rowCount Mod DataGrid1.PageSize
      DataGrid1.CurrentPageIndex = rowCount \ DataGrid1.PageSize '被除數(欲註冊的鍵值位置): 除數(每一頁所顯示的資料數)
      DataGrid1.DataBind()
      Exit For
     Else
      ' The "not found" message is shown only after the last row fails to match. An empty table
      ' shows no message at all.
      If rowCount = .Rows.Count - 1 Then
       ToolsFun.WebMsgFun.Show("找不到該筆資料。")
      End If
     End If
    Next
   End If
   .Dispose()
  End With

 End Sub

 '*******************************************************************************************
 '** Function: Page_PreRender
 '** Abstract: Grid資料與採購單資料
 '** Input: ByVal sender As System.Object, ByVal e As System.EventArgs
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
  If BindFlag Then
   DataGrid1.DataBind()
   BindFlag = False
  End If

  ' In add, edit or search mode the form fields belong to the user and must not be overwritten
  ' from the database. Only the selection marker is redrawn then.
  If Me.ViewState("strWorkStatus") <> "add" AndAlso _
     Me.ViewState("strWorkStatus") <> "edit" AndAlso _
     Me.ViewState("strWorkStatus") <> "search" Then

   If DataGrid1.Items.Count > 0 Then
    ' SelectedIndex can point past the rows after a delete or a page change. It is clamped into
    ' 0..Items.Count-1 before it is used as an index.
    If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
     DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
    ElseIf DataGrid1.SelectedIndex < 0 Then
     DataGrid1.SelectedIndex = 0
    End If
    '說明:Grid中選定資料的編號

    If strAddID <> Nothing Then
     Call MoveToCurrentData(Session("Default_Year"), strAddID, GetFindSql())
     strAddID = Nothing
    Else
     ' Cells(1) holds dptCode. The delete check reads the same cell, so the grid column order must
     ' keep the code second.
     Call GetCurrentData(Session("Default_Year"), DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text)
    End If

    ' The "V" in the first cell marks the current row. It is set after binding, so a rebind clears
    ' it.
    DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
   Else
    ' With no rows there is nothing to show, so the fields are reset to add-mode defaults.
    Call TxtClear()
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

 '*******************************************************************************************
 '** Function: GetCurrentIndex
 '** Abstract: 設定目前索引
 '** Input: 
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub GetCurrentIndex()
  ' These saved values let DataGrid1_SelectedIndexChanged put the selection back while the form is
  ' busy.
  Me.ViewState("intPageNo") = DataGrid1.CurrentPageIndex
  Me.ViewState("intRecNo") = DataGrid1.SelectedIndex
 End Sub 'GetCurrentIndex

 '*******************************************************************************************
 '** Function: TBSearchSql_TextChanged
 '** Abstract: 按部門TextBox一下搜尋
 '** Input: ByVal sender As System.Object, ByVal e As System.EventArgs
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub TBSearchSql_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
  If TBSearchSql.Text <> "" Then
   MoveToCurrentData(Session("Default_Year"), TBSearchSql.Text, GetFindSql())
  End If
  ' Putting the prompt back means the next code typed is a change again, so TextChanged fires for
  ' it.
  TBSearchSql.Text = "輸入部門代碼"
 End Sub

 '*******************************************************************************************
 '** Function: BtnAddStatus
 '** Abstract: 新增中
 '** Input: 
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub BtnAddStatus()
  BtnAdd.Enabled = False
  BtnEdit.Enabled = False
  BtnDelete.Enabled = False
  BtnSave.Enabled = True
  BtnCancel.Enabled = True
  BtnSearch.Enabled = False
  BtnPrint.Enabled = False

  TBID.Enabled = True
  TBLevel.Enabled = True
  DDLTeam.Enabled = True

  TBNo.Enabled = True
  TBAliasName.Enabled = True
  TBName.Enabled = True
  DDLBizFlag.Enabled = True
  DDLBgtFlag.Enabled = True
  DDLCtrlFlag.Enabled = True
  DDLTeamFlag.Enabled = True
  TBCreateDate.Enabled = True
  DDLStop.Enabled = True
  TBStopDate.Enabled = True

  Call GetCurrentIndex()

 End Sub 'BtnAddStatus

 '*******************************************************************************************
 '** Function: BtnSaveStatus
 '** Abstract: 儲存
 '** Input: 
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub BtnSaveStatus()
  BtnAdd.Enabled = True
  BtnEdit.Enabled = True
  BtnDelete.Enabled = True
  BtnSave.Enabled = False
  BtnCancel.Enabled = False
  BtnSearch.Enabled = True
  BtnPrint.Enabled = True

  '資料維護欄位
  TBID.Enabled = False
  TBLevel.Enabled = False
  DDLTeam.Enabled = False

  TBNo.Enabled = False
  TBAliasName.Enabled = False
  TBName.Enabled = False
  DDLBizFlag.Enabled = False
  DDLBgtFlag.Enabled = False
  DDLCtrlFlag.Enabled = False
  DDLTeamFlag.Enabled = False
  TBCreateDate.Enabled = False
  DDLStop.Enabled = False
  TBStopDate.Enabled = False
  ' These colours undo the yellow set by TxtSearchStatus.
  TBID.BackColor = White
  TBName.BackColor = White
 End Sub ' BtnSaveStatus

 '*******************************************************************************************
 '** Function: TxtClear
 '** Abstract: 清除所有的資料
 '** Input: 
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub TxtClear()
  TBID.Text = ""
  TBName.Text = ""
  TBNo.Text = ""
  TBLevel.Text = ""
  TBAliasName.Text = ""
  ' -1 clears the selection, so SelectedValue is "" if the lists are saved unchanged.
  DDLTeam.SelectedIndex = -1
  DDLBgtFlag.SelectedIndex = -1
  DDLBizFlag.SelectedIndex = -1
  DDLCtrlFlag.SelectedIndex = -1
  DDLTeamFlag.SelectedIndex = -1
  ' A new record's create date defaults to today.
  TBCreateDate.Text = BaseBiz.WDateToCDate(Today)
  ' Index 0 is the default stop state, matching the value UpdateAddData stores from SelectedIndex.
  DDLStop.SelectedIndex = 0
  TBStopDate.Text = ""
 End Sub ' TxtClear

 '*******************************************************************************************
 '** Function: TxtSearchStatus
 '** Abstract: 搜尋中
 '** Input: 
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub TxtSearchStatus()
  BtnAdd.Enabled = False
  BtnEdit.Enabled = False
  BtnDelete.Enabled = False
  BtnSave.Enabled = False
  BtnCancel.Enabled = True
  BtnSearch.Enabled = True
  BtnPrint.Enabled = False

  TxtClear()

  ' In search mode only the code and name can be typed in, marked in yellow, because GetFindSql
  ' filters on those two only.
  TBCreateDate.Enabled = False
  TBID.Enabled = True
  TBID.BackColor = LightYellow
  TBName.Enabled = True
  TBName.BackColor = LightYellow

  TBNo.Enabled = False
  TBStopDate.Enabled = False
  DDLTeam.Enabled = False
  DDLStop.Enabled = False
  Call GetCurrentIndex()

 End Sub 'TxtSearchStatus

 '*******************************************************************************************
 '** Function: DataGrid1_SelectedIndexChanged
 '** Abstract: 選到哪筆
 '** Input: ByVal sender As System.Object, ByVal e As System.EventArgs
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
  If Me.ViewState("strWorkStatus") = "add" Or _
     Me.ViewState("strWorkStatus") = "edit" Or _
     Me.ViewState("strWorkStatus") = "search" Then
   ' While adding, editing or searching, a click on the grid is undone by restoring the row saved
   ' by GetCurrentIndex, so the form and the selected row stay in step.
   DataGrid1.SelectedIndex = Me.ViewState("intRecNo")
  End If
 End Sub

 '*******************************************************************************************
 '** Function: DataGrid1_ItemDataBound
 '** Abstract: Grid資料變化時，順便處理日期格式
 '** Input: ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
  ' Header, footer and pager rows have no data cells to format.
  If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
   ' Cells 4 and 6 hold dates that are converted for display. Cell 5 is shown as Y only when its
   ' value is exactly "1".
   e.Item.Cells(4).Text = BaseBiz.WDateToCDate(e.Item.Cells(4).Text)
   e.Item.Cells(5).Text = IIf(e.Item.Cells(5).Text = "1", "Y", "N")
   e.Item.Cells(6).Text = BaseBiz.WDateToCDate(e.Item.Cells(6).Text)
  End If
 End Sub 'DataGrid1_ItemDataBound

 '*******************************************************************************************
 '** Function: DataGrid1_PageIndexChanged
 '** Abstract: Grid換頁
 '** Input: ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
  ' Paging is ignored during add, edit or search. A reload would replace the rows behind the form
  ' being filled in.
  If Me.ViewState("strWorkStatus") <> "add" AndAlso _
     Me.ViewState("strWorkStatus") <> "edit" AndAlso _
     Me.ViewState("strWorkStatus") <> "search" Then
   DataGrid1.CurrentPageIndex = e.NewPageIndex
   Call LoadDataSet(intDefYear, , , , , GetFindSql())
  End If
 End Sub 'DataGrid1_PageIndexChanged

 '*******************************************************************************************
 '** Function: DataGrid1_ItemCreated
 '** Abstract: Grid載入時
 '** Input: ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub DataGrid1_ItemCreated(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
 End Sub

 '*******************************************************************************************
 '** Function: BtnAdd_Click
 '** Abstract: 新增鈕
 '** Input: ByVal sender As System.Object, ByVal e As System.EventArgs
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
  Call BtnAddStatus()
  ' BtnAddStatus saves the current page and row through GetCurrentIndex before TxtClear empties
  ' the fields.
  Me.ViewState("strWorkStatus") = "add"
  Call TxtClear()
 End Sub

 '*******************************************************************************************
 '** Function: BtnEdit_Click
 '** Abstract: 修改鈕
 '** Input: ByVal sender As System.Object, ByVal e As System.EventArgs
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
  If DataGrid1.Items.Count > 0 Then
   ' SelectedIndex must point to a row on the current page before editing starts.
   If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > (DataGrid1.Items.Count - 1) Then
    Call ToolsFun.WebMsgFun.Show("請點選一筆資料。")
   Else
    Me.ViewState("strWorkStatus") = "edit"
    Call BtnAddStatus()
    ' dptCode is the key in the update's WHERE clause, so it cannot be changed while editing.
    TBID.Enabled = False '修改不能動到主鍵
   End If
  Else
   Call ToolsFun.WebMsgFun.Show("請點選一筆資料。")
  End If
 End Sub

 '*******************************************************************************************
 '** Function: BtnCancel_Click
 '** Abstract: 取消鈕
 '** Input: ByVal sender As System.Object, ByVal e As System.EventArgs
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
  Me.ViewState("strWorkStatus") = "cancel"
  Call LoadDataSet(intDefYear, , , , , GetFindSql())
  Call BtnSaveStatus()
  ' Cancelling out of search mode must relabel the button so the next click opens search again
  ' instead of running it.
  BtnSearch.Text = "查詢"
 End Sub

 '*******************************************************************************************
 '** Function: BtnSave_Click
 '** Abstract: 儲存鈕
 '** Input: ByVal sender As System.Object, ByVal e As System.EventArgs
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
  Dim strWarnMessage As String

  ' CheckAllInputData returns "OK" or the first failing message. The checks run in order: code,
  ' name, create date, stop date.
  strWarnMessage = CheckAllInputData()
  If strWarnMessage = "OK" Then
   If Me.ViewState("strWorkStatus") = "edit" Then
    ' "N" means the error has already been shown. The form stays in edit or add mode so the input
    ' is not lost.
    If UpdateEditData() = "N" Then
     Return  '執行資料庫更新錯誤，停止程式
    End If

   ElseIf Me.ViewState("strWorkStatus") = "add" Then
    If UpdateAddData() = "N" Then
     Return  '執行資料庫更新錯誤，停止程式
    End If
    ' strAddID lets this request's Page_PreRender move the grid to the page holding the new code.
    Me.ViewState("strAddFinish") = Trim(TBID.Text)
    strAddID = Trim(TBID.Text)
   End If
   ' "save" takes the form out of edit mode, so Page_PreRender refills the fields from the
   ' database.
   Me.ViewState("strWorkStatus") = "save"
   Call LoadDataSet(intDefYear, , , , , GetFindSql())
   Call BtnSaveStatus()
  Else
   Call ToolsFun.WebMsgFun.Show(strWarnMessage)
  End If
 End Sub

 '*******************************************************************************************
 '** Function: BtnDelete_Click
 '** Abstract: 刪除鈕
 '** Input: ByVal sender As System.Object, ByVal e As System.EventArgs
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
  If DataGrid1.Items.Count > 0 Then
   '資料刪除試中
   Dim blnDeleted As Boolean = UpdateDeleteData()
   ' "Delete" is none of add, edit or search, so Page_PreRender reselects a row and refills the
   ' form after the reload.
   Me.ViewState("strWorkStatus") = "Delete"
   '刪完後，跳到第一筆
   If blnDeleted And DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
    DataGrid1.CurrentPageIndex -= 1
   End If
   Call LoadDataSet(intDefYear, , , , , GetFindSql())
  Else
   Call ToolsFun.WebMsgFun.Show("無資料可刪除")
  End If
 End Sub

 '*******************************************************************************************
 '** Function: BtnExit_Click
 '** Abstract: 結束鈕
 '** Input: ByVal sender As System.Object, ByVal e As System.EventArgs
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub BtnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnExit.Click

 End Sub

 '*******************************************************************************************
 '** Function: BtnSearch_Click
 '** Abstract: 查詢
 '** Input: ByVal sender As System.Object, ByVal e As System.EventArgs
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
  ' The search button works in two steps. The first click, labelled "查詢", opens the search fields
  ' and relabels the button "開始". The second click runs the filter from the ID and name boxes.
  If sender.text = "查詢" Then
   Me.ViewState("strWorkStatus") = "search"
   Call TxtSearchStatus()
   sender.text = "開始"
  Else
   ' A new filter starts at the first page with nothing selected. The old page index could be past
   ' the end of the new result.
   DataGrid1.CurrentPageIndex = 0
   DataGrid1.SelectedIndex = -1
   Me.ViewState("strFindID") = TBID.Text
   Me.ViewState("strFindName") = TBName.Text
   ' The filter is stored in the ViewState keys first, because GetFindSql reads them. The result
   ' is also kept in the hidden field for Page_Load.
   TBFindSql.Value = GetFindSql()
   Call LoadDataSet(intDefYear, , , , , GetFindSql())
   sender.text = "查詢"

   Call BtnSaveStatus()
   ' An empty state lets Page_PreRender select and show a row again.
   Me.ViewState("strWorkStatus") = ""
  End If

 End Sub

 '*******************************************************************************************
 '** Function: BtnPrint_Click
 '** Abstract: 列印
 '** Input: ByVal sender As System.Object, ByVal e As System.EventArgs
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
  Me.ViewState("strWorkStatus") = "Print"
 End Sub

 ''' <summary>
 ''' Builds a WHERE fragment that starts with " and", or returns "" when no filter is set, for
 ''' appending to the query. Single quotes are doubled, so O'Neil becomes O''Neil. The name matches
 ''' as a prefix: "Fin" matches "Finance".
 ''' </summary>
 Private Function GetFindSql() As String
  Dim strFindSql As String = ""
  Dim strFindID As String = Me.ViewState("strFindID")
  Dim strFindName As String = Me.ViewState("strFindName")
  If strFindID <> "" Then
   strFindSql = " and  dptCode= '" + Replace(strFindID, "'", "''") + "'"
  End If
  If strFindName <> "" Then
   strFindSql &= " and dptName like '" + Replace(strFindName, "'", "''") + "%'"
  End If
  Return strFindSql
 End Function

 '*******************************************************************************************
 '** Function: CheckAllInputData
 '** Abstract: 檢查輸入資料
 '** Input: 
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Function CheckAllInputData()
  If Trim(TBID.Text) = "" Then
   Return "請輸入代碼。"
  End If

  If Trim(TBName.Text) = "" Then
   Return "請輸入名稱。"
  End If

  If Trim(TBCreateDate.Text) <> "" Then
   If ToolsFun.WebDateFun.StrToDate(TBCreateDate.Text, 0) Is Nothing Then
    Return "建立日期格式錯誤。"
   End If
  End If

  If Trim(TBStopDate.Text) <> "" Then
   If ToolsFun.WebDateFun.StrToDate(TBStopDate.Text, 0) Is Nothing Then
    Return "停用日期格式錯誤。"
   End If
  End If

  Return "OK"

 End Function

 '*******************************************************************************************
 '** Function: CheckDataExistStatus
 '** Abstract: 檢查資料存在狀況
 '** Input: ByVal parID As String
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Function CheckDataExistStatus(ByVal parID As String) As Integer
  ' Returns 1 if the department code appears in bgtBudget, actMain or actPay, and 0 otherwise. The
  ' code tested is read from the selected grid row's second cell, not from parID.
  Dim iExist As Integer
  Dim strSql As String

  'bgtBudget部門代碼
  strSql = "Select * from bgtBudget where  bgtDepCode='" + Replace(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text, "'", "''") + "'"
  ' A result that is Nothing, DBNull or empty all count as "no record uses this code".
  If GetDbVal(strSql) & "" = "" Then

   'actMain部門代碼
   strSql = " Select * from actMain where  IsNull(IsNull(NullIF(acmBgtUnitNo, ''), acmWorkUnitNo), acmMarkUnitNo)='" + Replace(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text, "'", "''") + "' "
   If GetDbVal(strSql) & "" = "" Then

    ' For actPay the department is acpBgtUnitNo unless it is NULL or empty, otherwise
    ' acpMarkUnitNo.
    strSql = " Select * from actPay where IsNull(NullIF(acpBgtUnitNo, ''), acpMarkUnitNo)='" + Replace(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text, "'", "''") + "' "
    If GetDbVal(strSql) & "" = "" Then
     iExist = 0
    Else
     iExist = 1
    End If
   Else
    iExist = 1
   End If
  Else
   iExist = 1
  End If

  Return iExist

 End Function

 '*******************************************************************************************
 '** Function: UpdateDeleteData
 '** Abstract: 資料刪除
 '** Input: 
 '** Returns: True when the row was deleted
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Function UpdateDeleteData() As Boolean
  Dim dbCmd As New SqlCommand   '建立資料庫指令變數(sqlClient)


  ' The row is deleted only when no budget or accounting table refers to the department.
  If CheckDataExistStatus(Trim(TBID.Text)) < 1 Then
   '//建立SQL新增指令//
   With dbCmd '宣告對此物件做newPOApp的運用，可視為一個dbCmd的縮寫 
    '刪除資料
    .CommandText = "Delete From codDepartName  Where dptCode=@pardptCode "
    '使用參數的方法
    With .Parameters
     .Add(New SqlParameter("@pardptCode", Trim(TBID.Text))) '主鍵
    End With
    .Connection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
    .CommandType = CommandType.Text
    Try
     .Connection.Open()
     .ExecuteNonQuery()
     UpdateDeleteData = True
    Catch se As Exception
     ' Database errors are shown to the user, not rethrown. BtnDelete_Click still reloads the grid
     ' afterwards.
     ToolsFun.WebMsgFun.Show(se.Message)
    Finally
     .Parameters.Clear()
     .Connection.Close()
    End Try
   End With
  Else
   Call ToolsFun.WebMsgFun.Show("此部門已經使用中，無法刪除。")
  End If

 End Function 'UpdateDeleteData


 '*******************************************************************************************
 '** Function: UpdateEditData
 '** Abstract: 資料更新
 '** Input: 
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Function UpdateEditData() As String
  Dim dbCmd As New SqlCommand

  With dbCmd
   .CommandText = _
    "  Update codDepartName " + _
    "Set   dptName=@pardptName, " + _
    "dptLevel=@pardptLevel, " + _
    "dptBgtFlag=@pardptBgtFlag, " + _
    "dptWorkFlag=@pardptWorkFlag, " + _
    "depCtrlAllFlag=@pardepCtrlAllFlag, " + _
    "dptTeamFlag=@pardptTeamFlag, " + _
    "teaCode=@parteaCode , " + _
    "dptAliasNo=@pardptAliasNo, " + _
    "dptAliasName=@pardptAliasName ,  " + _
    "dptCreateDate=@pardptCreateDate, " + _
    "dptStopFlag=@pardptStopFlag, " + _
    "dptStopDate=@pardptStopDate  " + _
    "Where dptCode=@pardptCode "

   '//建立參數 (parameter)//
   With .Parameters
    .Add(New SqlParameter("@pardptCode", Trim(TBID.Text)))

    .Add(New SqlParameter("@pardptName", Trim(TBName.Text)))
    ' Val reads leading digits and gives 0 for text that is not numeric. For example, "12abc" is
    ' stored as 12 and "" as 0.
    .Add(New SqlParameter("@pardptLevel", Val(Trim(TBLevel.Text))))
    .Add(New SqlParameter("@pardptBgtFlag", DDLBgtFlag.SelectedValue))
    .Add(New SqlParameter("@pardptWorkFlag", DDLBizFlag.SelectedValue))
    .Add(New SqlParameter("@pardepCtrlAllFlag", DDLCtrlFlag.SelectedValue))
    .Add(New SqlParameter("@pardptTeamFlag", DDLTeamFlag.SelectedValue))
    .Add(New SqlParameter("@parteaCode", DDLTeam.SelectedValue))
    ' Empty alias fields are stored as NULL, not as empty strings.
    .Add(New SqlParameter("@pardptAliasNo", IIf(Trim(TBNo.Text) = "", DBNull.Value, Trim(TBNo.Text))))
    .Add(New SqlParameter("@pardptAliasName", IIf(Trim(TBAliasName.Text) = "", DBNull.Value, Trim(TBAliasName.Text))))
    ' The stop flag stores the list position, not the item value, so the order of DDLStop items
    ' decides what is saved.
    .Add(New SqlParameter("@pardptStopFlag", DDLStop.SelectedIndex))

    ' Any text that does not parse is saved as NULL. CheckAllInputData has already rejected bad
    ' non-empty dates, so here this means the field is empty.
    If ToolsFun.WebDateFun.StrToDate(TBCreateDate.Text, 0) Is Nothing Then
     .Add(New SqlParameter("@pardptCreateDate", DBNull.Value))
    Else
     .Add(New SqlParameter("@pardptCreateDate", ToolsFun.WebDateFun.StrToDate(TBCreateDate.Text, 0)))
    End If

    If ToolsFun.WebDateFun.StrToDate(TBStopDate.Text, 0) Is Nothing Then
     .Add(New SqlParameter("@pardptStopDate", DBNull.Value))
    Else
     .Add(New SqlParameter("@pardptStopDate", ToolsFun.WebDateFun.StrToDate(TBStopDate.Text, 0)))
    End If
   End With


   ' The connection is created inside the Try, so a failure while opening it also returns "N" and
   ' shows its message.
   Try
    .Connection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
    .Connection.Open()
    .ExecuteNonQuery()
    Return "Y"
   Catch se As Exception
    ToolsFun.WebMsgFun.Show(se.Message)
    Return "N"
   Finally
    .Parameters.Clear()
    dbCmd.Dispose()
    .Connection.Close()
   End Try
  End With

 End Function


 '*******************************************************************************************
 '** Function: UpdateAddData
 '** Abstract: 資料新增
 '** Input: 
 '** Returns: 
 '** Description:
 '** Modiication history :
 '**     No.      Date     Programmer  Description
 '**     1.       
 '*******************************************************************************************
 Private Function UpdateAddData()
  Dim dbCmd As New SqlCommand


  '//建立SQL新增指令//
  With dbCmd
   .CommandText = " Insert into  部門名稱 " _
        + "(部門代碼 , 部門名稱, 部門代號 ,  隊別代碼 , 建立日期 , " _
        + "停用否 , 停用日期 ) " _
        + " Values( @parID, @parName,  @parNo, @parTeam, @parCreateDate, @parStop, @parStopDate )"

   ' This is the statement that runs. Its column list and the thirteen parameters below must stay
   ' in the same order and count as the update in UpdateEditData, or add and edit will store the
   ' fields differently.
   .CommandText = "  Insert Into codDepartName (  dptCode, dptName, dptLevel, dptBgtFlag, dptWorkFlag  ," + _
                  " depCtrlAllFlag, dptTeamFlag, teaCode, dptAliasNo, dptAliasName ," + _
                  " dptCreateDate, dptStopFlag, dptStopDate  ) Values (  @pardptCode, @pardptName, @pardptLevel, @pardptBgtFlag, @pardptWorkFlag ," + _
                  " @pardepCtrlAllFlag, @pardptTeamFlag, @parteaCode, @pardptAliasNo, @pardptAliasName ," + _
                  " @pardptCreateDate, @pardptStopFlag, @pardptStopDate  ) "


   '//建立參數 (parameter)//
   With .Parameters
    .Add(New SqlParameter("@pardptCode", Trim(TBID.Text)))

    .Add(New SqlParameter("@pardptName", Trim(TBName.Text)))
    .Add(New SqlParameter("@pardptLevel", Val(Trim(TBLevel.Text))))
    .Add(New SqlParameter("@pardptBgtFlag", DDLBgtFlag.SelectedValue))
    .Add(New SqlParameter("@pardptWorkFlag", DDLBizFlag.SelectedValue))
    .Add(New SqlParameter("@pardepCtrlAllFlag", DDLCtrlFlag.SelectedValue))
    .Add(New SqlParameter("@pardptTeamFlag", DDLTeamFlag.SelectedValue))
    .Add(New SqlParameter("@parteaCode", DDLTeam.SelectedValue))
    .Add(New SqlParameter("@pardptAliasNo", IIf(Trim(TBNo.Text) = "", DBNull.Value, Trim(TBNo.Text))))
    .Add(New SqlParameter("@pardptAliasName", IIf(Trim(TBAliasName.Text) = "", DBNull.Value, Trim(TBAliasName.Text))))

    .Add(New SqlParameter("@pardptStopFlag", DDLStop.SelectedIndex))

    If ToolsFun.WebDateFun.StrToDate(TBCreateDate.Text, 0) Is Nothing Then
     .Add(New SqlParameter("@pardptCreateDate", DBNull.Value))
    Else
     .Add(New SqlParameter("@pardptCreateDate", ToolsFun.WebDateFun.StrToDate(TBCreateDate.Text, 0)))
    End If

    If ToolsFun.WebDateFun.StrToDate(TBStopDate.Text, 0) Is Nothing Then
     .Add(New SqlParameter("@pardptStopDate", DBNull.Value))
    Else
     .Add(New SqlParameter("@pardptStopDate", ToolsFun.WebDateFun.StrToDate(TBStopDate.Text, 0)))
    End If
   End With

   Try
    .Connection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
    .Connection.Open()
    .ExecuteNonQuery()
    Return "Y"
   Catch db As SqlException
    Call ToolsFun.WebMsgFun.Show(db.Message)
    Return "N"
   Catch se As Exception
    Call ToolsFun.WebMsgFun.Show(se.Message)
    Return "N"
   Finally
    .Parameters.Clear()
    dbCmd.Dispose()
    .Connection.Close()
   End Try
  End With

 End Function 'UpdateAddData

End Class
