Imports DB.Base.BIZ.BaseDir.BaseDir_DA
Imports DB.BaseSql.DAT.BaseSql
Imports ToolsFun.ComFz
Imports ToolsFun.MsDbFun
Imports DB.BasicData.DAT.BasicDataDT
Imports DB.BasicData.DAT.BaseicDataMDL

Public Class FrmPhraseCode
    Inherits System.Web.UI.Page

#Region " Web Form 設計工具產生的程式碼 "

    '此為 Web Form 設計工具所需的呼叫。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    '注意: 以下為 Web Form 設計工具所需的程序
    '請勿使用程式碼編輯器進行修改。
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '於此做 InitializeComponent 方法的使用者程式碼
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Holds the phrase rows from the latest LoadDataSet call. Like every field here it is rebuilt
    ''' on each request, so it does not carry over between postbacks.
    ''' </summary>
    Dim objMasterDT As New DataTable '主資料集
    ''' <summary>
    ''' Set by LoadDataSet so that Page_PreRender binds the grid once, after all click handlers have
    ''' run. Several loads in one request therefore cost a single DataBind.
    ''' </summary>
    Dim BindFlag As Boolean = False
    ''' <summary>
    ''' Filled only by BtnSave_Click after a successful insert, and read by Page_PreRender in the
    ''' same request to jump to the new row. Being page fields, the values are gone by the next
    ''' postback.
    ''' </summary>
    Dim strAddID, strAddTeam As String   '判斷新增後指到新增資料
    '-------<取全域變數>------

    Dim strSysUserNo As String
    Dim intDefYear As Integer
    Dim intDefMonth As Integer
    Dim strDefTeamNo As String
    Dim strDefDepNo As String
    Dim strDefUserNo As String
    Dim strDefUserName As String
    Dim strDefDepName As String
    Dim strDefRankNo As String
    Dim strAddYear, strAddNo As String
    Dim strLoginDepName, strLoginUserName, strLoginDepNo, strLoginUserNo As String

    ''' <summary>
    ''' Each request copies the session values into fields, because the handlers and the SQL
    ''' parameters read those fields rather than the Session.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '-------<取全域變數>------
        intDefYear = Session("Default_Year")      '登入年度
        intDefMonth = Session("Default_Month")     '登入日期

        strDefDepNo = Session("Default_UnitNo")    '登入單位
        strDefUserNo = Session("Default_UserNo")   '登入人員
        strDefUserName = Session("Default_UserName") '登入人員姓名
        strDefDepName = Session("Default_UnitName") '登入單位名稱
        strDefRankNo = Session("Default_RankNo")  '查詢單位
        strDefTeamNo = Session("Default_TeamNo")  '查詢團隊
        strLoginDepName = Session("Login_UnitName")    '登入者單位
        strLoginUserName = Session("Login_UserName")   '登入者員工姓名
        strLoginDepNo = Session("Login_UnitNo")    '登入者單位
        strLoginUserNo = Session("Login_UserNo")   '登入者員工編號
        ' This system user number is what rows store in usrNo and what ownership checks compare
        ' against. The display name strDefUserName is only written into the audit columns.
        strSysUserNo = Session("Login_UserSysNo")   '登入者員工編號
        '-----------
        Dim sender_ShowBtn As String = Request.QueryString("ShowBtn")

        ' Exit and Print are hidden on every request, so BtnPrint is never shown even though the
        ' status methods enable and disable it.
        BtnExit.Visible = False
        BtnPrint.Visible = False
        If IsPostBack = False Then
            Call ChkPhraseCol()

            ' The back button appears only when the query string carries ShowBtn=y exactly. Any
            ' other value or a missing value hides it.
            If sender_ShowBtn = "y" Then
                BtnBackChoosePhrase.Visible = True
            Else
                BtnBackChoosePhrase.Visible = False
            End If
            '-------
            Call LoadDataSet(, , strSysUserNo,, strDefTeamNo, GetFindWhereText())
            ' Starts in browse mode. Page_PreRender then fills the form from the first row and
            ' narrows Edit and Delete to what that row allows.
            BtnSaveStatus()
            ' Two browser confirm prompts must both be accepted before the postback reaches
            ' BtnDelete_Click. Cancelling either one returns false and stops the click.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
        End If
    End Sub

    Private Sub LoadDDLData(Optional ByVal parEmptyFlag As Boolean = False)

    End Sub

    '載入資料 
    Private Sub LoadDataSet _
   (Optional ByVal parYear As String = Nothing _
   , Optional ByVal parID As String = Nothing _
   , Optional ByVal parSysUserNo As String = Nothing _
   , Optional ByVal parName As String = Nothing _
   , Optional ByVal parDepID As String = Nothing _
   , Optional ByVal parWhereTxt As String = Nothing _
   , Optional ByVal parOrderTxt As String = Nothing _
   )
        ' Only parID, parSysUserNo, parName, parDepID, parWhereTxt and parOrderTxt are forwarded,
        ' plus the session department. parYear is accepted but not passed on.
        objMasterDT = GetPhraseDT(, parID, parSysUserNo, parName, parDepID, parWhereTxt, parOrderTxt, strDefDepNo) '設定資料集

        DataGrid1.DataSource = objMasterDT
        ' The grid is not bound here. Page_PreRender binds it, so CurrentPageIndex changes made
        ' later in the same handler still take effect.
        BindFlag = True
    End Sub

    '將資料由dataGrid傳回
    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
        With parRow
            TBID.Text = parRow.Item("phaCode") & "" '代碼
            TBName.Text = parRow.Item("phaData") & "" '對應資料
            ' Val turns an empty or non-numeric column into 0, so the lists fall back to "0". A
            ' value the list does not contain makes SelectedValue throw.
            DDLShare.SelectedValue = Val(parRow.Item("phaShareKind") & "")
            DDLEdit.SelectedValue = Val(parRow.Item("phaEditKind") & "")
            DDLDel.SelectedValue = Val(parRow.Item("phaDelKind") & "")

            ' Edit rights follow the row's phaEditKind: "0" owner user only, "1" same team, "2"
            ' anyone, "3" same department, anything else locked. For example, kind "1" with row
            ' team "T1 " and session team "T1" enables Edit, since both sides are trimmed.
            Select Case parRow.Item("phaEditKind") & ""
                Case "0"
                    If Trim(parRow.Item("usrNo") & "") = Trim(strSysUserNo) Then
                        BtnEdit.Enabled = True
                    Else
                        BtnEdit.Enabled = False
                    End If
                Case "1"
                    If Trim(parRow.Item("teaCode") & "") = Trim(strDefTeamNo) Then
                        BtnEdit.Enabled = True
                    Else
                        BtnEdit.Enabled = False
                    End If
                Case "2"
                    BtnEdit.Enabled = True
                Case "3"
                    If Trim(parRow.Item("depCode") & "") = Trim(strDefDepNo) Then
                        BtnEdit.Enabled = True
                    Else
                        BtnEdit.Enabled = False
                    End If
                Case Else
                    BtnEdit.Enabled = False
            End Select

            ' Delete rights use the same four codes, read from phaDelKind. Because this runs in
            ' PreRender after BtnSaveStatus, it overrides that method's blanket enabling of
            ' Delete.
            Select Case parRow.Item("phaDelKind") & ""
                Case "0"
                    If Trim(parRow.Item("usrNo") & "") = Trim(strSysUserNo) Then
                        BtnDelete.Enabled = True
                    Else
                        BtnDelete.Enabled = False
                    End If
                Case "1"
                    If Trim(parRow.Item("teaCode") & "") = Trim(strDefTeamNo) Then
                        BtnDelete.Enabled = True
                    Else
                        BtnDelete.Enabled = False
                    End If
                Case "2"
                    BtnDelete.Enabled = True
                Case "3"
                    If Trim(parRow.Item("depCode") & "") = Trim(strDefDepNo) Then
                        BtnDelete.Enabled = True
                    Else
                        BtnDelete.Enabled = False
                    End If
                Case Else
                    BtnDelete.Enabled = False
            End Select

        End With


    End Sub

    '抓取目前資料
    Private Sub GetCurrentData _
