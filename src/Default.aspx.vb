' Sign-in stand-in: the start page of this module. The real system signs users in elsewhere and
' hands over these Session keys; here the user types them in. Once signed in, the page lists the
' menu entries (sysMenu) as links to their pages.
Public Class _Default
    Inherits System.Web.UI.Page

    Protected Sub BtnLogin_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnLogin.Click
        Session("Default_UserName") = TBUserName.Text
        Session("Default_Year") = TBYear.Text
        Session("Default_Month") = TBMonth.Text
        Session("Default_UnitNo") = TBUnitNo.Text
    End Sub

    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        LblUser.Text = Session("Default_UserName") & ""
        If LblUser.Text = "" Then Return
        Dim dt As DataTable = ToolsFun.MsDbFun.GetDbTable("Select PK_MnuNo, mnuName, mnuUrl From sysMenu Order By PK_MnuNo")
        For Each dr As DataRow In dt.Rows
            PHMenu.Controls.Add(New LiteralControl("<li>"))
            PHMenu.Controls.Add(New HyperLink With {.Text = dr("mnuName") & "", .NavigateUrl = dr("mnuUrl") & "?MenuID=" & dr("PK_MnuNo")})
        Next
    End Sub

End Class
