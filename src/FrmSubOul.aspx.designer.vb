Option Strict On
Option Explicit On


Partial Public Class FrmSubOul

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TBcodCodeVer 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents TBcodCodeVer As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBSubCatCode 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents TBSubCatCode As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBSubCatLevel 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents TBSubCatLevel As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBSubCatName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents TBSubCatName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''LBSelect 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents LBSelect As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''BtnSelectAll 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnSelectAll As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSelect 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnSelect As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnRemove 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnRemove As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnRemoveall 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnRemoveall As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''LBUnSelect 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents LBUnSelect As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''BtnAdd 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnAdd As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnEdit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnEdit As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnDelete 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnDelete As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSave 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnSave As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnCancel 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnCancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSearch 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnSearch As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnPrint 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnPrint As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnImport 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnImport As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''TBSearchSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents TBSearchSql As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBFindSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents TBFindSql As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''TBOrderTxt 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents TBOrderTxt As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''DataGrid1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改時機: 將宣告從設計工具檔案移至字碼後置檔案。
    '''</remarks>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid
End Class
