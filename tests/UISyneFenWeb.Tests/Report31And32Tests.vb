' Report31-1 (GBC), Report31-2 (GBA) and Report32 (未開傳票) from FrmPrint02 (menus 101-103) and
' FrmNoExchNo (111-113), on year 109 with 108 as the previous outlay year; codes tagged T13.
Public Class Report31And32Tests
    ''' <summary>
    ''' Pages take years in the site's numbering; a Date is built by adding 1911, so 109 becomes
    ''' 2020.
    ''' </summary>
    Private Const Year As Integer = 109

    ' Documents paid in March and April 109 on plans T13A01/T13B01, outlays T13101/T13201, units
    ' T13D1/T13D2. Doc 3 and the main line of doc 7 carry exchange numbers; doc 7 has a split line of
    ' 70 whose secondary pay header names unit T13D2; doc 6 is a previous-year (108) document.
    Private Shared Sub Seed()
        ' TestDb.Exec binds the extra arguments to @p0, @p1 and so on in order. Here @p0 is 109
        ' and @p1 is 108, so reruns start from an empty year and clean T13 codes.
        TestDb.Exec("Delete From actPayVisa1 Where acmYear=@p0; Delete From actPay1 Where acmYear=@p0; " &
                    "Delete From actPayVisaGBA Where acmYear=@p0; Delete From actPayVisa Where acmYear=@p0; Delete From actPay Where acmYear=@p0; " &
                    "Delete From actVisa Where acmYear=@p0; Delete From actMain Where acmYear=@p0; " &
                    "Delete From codPlanCode Where codCodeVer In (@p0, @p1) And plnPlanCode Like 'T13%'; " &
                    "Delete From codOutlayCode Where codCodeVer In (@p0, @p1) And oulOutlayCode Like 'T13%'; " &
                    "Delete From codDepartName Where dptCode Like 'T13%'; Delete From codAccKindName Where accKind Like 'T13%'", Year, Year - 1)
        ' The previous year, 108, gets only the T13A01 chain, which is the only plan doc 6 uses.
        TestDb.Exec("Insert Into codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnLevelEnd) Values " &
                    "(@p0, 'T13', N'T13計畫群', 3, 3), (@p0, 'T13A', N'T13計畫甲', 4, 4), (@p0, 'T13A01', N'T13分支甲', 5, 5), " &
                    "(@p0, 'T13B', N'T13計畫乙', 4, 4), (@p0, 'T13B01', N'T13分支乙', 5, 5), (@p0, 'T13G', N'T13GBA甲', 4, 4), " &
                    "(@p0, 'T13G01', N'T13GBA分支甲', 5, 5), (@p0, 'T13H', N'T13GBA乙', 4, 4), (@p0, 'T13H01', N'T13GBA分支乙', 5, 5), " &
                    "(@p1, 'T13', N'T13計畫群', 3, 3), (@p1, 'T13A', N'T13計畫甲', 4, 4), (@p1, 'T13A01', N'T13分支甲', 5, 5)", Year, Year - 1)
        TestDb.Exec("Insert Into codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) Values " &
                    "(@p0, 'T131', N'T13業務費', 1), (@p0, 'T13101', N'T13業務費細目', 2), (@p0, 'T132', N'T13設備費', 1), " &
                    "(@p0, 'T13201', N'T13設備費細目', 2), (@p1, 'T131', N'T13業務費', 1), (@p1, 'T13101', N'T13業務費細目', 2)", Year, Year - 1)
        TestDb.Exec("Insert Into codDepartName (dptCode, dptName) Values ('T13D1', N'T13處一'), ('T13D2', N'T13處二'); " &
                    "Insert Into codAccKindName (accKind, accKindName) Values ('T13K', N'T13經常門')")
        ' The last two arguments give the GBA copy. Docs 1 to 3 map to T13G01/T13101, docs 4 and 5
        ' to T13H01/T13201, doc 6 to T13A01/T13101, and doc 7 gets no copy.
        Doc(1, "T13A01", Year, "T13101", "T13D1", 3, 10, 100, "0", Nothing, "T13G01", "T13101")
        Doc(2, "T13A01", Year, "T13101", "T13D1", 4, 10, 200, "1", Nothing, "T13G01", "T13101")
        Doc(3, "T13A01", Year, "T13201", "T13D2", 4, 15, 300, "0", "X3", "T13G01", "T13101")
        Doc(4, "T13B01", Year, "T13101", "T13D1", 3, 20, 400, "0", Nothing, "T13H01", "T13201")
        Doc(5, "T13B01", Year, "T13101", "T13D1", 4, 20, 50, "0", Nothing, "T13H01", "T13201")
        Doc(6, "T13A01", Year - 1, "T13101", "T13D1", 3, 5, 60, "0", Nothing, "T13A01", "T13101")
        Doc(7, "T13A01", Year, "T13101", "T13D1", 4, 25, 500, "0", "X7", Nothing, Nothing)
        ' Doc 7's split line of 70 is paid on secondary pay 1 and carries no exchange number. Its
        ' actPay1 header names T13D2, while the document's own unit is T13D1.
        TestDb.Exec("Insert Into actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayMonth, acpPayDay, acpMarkDate, acpPassDate, acpPassFlag, acpMarkUnitNo) " &
                    "Values (@p0, 7, @p0, 1, 1, 4, 26, @p1, @p1, '1', 'T13D2'); " &
                    "Insert Into actPayVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acvMoney) " &
                    "Values (@p0, 7, 1, 0, 0, 0, 0, @p0, 1, 1, 1, 1, 70)", Year, New Date(Year + 1911, 4, 26))
    End Sub

    ' One document with one visa line paid (and passed) on month/day: a previous outlay year makes
    ' it budget kind 1; gbaPlan adds its GBA copy.
    Private Shared Sub Doc(no As Integer, plan As String, oulYear As Integer, oul As String, unit As String, month As Integer, day As Integer,
                           money As Decimal, prePay As String, exchNo As String, gbaPlan As String, gbaOul As String)
        ' acmBgtKind is "1" only when the outlay year is earlier than 109, which in this seed is
        ' doc 6.
        TestDb.Exec("Insert Into actMain (acmYear, acmNo, acmWordNum, acmBgtUnitNo, acmWorkUnitNo, acmBgtKind) Values (@p0, @p1, @p2, @p3, @p3, @p4)",
                    Year, no, "T13W" & no, unit, If(oulYear < Year, "1", "0"))
        TestDb.Exec("Insert Into actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvAccKind, acvPrePayFlag, acvMoney) " &
                    "Values (@p0, @p1, 1, @p2, @p3, @p4, 'T13K', @p5, @p6)", Year, no, plan, oulYear, oul, prePay, money)
        ' Mark and pass dates are the same converted date, so every document counts as passed on
        ' its pay day.
        TestDb.Exec("Insert Into actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay, acpMemo, acpMarkDate, acpPassDate, acpPassFlag, acpBgtUnitNo) " &
                    "Values (@p0, @p1, @p0, 1, @p2, @p3, N'T13付款', @p4, @p4, '1', @p5)", Year, no, month, day, New Date(Year + 1911, month, day), unit)
        TestDb.Exec("Insert Into actPayVisa (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvAccKind, acvPrePayFlag, acvMoney, acvExchNo) " &
                    "Values (@p0, @p1, 1, 0, 0, 0, 0, @p0, 1, 1, @p2, @p3, @p4, 'T13K', @p5, @p6, @p7)", Year, no, plan, oulYear, oul, prePay, money, exchNo)
        ' A document without gbaPlan has no actPayVisaGBA row, which is why doc 7 never appears in
        ' the Report31-2 expectations.
        If gbaPlan IsNot Nothing Then
            TestDb.Exec("Insert Into actPayVisaGBA (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvPrePayFlag) " &
                        "Values (@p0, @p1, 1, 0, 0, 0, 0, @p0, 1, 1, @p2, @p3, @p4, @p5)", Year, no, gbaPlan, oulYear, gbaOul, prePay)
        End If
    End Sub

    ' Plan T13J holds only doc 8: a correction line of -10 whose split lines come to -20, so it is
    ' listed (-10 less -20 is above zero) and its plan closes with no positive total.
    Private Shared Sub SeedCorrection()
        ' The T13J plans are added only for year 109. This runs after Seed, so the T13 outlays and
        ' units it relies on already exist.
        TestDb.Exec("Insert Into codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnLevelEnd) Values (@p0, 'T13J', N'T13計畫丁', 4, 4), (@p0, 'T13J01', N'T13分支丁', 5, 5)", Year)
        Doc(8, "T13J01", Year, "T13101", "T13D1", 5, 1, -10, "0", Nothing, "T13J01", "T13101")
        TestDb.Exec("Insert Into actPayVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acvMoney) " &
                    "Values (@p0, 8, 1, 0, 0, 0, 0, @p0, 1, 1, 1, 1, -20)", Year)
    End Sub

    ' Prints plan T13J after SeedCorrection: the to-date row carries doc 8's plan and outlay label.
    Private Shared Sub PrintCorrection(page As String, file As String, cols As String(), planCol As String)
        SeedCorrection()
        ' DDLPlan values take the form year:code, so "109:T13J" limits the print to that plan.
        Dim c = Print(page, file, Values("DDLPlan", Year & ":T13J"))
        ' Only doc 8 and the to-date line appear, and doc 8's amount stays -10 rather than being
        ' netted with its split of -20.
        Assert.Equal("T13W8-0:-10 截至本月止:-10", Sheet(c, cols, "acvMoney"))
        ' Whitespace may separate the plan caption, the branch caption and the outlay label in the
        ' plan column of the last row.
        Assert.Matches("^T13計畫丁\s*T13分支丁\s*T13100T13業務費$", c.Rows().Last()(c.Rows()(0).IndexOf(planCol)))
    End Sub

    ' Signs in, opens the menu entry, sets the filters and prints; the download must be file.
    Private Shared Function Print(page As String, file As String, Optional values As Dictionary(Of String, String) = Nothing) As SiteClient
        ' Each print signs in afresh, so one print's filters never leak into the next.
        Dim c = SiteClient.SignIn(CStr(Year))
        c.GetPage(page)
        c.Post("BtnPrint", values)
        ' The quotes are part of the match, so the download name must equal file exactly, not
        ' merely contain it.
        Assert.Contains("filename=""" & file & """", c.Disposition)
        Return c
    End Function

    ' The sheet as "label:amount" items, " | " where GroupNo changes. A row's label is the first of
    ' labelCols it fills (a detail row its document number, a summary row its caption); its amount
    ' is the sum of amountCols.
    Private Shared Function Sheet(c As SiteClient, labelCols As String(), ParamArray amountCols As String()) As String
        ' The sheet text takes its shape from the rows list and the header row.
        Dim rows = c.Rows(), head = rows(0)
        ' Column names are matched case-insensitively. An unknown name gives index -1, which
        ' throws on lookup.
        Dim col = Function(r As List(Of String), name As String) r(head.FindIndex(Function(h) String.Equals(h, name, StringComparison.OrdinalIgnoreCase)))
        Dim items As New List(Of String), group As String = Nothing
        ' Every row equal to the header is skipped, because grouped prints repeat the header once
        ' per group.
        For Each r In rows.Where(Function(x) Not x.SequenceEqual(head))
            If group IsNot Nothing AndAlso col(r, "GroupNo") <> group Then items.Add("|")
            group = col(r, "GroupNo")
            ' First throws if a row fills none of the label columns. Val reads an empty cell as 0,
            ' so doc 2's 200 of temp pay plus an empty real pay gives "T13W2:200".
            items.Add(labelCols.Select(Function(n) col(r, n)).First(Function(v) v <> "") & ":" & amountCols.Sum(Function(n) Val(col(r, n))))
        Next
        Return String.Join(" ", items)
    End Function

    ''' <summary>
    ''' Detail rows fill acmWordNum; summary rows leave it empty and carry their caption in a later
    ''' column of the set.
    ''' </summary>
    Private Shared ReadOnly GBC As String() = {"acmWordNum", "BgtDepName", "GBCOulName"}
    Private Shared ReadOnly GBA As String() = {"acmWordNum", "BgtDepName", "GBAOulName"}
    Private Shared ReadOnly R32 As String() = {"acmWordNum", "L1OulName", "BgtDepName", "L3PlanName"}

    Private Shared Function Values(ParamArray pairs As String()) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        ' Arguments pair up as name, value. An odd count throws on the missing value, and a
        ' repeated name keeps its last value.
        For i = 0 To pairs.Length - 1 Step 2
            d(pairs(i)) = pairs(i + 1)
        Next
        Return d
    End Function

    <Fact>
    Public Sub Print02Report31_1_SumsByPlanOutlayAndUnit_AndPlanWithUnitNarrowsIt()
        Seed()
        Dim c = Print("FrmPrint02.aspx?MenuID=101", "Report31-1.xls")
        ' Plan T13A splits into outlay T13101 (docs 6, 1 and 2: 60 + 100 + 200 = 360) and outlay
        ' T13201 (doc 3: 300), and reaches 660 to date. Plan T13B has docs 4 and 5: 400 + 50 =
        ' 450.
        Assert.Equal("T13W6-0:60 T13W1-0:100 T13W2-0:200 小計:360 合計:360 | T13W3-0:300 小計:300 合計:300 截至本月止:660 | " &
                     "T13W4-0:400 T13W5-0:50 小計:450 合計:450 截至本月止:450", Sheet(c, GBC, "acvMoney"))
        ' Row 1's PrintDate must span the whole year 109 when no end date is set.
        Assert.Equal("中華民國109年1月1日至109年12月31日", c.Rows()(1)(c.Rows()(0).IndexOf("PrintDate")))
        ' the unit applies to the plan's rows too: doc 3 (T13D2) stays out
        c = Print("FrmPrint02.aspx?MenuID=101", "Report31-1.xls", Values("DDLPlan", Year & ":T13A", "DDLBgtDep", "T13D1"))
        ' The T13D1 filter drops doc 3, so plan T13A has only its T13101 group and 360 to date.
        Assert.Equal("T13W6-0:60 T13W1-0:100 T13W2-0:200 小計:360 合計:360 截至本月止:360", Sheet(c, GBC, "acvMoney"))
        PrintCorrection("FrmPrint02.aspx?MenuID=101", "Report31-1.xls", GBC, "GBCL4PlanName")
    End Sub

    <Fact>
    Public Sub Print02Report31_2_GroupsByGbaCodes_AndGbaOutlayNarrowsIt()
        Seed()
        Dim c = Print("FrmPrint02.aspx?MenuID=102", "Report31-2.xls")
        ' Grouping follows the GBA plan. Doc 6 stands alone under T13A01, and under T13G01 docs 1
        ' and 2 are subtotalled apart from doc 3, giving 300 + 300 = 600.
        Assert.Equal("T13W6-0:60 小計:60 合計:60 截至本月止:60 | T13W1-0:100 T13W2-0:200 小計:300 T13W3-0:300 小計:300 合計:600 截至本月止:600 | " &
                     "T13W4-0:400 T13W5-0:50 小計:450 合計:450 截至本月止:450", Sheet(c, GBA, "acvMoney"))
        ' T132 is doc 3's GBC outlay and the GBA outlay of docs 4 and 5
        c = Print("FrmPrint02.aspx?MenuID=102", "Report31-2.xls", Values("DDLOul", Year & ":T132"))
        ' Only doc 3 and docs 4 and 5 remain, in their separate groups of 300 and 450.
        Assert.Equal("T13W3-0:300 小計:300 合計:300 截至本月止:300 | T13W4-0:400 T13W5-0:50 小計:450 合計:450 截至本月止:450", Sheet(c, GBA, "acvMoney"))
        PrintCorrection("FrmPrint02.aspx?MenuID=102", "Report31-2.xls", GBA, "GBAL4PlanName")
    End Sub

    <Fact>
    Public Sub Print02Report32_ListsUnvoucheredPayments_GroupedOnRequest_AndPreviousYearChoiceNarrowsIt()
        Seed()
        ' Amounts are acvTempPay plus acvRealPay. The year-109 total of 820 is 100 + 200 + 70 +
        ' 400 + 50: the lines without an exchange number, including doc 7's split line. Doc 3 and
        ' doc 7's main line are left out.
        Dim c = Print("FrmPrint02.aspx?MenuID=103&groupdata=1", "Report32.xls")
        Assert.Equal("(108)總計(經常+資本-未開傳票):60 (108)T13經常門(已扣未開傳票):60 T13W6:60 小計:60 截至本月止未開傳票總計:60 " &
                     "總計(經常+資本-未開傳票):820 T13經常門(已扣未開傳票):820 T13W1:100 T13W2:200 T13W7:70 小計:370 截至本月止未開傳票總計:370 " &
                     "截至本月止GBC分支計畫實支及暫付數總計:430 截至本月止GBC分支計畫實支及暫付數總計:300 | " &
                     "T13W4:400 T13W5:50 小計:450 截至本月止未開傳票總計:450 截至本月止GBC分支計畫實支及暫付數總計:0",
                     Sheet(c, R32, "acvTempPay", "acvRealPay"))
        Dim rows = c.Rows()
        ' Two header rows mean the groupdata=1 print produced two groups.
        Assert.Equal(2, rows.Where(Function(r) r.SequenceEqual(rows(0))).Count()) ' one header per group
        ' Only doc 6 is from the previous outlay year, so its 60 is the only listed amount.
        c = Print("FrmPrint02.aspx?MenuID=103", "Report32.xls", Values("DDLPlan", "B")) ' 全部(以前年度)
        Assert.Equal("(108)總計(經常+資本-未開傳票):60 (108)T13經常門(已扣未開傳票):60 T13W6:60 小計:60 截至本月止未開傳票總計:60 " &
                     "截至本月止GBC分支計畫實支及暫付數總計:0", Sheet(c, R32, "acvTempPay", "acvRealPay"))
    End Sub

    <Fact>
    Public Sub NoExchNoReport31_1_SumsByPlanOutlayAndUnit_AndEndDateAndCurrentYearChoiceNarrowIt()
        Seed()
        Dim c = Print("FrmNoExchNo.aspx?MenuID=111", "Report31-1.xls")
        Assert.Equal("T13W6-0:60 T13W1-0:100 T13W2-0:200 小計:360 合計:360 | T13W3-0:300 小計:300 合計:300 截至本月止:660 | " &
                     "T13W4-0:400 T13W5-0:50 小計:450 合計:450 截至本月止:450", Sheet(c, GBC, "acvMoney"))
        ' The end date keeps only March payments (docs 1, 4 and 6), and choice "A" then drops doc
        ' 6 from year 108.
        c = Print("FrmNoExchNo.aspx?MenuID=111", "Report31-1.xls", Values("TBEDate", Year & "/3/31", "DDLPlan", "A")) ' 全部(本年度)
        Assert.Equal("T13W1-0:100 小計:100 合計:100 截至本月止:100 | T13W4-0:400 小計:400 合計:400 截至本月止:400", Sheet(c, GBC, "acvMoney"))
        PrintCorrection("FrmNoExchNo.aspx?MenuID=111", "Report31-1.xls", GBC, "GBCL4PlanName")
    End Sub

    <Fact>
    Public Sub NoExchNoReport31_2_GroupsByGbaCodes_AndPreviousYearChoiceNarrowsItToOneRow()
        Seed()
        Dim c = Print("FrmNoExchNo.aspx?MenuID=112", "Report31-2.xls")
        Assert.Equal("T13W6-0:60 小計:60 合計:60 截至本月止:60 | T13W1-0:100 T13W2-0:200 小計:300 T13W3-0:300 小計:300 合計:600 截至本月止:600 | " &
                     "T13W4-0:400 T13W5-0:50 小計:450 合計:450 截至本月止:450", Sheet(c, GBA, "acvMoney"))
        c = Print("FrmNoExchNo.aspx?MenuID=112", "Report31-2.xls", Values("DDLPlan", "B")) ' 全部(以前年度)
        ' With choice "B", doc 6 is the one detail row left.
        Assert.Equal("T13W6-0:60 小計:60 合計:60 截至本月止:60", Sheet(c, GBA, "acvMoney"))
        PrintCorrection("FrmNoExchNo.aspx?MenuID=112", "Report31-2.xls", GBA, "GBAL4PlanName")
    End Sub

    <Fact>
    Public Sub NoExchNoReport32_ListsPassedUnvoucheredPayments_AndUnitNarrowsItByTheUnitShown()
        Seed()
        ' This page labels detail rows with extra key parts. Doc 7's split line ends in -1 where
        ' the main lines end in -0.
        Dim c = Print("FrmNoExchNo.aspx?MenuID=113", "Report32.xls")
        Assert.Equal("(108)總計(經常+資本-未開傳票):60 (108)T13經常門(已扣未開傳票):60 T13W6-0-1-0:60 小計:60 截至本月止未開傳票總計:60 " &
                     "總計(經常+資本-未開傳票):820 T13經常門(已扣未開傳票):820 T13W1-0-1-0:100 T13W2-0-1-0:200 T13W7-0-1-1:70 小計:370 " &
                     "截至本月止未開傳票總計:370 截至本月止GBC分支計畫實支及暫付數總計:430 截至本月止GBC分支計畫實支及暫付數總計:300 | " &
                     "T13W4-0-1-0:400 T13W5-0-1-0:50 小計:450 截至本月止未開傳票總計:450 截至本月止GBC分支計畫實支及暫付數總計:0",
                     Sheet(c, R32, "acvTempPay", "acvRealPay"))
        ' doc 7's split line is shown under T13D1 (its pay's unit), so T13D2 leaves it out
        c = Print("FrmNoExchNo.aspx?MenuID=113", "Report32.xls", Values("DDLBgtDep", "T13D2"))
        ' With unit T13D2, no detail row and no unvouchered total remain; only the GBC to-date
        ' line of 300 is printed.
        Assert.Equal("截至本月止GBC分支計畫實支及暫付數總計:300", Sheet(c, R32, "acvTempPay", "acvRealPay"))
    End Sub

    <Fact>
    Public Sub PagesOpenedWithoutMenuId_ShowNoPermission()
        Dim c = SiteClient.SignIn(CStr(Year))
        ' Both pages are opened in one signed-in session with no MenuID. Each must raise exactly
        ' the no-permission alert and render no BtnPrint.
        For Each page In {"FrmPrint02.aspx", "FrmNoExchNo.aspx"}
            c.GetPage(page)
            Assert.Equal({"您沒有權限進入此單元。"}, c.Alerts())
            Assert.DoesNotContain("BtnPrint", c.Html)
        Next
    End Sub
End Class
