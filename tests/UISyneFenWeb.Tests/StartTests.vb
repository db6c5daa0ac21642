Public Class StartTests
    <Fact>
    Public Sub SignInListsTheMenuAndOpensGroupWordNumPage()
        Dim c As New SiteClient
        c.GetPage("Default.aspx")
        Assert.DoesNotContain("FrmPrint1.aspx?MenuID=121", c.Html)
        c = SiteClient.SignIn()
        Assert.Contains("tester", c.Value("LblUser"))
        Assert.Contains("FrmPrint1.aspx?MenuID=121", c.Html)
        Assert.Contains("FrmNoExchNo.aspx?MenuID=115", c.Html)
        c.GetPage("FrmGroupWordNum.aspx")
        Assert.Contains("id=""form1""", c.Html)
    End Sub
End Class
