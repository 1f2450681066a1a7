' Maintains rows of actAccCode that link a department, a plan and a code version to a set of
' outlay codes. Page_Load reads session defaults and the menu mode, and DataGrid1 lists the
' distinct department, plan and version combinations. Page_PreRender binds that grid, fixes the
' selected row and fills two lists for it: DGSelect holds codes already stored for the combination
' and DGUnSelect holds codes not yet stored. Both lists live in ViewState as "SelectDT" and
' "UnSelectDT", and the move buttons shift rows between them while adding or editing.
' ViewState("strWorkStatus") decides whether the lists are reloaded from the database or kept
' across postbacks, and search criteria kept in ViewState make paging, saving and deleting list
' the same rows.
Imports System.Environment
Imports ToolsFun
Imports DB.Base.BIZ
Imports DB.SystemData.DAT
Imports DB.BasicData.DAT
Imports DB.LSBAct.DAT

Public Class FrmAccCode
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These fields are refilled from Session in Page_Load on every request, because page fields do
    ''' not survive a postback; anything that must persist between requests is kept in ViewState
    ''' instead.
    ''' </summary>
    Dim intDefYear As Integer, intDefMonth As Integer
    Dim strDefDepNo As String, strDefUserNo As String, strDefUserName As String, strDefDepName As String   '使用者所屬的unit
    Dim strDefRankNo As String
    Dim strDefTeamNo As String
    ''' <summary>
    ''' Set by LoadDataSet so DataGrid1 is bound once in Page_PreRender, after the event handlers
    ''' have set the data source and page index.
    ''' </summary>
    Private BindFlag As Boolean = False

    '登入者
    Dim strLoginDepName As String, strLoginUserName As String, strLoginDepNo As String, strLoginUserNo As String
    ''' <summary>
    ''' Parsed from the menu's mode string in Page_Load; the value "2" lets the user pick any
    ''' department, while any other value restricts the list to strDefDepNo.
    ''' </summary>
    Dim strModFlag As String

    ''' <summary>
    ''' Set only by BtnSave_Click after a successful save and read by Page_PreRender in the same
    ''' request, which moves the grid to the saved row and then resets these values.
    ''' </summary>
    Dim strAddPlan As String
    Dim strAddDep As String
    Dim strAddYear As String

#Region " Web Form 設計工具產生的程式碼 "

    '此為 Web Form 設計工具所需的呼叫。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '設計工具所需的預留位置宣告。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        '注意: 為 Web Form 設計工具的必要項
        '
        InitializeComponent()
    End Sub

#End Region


    ''' <summary>
    ''' Runs before any button handler, so strModFlag and the session fields are ready for them.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        BtnExit.Visible = False
        BtnPrint.Visible = False
        intDefYear = Session("Default_Year") '陷阱   ,VB會自動將 「 Session("Default_Year") 」 ，轉成 integer
        intDefMonth = Session("Default_Month")      '所以左邊當成變數一定要宣告為 interger
        strDefDepNo = Session("Default_UnitNo")
        strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName")
        strDefDepName = Session("Default_UnitName")
        strDefRankNo = Session("Default_RankNo")    '使用者職稱代號
        strDefTeamNo = Session("Default_TeamNo")    '使用者組代號
        '登入者單位Key
        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo")
        strLoginUserNo = Session("Login_UserNo")

        '取得傳入此頁面的參數
        Dim strMenuID As String
        ' A request without MenuID is refused and the response ends, so nothing below runs for it.
        strMenuID = Request.QueryString("MenuID")
        '取得使用者權限
        If strMenuID <> Nothing Then
            Dim sTmpList As SortedList
            ' An empty PK_MnuNo on the returned menu record means the user has no access to this
            ' menu.
            sTmpList = SysDataDT.GetMenuModeDT(strMenuID, Nothing)
            If sTmpList("PK_MnuNo") & "" = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                '取得該單元的參數
                Dim strTempMod() As String
                ' mnuMode is a list of key=value pairs joined by '&'; "mod=2&x=1" splits into
                ' "mod=2" and "x=1", and only the key "mod" (any case) is kept, giving strModFlag
                ' = "2".
                strTempMod = Split(sTmpList("mnuMode") & "", "&")
                Dim i As Integer
                For i = 0 To UBound(strTempMod)
                    Select Case LCase(Split(strTempMod(i), "=")(0))   '不分大小寫
                        Case "mod"
                            strModFlag = Split(strTempMod(i), "=")(1)   '註：此參數判斷哪個單位
                    End Select
                Next
            End If
        Else
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        ' The four arrow buttons are hidden on every request, not only on the first one.
        BtnSelectedDown.Visible = False
        BtnSelectedUp.Visible = False
        BtnUnSelectDown.Visible = False
        BtnUnSelectUp.Visible = False

        ' Button states and the confirmation scripts are set only on the first request; ASP.NET
        ' keeps them across postbacks.
        If Not IsPostBack Then
            Call BtnSaveStatus()
            ' Deleting needs two confirmations; returning false from the onclick script stops the
            ' postback.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            BtnRemoveall.Attributes.Add("onclick", "if(confirm('是否將已選區的所有資料移除?')) ; else return false;")
            BtnSelectAll.Attributes.Add("onclick", "if(confirm('是否將待選區的所有資料移到已選區中料?')); else return false;")

            ' Under mode "2" the first listing covers all departments (Nothing); otherwise it
            ' covers only the user's default department.
            LoadDataSet(" Select Distinct A.accTeaCode, A.accPlanCode, A.accCodeVer , D.dptName,  P.plnPlanName ", _
                        IIf(strModFlag = "2", Nothing, strDefDepNo))
        End If
    End Sub

#Region " 自訂 function "

    '檢視時按[正]秀出資料
    Private Sub ShowGridSelectData(ByVal parRow As DataRow)

        ' Each dropdown is cut down to a single item so it shows the chosen row. The plan value
        ' takes the form "version:plan", for example version 100 and plan A01 give "100:A01",
        ' which is the form the list loaders and the save code split on ':'.
        With parRow
            Dim li As ListItem
            li = New ListItem
            li.Text = parRow("accPlanCode") & " " & parRow("plnPlanName") & ""
            li.Value = parRow("accCodeVer") & ":" & parRow("accPlanCode")
            DDLPlan.Items.Clear()
            DDLPlan.Items.Add(li)

            li = New ListItem
            li.Text = parRow("dptName") & ""
            li.Value = parRow("accdepCode") & ""
            DDLDep.Items.Clear()
            DDLDep.Items.Add(li)
        End With
    End Sub

    '將索引單顯示
    Private Sub GetCurrentData(Optional ByVal parField As String = Nothing, _
        Optional ByVal parDepCode As String = Nothing, _
         Optional ByVal parPlanCode As String = Nothing, _
         Optional ByVal parOulYear As Integer = 0, _
          Optional ByVal parOulCode As String = Nothing, _
          Optional ByVal parDate As String = Nothing, _
         Optional ByVal parWhereTxt As String = Nothing, _
         Optional ByVal parOrderTxt As String = Nothing)

        ' Only the first returned row is shown; when nothing is returned, the dropdowns keep their
        ' current items.
        Dim dt As New DataTable
        dt = DB.LSBAct.DAT.BasicData.GetactAccCodeDT(parField, parDepCode, parPlanCode, parOulYear, parOulCode, Nothing, parWhereTxt, parOrderTxt)

        With dt
            If .Rows.Count > 0 Then
                Call ShowGridSelectData(.Rows(0))
            End If
        End With
        dt.Dispose()
        dt = Nothing
    End Sub

    '點按檢視時
    Private Sub MoveToCurrentData(Optional ByVal parField As String = Nothing, _
        Optional ByVal parDepCode As String = Nothing, _
        Optional ByVal parPlanCode As String = Nothing, _
         Optional ByVal parOulYear As Integer = 0, _
        Optional ByVal parOulCode As String = Nothing, _
         Optional ByVal parDate As String = Nothing, _
        Optional ByVal parWhereTxt As String = Nothing, _
        Optional ByVal parOrderTxt As String = Nothing)

        ' Used after a save to reselect the saved combination, even when it lies on another page
        ' of DataGrid1.
        Dim i As Integer
        Dim dt As New DataTable
        ' Reloads the list with the same department rule and search criteria as LoadDataSet and
        ' searches it for the row with the given department, version and plan, so page and
        ' selection can be computed from its position.
        dt = DB.LSBAct.DAT.BasicData.GetactAccCodeDT(" Select Distinct A.accTeaCode, A.accDepCode, A.accPlanCode, A.accCodeVer , D.dptName,  P.plnPlanName ", _
                                                     IIf(strModFlag = "2", Me.ViewState("strFindDep"), strDefDepNo), Me.ViewState("strFindPlan"), intDefYear, Nothing, Nothing, parWhereTxt, parOrderTxt)

        With dt
            If dt.Rows.Count > 0 Then

                '搜尋所有資料
                For i = 0 To .Rows.Count - 1
                    '找到符合條件，（因已知只會有一筆符合，找到時即離開迴圈）
                    If .Rows(i)("accDepCode") = parDepCode And .Rows(i)("accCodeVer") = parOulYear _
                    And .Rows(i)("accPlanCode") = parPlanCode Then
                        Call ShowGridSelectData(.Rows(i))

                        ' Worked example: with PageSize 10 and a match at i = 23, SelectedIndex
                        ' becomes 23 Mod 10 = 3 and CurrentPageIndex becomes 23 \ 10 = 2, which is
                        ' the third page.
                        DataGrid1.DataSource = dt
                        DataGrid1.SelectedIndex = i Mod DataGrid1.PageSize    '計算此筆資料在該頁中的位置.這行一定要寫在 current page index =..之上
                        DataGrid1.CurrentPageIndex = i \ DataGrid1.PageSize  '目前是第n頁.每次視覺上只看到partial的資料.
                        'tip:內含的currentpageindex 是從0開始為第一頁.
                        DataGrid1.DataBind()

                        ' Leaving the loop keeps the later ElseIf from reporting "not found" for a
                        ' row that was matched.
                        Exit For
                    ElseIf i = .Rows.Count - 1 Then
                        '尚未找到,已是最後一筆資料時,不再繼續搜尋
                        WebMsgFun.Show("找不到該筆資料。")
                    End If
                Next
            End If
        End With
        dt.Dispose()
        dt = Nothing
    End Sub

#End Region

#Region " 需要程式便能動的功能 "

    ''' <summary>
    ''' Runs after all event handlers, so the grid shows the state they left and the two outlay
    ''' lists match the final selection.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' Binding happens here, once, after LoadDataSet; clearing the flag prevents a second bind.
        If BindFlag Then
            DataGrid1.DataBind()
            BindFlag = False
        End If


        ' Outside add, edit and search, the selected row's outlay lists are reloaded from the
        ' database. In those three modes the ViewState copies hold unsaved moves and must be kept.
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then
            If DataGrid1.Items.Count > 0 Then
                ' After a delete or a page change, the selection can point past the last item;
                ' with 3 items and SelectedIndex 5 it becomes 2, and a negative index becomes 0.
                If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                    '	記錄安全性檢查 
                    DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
                ElseIf DataGrid1.SelectedIndex < 0 Then
                    DataGrid1.SelectedIndex = 0
                End If

                ' The saved combination takes priority, so the view follows a row that may now sit
                ' elsewhere after the reload.
                If strAddPlan <> Nothing And strAddDep <> Nothing Then
                    MoveToCurrentData(, strAddDep, strAddPlan, strAddYear)
                    strAddPlan = Nothing
                    strAddDep = Nothing
                    strAddYear = Nothing
                Else
                    ' Cells 3, 5 and 4 are taken as department code, plan code and version;
                    ' UpdateDeleteData reads the same positions. Empty cells render as "&nbsp;",
                    ' which is stripped.
                    GetCurrentData(, Replace(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(3).Text, "&nbsp;", ""), DataGrid1.Items(DataGrid1.SelectedIndex).Cells(5).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(4).Text)
                End If
                ' Column 0 marks the selected row with "V"; this is written after binding, so the
                ' bind does not overwrite it.
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                ' SelectDT is loaded first because LoadUnSelectOutlay reads its row count when
                ' adding.
                LoadSelectedOutlay()
                LoadUnSelectOutlay()
            Else
                ' With no rows in the grid, the selected list is emptied, and an empty table is
                ' created first if none exists yet.
                Call TxtClear()
            End If
        Else
            ' In add, edit or search mode the selection is only clamped; both loaders then rebind
            ' the lists from their ViewState copies.
            If DataGrid1.Items.Count > 0 Then
                If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                    '	記錄安全性檢查 
                    DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
                ElseIf DataGrid1.SelectedIndex < 0 Then
                    DataGrid1.SelectedIndex = 0
                End If

                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            End If
            LoadSelectedOutlay()
            LoadUnSelectOutlay()
        End If
    End Sub

    '填入DDL資料
    Private Sub LoadDDLData(Optional ByVal parEmpty As Boolean = False)
        ' Both branches list departments valid today and plans of intDefYear; they differ only in
        ' the placeholder text and the two trailing flags passed to WebDDListFun.SetItems.
        If parEmpty Then
            WebDDListFun.SetItems(DDLDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Date.Today, 0, False, Nothing, Nothing), "......", Nothing, False, False)
            WebDDListFun.SetItems(DDLPlan, DB.BasicData.DAT.BasicDataDT.GetPlanDT("", intDefYear, Nothing, Nothing, 1, Nothing, ":", False, Nothing, Nothing, Nothing, "codPlanCode"), "......", Nothing, False, False)
        Else
            WebDDListFun.SetItems(DDLDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Date.Today, 0, False, Nothing, Nothing), Nothing, Nothing, True, True)
            WebDDListFun.SetItems(DDLPlan, DB.BasicData.DAT.BasicDataDT.GetPlanDT("", intDefYear, Nothing, Nothing, 1, Nothing, ":", False, Nothing, Nothing, Nothing, "codPlanCode"), "......", Nothing, True, True)
        End If

    End Sub


    Private Sub LoadSelectedOutlay(Optional ByVal parField As String = Nothing, _
         Optional ByVal parDepCode As String = Nothing, _
         Optional ByVal parPlanCode As String = Nothing, _
         Optional ByVal parOulYear As Short = 0, _
         Optional ByVal parWhereTxt As String = Nothing, _
         Optional ByVal parOrderTxt As String = Nothing)

        Dim dt As New DataTable
        Dim plnCode, codCodeVer As String
        Dim arrA() As String
        ' In edit and add mode, SelectDT is left as the user's working copy; in every other mode
        ' it is reloaded for the current dropdown values.
        If Me.ViewState("strWorkStatus") <> "edit" And Me.ViewState("strWorkStatus") <> "add" Then

            If DDLPlan.SelectedValue <> "" Then
                arrA = DDLPlan.SelectedValue.Split(":")
                ' A plan value without ':' leaves both plnCode and codCodeVer as Nothing.
                If UBound(arrA) = 1 Then
                    codCodeVer = arrA(0)
                    plnCode = arrA(1)
                End If
            End If

            Dim field As String


            '進行資料查詢,依DDLPlan所選的年份及計畫查詢資料庫
            field = " Select " & vbCrLf _
                & "            (Convert(varChar, A.accCodeVer) +':'+ A.accOutlayCode) As accOutlayCode " & vbCrLf _
                & "           , (Case When IsNull(A.accoutlayCode,'')='' Then '全部'   " & vbCrLf _
                & "                   When IsNull(A.accoutlayCode,'')='-' Then '無用途別' " & vbCrLf _
                & "                   Else " & vbCrLf _
                & "                       IsNull( A.accOutlayCode, '') + '' +ISNULL(O1.oulOutlayName + '---', '')  + O.oulOutlayName " & vbCrLf _
                & "               End ) AS  oulOutlayName  " & vbCrLf _
                & "            , accCreateDate, accStopFlag, accStopDate   " & vbCrLf

            dt = DB.LSBAct.DAT.BasicData.GetactAccCodeDT(field, DDLDep.SelectedValue, plnCode, codCodeVer, Nothing, Nothing, Nothing, Nothing)
            ' Stored in ViewState so the move buttons and later postbacks work on the same table.
            Me.ViewState("SelectDT") = dt
        End If

        ' In add and edit mode, this relies on SelectDT already being in ViewState; BtnAdd_Click
        ' calls TxtClear for that reason.
        DGSelect.DataSource = Me.ViewState("SelectDT").DefaultView
        DGSelect.DataBind()
    End Sub

    ''' <summary>
    ''' In edit mode the ViewState copy is reused; in add mode, while the selected list is empty, the
    ''' list is rebuilt for the chosen plan version without a department.
    ''' </summary>
    Private Sub LoadUnSelectOutlay(Optional ByVal parField As String = Nothing, _
            Optional ByVal parDepCode As String = Nothing, _
            Optional ByVal parPlanCode As String = Nothing, _
            Optional ByVal parOulYear As Short = 0, _
            Optional ByVal parWhereTxt As String = Nothing, _
            Optional ByVal parOrderTxt As String = Nothing)

        Dim plnCode, codCodeVer As String
        Dim arrA() As String
        Dim dtUnSel As DataTable               '待選區
        ' The available list is rebuilt from the dropdowns whenever SelectDT is also being
        ' reloaded, so the two lists always describe the same combination.
        If Me.ViewState("strWorkStatus") <> "edit" And Me.ViewState("strWorkStatus") <> "add" Then

            If DDLPlan.SelectedValue <> "" Then
                arrA = DDLPlan.SelectedValue.Split(":")
                ' When there is no ':' the whole value is taken as the plan code; codCodeVer stays
                ' Nothing, and converting it to the Short parameter gives 0.
                If UBound(arrA) = 1 Then
                    codCodeVer = arrA(0)
                    plnCode = arrA(1)
                Else
                    plnCode = arrA(0)
                End If
            End If

            dtUnSel = GetUnSelectOulDT(, DDLDep.SelectedValue, plnCode, codCodeVer)
            Me.ViewState("UnSelectDT") = dtUnSel
        Else
            '新增時
            If Me.ViewState("strWorkStatus") = "add" AndAlso Me.ViewState("SelectDT").Rows.Count = 0 Then
                Dim tmpA() As String
                Dim strCodeVer, strPlnCode As String
                If DDLPlan.SelectedValue <> "" Then
                    tmpA = DDLPlan.SelectedValue.Split(":")
                    If UBound(tmpA) = 1 Then
                        strCodeVer = tmpA(0)
                        strPlnCode = tmpA(1)
                    Else
                        strPlnCode = tmpA(0)
                    End If
                End If

                ' No department is passed here, so the stored-code exclusion is tested without the
                ' user's department.
                dtUnSel = GetUnSelectOulDT(, , strPlnCode, strCodeVer, " And  1 = 2 ")
                Me.ViewState("UnSelectDT") = dtUnSel
            End If
        End If

        ' In edit mode, UnSelectDT must already be in ViewState from the browse view that came
        ' before.
        DGUnSelect.DataSource = Me.ViewState("UnSelectDT").DefaultView
        DGUnSelect.DataBind()
    End Sub

    ''' <summary>
    ''' Builds the list of outlay codes a plan version can still receive for one department, in the
    ''' same "version:code" form that DGSelect uses.
    ''' </summary>
    Private Function GetUnSelectOulDT(Optional ByVal parField As String = Nothing, _
         Optional ByVal parDepCode As String = Nothing, _
         Optional ByVal parPlanCode As String = Nothing, _
         Optional ByVal parOulYear As Short = 0, _
         Optional ByVal parWhereTxt As String = Nothing, _
         Optional ByVal parOrderTxt As String = Nothing) As DataTable

        Dim field As String = Nothing

        ' The inner union takes every outlay code of the version, each labelled with its parent's
        ' name (O1 is the code one level up whose code is a prefix of this one), and adds two
        ' extra codes. For version 100 these are "100:-" (無用途別) and "100:" (全部). The outer filter
        ' drops codes already stored in actAccCode for this plan and department.
        field &= " Select FullOulCode As oulOutlayCode, oulOutlayName " & vbCrLf _
             & "       From (" & vbCrLf _
             & "            Select  " & vbCrLf _
             & "                   (Convert(varchar, O.codCodeVer) +':' + O.oulOutlayCode) As FullOulCode " & vbCrLf _
             & "                   , O.codCodeVer, O.oulOutlayCode " & vbCrLf _
             & "                   , O.oulOutlayCode + ' ' +(ISNULL(O1.oulOutlayName + '---', '') + O.oulOutlayName) AS oulOutlayName " & vbCrLf _
             & "                   From codOutlayCode O " & vbCrLf _
             & "                       Left Join codOutlayCode O1 ON O1.codCodeVer = O.codCodeVer " & vbCrLf _
             & "                           And O.oulOutlayCode LIKE O1.oulOutlayCode + '_%' " & vbCrLf _
             & "                           And O.oulLevel = O1.oulLevel + 1 " & vbCrLf _
             & "               Where O.codCodeVer=" & parOulYear & vbCrLf _
             & "       Union " & vbCrLf _
             & "           Select    '" & parOulYear & ":-'  As FullOulCode, " & parOulYear & "  ,  '-' As ouloutlaycode, '無用途別' As oulOutlayName " & vbCrLf _
             & "       Union " & vbCrLf _
             & "           Select   '" & parOulYear & ":'  As FullOulCode ," & parOulYear & " , '' As ouloutlaycode, '全部' As oulOutlayName " & vbCrLf _
             & "       ) DS " & vbCrLf _
             & "   Where  oulOutlayCode Not In (Select  accOutlayCode From actAccCode Where accCodeVer =DS.codCodeVer And  accPlanCode='" & Replace(parPlanCode, "'", "''") & "' And accDepCode ='" & Replace(parDepCode, "'", "''") & "') " & vbCrLf


        field &= " Order By "
        ' The default "1 , 2" sorts by column position, first by the full code and then by the
        ' name.
        If parOrderTxt <> Nothing Then
            field &= parOrderTxt
        Else
            field &= " 1 , 2 "
        End If

        Return ToolsFun.MsDbFun.GetDbTable(field, Nothing, Nothing, Nothing, -1)
    End Function


