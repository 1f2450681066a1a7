Partial Public Class FrmPlanCode
    
    '''<summary>
    '''Form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    
    '''<summary>
    '''TBYear 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents TBYear As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''TBNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents TBNo As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''TBID 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents TBID As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''TBAliasName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents TBAliasName As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''TBLevel 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents TBLevel As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''TBEndLevel 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents TBEndLevel As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''TBName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents TBName As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''DDLDebit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents DDLDebit As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''DDLAccKind 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents DDLAccKind As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''DDLPlanKind 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents DDLPlanKind As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''DDLPlanType 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents DDLPlanType As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''DDLAbatedKind 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents DDLAbatedKind As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''DDLAbateKind 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents DDLAbateKind As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''DDLFinalLevel 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents DDLFinalLevel As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''TBCheckNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents TBCheckNo As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''UCCDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents UCCDate As Global.ComponentArt.Web.UI.Calendar
    
    '''<summary>
    '''TBCreateDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents TBCreateDate As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''DDLStop 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents DDLStop As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''TBStopDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents TBStopDate As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''UCSDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents UCSDate As Global.ComponentArt.Web.UI.Calendar
    
    '''<summary>
    '''TBAliasNo1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents TBAliasNo1 As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''TBAliasNo2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents TBAliasNo2 As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''DDLPlanCateName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents DDLPlanCateName As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''BtnAdd 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents BtnAdd As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''BtnEdit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents BtnEdit As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''BtnDelete 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents BtnDelete As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''BtnSave 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents BtnSave As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''BtnCancel 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents BtnCancel As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''BtnSearch 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents BtnSearch As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''BtnPrint 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents BtnPrint As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''BtnExit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents BtnExit As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''BtnImport 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents BtnImport As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''TBSearchSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents TBSearchSql As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''TBFindSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents TBFindSql As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''DataGrid1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將欄位宣告從設計工具移至程式碼檔案背後。
    '''</remarks>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid
End Class
