Imports System.Text.RegularExpressions

' FrmListRptDtl and WebForm1: report-6/7 rows listed from the pay-detail temp table
' and from the payment records, and group numbers saved into RptGroupWordNum. Rows of year 107
' and codes starting T11 only.
Public Class ListRptDtlTests
    Private Shared ReadOnly Pages As String() = {"FrmListRptDtl.aspx?MenuID=131", "WebForm1.aspx?MenuID=132"}

    ' T11001-T11004 as the pages list them: T11001 (unit A, paid 107/03/10) has its report-6
    ' answers saved, T11002 (unit B, paid 107/08/05) has none, T11003 is a report-7 grant, and
    ' T11004 has pay number 1 in pay years 107 and 108, each with a split payment. With many,
    ' 22 more grants to payees named 協會n.
    Private Shared Sub Seed(Optional many As Integer = 0)
        For Each t In {"RptGroupWordNum", "Report6", "Report7", "actPayVisa1", "actPay1", "actPayVisa", "actPay", "actVisa", "actMain"}
            TestDb.Exec("Delete From " & t & " Where acmYear=107")
        Next
        TestDb.Exec("Delete From codPlanCode Where codCodeVer=107; Delete From codOutlayCode Where codCodeVer=107; Delete From codDepartName Where dptCode Like 'T11%'")
        TestDb.Exec("Insert Into codDepartName Values ('T11A', N'T11甲科'), ('T11B', N'T11乙科')")
        TestDb.Exec("Insert Into codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) Values (107, 'T11P', N'T11計畫', 1)")
        TestDb.Exec("Insert Into codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) Values (107, '025101', N'委辦費', 1), (107, '0410', N'補助費', 1)")
        Doc(1, "T11001", "T11A", "025101", 1000)
        Pay(1, 107, 3, 10, "甲公司", 1000)
        Doc(2, "T11002", "T11B", "025101", 2000)
        Pay(2, 107, 8, 5, "乙公司", 2000)
        Doc(3, "T11003", "T11A", "0410", 3000)
        Pay(3, 107, 4, 1, "丙協會", 3000)
        Doc(4, "T11004", "T11A", "025101", 4000)
        Pay(4, 107, 5, 1, "丁公司", 1500, "Y004")
        Pay(4, 108, 2, 1, "戊公司", 2500, "Y005")
        For i = 1 To many
            Doc(100 + i, "T11P" & i.ToString("00"), "T11A", "0410", 100 * i)
            Pay(100 + i, 107, 6, 1, "協會" & i, 100 * i)
        Next
        ' T11001's answers, as FrmRptExtraDtl saves them for the pay line (FrmListRptDtl reads
        ' that row) and in the whole-document form with zero line numbers (WebForm1 reads that).
        TestDb.Exec("Insert Into Report6 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acmNoPrv, acmMemo, gov_y, report_y, proc_s, check_y) " &
                    "Values (107, 1, 1, 0, 0, 0, 0, 107, 1, 1, 0, 0, 1, N'T11已填', 'V', 'V', 'V', 'V'), (107, 1, 0, 0, 0, 0, 0, 107, 1, 0, 0, 0, 1, N'T11已填', 'V', 'V', 'V', 'V')")
    End Sub

    Private Shared Sub Doc(no As Integer, word As String, unit As String, outlay As String, money As Integer)
        TestDb.Exec("Insert Into actMain (acmYear, acmNo, acmWordNum, acmMemo, acmBgtUnitNo, acmWorkUnitNo, acmKidNum) Values (107, @p0, @p1, @p1, @p2, @p2, 'prod'); " &
                    "Insert Into actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) Values (107, @p0, 1, 'T11P', 107, @p3, @p4)",
                    no, word, unit, outlay, money)
    End Sub

    ' A pay line of pay year payYear; with split, also a split payment of the whole amount.
    Private Shared Sub Pay(no As Integer, payYear As Integer, month As Integer, day As Integer, payee As String, money As Integer, Optional split As String = Nothing)
        Dim vals = "107, @p0, 1, 0, 0, 0, 0, @p1, 1, 1"
        TestDb.Exec("Insert Into actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay, acpPayName, acpBgtUnitNo) Values (107, @p0, @p1, 1, @p2, @p3, @p4, 'T11A'); " &
                    "Insert Into actPayVisa (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney, acvExchNo) " &
                    "Select " & vals & ", acvPlanCode, acvOutlayYear, acvOutlayCode, @p5, 'X' + Ltrim(@p0) From actVisa Where acmYear=107 And acmNo=@p0",
                    no, payYear, month, day, payee, money)
        If split Is Nothing Then Return
        TestDb.Exec("Insert Into actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayMonth, acpPayDay) Values (107, @p0, @p1, 1, 1, @p2, 20); " &
                    "Insert Into actPayVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney, acvExchNo) " &
                    "Select " & vals & ", 1, 1, acvPlanCode, acvOutlayYear, acvOutlayCode, @p3, @p4 From actVisa Where acmYear=107 And acmNo=@p0",
                    no, payYear, month, money, split)
    End Sub

    Private Shared Function Query(c As SiteClient, Optional values As Dictionary(Of String, String) = Nothing) As List(Of List(Of String))
        c.Post("BtnPrint", values)
        Return Grid(c)
    End Function

    ' Grid rows: cell 2 DefFlag, 5 payee, 6 word number, 7 group box, 8 exchange number.
    Private Shared Function Grid(c As SiteClient) As List(Of List(Of String))
        Return c.Rows().Where(Function(r) r.Count = 11 AndAlso r(6).StartsWith("T11")).ToList()
    End Function

    Private Shared Function Words(rows As List(Of List(Of String))) As String
        Return String.Join(",", rows.Select(Function(r) r(6)).Distinct().OrderBy(Function(w) w))
    End Function

    Private Shared Function Form(ParamArray kv() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i = 0 To kv.Length - 1 Step 2
            d(kv(i)) = kv(i + 1)
        Next
        Return d
    End Function

    <Fact>
    Public Sub TempTableModeListsReportRowsByFilterAndStatus()
        Seed()
        Dim c = SiteClient.SignIn("107")
        c.GetPage("FrmListRptDtl.aspx")
        Assert.Equal({"您沒有權限進入此單元。"}, c.Alerts())
        For Each page In Pages
            c.GetPage(page)
            Assert.Equal("T11001,T11002,T11004", Words(Query(c)))
            Assert.Equal("T11003", Words(Query(c, Form("DDLRptName", "7"))))
            Assert.Equal("T11002", Words(Query(c, Form("DDLRptName", "6", "DDLWorkDepName", "T11B"))))
            Dim done = Query(c, Form("DDLWorkDepName", "", "DDLStatus", "0"))
            Assert.Equal("T11001", Words(done))
            Assert.Equal("0", done(0)(2))
            Assert.Equal("T11002,T11004", Words(Query(c, Form("DDLStatus", "1"))))
        Next
        ' T11003's pay line moves to record 13 (head 3); its report-7 answers, saved under record 3,
        ' are still found in both modes.
        TestDb.Exec("Update actPayVisa Set acmNo=13, acmNoPrv=3 Where acmYear=107 And acmNo=3; " &
                    "Insert Into Report7 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acmNoPrv, subsidy_y, finish_y, bgt_y, check_y) " &
                    "Values (107, 3, 1, 0, 0, 0, 0, 107, 1, 1, 0, 0, 3, 'V', 'V', 'V', 'V')")
        c.GetPage(Pages(0))
        Assert.Equal("T11003", Words(Query(c, Form("DDLRptName", "7", "DDLStatus", "0"))))
        Assert.Equal("T11003", Words(Query(c, Form("CBShowType", "on", "TBBDate", "", "TBEDate", ""))))
    End Sub

    <Fact>
    Public Sub PaymentModeListsPayLinesByFilterAndPages()
        Seed(22)
        Dim c = SiteClient.SignIn("107")
        For Each page In Pages
            c.GetPage(page)
            ' One row per pay line: each pay year's payment carries its own payee and split.
            Dim all = Query(c, Form("CBShowType", "on", "TBBDate", "", "TBEDate", ""))
            Assert.Equal({"T11001 甲公司 X1", "T11002 乙公司 X2", "T11004 丁公司 Y004", "T11004 戊公司 Y005"},
                         all.Select(Function(r) r(6) & " " & r(5) & " " & r(8)).OrderBy(Function(s) s))
            ' The payee opens FrmEditPayName on its row: T11004's pay of pay year 108, split.
            Dim link = Regex.Match(c.Html, "<a[^>]*href=""([^""]*)""[^>]*>戊公司</a>").Groups(1).Value
            Dim edit As New SiteClient
            edit.GetPage(System.Net.WebUtility.HtmlDecode(link))
            Assert.Equal("轉正階段", edit.Value("Label1"))
            Assert.Equal("戊公司", edit.Value("TBPayName"))
            Assert.Equal("T11001,T11004", Words(Query(c, Form("TBBDate", "107/01/01", "TBEDate", "107/06/30"))))
            Assert.Equal("T11002", Words(Query(c, Form("TBEDate", "107/12/31", "DDLWorkDepName", "T11B"))))

            ' 23 grants to 協會 payees: the second page keeps the payee filter.
            Assert.Equal(20, Query(c, Form("DDLWorkDepName", "", "DDLRptName", "7", "TBPayName", "協會")).Count)
            Dim pager = Regex.Match(c.Html, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)"">2<").Groups(1).Value
            c.Post(Nothing, Nothing, pager)
            Dim second = Grid(c)
            Assert.Equal(3, second.Count)
            Assert.All(second, Sub(r) Assert.Contains("協會", r(5)))
            ' With the grants gone meanwhile, page 1 lists nothing instead of failing.
            TestDb.Exec("Delete From actPayVisa Where acmYear=107 And acmNo In (Select acmNo From actPay Where acmYear=107 And acpPayName Like N'%協會%'); " &
                        "Delete From actPay Where acmYear=107 And acpPayName Like N'%協會%'")
            c.Post(Nothing, Nothing, Regex.Match(c.Html, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)"">1<").Groups(1).Value)
            Assert.Empty(Grid(c))
            Seed(22)
        Next
    End Sub

    <Fact>
    Public Sub GroupNumberIsSavedShownAgainAndCleared()
        Seed()
        Dim c = SiteClient.SignIn("107")
        c.GetPage(Pages(0))
        Query(c)
        ' T11004's two adjacent rows share one box.
        Assert.Equal(1, Regex.Matches(c.Html, ">T11004</td><td>\s*<input").Count)
        c.Post("BtnSave", Form(BoxName(c, "T11001"), "G11", BoxName(c, "T11002"), "G11"))
        Assert.Equal(2, TestDb.Scalar("Select Count(*) From RptGroupWordNum Where acmYear=107 And grpWordNum='G11' And acmWordNum In ('T11001', 'T11002')"))

        ' The group number finds both documents again, on the other page and mode as well.
        c.GetPage(Pages(1))
        Dim rows = Query(c, Form("CBShowType", "on", "TBAcmWordNum", "G11"))
        Assert.Equal("T11001,T11002", Words(rows))
        Assert.Contains("value=""G11""", Box(c, "T11001"))
        c.Post("BtnSave", Form(BoxName(c, "T11001"), ""))
        Assert.Equal("T11002", TestDb.Scalar("Select acmWordNum From RptGroupWordNum Where acmYear=107"))
        Assert.Equal("T11002", Words(Query(c)))
    End Sub

    ' The group box in the row of word number word, and its name.
    Private Shared Function Box(c As SiteClient, word As String) As String
        Return Regex.Match(c.Html, ">" & word & "</td><td>\s*(<input[^>]*>)").Groups(1).Value
    End Function

    Private Shared Function BoxName(c As SiteClient, word As String) As String
        Return Regex.Match(Box(c, word), "name=""([^""]+)""").Groups(1).Value
    End Function
End Class
