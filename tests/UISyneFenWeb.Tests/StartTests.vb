Public Class StartTests
    <Fact>
    Public Sub SignInThenOpenGroupWordNumPage()
        Dim c = SiteClient.SignIn()
        Assert.Contains("tester", c.Value("LblUser"))
        c.GetPage("FrmGroupWordNum.aspx")
        Assert.Contains("id=""form1""", c.Html)
    End Sub
End Class
