Option Strict On
Option Explicit On

Partial Public Class FrmRptExtraDtl

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TabRpt6 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TabRpt6 As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''TB151 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB151 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBV2Money 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TBV2Money As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBContractDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TBContractDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBContractBDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TBContractBDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB154 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB154 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''CB101 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB101 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB102 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB102 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB103 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB103 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB104 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB104 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB105 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB105 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB106 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB106 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB107 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB107 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB108 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB108 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB109 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB109 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB110 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB110 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB111 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB111 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB112 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB112 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''TB152 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB152 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''CB113 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB113 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB114 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB114 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''TB153 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB153 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''BtnSaveRpt6 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnSaveRpt6 As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''CBRpt6 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CBRpt6 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''BtnSaveRpt8 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnSaveRpt8 As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''LBRpt6 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents LBRpt6 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''TabRpt7 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TabRpt7 As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''TB251 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB251 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''td1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents td1 As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''CB201 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB201 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB202 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB202 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB203 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB203 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB204 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB204 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB205 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB205 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB206 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB206 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB2060 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB2060 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''TB252 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB252 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''CB207 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB207 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB208 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB208 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CB2070 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB2070 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''TB253 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB253 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''td2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents td2 As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''CB209 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CB209 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''BtnSaveRpt7 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnSaveRpt7 As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''CBRpt7 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents CBRpt7 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''BtnSaveRpt9 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnSaveRpt9 As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''LBRpt7 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents LBRpt7 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''TB101 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB101 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB102 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB102 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB103 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB103 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB104 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB104 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB105 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB105 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB106 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB106 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB107 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB107 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB108 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB108 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB109 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB109 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB110 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB110 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB111 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB111 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB112 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB112 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB113 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB113 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB114 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB114 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB201 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB201 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB202 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB202 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB203 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB203 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB204 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB204 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB205 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB205 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB206 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB206 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB207 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB207 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TB208 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改為將宣告從設計員檔搬移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents TB208 As Global.System.Web.UI.WebControls.TextBox

End Class
