''' <summary>
''' Walks the site first as an anonymous visitor and then as a signed-in user. It checks that the
''' menu links only appear after sign-in, that each listed page opens with its menu label as the
''' title, and that one unlisted page still renders its form.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub SignInListsTheMenuAndOpensItsPages()
        Dim c As New SiteClient
        c.GetPage("Default.aspx")
        Assert.DoesNotContain("FrmPrint1.aspx?MenuID=121", c.Html)
        c = SiteClient.SignIn()
        Assert.Contains("tester", c.Value("LblUser"))
        Assert.Contains("FrmPrint1.aspx?MenuID=121", c.Html)
        Assert.Contains("FrmNoExchNo.aspx?MenuID=115", c.Html)
        ' The pages that read no MenuID are listed as well, and their links open them.
        Dim menu = c.Html
        For Each p In {("FrmLockData.aspx?MenuID=141", "資料鎖定日期"), ("FrmRptMemo.aspx?MenuID=142", "報表附註說明維護"), ("FrmSubOul.aspx?MenuID=143", "獎補助類別與用途別設定")}
            Assert.Contains("href=""" & p.Item1 & """>" & p.Item2 & "</a>", menu)
            c.GetPage(p.Item1)
            ' Whitespace is allowed around the title text, so only the label itself has to match
            ' the link's text.
            Assert.Matches("<title>\s*" & p.Item2 & "\s*</title>", c.Html)
        Next
        c.GetPage("FrmGroupWordNum.aspx")
        Assert.Contains("id=""form1""", c.Html)
    End Sub
End Class
