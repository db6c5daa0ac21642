Partial Public Class FrmNoExchNo

    '''<summary>
    '''Form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''myTable 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents myTable As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''TBGroupFiled 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents TBGroupFiled As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''TBSDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents TBSDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBEDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents TBEDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Label2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''TABLE1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents TABLE1 As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''ListBox1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents ListBox1 As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''ListBox2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents ListBox2 As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''DDLAccKind 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents DDLAccKind As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLBgtDep 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents DDLBgtDep As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLWorkDep 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents DDLWorkDep As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLPlan 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents DDLPlan As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLOul 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents DDLOul As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLBgtSource 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents DDLBgtSource As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLBizName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents DDLBizName As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TBUserName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents TBUserName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBPayName 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents TBPayName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBAcmWordNum 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents TBAcmWordNum As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBMemo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents TBMemo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBAcvExchNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents TBAcvExchNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DDLAcvExchNoStatus 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents DDLAcvExchNoStatus As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLMoneyKind 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents DDLMoneyKind As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''CBShowDataType 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents CBShowDataType As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''TBBMoney 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents TBBMoney As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBEMoney 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents TBEMoney As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DDLRpt 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents DDLRpt As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''BtnPrint 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents BtnPrint As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''UCEDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents UCEDate As Global.ComponentArt.Web.UI.Calendar

    '''<summary>
    '''UCSDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents UCSDate As Global.ComponentArt.Web.UI.Calendar

    '''<summary>
    '''DataGrid1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''DataGrid2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改之前，請先將宣告項目移到設計工具產生的檔案。
    '''</remarks>
    Protected WithEvents DataGrid2 As Global.System.Web.UI.WebControls.DataGrid
End Class