(Optional ByVal parField As String = Nothing _
, Optional ByVal parID As String = Nothing _
, Optional ByVal parSysUserNo As String = Nothing _
, Optional ByVal parName As String = Nothing _
, Optional ByVal parTeamCode As String = Nothing _
, Optional ByVal parWhereTxt As String = Nothing _
, Optional ByVal parOrderTxt As String = Nothing _
)
        Dim objCurrentDT As New DataTable

        ' Only the first returned row is shown. When nothing matches, the form keeps whatever it
        ' held, and parField is not used.
        objCurrentDT = GetPhraseDT(, parID, parSysUserNo, parName, parTeamCode, parWhereTxt, parOrderTxt) '設定資料集
        With objCurrentDT
            If .Rows.Count > 0 Then
                ShowGridSelectData(.Rows(0))
            End If
        End With
        objCurrentDT.Dispose()
        objCurrentDT = Nothing
    End Sub

    '移動到指定資料處
    Private Sub MoveToCurrentData _
 (Optional ByVal parField As String = Nothing _
 , Optional ByVal parID As String = Nothing _
 , Optional ByVal parSysUserNo As String = Nothing _
 , Optional ByVal parName As String = Nothing _
 , Optional ByVal parTeamCode As String = Nothing _
 , Optional ByVal parWhereTxt As String = Nothing _
 , Optional ByVal parOrderTxt As String = Nothing _
 )
        Dim objCurrentDT As New DataTable

        Dim mmi As Integer
        ' The query always uses the session user and team, whatever parSysUserNo is. parID and
        ' parTeamCode only pick the row out of the result.
        objCurrentDT = GetPhraseDT(, , strSysUserNo,, strDefTeamNo, parWhereTxt, parOrderTxt, strDefDepNo) '設定資料集
        With objCurrentDT
            If .Rows.Count > 0 Then
                For mmi = 0 To .Rows.Count - 1
                    ' A match needs the same code, the session user as owner, and the given team.
                    If .Rows(mmi).Item("phaCode") = parID And .Rows(mmi).Item("usrNo") = strSysUserNo And .Rows(mmi).Item("teaCode") = parTeamCode Then
                        ShowGridSelectData(.Rows(mmi))
                        DataGrid1.DataSource = objCurrentDT
                        ' Converts the row position into a page and an offset. Row 23 with
                        ' PageSize 10 gives page 2 (the third) and index 3.
                        DataGrid1.SelectedIndex = (mmi Mod DataGrid1.PageSize)
                        DataGrid1.CurrentPageIndex = (mmi \ DataGrid1.PageSize)
                        ' The grid is bound here directly, because this runs from Page_PreRender
                        ' after the BindFlag binding, or from a TextChanged handler that never
                        ' sets that flag.
                        DataGrid1.DataBind()
                        Exit For
                    ElseIf mmi = objCurrentDT.Rows.Count - 1 Then
                        ToolsFun.WebMsgFun.Show("找不到該筆資料。")
                    End If
                Next
            End If
        End With
        objCurrentDT.Dispose()
        objCurrentDT = Nothing
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        '設定綁定資料
        If BindFlag = True Then
            ' Binding happens here so that paging, deletion and search handlers can first adjust
            ' CurrentPageIndex and SelectedIndex.
            DataGrid1.DataBind()
            BindFlag = False
        End If

        '執行中狀況不可新增記錄
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" AndAlso ViewState("strWorkStatus") <> "search" Then
            If DataGrid1.Items.Count > 0 Then
                ' Keeps the selection inside the current page. With 5 items, an index of 7 becomes
                ' 4 and -1 becomes 0.
                If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                    DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
                ElseIf DataGrid1.SelectedIndex < 0 Then
                    DataGrid1.SelectedIndex = 0
                End If
                If strAddID <> Nothing Then  '新增後指到新增資料
                    MoveToCurrentData(intDefYear, strAddID, strSysUserNo, Nothing, strAddTeam, GetFindWhereText())
                    strAddID = Nothing
                    strAddTeam = Nothing
                Else
                    ' Reads the key from the grid columns: cell 1 is the code, cell 9 the owner
                    ' user and cell 8 the team. Reordering the grid columns breaks this, and also
                    ' breaks delete and update.
                    GetCurrentData(intDefYear, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(9).Text, Nothing, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(8).Text)
                End If

                ' Marks the selected row with "V". This runs after MoveToCurrentData may have
                ' rebound the grid, so it lands on the final selection.
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            Else
                '清除資料
                TxtClear()
            End If

        Else
            ' While a row is being added, edited or searched, only the selection is clamped and
            ' marked, so the form fields are left untouched.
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
    Private Sub GetCurrentIndex()
        ' Remembers the page and selection when entering add, edit or search.
        ' DataGrid1_SelectedIndexChanged restores the selection from here.
        ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub

    '依查詢條件組成條件字串
    Private Function GetFindWhereText() As String
        Dim strWhere As String = ""
        Dim strFindID As String = ViewState("strFindID") & ""
        Dim strFindName As String = ViewState("strFindName") & ""
        ' Quotes are doubled inside the values. Each non-empty criterion adds a clause starting
        ' with "and": code "A1" and name "Go" give " and  A.phaCode= 'A1' and A.phaData like
        ' 'Go%'". Name matching is a prefix match.
        If strFindID <> "" Then
            strWhere = " and  A.phaCode= '" & Replace(strFindID, "'", "''") & "'"
        End If
        If strFindName <> "" Then
            strWhere = strWhere & " and A.phaData like '" & Replace(strFindName, "'", "''") & "%'"
        End If
        Return strWhere
    End Function
    ''' <summary>
    ''' Jumps to a phrase by its code, using the current search filter and the session team.
    ''' </summary>
    Private Sub TBSearchSql_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        If TBSearchSql.Text <> "" Then
            MoveToCurrentData(, TBSearchSql.Text,,, strDefTeamNo, GetFindWhereText())
        End If
        ' Putting the prompt text back means typing the same code again still counts as a change
        ' on the next postback.
        TBSearchSql.Text = "輸入片語代碼"
    End Sub

    '新增狀態
    Private Sub BtnAddStatus()
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Enabled = False
        TBID.Enabled = True
        TBName.Enabled = True

        DDLShare.Enabled = True
        DDLEdit.Enabled = True
        DDLDel.Enabled = True

        ' Saves the position before the form unlocks. LoadDDLData has no body, so the lists keep
        ' their items.
        GetCurrentIndex()
        LoadDDLData()
    End Sub

    '存檔狀態
    Private Sub BtnSaveStatus()

        ' Browse mode: the inputs are locked and Edit and Delete are enabled broadly.
        ' ShowGridSelectData in PreRender then narrows them per row.
        BtnAdd.Enabled = True
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint.Enabled = True
        TBID.Enabled = False
        TBName.Enabled = False

        DDLShare.Enabled = False
        DDLEdit.Enabled = False
        DDLDel.Enabled = False

        '欄位顏色
        TBID.BackColor = Drawing.Color.White
        TBName.BackColor = Drawing.Color.White

    End Sub

    '清空欄位資料
    Private Sub TxtClear()
        TBID.Text = "" '代碼
        TBName.Text = "" '名稱


        ' Resetting to index 0 is only attempted when a list has items, so empty lists do not
        ' throw.
        If DDLDel.Items.Count > 0 Then
            DDLDel.SelectedIndex = 0
        End If
        If DDLShare.Items.Count > 0 Then
            DDLShare.SelectedIndex = 0
        End If
        If DDLEdit.Items.Count > 0 Then
            DDLEdit.SelectedIndex = 0
        End If
    End Sub

    '查詢狀態輸入欄位
    Private Sub TxtSearchStatus()
        ' Search mode reuses TBID and TBName as criteria inputs, cleared and tinted yellow. Only
        ' Search and Cancel stay clickable.
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = False
        BtnCancel.Enabled = True
        BtnSearch.Enabled = True
        BtnPrint.Enabled = False
        TxtClear()
        TBID.Enabled = True
        TBID.BackColor = Drawing.Color.LightYellow
        TBName.Enabled = True
        TBName.BackColor = Drawing.Color.LightYellow


        DDLShare.Enabled = False
        DDLEdit.Enabled = False
        DDLDel.Enabled = False
        GetCurrentIndex()
    End Sub

    '選取指標改變
    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        ' While a row is being added, edited or searched, a click on another grid row is undone by
        ' restoring the index saved in GetCurrentIndex.
        If ViewState("strWorkStatus") = "add" Or ViewState("strWorkStatus") = "edit" Or ViewState("strWorkStatus") = "search" Then
            DataGrid1.SelectedIndex = ViewState("intRecNo")
            Exit Sub
        End If
    End Sub

    '換頁
    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        '執行中狀況不可移動
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" AndAlso ViewState("strWorkStatus") <> "search" Then
            'DataGrid起始頁
            DataGrid1.CurrentPageIndex = e.NewPageIndex
            LoadDataSet(, , strSysUserNo,, strDefTeamNo, GetFindWhereText())
        End If
    End Sub

    '新增資料
    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        ' The mode is switched before the form is cleared. PreRender sees "add" and leaves the
        ' empty fields alone.
        BtnAddStatus()
        ViewState("strWorkStatus") = "add"
        TxtClear()
    End Sub

    '修改資料
    Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        ' Editing needs a selected row on the current page, because UpdateEditData takes the key
        ' from that grid row.
        If DataGrid1.Items.Count > 0 Then
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                ToolsFun.WebMsgFun.Show("請點選一筆資料。")
                Exit Sub
            End If
            ViewState("strWorkStatus") = "edit"
            BtnAddStatus()
            ' The code is part of the key and is read from the grid row, so it stays locked while
            ' editing.
            TBID.Enabled = False
        Else
            ToolsFun.WebMsgFun.Show("請點選一筆資料。")
        End If
    End Sub

    '取消資料
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        ' "cancel" counts as a browse state, so PreRender refills the form from the selected row
        ' and discards unsaved input.
        ViewState("strWorkStatus") = "cancel"
        LoadDataSet(, , strSysUserNo,, strDefTeamNo, GetFindWhereText())
        BtnSaveStatus()
        ' Puts the search toggle back, in case the cancel came from search mode.
        BtnSearch.Text = "查詢"
    End Sub

    '存檔資料
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim strErr As String = CheckAllInputData()
        If strErr = "OK" Then
            '執行狀態判定
            If ViewState("strWorkStatus") = "edit" Then
                ' On failure the handler exits before the state changes, leaving the user in edit
                ' or add mode with their input.
                If UpdateEditData() = "N" Then Exit Sub
            ElseIf ViewState("strWorkStatus") = "add" Then
                If UpdateAddData() = "N" Then Exit Sub
                ViewState("strAddFinish") = Trim(TBID.Text)
                ' Lets Page_PreRender move to the new row in this same request. The key is the
                ' typed code plus the session team.
                strAddID = Trim(TBID.Text)
                strAddTeam = Trim(strDefTeamNo)
            End If
            ViewState("strWorkStatus") = "save"
            LoadDataSet(, , strSysUserNo,, strDefTeamNo, GetFindWhereText())
            BtnSaveStatus()
        Else
            ToolsFun.WebMsgFun.Show(strErr)
        End If
    End Sub

    '刪除資料
    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        If DataGrid1.Items.Count > 0 Then

            ' Deletion errors are only shown as a message. The grid is reloaded either way.
            UpdateDeleteData()
            ViewState("strWorkStatus") = "Delete"
            ' If the only row on a later page was deleted, step back one page. Deleting the single
            ' item on page 3 shows page 2.
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                DataGrid1.CurrentPageIndex -= 1
            End If

            LoadDataSet(, , strSysUserNo,, strDefTeamNo, GetFindWhereText())
        Else
            ToolsFun.WebMsgFun.Show("無資料可刪除")
        End If
    End Sub

    '離開系統
    Private Sub BtnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnExit.Click

    End Sub

    '查詢資料
    Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        ' The button's caption carries the mode: "查詢" enters search mode, and "開始" runs the
        ' search.
        If sender.text = "查詢" Then
            ViewState("strWorkStatus") = "search"
            TxtSearchStatus()
            sender.text = "開始"
        Else
            DataGrid1.CurrentPageIndex = 0 'DataGrid起始頁
            ' After the reset to the first page and -1, PreRender clamps the selection to the
            ' first row.
            DataGrid1.SelectedIndex = -1
            ViewState("strFindID") = TBID.Text '代碼
            ViewState("strFindName") = TBName.Text '名稱
            ' Keeps the built condition in the hidden field so the page's client side can read it.
            TBFindSql.Value = GetFindWhereText()

            LoadDataSet(, , strSysUserNo,, strDefTeamNo, GetFindWhereText())
            sender.text = "查詢"
            BtnSaveStatus()
            ' Clearing the state returns to browse, so PreRender fills the form from the first
            ' match.
            ViewState("strWorkStatus") = ""
        End If
    End Sub

    '列印資料
    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        ' Only records the state. Since "Print" is not add, edit or search, PreRender treats it as
        ' browse.
        ViewState("strWorkStatus") = "Print"
    End Sub

    '驗證
    Private Function CheckAllInputData()

        ' Returns the first failing message, or "OK" once both code and name are non-blank after
        ' trimming. BtnSave_Click compares against "OK".
        If Trim(TBID.Text) = "" Then
            CheckAllInputData = "請輸入代碼。"
            Exit Function
        End If
        If Trim(TBName.Text) = "" Then
            CheckAllInputData = "請輸入名稱。"
            Exit Function
        End If

        CheckAllInputData = "OK"
    End Function

    '刪除資料
    Private Sub UpdateDeleteData()
        Dim strSql As String
        Dim objConn As New SqlClient.SqlCommand
        '0.刪除資料
        strSql = "Delete From basPhrase " & _
          "  Where teaCode=@parteaCode and usrNo=@parusrNo and phaCode=@parphaCode "

        With objConn
            ' The grid shows empty cells as "&nbsp;", so that text is stripped to get back the
            ' stored empty key value.
            .Parameters.Add(New SqlClient.SqlParameter("@parteaCode", Replace(Trim(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(8).Text), "&nbsp;", ""))) '團隊
            .Parameters.Add(New SqlClient.SqlParameter("@parphaCode", Replace(Trim(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text), "&nbsp;", "")))
            .Parameters.Add(New SqlClient.SqlParameter("@parusrNo", Replace(Trim(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(9).Text), "&nbsp;", "")))
            .Connection = NewConn()
            .CommandType = CommandType.Text
            .CommandText = strSql
            Try
                .Connection.Open()
                .ExecuteNonQuery()
            Catch ex As Exception
                ToolsFun.WebMsgFun.Show(ex.Message)
            Finally
                .Parameters.Clear()
                .Connection.Close()
            End Try
        End With
    End Sub

    '更新編輯資料
    Private Function UpdateEditData() As String
        Dim strSql As String
        Dim objConn As New SqlClient.SqlCommand
        '0.更新資料
        strSql = " Update basPhrase Set  " & _
      "phaData=@parphaData , phaShareKind=@parphaShareKind, phaEditKind=@parphaEditKind, phaDelKind=@parphaDelKind" & _
      " , phaModifyDTime=@parphaModifyDTime, phaModifyUser=@parphaModifyUser     " & _
      ", depCode=@parDepCode " & vbCrLf & _
      " Where teaCode=@parteaCode and usrNo=@parusrNo and phaCode=@parphaCode "

        With objConn
            .CommandText = strSql
            ' The row is located by its original team, code and owner taken from the grid, so
            ' editing never changes those key columns.
            .Parameters.Add(New SqlClient.SqlParameter("@parteaCode", Replace(Trim(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(8).Text), "&nbsp;", ""))) '團隊
            .Parameters.Add(New SqlClient.SqlParameter("@parphaCode", Replace(Trim(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text), "&nbsp;", "")))
            .Parameters.Add(New SqlClient.SqlParameter("@parusrNo", Replace(Trim(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(9).Text), "&nbsp;", "")))

            .Parameters.Add(New SqlClient.SqlParameter("@parphaData", Trim(TBName.Text)))
            .Parameters.Add(New SqlClient.SqlParameter("@parphaShareKind", DDLShare.SelectedValue))
            .Parameters.Add(New SqlClient.SqlParameter("@parphaEditKind", DDLEdit.SelectedValue))
            .Parameters.Add(New SqlClient.SqlParameter("@parphaDelKind", DDLDel.SelectedValue))
            .Parameters.Add(New SqlClient.SqlParameter("@parphaModifyDTime", Date.Now))
            .Parameters.Add(New SqlClient.SqlParameter("@parphaModifyUser", strDefUserName))

            ' Takes the department from the tooltip of the LBdgDepName label in the selected row.
            ' If the row has no such label, the session department is used.
            Dim objDepcode As System.Web.UI.WebControls.Label = CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBdgDepName"), System.Web.UI.WebControls.Label)

            If Not objDepcode Is Nothing Then
                .Parameters.Add(New SqlClient.SqlParameter("@parDepCode", (Trim(Replace(objDepcode.ToolTip, "&nbsp;", "")))))
            Else
                .Parameters.Add(New SqlClient.SqlParameter("@parDepCode", Trim(strDefDepNo)))
            End If
        End With

        Try
            With objConn
                .Connection = NewConn()
                .Connection.Open()
                .ExecuteNonQuery()
                UpdateEditData = "Y"
            End With
        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
            UpdateEditData = "N"
            Exit Function
        Finally
            objConn.Parameters.Clear()
            objConn.Dispose()
            objConn.Connection.Close()
        End Try
    End Function

    '新增資料
    Private Function UpdateAddData() As String
        Dim strSql As String
        Dim objConn As New SqlClient.SqlCommand
        '0.新增資料
        '------------<basPhrase>------------ 
        strSql = " Insert Into basPhrase (  " & _
      " teaCode, usrNo, phaCode, phaData , phaShareKind, phaEditKind, phaDelKind, phaCreateDTime, phaCreateUser , depcode " & vbCrLf & _
      "  ) Values (  " & _
      " @parteaCode, @parusrNo, @parphaCode, @parphaData  , @parphaShareKind, @parphaEditKind, @parphaDelKind, @parphaCreateDTime, @parphaCreateUser , @parDepCode " & vbCrLf & _
      "   ) "

        With objConn
            .CommandText = strSql
            ' The appended "" turns a missing session team into an empty string.
            .Parameters.Add(New SqlClient.SqlParameter("@parteaCode", strDefTeamNo & ""))
            .Parameters.Add(New SqlClient.SqlParameter("@parphaCode", Trim(TBID.Text)))
            .Parameters.Add(New SqlClient.SqlParameter("@parphaData", Trim(TBName.Text)))
            .Parameters.Add(New SqlClient.SqlParameter("@parusrNo", strSysUserNo))

            .Parameters.Add(New SqlClient.SqlParameter("@parphaShareKind", DDLShare.SelectedValue))
            .Parameters.Add(New SqlClient.SqlParameter("@parphaEditKind", DDLEdit.SelectedValue))
            .Parameters.Add(New SqlClient.SqlParameter("@parphaDelKind", DDLDel.SelectedValue))
            .Parameters.Add(New SqlClient.SqlParameter("@parphaCreateDTime", Date.Now))
            .Parameters.Add(New SqlClient.SqlParameter("@parphaCreateUser", strDefUserName))
            .Parameters.Add(New SqlClient.SqlParameter("@parDepCode", strDefDepNo))

        End With

        Try
            With objConn
                .Connection = NewConn()
                .Connection.Open()
                .ExecuteNonQuery()
                UpdateAddData = "Y"
            End With
        Catch ex As SqlClient.SqlException
            ToolsFun.WebMsgFun.Show(ex.Message)
            UpdateAddData = "N"
        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
            UpdateAddData = "N"
        Finally
            objConn.Parameters.Clear()
            objConn.Dispose()
            objConn.Connection.Close()
        End Try
    End Function

    Private Sub BtnBackChoosePhrase_Click(sender As Object, e As EventArgs) Handles BtnBackChoosePhrase.Click
        ' Goes back to the phrase chooser page. This button only appears when the page was opened
        ' with ShowBtn=y.
        Response.Redirect("FrmChoosePhrase.aspx")
    End Sub
End Class