#End Region

#Region " Button Function "

    ''' <summary>
    ''' Puts the page in editing state: the dropdowns and move buttons are enabled, and browse
    ''' actions are disabled until Save or Cancel.
    ''' </summary>
    Private Sub BtnAddStatus()
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Enabled = False

        DDLDep.Enabled = True
        DDLPlan.Enabled = True
        BtnRemoveall.Enabled = True
        BtnRemove.Enabled = True
        BtnSelect.Enabled = True
        BtnSelectAll.Enabled = True

        ' The current page and row are recorded so DataGrid1_SelectedIndexChanged can undo any
        ' grid click made while editing.
        Call GetCurrentIndex()
    End Sub

    ''' <summary>
    ''' The browse state: record actions are enabled, while the dropdowns and move buttons are
    ''' disabled so the lists cannot change outside add or edit.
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
        DDLPlan.Enabled = False
        BtnRemoveall.Enabled = False
        BtnRemove.Enabled = False
        BtnSelect.Enabled = False
        BtnSelectAll.Enabled = False
    End Sub

    ''' <summary>
    ''' The "1 = 2" condition returns no rows, which yields an empty table with the column shape
    ''' that the move buttons and DGSelect expect.
    ''' </summary>
    Private Sub TxtClear()
        If Me.ViewState("SelectDT") Is Nothing Then

            Me.ViewState("SelectDT") = DB.LSBAct.DAT.BasicData.GetactAccCodeDT( _
                                        "  Select (Convert(varChar, A.accCodeVer) +':'+ A.accOutlayCode) As accOutlayCode  , (ISNULL(O1.oulOutlayName + '---', '')  + O.oulOutlayName) AS  oulOutlayName , accCreateDate, accStopFlag, accStopDate ", Nothing, Nothing, 0, " And  1 = 2 ", Nothing, Nothing, Nothing)

        End If
        '清空已選資料
        Me.ViewState("SelectDT").Clear()
    End Sub

    ''' <summary>
    ''' Puts the page in search state, with empty dropdown placeholders and a cleared selected list.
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

        Call GetCurrentIndex()
        DDLDep.Enabled = True
        DDLPlan.Enabled = True

        ' Turning AutoPostBack off keeps a dropdown change during a search from reloading the
        ' outlay lists; Cancel and the second Search click turn it back on.
        DDLDep.AutoPostBack = False
        DDLPlan.AutoPostBack = False

        Call LoadDDLData(True)
    End Sub

#End Region

#Region " DataGrid Function "

    ''' <summary>
    ''' A year of 0 means intDefYear. When strModFlag is "2" the department filter is parDepCode
    ''' (Nothing lists all departments); otherwise it is strDefDepNo.
    ''' </summary>
    Private Sub LoadDataSet(Optional ByVal parField As String = Nothing, _
      Optional ByVal parDepCode As String = Nothing, _
         Optional ByVal parPlanCode As String = Nothing, _
         Optional ByVal parOulYear As Integer = 0, _
         Optional ByVal parOulCode As String = Nothing, _
         Optional ByVal parDate As String = Nothing, _
     Optional ByVal parWhereTxt As String = Nothing, _
     Optional ByVal parOrderTxt As String = Nothing)


        '依登入者類別秀資料
        '  目前程式：    1,若為2,則顯示所有代碼.指定其他單位的執行權.
        '  會計代碼資料庫：
        '     管理單位資料table,只存一份通式的資料.

        Dim field As String
        ' Lists each department, plan and version combination once; columns 3 to 5 of DataGrid1
        ' are read back elsewhere as department, version and plan.
        field = " Select Distinct A.accDepCode, A.accPlanCode, A.accCodeVer , D.dptName,  P.plnPlanName, A.accDepCode "

        If parOulYear = 0 Then
            parOulYear = intDefYear
        End If

        ' Only the data source is set here; Page_PreRender binds it when BindFlag is set.
        DataGrid1.DataSource = DB.LSBAct.DAT.BasicData.GetactAccCodeDT(field, IIf(strModFlag = "2", parDepCode, strDefDepNo), parPlanCode, parOulYear, parOulCode, parDate, parWhereTxt, parOrderTxt)
        BindFlag = True

    End Sub

    ''' <summary>
    ''' While adding, editing or searching, a click on the grid is undone by restoring the row saved
    ''' by GetCurrentIndex.
    ''' </summary>
    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

        If Me.ViewState("strWorkStatus") = "add" Or Me.ViewState("strWorkStatus") = "edit" Or Me.ViewState("strWorkStatus") = "search" Then
            DataGrid1.SelectedIndex = Me.ViewState("intRecNo")
        End If
    End Sub

    ''' <summary>
    ''' Formats a data row: cells 4 and 6 go through BaseBiz.WDateToCDate, and cell 5 shows "1" as Y
    ''' and any other value as N.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
            e.Item.Cells(4).Text = BaseBiz.WDateToCDate(e.Item.Cells(4).Text)

            e.Item.Cells(5).Text = IIf(e.Item.Cells(5).Text = "1", "Y", "N")
            e.Item.Cells(6).Text = BaseBiz.WDateToCDate(e.Item.Cells(6).Text)
        End If
    End Sub

    ''' <summary>
    ''' Paging is ignored in add, edit and search mode; otherwise the list is reloaded with the
    ''' stored criteria so the new page shows the same filtered rows.
    ''' </summary>
    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then
            DataGrid1.CurrentPageIndex = e.NewPageIndex ', DataGrid1.CurrentPageIndex = 換頁時,看目前在第幾頁(原本也只取得這個值) '不可刪此行，藍色跑出
            '依登入者類別秀資料
            Call LoadDataSet(, Me.ViewState("strFindDep"), Me.ViewState("strFindPlan"), intDefYear, , , Me.ViewState("strFindSql"))
        End If
    End Sub


    ''' <summary>
    ''' Saves the page and row in ViewState so they survive the postbacks of an add, edit or search.
    ''' </summary>
    Private Sub GetCurrentIndex()
        Me.ViewState("intPageNo") = DataGrid1.CurrentPageIndex     'DataGrid1.CurrentPageIndex 取得dataGrid 目前是第幾頁
        Me.ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub

#End Region

#Region "--  按新增時 --"

    ''' <summary>
    ''' Starts a new entry; the status must be "add" before PreRender so the lists are kept in
    ''' ViewState and not reloaded.
    ''' </summary>
    Private Sub BtnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        Call BtnAddStatus()
        Me.ViewState("strWorkStatus") = "add"

        ' Emptying SelectDT makes LoadUnSelectOutlay build a full available list for the plan
        ' version chosen next.
        TxtClear()
        '動態載入設定的DropDownList資料
        If strModFlag = "2" Then
            Call LoadDDLData(True)
        Else
            Call LoadDDLData()
        End If

    End Sub

#End Region

#Region "--  按修改時 --"

    ''' <summary>
    ''' Editing keeps SelectDT as loaded for the selected row, so the user changes the stored codes
    ''' rather than starting from an empty list.
    ''' </summary>
    Private Sub BtnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnEdit.Click

        If DataGrid1.Items.Count > 0 Then
            ' An index outside the rows on the current page counts as no selection.
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                WebMsgFun.Show("請點選一筆資料。")
            Else


                Me.ViewState("strWorkStatus") = "edit"
                Call BtnAddStatus()

                If strModFlag = "2" Then
                    Call LoadDDLData(True)
                Else
                    Call LoadDDLData()
                End If
            End If
        Else
            WebMsgFun.Show("請點選一筆資料。")
        End If
    End Sub

#End Region

#Region "--  按取消時 --"

    ''' <summary>
    ''' Discards any add, edit or search. The status "cancel" makes PreRender reload both lists from
    ''' the database.
    ''' </summary>
    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        Me.ViewState("strWorkStatus") = "cancel"
        ' The search criteria are dropped, so paging, save and delete go back to the unfiltered
        ' list.
        Me.ViewState("strFindDep") = Nothing
        Me.ViewState("strFindPlan") = Nothing
        '將原始資料載入
        '依登入者類別秀資料
        Call LoadDataSet(" Select Distinct A.accTeaCode, A.accPlanCode, A.accCodeVer , D.dptName,  P.plnPlanName ", _
                      IIf(strModFlag = "2", Nothing, strDefDepNo))
        Call BtnSaveStatus()
        BtnSearch.Text = "查詢"
        DDLDep.AutoPostBack = True
        DDLPlan.AutoPostBack = True
    End Sub

#End Region

#Region "--  按存檔時 --"

    ''' <summary>
    ''' Validates the input, saves according to the current status, then reloads the list and
    ''' returns to the browse state.
    ''' </summary>
    Private Sub BtnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim strCheck As String

        '檢查資料
        strCheck = CheckAllInputData()
        If strCheck = "OK" Then
            '檢查成功,更新資料
            If Me.ViewState("strWorkStatus") = "edit" Then
                '存檔儲存不成功
                If UpdateEditData() = "N" Then

                    Exit Sub
                End If
                ' The saved row is remembered for Page_PreRender; for example "100:A01" gives
                ' strAddYear "100" and strAddPlan "A01".
                strAddDep = DDLDep.SelectedValue
                strAddYear = DDLPlan.SelectedValue.Split(":")(0)
                strAddPlan = DDLPlan.SelectedValue.Split(":")(1)

            ElseIf Me.ViewState("strWorkStatus") = "add" Then

                '存檔儲存不成功
                If UpdateAddData() = "N" Then

                    Exit Sub
                End If

                strAddDep = DDLDep.SelectedValue
                strAddYear = DDLPlan.SelectedValue.Split(":")(0)
                strAddPlan = DDLPlan.SelectedValue.Split(":")(1)
            End If
            ' The status "save" makes Page_PreRender reload both outlay lists from the database
            ' for the saved row.
            Me.ViewState("strWorkStatus") = "save"
            '將原始資料載入
            '依登入者類別秀資料
            Call LoadDataSet(" Select Distinct A.accTeaCode, A.accPlanCode, A.accCodeVer , D.dptName,  P.plnPlanName ", _
                         IIf(strModFlag = "2", Me.ViewState("strFindDep"), strDefDepNo), Me.ViewState("strFindPlan"), , , Me.ViewState("strFindSql"))
            Call BtnSaveStatus()

        Else
            '檢查失敗,顯示訊息
            WebMsgFun.Show(strCheck)
        End If
    End Sub

#End Region


#Region "--  按刪除時 --"

    Private Sub BtnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnDelete.Click

        If DataGrid1.Items.Count > 0 Then
            ' Removes every actAccCode row for the selected department, version and plan, not only
            ' one outlay code.
            Call UpdateDeleteData()
            Me.ViewState("SelectDT").Clear()
            Me.ViewState("UnSelectDT").Clear()
            Me.ViewState("strWorkStatus") = "Delete"

            ' When the only row on a page other than the first is deleted, the grid moves back one
            ' page; for example a single item on page index 2 leads to page index 1.
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                DataGrid1.CurrentPageIndex -= 1
            End If
            Call LoadDataSet(" Select Distinct A.accTeaCode, A.accPlanCode, A.accCodeVer , D.dptName,  P.plnPlanName ", _
                             IIf(strModFlag = "2", Me.ViewState("strFindDep"), strDefDepNo), Me.ViewState("strFindPlan"), , , Me.ViewState("strFindSql"))
        Else
            WebMsgFun.Show("無資料可刪除")
        End If
    End Sub

#End Region

#Region "--  按查詢/開始時 --"

    ''' <summary>
    ''' The button has two roles: the first click enters search mode and relabels it "開始", and the
    ''' second click runs the search with the dropdown values.
    ''' </summary>
    Private Sub BtnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        If sender.text = "查詢" Then   '依按鈕時的狀態而有不同功用寫於此
            Me.ViewState("strWorkStatus") = "search"
            Call TxtSearchStatus()
            sender.text = "開始"
        Else

            ' The search starts from the first page with no selection; PreRender then clamps the
            ' selection to row 0.
            DataGrid1.CurrentPageIndex = 0
            DataGrid1.SelectedIndex = -1
            '清空之前記錄
            TBFindSql.Value = ""
            Me.ViewState("strFindSql") = ""

            Dim plnCode As String, codCodeVer As String
            Dim arrA() As String
            If DDLPlan.SelectedValue <> "" Then
                arrA = DDLPlan.SelectedValue.Split(":")
                If UBound(arrA) = 1 Then
                    codCodeVer = arrA(0)
                    plnCode = arrA(1)
                End If
            End If

            ' The criteria are kept so paging, save and delete list the same rows.
            Me.ViewState("strFindDep") = DDLDep.SelectedValue
            ' If the plan value has no ':', plnCode stays Nothing, so the search is not limited by
            ' plan.
            Me.ViewState("strFindPlan") = plnCode
            '依據使用者所選條件傳入WHERE條件，以便組SQL語法作為資料之過濾
            '依填寫條件進行搭配過濾
            '  目前為年度區段DropDownList內容。
            Call LoadDataSet(" Select Distinct A.accTeaCode, A.accPlanCode, A.accCodeVer , D.dptName,  P.plnPlanName ", DDLDep.SelectedValue, plnCode, codCodeVer)

            sender.text = "查詢"

            Call BtnSaveStatus()
            ' An empty status makes Page_PreRender reload the lists for the first row found.
            Me.ViewState("strWorkStatus") = ""
            DDLDep.AutoPostBack = True
            DDLPlan.AutoPostBack = True
        End If

    End Sub

#End Region

#Region "--  按列印時 --"

    ''' <summary>
    ''' Only records the status; PreRender then treats it like browse mode.
    ''' </summary>
    Private Sub BtnPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        Me.ViewState("strWorkStatus") = "Print"
    End Sub

