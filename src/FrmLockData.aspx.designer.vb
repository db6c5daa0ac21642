Option Strict On
Option Explicit On

Partial Public Class FrmLockData
    
    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前先將欄位宣告從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    
    '''<summary>
    '''TBLockDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前先將欄位宣告從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBLockDate As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''BtnSave 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前先將欄位宣告從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnSave As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''BtnClear 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前先將欄位宣告從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnClear As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''UCBDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前先將欄位宣告從設計工具檔案移至程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCBDate As Global.ComponentArt.Web.UI.Calendar
End Class
