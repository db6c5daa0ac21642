Option Strict On
Option Explicit On

Partial Public Class _Default
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents TBUserName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents TBYear As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents TBMonth As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents TBUnitNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents BtnLogin As Global.System.Web.UI.WebControls.Button
    Protected WithEvents LblUser As Global.System.Web.UI.WebControls.Label
    Protected WithEvents PHMenu As Global.System.Web.UI.WebControls.PlaceHolder
End Class
