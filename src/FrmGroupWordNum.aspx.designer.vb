Option Strict On
Option Explicit On

Partial Public Class FrmGroupWordNum

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改這個欄位的宣告可能需要將它從設計工具中移至
    '''檔案。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
End Class
