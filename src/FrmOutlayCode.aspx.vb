' Maintains the rows of an outlay-code table (codOutlayCode unless the menu names another table)
' for the session's working year, using a grid for browsing and a form for editing. Page_Load
' checks menu permission and reads the table name, and LoadDataSet fetches rows and sets BindFlag.
' Page_PreRender then binds the grid once and copies the selected row into the form. A work status
' kept in ViewState ("add", "edit", "search" and others) decides whether paging and grid selection
' may move. Saving validates the form, runs the insert or update and UpdateLevelEnd in one
' transaction, recomputes oulChildCnt, and reloads the grid with the search fragment from
' GetFindSql.
Imports System.Web.UI.WebControls
Imports ToolsFun
Imports DB.SystemData.DAT
Imports DB.BasicData.DAT
Imports DB.Base.BIZ
Imports DB.BaseSql.DAT

Public Class FrmOutlayCode
	Inherits System.Web.UI.Page

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
	Protected WithEvents TBYear As System.Web.UI.WebControls.TextBox
	Protected WithEvents TBNo As System.Web.UI.WebControls.TextBox
	Protected WithEvents TBID As System.Web.UI.WebControls.TextBox
	Protected WithEvents TBAliasName As System.Web.UI.WebControls.TextBox
	Protected WithEvents TBLevel As System.Web.UI.WebControls.TextBox
	Protected WithEvents TBEndLevel As System.Web.UI.WebControls.TextBox
	Protected WithEvents TBName As System.Web.UI.WebControls.TextBox
	Protected WithEvents DDLAccKind As System.Web.UI.WebControls.DropDownList
	Protected WithEvents DDLOulType As System.Web.UI.WebControls.DropDownList
	Protected WithEvents DDLFinalLevel As System.Web.UI.WebControls.DropDownList
	Protected WithEvents DDLMapPlan As System.Web.UI.WebControls.DropDownList
	Protected WithEvents TBCheckNo As System.Web.UI.WebControls.TextBox
	Protected WithEvents TBCreateDate As System.Web.UI.WebControls.TextBox
	Protected WithEvents UCCDate As ComponentArt.Web.UI.Calendar
	Protected WithEvents DDLStop As System.Web.UI.WebControls.DropDownList
	Protected WithEvents TBStopDate As System.Web.UI.WebControls.TextBox
	Protected WithEvents UCSDate As ComponentArt.Web.UI.Calendar
	Protected WithEvents DDLPlanCateName As System.Web.UI.WebControls.DropDownList
	Protected WithEvents BtnAdd As System.Web.UI.WebControls.Button
	Protected WithEvents BtnEdit As System.Web.UI.WebControls.Button
	Protected WithEvents BtnDelete As System.Web.UI.WebControls.Button
	Protected WithEvents BtnSave As System.Web.UI.WebControls.Button
	Protected WithEvents BtnCancel As System.Web.UI.WebControls.Button
	Protected WithEvents BtnSearch As System.Web.UI.WebControls.Button
	Protected WithEvents BtnPrint As System.Web.UI.WebControls.Button
	Protected WithEvents BtnExit As System.Web.UI.WebControls.Button
	Protected WithEvents BtnImport As System.Web.UI.WebControls.Button
	Protected WithEvents TBSearchSql As System.Web.UI.WebControls.TextBox
	Protected WithEvents TBFindSql As System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents BtnImportGBA As System.Web.UI.WebControls.Button
	Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid

	'ㄧ般之功能按鈕=============================================================================
	'新增=>切換狀態 
	'修改=>切換狀態 
	'刪除=>切換狀態 
	'儲存=>儲存資料 
	'取消=>取消及回復狀態 
	'查詢=>查詢狀態 
	'查詢=>切換為開始，並執行資料查詢 
	'列印=>列印 
	'離開=>離開作業區 

	'全域變數========================================================================================
	Private objMasterDT As New DataTable
	''' <summary>
	''' Set only by LoadDataSet and cleared by Page_PreRender, so the grid is bound once per
	''' request, after every event handler has finished changing its source and page index.
	''' </summary>
	Private BindFlag As Boolean = False
	''' <summary>
	''' Code of a row just inserted by BtnSave_Click. It is not kept in ViewState, so it lives only
	''' for the rest of this postback, where Page_PreRender uses it to page to the new row and then
	''' clears it.
	''' </summary>
	Private strAddID As String
	Protected WithEvents Button1 As System.Web.UI.WebControls.Button

	''' <summary>
	''' Working year, read from Session("Default_Year") on every load. It filters every grid reload
	''' and is the target year for ImportLastYearData.
	''' </summary>
	Private intWYear As Integer
	''' <summary>
	''' Receives the value of the "Mod" key parsed from the menu's mnuMode string in Page_Load.
	''' </summary>
	Private strModFlag As String
	Private intDefYear As Integer
	'ABaseData則為將現行之資料內容搬至本檔中，可視成一正式之資料檔
	'當正確建至此資料檔內再啟用程式
	Private strDefTableName As String = "codOutlayCode" '或由"../../JavaScript/SetMainFormTitle.js" SetMainFormTitle 帶入 

	Private designerPlaceholderDeclaration As System.Object

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: 此為 ASP.NET Web Form 設計工具所需的方法呼叫
		'請不要使用程式碼編輯器進行修改。
		'
		InitializeComponent()
	End Sub

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		BtnExit.Visible = False
		BtnPrint.Visible = False
		' Read before any event handler runs, because every handler that reloads the grid passes
		' this year to LoadDataSet.
		intWYear = Session("Default_Year")

		'ABaseData則為將現行之資料內容搬至本檔中，可視成一正式之資料檔
		'當正確建至此資料檔內再啟用程式
		Dim strMenuID As String
		' A missing MenuID ends the response with the no-permission message, so the rest of the
		' page runs only for a request that comes from a menu.
		strMenuID = Request.QueryString("MenuID")
		If strMenuID <> Nothing Then
			'strModFlag = “secMnuMode=SubSysID=xx&TableName=ZZZ&Mod=ReadOnly&AA=AA” 
			Dim objDefMenuHT As SortedList
			' An empty PK_MnuNo in the returned list is treated as "no permission", and
			' Response.End stops the page before any data is loaded.
			objDefMenuHT = SysDataDT.GetMenuModeDT(strMenuID, Nothing)
			If objDefMenuHT("PK_MnuNo") & "" = "" Then '無權使用本系統
				WebMsgFun.Show("您沒有權限進入此單元。")
				Response.End()
			Else
				' mnuMode holds '&'-separated key=value pairs, and the keys are matched
				' case-insensitively. For example, "Mod=ReadOnly&TableName=X" sets strModFlag to
				' "ReadOnly" and strDefTableName to "X". Keys other than these two are ignored.
				Dim arr As String() = Split(objDefMenuHT("mnuMode") & "", "&") '取出所有之帶入參數
				For i As Integer = 0 To UBound(arr)
					If LCase(Split(arr(i), "=")(0)) = "mod" Then
						strModFlag = Split(arr(i), "=")(1)
					ElseIf LCase(Split(arr(i), "=")(0)) = LCase("TableName") Then
						strDefTableName = Split(arr(i), "=")(1)
					End If
				Next
			End If
		Else
			WebMsgFun.Show("您沒有權限進入此單元。")
			Response.End()
		End If

		' The first request loads the first level using whatever fragment the hidden field
		' TBFindSql carries, sets the buttons to browse mode, and fills the category list. Later
		' postbacks rely on view state for these controls.
		If IsPostBack = False Then
			LoadDataSet(intWYear, , , 1, , TBFindSql.Value, )
			BtnSaveStatus()
			' Deletion needs two confirmations. Cancelling either dialog returns false, which
			' stops the postback, so BtnDelete_Click never runs.
			BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
			LoadDDlPlanCateData()
		End If
	End Sub
	Private Sub LoadDDlPlanCateData()

		Dim sql As String
		sql = " Select  plnCateCode, plnCateName, plnLevel " & _
		 " From codPlanCategory "
		Dim dtMaster As DataTable = MsDbFun.GetDbTable(sql, Nothing, Nothing, Nothing, -1)
		' The list is loaded from codPlanCategory.GetSelectData and filled by SetItems only on the
		' first request; view state keeps its items across postbacks.
		dtMaster = codPlanCategory.GetSelectData(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		WebDDListFun.SetItems(DDLPlanCateName, dtMaster, "......", Nothing, False, False)

	End Sub
	''' <summary>
	''' Only fetches the rows and assigns the grid's data source. Binding is left to Page_PreRender
	''' through BindFlag, so callers may change CurrentPageIndex after this call and it still takes
	''' effect.
	''' </summary>
	Private Sub LoadDataSet(Optional ByVal parYear As String = Nothing, _
													Optional ByVal parID As String = Nothing, _
													Optional ByVal parName As String = Nothing, _
													Optional ByVal parLevel As Integer = 1, _
													Optional ByVal parDate As String = Nothing, _
													Optional ByVal parWhereTxt As String = Nothing, _
													Optional ByVal parOrderTxt As String = Nothing)
		objMasterDT = BasicDataDT.GetOutlayDT("", parYear, parID, parName, parLevel, parDate, parWhereTxt, parOrderTxt, strDefTableName)
		DataGrid1.DataSource = objMasterDT
		BindFlag = True
	End Sub

	''' <summary>
	''' Copies one table row into the form. Appending "" turns DBNull into an empty string. Each
	''' drop-down index comes from WebDDListFun.FindIdx matched against the row's stored value. A
	''' stop flag of "1" selects 1, and any other value selects 0. Dates are converted for display
	''' by BaseBiz.WDateToCDate.
	''' </summary>
	Private Sub ShowGridSelectData(ByVal parRow As DataRow)
		With parRow
			TBYear.Text = .Item("codCodeVer")
			TBID.Text = .Item("oulOutlayCode") & ""
			TBNo.Text = .Item("oulAliasNo") & ""
			TBAliasName.Text = .Item("oulAliasName") & ""
			TBName.Text = .Item("oulOutlayName") & ""
			TBLevel.Text = .Item("oulLevel") & ""
			TBEndLevel.Text = .Item("oulLevelEnd") & ""
			DDLAccKind.SelectedIndex = WebDDListFun.FindIdx(DDLAccKind.Items(), .Item("oulAccKind") & "", False)
			DDLOulType.SelectedIndex = WebDDListFun.FindIdx(DDLOulType.Items(), .Item("oulCodeKind") & "", False)
			DDLFinalLevel.SelectedIndex = WebDDListFun.FindIdx(DDLFinalLevel.Items(), .Item("oulCodeFinal") & "", False)
			DDLMapPlan.SelectedIndex = WebDDListFun.FindIdx(DDLMapPlan.Items(), .Item("oulMapPlanCode") & "", False)
			' The category value is trimmed before matching, so padded values stored in the table
			' still find their list item.
			DDLPlanCateName.SelectedIndex = WebDDListFun.FindIdx(DDLPlanCateName.Items(), Trim(.Item("oulCategory") & ""), False)
			TBCheckNo.Text = .Item("oulCheckNo") & ""
			DDLStop.SelectedValue = IIf(Trim(.Item("oulStopFlag") & "") = "1", 1, 0)
			TBStopDate.Text = BaseBiz.WDateToCDate(.Item("oulStopDate") & "")
			TBCreateDate.Text = BaseBiz.WDateToCDate(.Item("oulCreateDate") & "")
		End With
	End Sub

	''' <summary>
	''' Re-queries by year and code, also applying the current search fragment, and shows the first
	''' match. If nothing matches, the form keeps its previous contents. A missing year falls back
	''' to WebDateFun.GetWorkCYear.
	''' </summary>
	Private Sub GetCurrentData(ByVal parYear As String, _
 													  ByVal parID As String, _
												 Optional ByVal parWhereTxt As String = Nothing, _
												 Optional ByVal parOrderTxt As String = Nothing)
		If parYear = Nothing Then
			parYear = WebDateFun.GetWorkCYear(Nothing, 0)
		End If
		Dim dtSelect As New DataTable
		' The code passed in comes from the grid cell, so the detail shown is always read fresh
		' from the database and not from the grid's rendered text.
		dtSelect = BasicDataDT.GetOutlayDT("", parYear, parID, Nothing, 1, Nothing, GetFindSql(), Nothing, strDefTableName)
		With dtSelect
			If .Rows.Count > 0 Then
				ShowGridSelectData(.Rows(0))
			End If
			.Dispose()
		End With
	End Sub

	''' <summary>
	''' Loads the whole filtered year, looks for the row with the given year and code, and moves the
	''' grid to it. For example, with PageSize 10, a match at row 23 gives page 23 \ 10 = 2 and
	''' selected index 23 Mod 10 = 3.
	''' </summary>
	Private Sub MoveToCurrentData(ByVal parYear As String, _
 												 ByVal parID As String, _
												Optional ByVal parWhereTxt As String = Nothing, _
												Optional ByVal parOrderTxt As String = Nothing)
		If parYear = Nothing Then
			parYear = WebDateFun.GetWorkCYear(Nothing, 0)
		End If
		Dim dtSelect As New DataTable
		dtSelect = BasicDataDT.GetOutlayDT("", parYear, Nothing, Nothing, 1, Nothing, parWhereTxt, parOrderTxt, strDefTableName)
		Dim i As Int32
		With dtSelect
			If .Rows.Count > 0 Then
				For i = 0 To .Rows.Count - 1
					If .Rows(i).Item("codCodeVer") = parYear And .Rows(i).Item("oulOutlayCode") = parID Then
						ShowGridSelectData(.Rows(i))

						DataGrid1.DataSource = dtSelect
						DataGrid1.SelectedIndex = i Mod DataGrid1.PageSize
						DataGrid1.CurrentPageIndex = i \ DataGrid1.PageSize

						' Binds right away because the page index changed here, after
						' Page_PreRender's own BindFlag check has already run.
						DataGrid1.DataBind()
						Exit For
					End If
					' This check comes after the match test, so a match on the last row exits the
					' loop before the "not found" message. An empty table skips the loop and shows
					' no message at all.
					If i = .Rows.Count - 1 Then
						WebMsgFun.Show("找不到該筆資料。")
					End If
				Next
			End If
			.Dispose()
		End With
	End Sub

	''' <summary>
	''' Runs after all handlers. When not in add, edit or search mode, it keeps SelectedIndex within
	''' the current page (for example, 3 items and index 5 gives 2). It then refreshes the form from
	''' the selected row, or from strAddID after an insert. If the grid is empty, it clears the
	''' form.
	''' </summary>
	Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
		If BindFlag = True Then
			DataGrid1.DataBind()
			BindFlag = False
		End If
		If Me.ViewState("strWorkStatus") <> "add" AndAlso _
				 Me.ViewState("strWorkStatus") <> "edit" AndAlso _
		 Me.ViewState("strWorkStatus") <> "search" Then
			With DataGrid1
				If .Items.Count > 0 Then
					If .SelectedIndex > .Items.Count - 1 Then
						.SelectedIndex = .Items.Count - 1
					ElseIf .SelectedIndex < 0 Then
						.SelectedIndex = 0
					End If
					If strAddID <> Nothing Then
						MoveToCurrentData(Session("Default_Year"), strAddID, GetFindSql())
						strAddID = Nothing
					Else
						' Cell 2 holds the outlay code, so the form is reloaded from the database
						' row that the selected grid line points to.
						GetCurrentData(Session("Default_Year"), .Items(.SelectedIndex).Cells(2).Text)
					End If
					' Cell 0 is the selection marker column, so exactly one row on the page shows
					' "V".
					.Items(.SelectedIndex).Cells(0).Text = "V"
				Else
					TxtClear()
				End If
			End With
		Else
			' In add, edit or search mode the form holds the user's input, so only the index is
			' clamped and the marker redrawn; no data is reloaded into the form.
			If DataGrid1.Items.Count > 0 Then
				With DataGrid1
					If .SelectedIndex > .Items.Count - 1 Then
						.SelectedIndex = .Items.Count - 1
					ElseIf .SelectedIndex < 0 Then
						.SelectedIndex = 0
					End If
					DataGrid1.Items(.SelectedIndex).Cells(0).Text = "V"
				End With
			End If
		End If
	End Sub

	''' <summary>
	''' Saves the page and row so that DataGrid1_SelectedIndexChanged can put the selection back
	''' while the form is being edited.
	''' </summary>
	Private Sub GetCurrentIndex()
		Me.ViewState("intPageNo") = DataGrid1.CurrentPageIndex
		Me.ViewState("intRecNo") = DataGrid1.SelectedIndex
	End Sub

	''' <summary>
	''' Acts as a jump-to-code box. The typed code is looked up within the current search filter,
	''' and the box is then reset to its prompt text.
	''' </summary>
	Private Sub TBSearchSql_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
		If Me.TBSearchSql.Text <> "" Then
			MoveToCurrentData(Session("Default_Year"), TBSearchSql.Text, GetFindSql())
		End If
		Me.TBSearchSql.Text = "輸入用途別代碼"
	End Sub

	''' <summary>
	''' Recomputes oulChildCnt for every row of the table, not only the working year. It counts the
	''' rows in the same version whose code starts with this row's code, which includes the row
	''' itself, and subtracts 1. For example, with codes 1, 11, 12 and 121, code 1 gets 3, code 12
	''' gets 1, and code 121 gets 0. A NULL version on either side matches any version.
	''' </summary>
	Private Sub UpdateChildCnt()
		Dim strSql As String
		strSql = " UPDATE " & strDefTableName & " SET " & VbCrLf & _
									"       oulChildCnt=ISNULL((SELECT COUNT(*) FROM " & strDefTableName & "  Z " & VbCrLf & _
									"       WHERE(ISNULL(Z.codCodeVer, " & strDefTableName & ".codCodeVer) = ISNULL(" & strDefTableName & ".codCodeVer, Z.codCodeVer)) " & VbCrLf & _
									"       AND  ISNULL(Z.oulOutlayCode,'') LIKE ISNULL(" & strDefTableName & ".oulOutlayCode,'')+'%' " & VbCrLf & _
									"   ),1)-1; " & VbCrLf
		MsDbFun.GetDbExec(strSql, Nothing, Nothing, Nothing, -1)
	End Sub

	''' <summary>
	''' Entry mode: all fields are enabled, and the navigation, search and print buttons are
	''' disabled. The current page and row are recorded so the grid stays where it is.
	''' </summary>
	Private Sub BtnAddStatus()
		BtnAdd.Enabled = False
		BtnEdit.Enabled = False
		BtnDelete.Enabled = False
		BtnSave.Enabled = True
		BtnCancel.Enabled = True
		BtnSearch.Enabled = False
		BtnPrint.Enabled = False
		TBCreateDate.Enabled = True
		TBID.Enabled = True
		TBLevel.Enabled = True
		TBName.Enabled = True
		TBNo.Enabled = True
		TBStopDate.Enabled = True
		TBYear.Enabled = True
		TBAliasName.Enabled = True
		TBCheckNo.Enabled = True
		TBEndLevel.Enabled = True
		DDLAccKind.Enabled = True
		DDLFinalLevel.Enabled = True
		DDLMapPlan.Enabled = True
		DDLOulType.Enabled = True
		DDLPlanCateName.Enabled = True
		DDLStop.Enabled = True
		GetCurrentIndex()
	End Sub

	''' <summary>
	''' Browse mode: all fields are read-only, and the yellow search highlights that TxtSearchStatus
	''' puts on TBID and TBName are removed.
	''' </summary>
	Private Sub BtnSaveStatus()
		BtnAdd.Enabled = True
		BtnEdit.Enabled = True
		BtnDelete.Enabled = True
		BtnSave.Enabled = False
		BtnCancel.Enabled = False
		BtnSearch.Enabled = True
		BtnPrint.Enabled = True
		TBCreateDate.Enabled = False
		TBID.Enabled = False
		TBLevel.Enabled = False
		TBName.Enabled = False
		TBNo.Enabled = False
		TBStopDate.Enabled = False
		TBYear.Enabled = False
		TBAliasName.Enabled = False
		TBCheckNo.Enabled = False
		TBEndLevel.Enabled = False
		DDLAccKind.Enabled = False
		DDLFinalLevel.Enabled = False
		DDLMapPlan.Enabled = False
		DDLOulType.Enabled = False
		DDLPlanCateName.Enabled = False
		DDLStop.Enabled = False
		TBID.BackColor = System.Drawing.Color.White
		TBName.BackColor = System.Drawing.Color.White
	End Sub

	''' <summary>
	''' Sets the defaults for a new record. The create date starts at January 1 of the current year,
	''' the year comes from the session, and the end level shows placeholder text because
	''' UpdateLevelEnd computes it on save. Index -1 leaves no category selected.
	''' </summary>
	Private Sub TxtClear()
		TBLevel.Text = ""
		TBCreateDate.Text = BaseBiz.WDateToCDate(Date.Today.Year & "/01/01")
		TBID.Text = ""
		TBName.Text = ""
		TBNo.Text = ""
		TBStopDate.Text = ""
		TBYear.Text = Session("Default_Year")
		DDLStop.SelectedIndex = 0
		TBAliasName.Text = ""
		TBEndLevel.Text = "系統自動計算"
		DDLFinalLevel.SelectedIndex = 0
		DDLOulType.SelectedIndex = 0
		TBCheckNo.Text = ""
		DDLAccKind.SelectedIndex = 0
		DDLMapPlan.SelectedIndex = 0
		DDLPlanCateName.SelectedIndex = -1
	End Sub

	''' <summary>
	''' Search mode clears the form and leaves only TBID and TBName enabled and highlighted, because
	''' these two become the criteria in GetFindSql.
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
		TBID.BackColor = System.Drawing.Color.LightYellow
		TBLevel.Enabled = False
		TBName.Enabled = True
		TBName.BackColor = System.Drawing.Color.LightYellow
		TBNo.Enabled = False
		TBStopDate.Enabled = False
		TBYear.Enabled = False
		DDLStop.Enabled = False
		GetCurrentIndex()
	End Sub

	''' <summary>
	''' While a record is being added, edited or searched, a click on another grid row is undone by
	''' restoring the index saved by GetCurrentIndex.
	''' </summary>
	Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
		If Me.ViewState("strWorkStatus") = "add" Or _
			 Me.ViewState("strWorkStatus") = "edit" Or _
			 Me.ViewState("strWorkStatus") = "search" Then
			DataGrid1.SelectedIndex = Me.ViewState("intRecNo")
		End If
	End Sub

	''' <summary>
	''' Formats data rows only; header, footer and pager rows are skipped. The name in cell 3 gets
	''' one full-width space for each level above 1, so a level-3 row gets two. Date cells 5 and 7
	''' are converted for display, and flag cell 6 becomes Y for "1" and N for anything else.
	''' </summary>
	Private Sub DataGrid1_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
		If e.Item.ItemType = ListItemType.AlternatingItem Or _
			 e.Item.ItemType = ListItemType.Item Or _
			 e.Item.ItemType = ListItemType.SelectedItem Then
			Dim strIndent As String = ""
			Dim intLevel As Short = Val(e.Item.Cells(4).Text)
			For i As Short = 2 To intLevel
				strIndent = strIndent & "　"
			Next
			e.Item.Cells(3).Text = strIndent & e.Item.Cells(3).Text
			e.Item.Cells(5).Text = BaseBiz.WDateToCDate(e.Item.Cells(5).Text)
			e.Item.Cells(6).Text = IIf(e.Item.Cells(6).Text = "1", "Y", "N")
			e.Item.Cells(7).Text = BaseBiz.WDateToCDate(e.Item.Cells(7).Text)
		End If
	End Sub

	''' <summary>
	''' Paging is ignored during add, edit or search, so the form cannot lose the row it is working
	''' on. Otherwise the grid reloads under the active search fragment.
	''' </summary>
	Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
		If Me.ViewState("strWorkStatus") <> "add" AndAlso _
				 Me.ViewState("strWorkStatus") <> "edit" AndAlso _
		 Me.ViewState("strWorkStatus") <> "search" Then
			DataGrid1.CurrentPageIndex = e.NewPageIndex
			LoadDataSet(intWYear, , , 1, , GetFindSql())
		End If
	End Sub

	Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
		If e.Item.ItemType = ListItemType.Pager Then
			' Makes the pager row span 9 columns.
			CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 9)
		End If
	End Sub

	Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
		BtnAddStatus()
		Me.ViewState("strWorkStatus") = "add"
		TxtClear()
	End Sub

	''' <summary>
	''' Editing needs a selected row on the current page. The year and code stay locked because they
	''' form the WHERE clause of UpdateEditData.
	''' </summary>
	Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
		If DataGrid1.Items.Count > 0 Then
			If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
				WebMsgFun.Show("請點選一筆資料。")
			Else
				Me.ViewState("strWorkStatus") = "edit"
				BtnAddStatus()
				TBID.Enabled = False
				TBYear.Enabled = False
			End If
		Else
			WebMsgFun.Show("請點選一筆資料。")
		End If
	End Sub

	''' <summary>
	''' Any status other than add, edit or search lets Page_PreRender reload the form from the
	''' selected row, which throws away the unsaved input.
	''' </summary>
	Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
		Me.ViewState("strWorkStatus") = "cancel"
		LoadDataSet(intWYear, , , 1, , GetFindSql())
		BtnSaveStatus()
		BtnSearch.Text = "查詢"
	End Sub

	''' <summary>
	''' Order matters here. Validation runs first, then the insert or update, then the child counts,
	''' then the status change to "save". The status must be set before Page_PreRender runs so that
	''' it refreshes the form. If the write fails, the handler exits with the status unchanged, so
	''' the user stays in entry mode with the input kept.
	''' </summary>
	Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
		Dim strValid As String

		strValid = CheckAllInputData()
		If strValid = "OK" Then
			If Me.ViewState("strWorkStatus") = "edit" Then
				If UpdateEditData() = "N" Then
					Exit Sub
				End If
			ElseIf Me.ViewState("strWorkStatus") = "add" Then
				If UpdateAddData() = "N" Then
					Exit Sub
				End If
				'用為傳遞參數帶入後要查出那筆資料
				Me.ViewState("strAddFinish") = Trim(Me.TBID.Text)
				' Consumed by Page_PreRender later in this same request to page the grid to the
				' newly inserted code.
				strAddID = Trim(Me.TBID.Text)
			End If
			Call UpdateChildCnt()
			Me.ViewState("strWorkStatus") = "save"
			LoadDataSet(intWYear, , , 1, , GetFindSql())
			BtnSaveStatus()
		Else
			'在同一頁面上顯示訊息
			WebMsgFun.Show(strValid)
		End If
	End Sub

	''' <summary>
	''' UpdateDeleteData acts on the selected grid row, and it may refuse without raising an error,
	''' but the grid reloads either way. When the only item on a page other than the first is
	''' removed, the page index steps back one so the reload does not land past the last page.
	''' </summary>
	Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
		If DataGrid1.Items.Count > 0 Then
			UpdateDeleteData()
			Me.ViewState("strWorkStatus") = "Delete"
			If (DataGrid1.CurrentPageIndex <> 0) And DataGrid1.Items.Count = 1 Then
				DataGrid1.CurrentPageIndex -= 1
			End If
			LoadDataSet(intWYear, , , 1, , GetFindSql())
		Else
			WebMsgFun.Show("無資料可刪除")
		End If
	End Sub

	Private Sub BtnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnExit.Click
	End Sub

	''' <summary>
	''' The same button switches on its caption. The first click enters search mode. The second
	''' click stores the criteria in ViewState and the hidden field, returns to page 0 with no row
	''' selected, and reloads the grid.
	''' </summary>
	Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
		If sender.text = "查詢" Then
			Me.ViewState("strWorkStatus") = "search"
			TxtSearchStatus()
			sender.text = "開始"
		Else
			DataGrid1.CurrentPageIndex = 0
			DataGrid1.SelectedIndex = -1
			Me.ViewState("strFindID") = TBID.Text
			Me.ViewState("strFindName") = TBName.Text
			TBFindSql.Value = GetFindSql()

			LoadDataSet(intWYear, , , 1, , GetFindSql())
			sender.text = "查詢"
			BtnSaveStatus()
			Me.ViewState("strWorkStatus") = ""
		End If
	End Sub

	''' <summary>
	''' Builds a fragment that starts with " and", so it can be appended to an existing WHERE
	''' clause. Single quotes are doubled. For example, ID A'1 gives " and  oulOutlayCode= 'A''1'".
	''' The name is a prefix match. When both criteria are empty, the result is "".
	''' </summary>
	Private Function GetFindSql() As String
		Dim strFind As String = ""
		Dim strID As String = Me.ViewState("strFindID") & ""
		Dim strName As String = Me.ViewState("strFindName") & ""
		If strID <> "" Then
			strFind = " and  oulOutlayCode= '" & strID.Replace("'", "''") & "'"
		End If
		If strName <> "" Then
			strFind &= " and oulOutlayName like '" & strName.Replace("'", "''") & "%'"
		End If
		Return strFind
	End Function

	Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
		Me.ViewState("strWorkStatus") = "Print"
	End Sub

	''' <summary>
	''' Returns "OK" or the first failing message, checked in this order: year, code, name, level,
	''' then dates. The dates are optional, but a non-blank date must parse through
	''' WebDateFun.StrToDate.
	''' </summary>
	Private Function CheckAllInputData()
		If IsNumeric(Me.TBYear.Text) = False Then
			Return "請輸入年份。"
		ElseIf Trim(Me.TBID.Text) = "" Then
			Return "請輸入代碼。"
		ElseIf Trim(Me.TBName.Text) = "" Then
			Return "請輸入名稱。"
		ElseIf IsNumeric(Me.TBLevel.Text) = False Then
			Return "級別尚未輸入或是格式錯誤。"
		End If
		If Trim(TBCreateDate.Text) <> "" Then
			If WebDateFun.StrToDate(Me.TBCreateDate.Text, 0) Is Nothing Then
				Return "建立日期格式錯誤。"
			End If
		End If
		If Trim(Me.TBStopDate.Text) <> "" Then
			If WebDateFun.StrToDate(Me.TBStopDate.Text, 0) Is Nothing Then
				Return "停用日期格式錯誤。"
			End If
		End If
		Return "OK"
	End Function
	''' <summary>
	''' Takes the year (through Val) and the code from the selected grid row, not from parID. It
	''' checks bgtBudget, then actVisa, then actPayVisa, and returns 1 at the first table where
	''' GetDbVal gives a non-empty result, or 0 when none does.
	''' </summary>
	Private Function CheckDataExistStatus(ByVal parID As String) As Integer
		Dim strYear As String = CStr(Val(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text))
		Dim strCode As String = DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text.Replace("'", "''")
		Dim strSql As String = "Select * from bgtBudget where bgtOutlayYear =" & strYear & " and  bgtOutlayCode='" & strCode & "'"
		If MsDbFun.GetDbVal(strSql, Nothing, Nothing, Nothing, -1) & "" = "" Then  'CODE2是否已經再使用中
			strSql = " Select * from actVisa where acvOutlayYear =" & strYear & " and  acvOutlayCode='" & strCode & "'"
			If MsDbFun.GetDbVal(strSql, Nothing, Nothing, Nothing, -1) & "" = "" Then
				strSql = " Select * from actPayVisa where acvOutlayYear =" & strYear & " and  acvOutlayCode='" & strCode & "'"
				If MsDbFun.GetDbVal(strSql, Nothing, Nothing, Nothing, -1) & "" = "" Then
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
	''' <summary>
	''' Deletes by the selected grid row's year and code, passed as parameters. A database error is
	''' shown to the user and not rethrown, so BtnDelete_Click still reloads the grid.
	''' </summary>
	Private Sub UpdateDeleteData()
		Dim SqlCm As New SqlClient.SqlCommand
		Dim updtCom As String
		'CODE2判斷是否已經再使用中
		If CheckDataExistStatus(Trim(Me.TBID.Text)) < 1 Then
			updtCom = "Delete From " & strDefTableName & "  Where  codCodeVer=@parcodCodeVer and oulOutlayCode=@paroulOutlayCode "
			With SqlCm
				With .Parameters
					.Add(New SqlClient.SqlParameter("@parcodCodeVer", DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text))
					.Add(New SqlClient.SqlParameter("@paroulOutlayCode", DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text))
				End With
				.Connection = MsDbFun.NewConn(Nothing, Nothing)
				.CommandType = CommandType.Text
				.CommandText = updtCom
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
		Else
			WebMsgFun.Show("此用途別已經使用中，無法刪除。")
		End If
	End Sub

	''' <summary>
	''' Opens one connection and transaction. The update and UpdateLevelEnd run on the same command,
	''' and the commit happens only after both succeed; any exception rolls both back. Returns "Y"
	''' or "N". Parameters are matched by name, so the order they are added in does not matter.
	''' </summary>
	Private Function UpdateEditData() As String
		Dim SqlCn As SqlClient.SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
		Dim SqlCm As SqlClient.SqlCommand
		Dim SqlTa As SqlClient.SqlTransaction

		With SqlCn
			.Open()
			SqlTa = .BeginTransaction
			SqlCm = .CreateCommand()
			With SqlCm
				.CommandType = CommandType.Text
				.Connection = SqlCn
				.Transaction = SqlTa
			End With
		End With
		With SqlCm
			.CommandText = " Update " & strDefTableName & " Set  oulOutlayName=@paroulOutlayName  , oulAliasNo=@paroulAliasNo," & _
										 " oulLevel=@paroulLevel, oulCreateDate=@paroulCreateDate  , oulStopFlag=@paroulStopFlag," & _
										 " oulStopDate=@paroulStopDate  , oulAccKind=@paroulAccKind," & _
										 " oulCodeKind=@paroulCodeKind, oulCodeFinal=@paroulCodeFinal ," & _
										 " oulMapPlanCode=@paroulMapPlanCode ," & _
										 " oulCheckNo=@paroulCheckNo, oulAliasName=@paroulAliasName , oulCategory=@paroulCategory" & vbCrLf & _
					" Where  codCodeVer=@parcodCodeVer and oulOutlayCode=@paroulOutlayCode "
			With .Parameters
				.Add(New SqlClient.SqlParameter("@paroulOutlayName", TBName.Text))
				.Add(New SqlClient.SqlParameter("@paroulLevel", TBLevel.Text))
				' A blank or unparseable date is stored as NULL. CheckAllInputData has already
				' rejected unparseable non-blank dates before this runs.
				If WebDateFun.StrToDate(TBCreateDate.Text, 0) Is Nothing Then
					.Add(New SqlClient.SqlParameter("@paroulCreateDate", DBNull.Value))
				Else   '放入民國
					.Add(New SqlClient.SqlParameter("@paroulCreateDate", WebDateFun.StrToDate(TBCreateDate.Text, 0)))
				End If
				.Add(New SqlClient.SqlParameter("@paroulStopFlag", DDLStop.SelectedValue))
				If WebDateFun.StrToDate(TBStopDate.Text, 0) Is Nothing Then
					.Add(New SqlClient.SqlParameter("@paroulStopDate", DBNull.Value))
				Else
					.Add(New SqlClient.SqlParameter("@paroulStopDate", WebDateFun.StrToDate(TBStopDate.Text, 0)))
				End If
				.Add(New SqlClient.SqlParameter("@paroulAccKind", DDLAccKind.SelectedValue))
				.Add(New SqlClient.SqlParameter("@paroulCodeKind", DDLOulType.SelectedValue))
				.Add(New SqlClient.SqlParameter("@paroulCodeFinal", DDLFinalLevel.SelectedValue))
				.Add(New SqlClient.SqlParameter("@paroulMapPlanCode", DDLMapPlan.SelectedValue))
				.Add(New SqlClient.SqlParameter("@paroulCheckNo", TBCheckNo.Text))
				' A blank alias name, alias number or category is stored as NULL rather than an
				' empty string.
				.Add(New SqlClient.SqlParameter("@paroulAliasName", IIf(Trim(TBAliasName.Text) = "", DBNull.Value, Trim(TBAliasName.Text))))
				.Add(New SqlClient.SqlParameter("@paroulAliasNo", IIf(Trim(TBNo.Text) = "", DBNull.Value, Trim(TBNo.Text))))
				.Add(New SqlClient.SqlParameter("@parcodCodeVer", TBYear.Text))
				.Add(New SqlClient.SqlParameter("@paroulOutlayCode", TBID.Text))
				.Add(New SqlClient.SqlParameter("@paroulCategory", IIf(Trim(DDLPlanCateName.SelectedValue) = "", DBNull.Value, Trim(DDLPlanCateName.SelectedValue))))
			End With
			Try
				.ExecuteNonQuery()
				UpdateLevelEnd(SqlCm)
				SqlTa.Commit()
				UpdateEditData = "Y"
			Catch sx As SqlClient.SqlException
				WebMsgFun.Show(sx.Message)
				SqlTa.Rollback()
				UpdateEditData = "N"
			Catch sxe As Exception
				WebMsgFun.Show(sxe.Message)
				SqlTa.Rollback()
				UpdateEditData = "N"
			Finally
				.Parameters.Clear()
				SqlCm.Dispose()
				.Connection.Close()
			End Try
		End With
	End Function

	''' <summary>
	''' Follows the same transaction pattern as UpdateEditData, with an insert instead of an update.
	''' A failure such as a duplicate year and code raises an exception, which rolls back and
	''' returns "N".
	''' </summary>
	Private Function UpdateAddData()
		Dim SqlCn As SqlClient.SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
		Dim SqlCm As SqlClient.SqlCommand
		Dim SqlTa As SqlClient.SqlTransaction
	
		With SqlCn
			.Open()
			SqlTa = .BeginTransaction
			SqlCm = .CreateCommand()
			With SqlCm
				.CommandType = CommandType.Text
				.Connection = SqlCn
				.Transaction = SqlTa
			End With
		End With
		With SqlCm
			.CommandText = " Insert Into " & strDefTableName & " (  codCodeVer, oulOutlayCode, oulOutlayName, oulAliasNo, oulLevel" & _
									" , oulCreateDate, oulStopFlag, oulStopDate, oulAccKind" & _
									" , oulCodeKind, oulCodeFinal, oulMapPlanCode " & _
									 " , oulCheckNo, oulAliasName,oulCategory" & _
									 " ) Values (  @parcodCodeVer, @paroulOutlayCode, @paroulOutlayName, @paroulAliasNo, @paroulLevel " & _
									 " , @paroulCreateDate, @paroulStopFlag, @paroulStopDate, @paroulAccKind " & _
									 " , @paroulCodeKind, @paroulCodeFinal, @paroulMapPlanCode" & _
									 " , @paroulCheckNo, @paroulAliasName,@paroulCategory " & _
									 " ) "
			With .Parameters
				.Add(New SqlClient.SqlParameter("@parcodCodeVer", TBYear.Text))
				.Add(New SqlClient.SqlParameter("@paroulOutlayCode", TBID.Text))
				.Add(New SqlClient.SqlParameter("@paroulOutlayName", TBName.Text))
				.Add(New SqlClient.SqlParameter("@paroulLevel", TBLevel.Text))
				If WebDateFun.StrToDate(TBCreateDate.Text, 0) Is Nothing Then
					.Add(New SqlClient.SqlParameter("@paroulCreateDate", DBNull.Value))
				Else   '放入民國
					.Add(New SqlClient.SqlParameter("@paroulCreateDate", WebDateFun.StrToDate(TBCreateDate.Text, 0)))
				End If
				.Add(New SqlClient.SqlParameter("@paroulStopFlag", DDLStop.SelectedValue))
				If WebDateFun.StrToDate(TBStopDate.Text, 0) Is Nothing Then
					.Add(New SqlClient.SqlParameter("@paroulStopDate", DBNull.Value))
				Else
					.Add(New SqlClient.SqlParameter("@paroulStopDate", WebDateFun.StrToDate(TBStopDate.Text, 0)))
				End If
				.Add(New SqlClient.SqlParameter("@paroulAccKind", DDLAccKind.SelectedValue))
				.Add(New SqlClient.SqlParameter("@paroulCodeKind", DDLOulType.SelectedValue))
				.Add(New SqlClient.SqlParameter("@paroulCodeFinal", DDLFinalLevel.SelectedValue))
				.Add(New SqlClient.SqlParameter("@paroulMapPlanCode", DDLMapPlan.SelectedValue))
				.Add(New SqlClient.SqlParameter("@paroulCheckNo", TBCheckNo.Text))
				.Add(New SqlClient.SqlParameter("@paroulAliasName", IIf(Trim(TBAliasName.Text) = "", DBNull.Value, Trim(TBAliasName.Text))))
				.Add(New SqlClient.SqlParameter("@paroulAliasNo", IIf(Trim(TBNo.Text) = "", DBNull.Value, Trim(TBNo.Text))))
				.Add(New SqlClient.SqlParameter("@paroulCategory", IIf(Trim(DDLPlanCateName.SelectedValue) = "", DBNull.Value, Trim(DDLPlanCateName.SelectedValue))))
			End With
			Try
				.ExecuteNonQuery()
				UpdateLevelEnd(SqlCm)
				SqlTa.Commit()
				UpdateAddData = "Y"
			Catch sxe As SqlClient.SqlException
				WebMsgFun.Show(sxe.Message)
				SqlTa.Rollback()
				UpdateAddData = "N"
			Catch sx As Exception
				WebMsgFun.Show(sx.Message)
				SqlTa.Rollback()
				UpdateAddData = "N"
			Finally
				.Parameters.Clear()
				SqlCm.Dispose()
				.Connection.Close()
			End Try
		End With
	End Function

	''' <summary>
	''' Reuses the caller's command, so it runs inside the same transaction; the old parameters are
	''' cleared first. It updates each row of the year whose code is a prefix of the saved code,
	''' meaning the saved row and its ancestors. Each gets the level of its first longer-coded
	''' descendant, in code order, minus 1, or 99 if it has none. For example, saving 121 under 1
	''' and 12 at level 3 gives 12 the value 2, and 121 gets 99.
	''' </summary>
	Private Sub UpdateLevelEnd(ByVal parSqlCm As SqlClient.SqlCommand)
		With parSqlCm
			If .Parameters.Count > 0 Then
				.Parameters.Clear()
			End If
			.CommandText = " UPDATE " & strDefTableName & " Set oulLevelEnd = " & _
										 " ISNULL(" & _
										 "(  " & _
										 "SELECT TOP 1 oulLevel - 1 FROM " & strDefTableName & " Z " & _
										 " WHERE  Z.oulOutlayCode LIKE A.oulOutlayCode + '_%' And Z.codCodeVer=A.codCodeVer " & _
										 " ORDER BY  Z.oulOutlayCode " & _
										 " )" & _
										 ", 99) " & _
	 			 					 " FROM " & strDefTableName & " A  WHERE (@parOulCode LIKE oulOutlayCode + '%') and codCodeVer=@parOulYear "
			With .Parameters
				.Add(New SqlClient.SqlParameter("@parOulYear", Trim(TBYear.Text)))
				.Add(New SqlClient.SqlParameter("@parOulCode", Trim(TBID.Text)))
			End With
			.ExecuteNonQuery()
		End With
	End Sub

	Private Sub BtnImport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnImport.Click
		' Copies rows into the session's working year, taking them from the year before it.
		ImportLastYearData(intWYear)
	End Sub
	Private Sub BtnImportGBA_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnImportGBA.Click
		' Sends the user to FrmImportOutlay.aspx in a sibling application folder.
		Response.Redirect("../" & "UI.GBA.Web" & "/FrmImportOutlay.aspx")
	End Sub

	''' <summary>
	''' Refuses when the target year already has rows; Exit Sub inside the Try still runs Finally,
	''' so the connection is closed. The empty result's schema supplies every column name. These
	''' names drive an INSERT…SELECT from parYear - 1, with codCodeVer replaced by the literal year
	''' and oulCreateDate replaced by a computed expression.
	''' </summary>
	Private Sub ImportLastYearData(ByVal parYear As Integer)
		Dim strSql As String
		Dim SqlCm As New SqlClient.SqlCommand
		Dim SqlCn As SqlClient.SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
		SqlCn.Open()
		Try
			strSql = " Select * From " & strDefTableName & " Where codCodeVer=" & parYear & ""
			Dim dt As DataTable
			With SqlCm
				.Connection = SqlCn
				.CommandText = strSql
				.CommandType = CommandType.Text
			End With
			dt = MsDbFun.GetDbTable(SqlCm, Nothing, Nothing, -1)
			If dt.Rows.Count > 0 Then
				WebMsgFun.Show("本年度資料已存在，無法將上年度資料轉入今年度。" & _
										 "如要匯入資料，請將本年度資料刪除。")
				Exit Sub
			End If
			Dim strFields As String = ""
			For intC As Integer = 0 To dt.Columns.Count - 1
				If strFields <> "" Then
					strFields = strFields & ", "
				End If
				strFields = strFields & dt.Columns(intC).ColumnName
			Next
			strSql = "Insert Into " & strDefTableName & " ( " & vbCrLf & _
								strFields & vbCrLf & _
					 			")" & vbCrLf
			strSql = strSql & " Select " & vbCrLf & _
				strFields.Replace("codCodeVer", parYear).Replace("oulCreateDate", "Convert(varChar, (" & parYear & " +1911)) + '/01/01' AS  oulCreateDate") & vbCrLf & _
					" From " & strDefTableName & " Where codCodeVer=" & parYear - 1
			With SqlCm
				.CommandText = strSql
				.ExecuteNonQuery()
			End With
			WebMsgFun.Show("匯入成功。")
			Call LoadDataSet(intWYear, , , 1, , GetFindSql())
		Catch ex As Exception
			WebMsgFun.Show(ex.Message)
		Finally
			SqlCm.Dispose()
			MsDbFun.CloseConn(SqlCn)
		End Try
	End Sub

End Class
