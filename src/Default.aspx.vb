' Sign-in stand-in: the start page of this module. The real system signs users in elsewhere and
' hands over these Session keys; here the user types them in.
Public Class _Default
    Inherits System.Web.UI.Page

    Protected Sub BtnLogin_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnLogin.Click
        Session("Default_UserName") = TBUserName.Text
        Session("Default_Year") = TBYear.Text
        Session("Default_Month") = TBMonth.Text
        Session("Default_UnitNo") = TBUnitNo.Text
        LblUser.Text = TBUserName.Text
    End Sub

End Class
