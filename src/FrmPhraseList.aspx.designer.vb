Partial Public Class FrmPhraseCode

    '''<summary>
    '''Form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會移動變數宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TBID 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會移動變數宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents TBID As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會移動變數宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents TBName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DDLShare 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會移動變數宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents DDLShare As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLEdit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會移動變數宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents DDLEdit As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLDel 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會移動變數宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents DDLDel As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''BtnAdd 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會移動變數宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents BtnAdd As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnEdit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會移動變數宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents BtnEdit As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnDelete 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會移動變數宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents BtnDelete As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSave 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會移動變數宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents BtnSave As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnCancel 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會移動變數宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents BtnCancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSearch 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會移動變數宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents BtnSearch As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnPrint 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會移動變數宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents BtnPrint As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnExit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會移動變數宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents BtnExit As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnBackChoosePhrase 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會移動變數宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents BtnBackChoosePhrase As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''TBSearchSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會移動變數宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents TBSearchSql As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBFindSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會移動變數宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents TBFindSql As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''DataGrid1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項會移動變數宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid

End Class
