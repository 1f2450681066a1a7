Partial Public Class FrmDepBiz
    
    '''<summary>
    '''Form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    
    '''<summary>
    '''DDLDep 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents DDLDep As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''DDLWorkUnit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents DDLWorkUnit As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''TBCreateDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TBCreateDate As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''UCCDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents UCCDate As Global.ComponentArt.Web.UI.Calendar
    
    '''<summary>
    '''DDLStop 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents DDLStop As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''TBStopDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TBStopDate As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''UCSDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents UCSDate As Global.ComponentArt.Web.UI.Calendar
    
    '''<summary>
    '''BtnAdd 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnAdd As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''BtnEdit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnEdit As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''BtnDelete 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnDelete As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''BtnSave 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnSave As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''BtnCancel 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnCancel As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''BtnSearch 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnSearch As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''BtnPrint 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnPrint As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''BtnExit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnExit As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''BtnImport 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnImport As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''TBSearchSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TBSearchSql As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''TBFindSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TBFindSql As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''DataGrid1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將宣告從設計工具檔
    '''移動到程式碼後置檔。
    '''</remarks>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid
End Class