#End Region

#Region " 存檔檢查 function "

    ''' <summary>
    ''' Returns "OK" or a message to show; a chosen plan is the only requirement.
    ''' </summary>
    Private Function CheckAllInputData()

        If Trim(DDLPlan.SelectedValue) = "" Then
            Return "請選擇計畫。"
        End If

        Return "OK"
    End Function

#End Region

    ''' <summary>
    ''' Always returns 0, whatever parID is.
    ''' </summary>
    Private Function CheckDataExistStatus(ByVal parID As String) As Integer
        Return 0
    End Function

#Region " 存檔功能 "

    ''' <summary>
    ''' With a command passed in, the delete runs inside the caller's transaction and any error goes
    ''' up to the caller. Without one, it opens its own connection and shows the error message
    ''' instead.
    ''' </summary>
    Private Sub UpdateDeleteData(Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing)

        If DataGrid1.Items.Count > 0 Then
            Dim clFlag As Boolean = False
            If parSqlCm Is Nothing Then
                parSqlCm = New SqlClient.SqlCommand
                parSqlCm.Connection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
                parSqlCm.Connection.Open()
                clFlag = True
            End If

            With parSqlCm
                .CommandText = " Delete From  actAccCode Where accDepCode=@parAccDepCode And  accCodeVer=@paraccCodeVer And accPlanCode=@paraccPlanCode "
                With .Parameters
                    .Add(New SqlClient.SqlParameter("@paraccTeaCode", SqlDbType.VarChar))
                    .Add(New SqlClient.SqlParameter("@paraccDepCode", SqlDbType.VarChar))
                    .Add(New SqlClient.SqlParameter("@paraccCodeVer", SqlDbType.SmallInt))
                    .Add(New SqlClient.SqlParameter("@paraccPlanCode", SqlDbType.VarChar))
                End With


                .Parameters("@paraccTeaCode").Value = ""
                ' Empty grid cells render as "&nbsp;", so that text is removed before the
                ' department is used as a key.
                .Parameters("@paraccDepCode").Value = Replace(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(3).Text, "&nbsp;", "")
                .Parameters("@paraccCodeVer").Value = DataGrid1.Items(DataGrid1.SelectedIndex).Cells(4).Text
                .Parameters("@paraccPlanCode").Value = DataGrid1.Items(DataGrid1.SelectedIndex).Cells(5).Text

                If clFlag = True Then
                    Try
                        .ExecuteNonQuery()
                        .Parameters.Clear()
                    Catch ex As Exception
                        WebMsgFun.Show(ex.Message)
                    Finally
                        parSqlCm.Connection.Close()
                    End Try
                Else
                    .ExecuteNonQuery()
                    ' Clearing the parameters lets UpdateAddData add its own set of parameters to
                    ' the same command within the edit transaction.
                    .Parameters.Clear()
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' An edit replaces the stored codes: the old rows are deleted and the current DGSelect rows
    ''' are inserted in one transaction. Returns "Y" or "N".
    ''' </summary>
    Private Function UpdateEditData() As String
        Dim strSaveStatus As String

        Dim SqlConn As SqlClient.SqlConnection
        SqlConn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        SqlConn.Open()

        Dim SqlComm As SqlClient.SqlCommand
        SqlComm = SqlConn.CreateCommand
        SqlComm.CommandType = CommandType.Text


        Dim SqlTrans As SqlClient.SqlTransaction
        SqlTrans = SqlConn.BeginTransaction

        SqlComm.Connection = SqlConn
        SqlComm.Transaction = SqlTrans

        Try
            ' Delete must come before insert; the other order would remove the rows just written.
            Call UpdateDeleteData(SqlComm)
            Call UpdateAddData(SqlComm)

            SqlTrans.Commit()
            strSaveStatus = "Y"

        Catch ex As Exception
            ' A failure in either step rolls back both, so the old codes stay in place.
            SqlTrans.Rollback()
            WebMsgFun.Show(ex.Message)
            strSaveStatus = "N"
        Finally
            SqlComm.Dispose()
            SqlConn.Close()
            SqlConn.Dispose()
        End Try

        Return strSaveStatus
    End Function

    ''' <summary>
    ''' Inserts one row per DGSelect item and returns "Y" or "N" when it owns the transaction. When
    ''' it is given the caller's command, it rethrows instead.
    ''' </summary>
    Private Function UpdateAddData(Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing)
        Dim i As Integer

        Dim SqlConn As SqlClient.SqlConnection
        Dim SqlTrans As SqlClient.SqlTransaction
        Dim SqlComm As SqlClient.SqlCommand

        If parSqlCm Is Nothing Then
            SqlConn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
            SqlConn.Open()

            SqlComm = SqlConn.CreateCommand
            SqlComm.CommandType = CommandType.Text

            SqlTrans = SqlConn.BeginTransaction

            SqlComm.Connection = SqlConn
            SqlComm.Transaction = SqlTrans
        Else
            SqlComm = parSqlCm
        End If

        With SqlComm
            .CommandText = "Insert Into actAccCode (  accTeaCode, accCodeVer, accPlanCode, accOutlayCode , accCreateDate, accStopFlag, accStopDate, accDepCode ) Values (  @paraccTeaCode, @paraccCodeVer, @paraccPlanCode, @paraccOutlayCode , @paraccCreateDate, @paraccStopFlag, @paraccStopDate, @parAccDepCode  )"
            With .Parameters
                .Add(New SqlClient.SqlParameter("@paraccTeaCode", SqlDbType.VarChar))
                .Add(New SqlClient.SqlParameter("@paraccCodeVer", SqlDbType.SmallInt))
                .Add(New SqlClient.SqlParameter("@paraccPlanCode", SqlDbType.VarChar))
                .Add(New SqlClient.SqlParameter("@paraccOutlayCode", SqlDbType.VarChar))
                .Add(New SqlClient.SqlParameter("@paraccCreateDate", SqlDbType.DateTime))
                .Add(New SqlClient.SqlParameter("@paraccStopFlag", SqlDbType.VarChar))
                .Add(New SqlClient.SqlParameter("@paraccStopDate", SqlDbType.DateTime))
                .Add(New SqlClient.SqlParameter("@parAccDepCode", SqlDbType.VarChar))

            End With
            Try
                If DGSelect.Items.Count > 0 Then
                    For i = 0 To DGSelect.Items.Count - 1
                        .Parameters("@paraccTeaCode").Value = ""
                        .Parameters("@parAccDepCode").Value = DDLDep.SelectedValue
                        .Parameters("@paraccCodeVer").Value = DDLPlan.SelectedValue.Split(":")(0)
                        .Parameters("@paraccPlanCode").Value = DDLPlan.SelectedValue.Split(":")(1)
                        ' Cell 2 holds "version:code"; for example "100:5101" stores the outlay
                        ' code "5101".
                        .Parameters("@paraccOutlayCode").Value = DGSelect.Items(i).Cells(2).Text.Split(":")(1)
                        ' The create date is 1 January of intDefYear + 1911; for example
                        ' intDefYear 113 gives "2024/01/01".
                        .Parameters("@paraccCreateDate").Value = (intDefYear + 1911) & "/01/01"
                        ' The CBSelect checkbox on a selected row sets the stop flag and the stop
                        ' date; BtnRemove_Click reads the same checkbox to choose rows.
                        .Parameters("@paraccStopFlag").Value = IIf(CType(DGSelect.Items(i).FindControl("CBSelect"), CheckBox).Checked, "1", "0")
                        .Parameters("@paraccStopDate").Value = IIf(CType(DGSelect.Items(i).FindControl("CBSelect"), CheckBox).Checked, Format(Date.Today, "yyyy/MM/dd"), DBNull.Value)

                        .ExecuteNonQuery()
                    Next
                Else
                    .Parameters("@paraccTeaCode").Value = ""
                    .Parameters("@parAccDepCode").Value = DDLDep.SelectedValue
                    .Parameters("@paraccCodeVer").Value = DDLPlan.SelectedValue.Split(":")(0)
                    .Parameters("@paraccPlanCode").Value = DDLPlan.SelectedValue.Split(":")(1)
                    .Parameters("@paraccOutlayCode").Value = ""
                    .Parameters("@paraccCreateDate").Value = DBNull.Value
                    .Parameters("@paraccStopFlag").Value = DBNull.Value
                    .Parameters("@paraccStopDate").Value = DBNull.Value

                    .ExecuteNonQuery()
                End If

                .Parameters.Clear()

                ' The commit and rollback happen only when this method opened the transaction
                ' itself.
                If parSqlCm Is Nothing Then
                    SqlTrans.Commit()
                End If

                Return "Y"

            Catch ex As Exception
                If parSqlCm Is Nothing Then
                    SqlTrans.Rollback()
                    WebMsgFun.Show(ex.Message)
                    Return "N"
                Else
                    ' Rethrowing lets UpdateEditData roll back the delete that ran before this
                    ' insert.
                    Throw ex
                End If
            Finally
                If parSqlCm Is Nothing Then
                    SqlComm.Dispose()
                    SqlConn.Close()
                    SqlConn.Dispose()
                End If
            End Try

        End With
    End Function

#End Region

#Region "--   有關資料的變動(尤指 dropdownlist 選擇變動)"

    ''' <summary>
    ''' Outside add and edit mode this reloads the stored codes for the new choice; during add or
    ''' edit it only rebinds the ViewState copy.
    ''' </summary>
    Private Sub DDLDep_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLDep.SelectedIndexChanged
        LoadSelectedOutlay()

    End Sub

    Private Sub DDLPlan_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLPlan.SelectedIndexChanged
        LoadSelectedOutlay()
    End Sub

#End Region

    ''' <summary>
    ''' Moves every available code into the selected list. The loop runs backwards so each Delete
    ''' does not disturb indexes still to be visited.
    ''' </summary>
    Private Sub BtnSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSelectAll.Click
        If DGUnSelect.Items.Count > 0 Then
            Dim i As Integer
            Dim rowSel As DataRow

            For i = Me.ViewState("UnSelectDT").Rows.Count - 1 To 0 Step -1

                rowSel = Me.ViewState("SelectDT").NewRow
                rowSel("accOutlayCode") = Me.ViewState("UnSelectDT").Rows(i).Item("oulOutlayCode")
                rowSel("oulOutlayName") = Me.ViewState("UnSelectDT").Rows(i).Item("oulOutlayName")

                ' Moved rows get today's date and stop flag 0; the date stored on save is set
                ' again in UpdateAddData.
                rowSel("accCreateDate") = Format(Date.Today, "yyyy/MM/dd")
                rowSel("accStopFlag") = 0                    ''檢查是否帶過來
                Me.ViewState("SelectDT").Rows.Add(rowSel)
                Me.ViewState("UnSelectDT").Rows(i).Delete()


            Next
            ' AcceptChanges removes the rows marked deleted, so they vanish from the lists and
            ' their ViewState copies.
            Me.ViewState("SelectDT").AcceptChanges()
            Me.ViewState("UnSelectDT").AcceptChanges()

            ' The sort keeps both lists in code order after rows are added at the end.
            Me.ViewState("SelectDT").DefaultView.Sort = "accOutlayCode"
            Me.ViewState("UnSelectDT").DefaultView.Sort = "oulOutlayCode"

        End If
    End Sub

    ''' <summary>
    ''' Moves only the checked rows. Each row is located in UnSelectDT by its code, because grid
    ''' positions follow the sorted view and not the table's row order.
    ''' </summary>
    Private Sub BtnSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSelect.Click
        If DGUnSelect.Items.Count > 0 Then
            Dim i As Integer
            Dim rowSel As DataRow
            Dim selView As DataView

            For i = DGUnSelect.Items.Count - 1 To 0 Step -1
                If CType(DGUnSelect.Items(i).FindControl("CBUnSelect"), CheckBox).Checked = True Then
                    '下行是：依條件搜尋出物件
                    selView = Me.ViewState("UnSelectDT").DefaultView
                    ' The filter is set on the shared DefaultView, so it must be cleared after the
                    ' loop or the grid would show only the last code filtered.
                    selView.RowFilter = " oulOutlayCode= '" & DGUnSelect.Items(i).Cells(2).Text & "' "
                    If selView.Count > 0 Then

                        rowSel = Me.ViewState("SelectDT").NewRow
                        rowSel("accOutlayCode") = selView.Item(0).Item("oulOutlayCode")
                        rowSel("oulOutlayName") = selView.Item(0).Item("oulOutlayName")
                        rowSel("accStopFlag") = 0          '檢查是否帶過來

                        Me.ViewState("SelectDT").Rows.Add(rowSel)

                        ' Deleting through the view marks the underlying table row; the
                        ' AcceptChanges call below removes it.
                        selView.Item(0).Delete()
                    End If
                End If
            Next

            Me.ViewState("SelectDT").AcceptChanges()
            Me.ViewState("UnSelectDT").AcceptChanges()

            Me.ViewState("SelectDT").DefaultView.RowFilter = ""
            Me.ViewState("UnSelectDT").DefaultView.RowFilter = ""

            Me.ViewState("SelectDT").DefaultView.Sort = "accOutlayCode"
            Me.ViewState("UnSelectDT").DefaultView.Sort = "oulOutlayCode"
        End If
    End Sub

    ''' <summary>
    ''' The reverse of BtnSelect_Click; rows moved back keep only their code and name.
    ''' </summary>
    Private Sub BtnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnRemove.Click

        If DGSelect.Items.Count > 0 Then
            Dim i As Integer
            Dim rowSel As DataRow
            Dim selView As DataView

            For i = DGSelect.Items.Count - 1 To 0 Step -1
                If CType(DGSelect.Items(i).FindControl("CBSelect"), CheckBox).Checked = True Then
                    selView = Me.ViewState("SelectDT").DefaultView
                    selView.RowFilter = "accOutlayCode= '" & DGSelect.Items(i).Cells(2).Text & "' "
                    If selView.Count > 0 Then
                        rowSel = Me.ViewState("UnSelectDT").NewRow
                        rowSel("oulOutlayCode") = selView.Item(0).Item("accOutlayCode")
                        rowSel("oulOutlayName") = selView.Item(0).Item("oulOutlayName")

                        Me.ViewState("UnSelectDT").Rows.Add(rowSel)

                        selView.Item(0).Delete()
                    End If
                End If
            Next

            Me.ViewState("SelectDT").AcceptChanges()
            Me.ViewState("UnSelectDT").AcceptChanges()

            Me.ViewState("SelectDT").DefaultView.RowFilter = ""
            Me.ViewState("UnSelectDT").DefaultView.RowFilter = ""

            Me.ViewState("SelectDT").DefaultView.Sort = "accOutlayCode"
            Me.ViewState("UnSelectDT").DefaultView.Sort = "oulOutlayCode"

        End If
    End Sub

    ''' <summary>
    ''' Moves every selected code back to the available list, working backwards for the same reason
    ''' as BtnSelectAll_Click.
    ''' </summary>
    Private Sub BtnRemoveall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnRemoveall.Click


        If Me.ViewState("SelectDT").Rows.Count > 0 Then
            Dim i As Integer
            Dim rowSel As DataRow

            For i = Me.ViewState("SelectDT").Rows.Count - 1 To 0 Step -1
                rowSel = Me.ViewState("UnSelectDT").NewRow
                rowSel("oulOutlayCode") = Me.ViewState("SelectDT").Rows(i).Item("accOutlayCode")
                rowSel("oulOutlayName") = Me.ViewState("SelectDT").Rows(i).Item("oulOutlayName")

                Me.ViewState("UnSelectDT").Rows.Add(rowSel)
                Me.ViewState("SelectDT").Rows(i).Delete()
            Next

            Me.ViewState("SelectDT").AcceptChanges()
            Me.ViewState("UnSelectDT").AcceptChanges()

            Me.ViewState("SelectDT").DefaultView.Sort = "accOutlayCode"
            Me.ViewState("UnSelectDT").DefaultView.Sort = "oulOutlayCode"

        End If

    End Sub

    ''' <summary>
    ''' Passes the previous year, the current default year and the table name to
    ''' BaseicDataMDL.ImportAccCodeData; any reply other than "OK" is shown as the error.
    ''' </summary>
    Protected Sub BtnImport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnImport.Click
        Dim strMsg As String

        strMsg = BaseicDataMDL.ImportAccCodeData(intDefYear - 1, intDefYear, "actAccCode")
        If strMsg <> "OK" Then
            WebMsgFun.Show(strMsg)
        Else
            WebMsgFun.Show("匯入完成。")
            ' Called with no arguments, the list covers all departments under mode "2" (otherwise
            ' strDefDepNo) for intDefYear.
            Call LoadDataSet()
        End If
    End Sub

End Class
