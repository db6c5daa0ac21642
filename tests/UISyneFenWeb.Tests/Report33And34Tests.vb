' Report33 (明細帳) and Report34 (簽證餘額表) from FrmPrint02 (MenuID 104/105) and FrmNoExchNo (114/115),
' on year 110 (session month 12) with two plans, two outlays, two units, a November and three December
' documents, and one document on a year-109 outlay (acmBgtKind '1'). Codes carry the tag T14.
Public Class Report33And34Tests

    ''' <summary>
    ''' Clears every year-110 document, pay and budget row and every T14 code of versions 109 and
    ''' 110, then inserts the same rows, so each test starts from one known state. Sums the tests
    ''' rely on: document 1402 pays 3000 and 500 under exchange number E1402, which is 3500. Unit
    ''' T14A's budget is 50000 + 20000 = 70000 and T14B's is 30000. Document 1403 has prepay flag
    ''' '1'. Document 1404 spends a year-109 outlay on plan T14010103, which has no budget row.
    ''' </summary>
    Private Shared Sub Seed()
        ' One batch deletes pay lines, pays, visas, documents and budgets, in that order, before
        ' the inserts; the deletes take all year-110 rows, not only the tagged ones.
        TestDb.Exec("
DELETE FROM actPayVisa WHERE acmYear=110; DELETE FROM actPay WHERE acmYear=110
DELETE FROM actVisa WHERE acmYear=110; DELETE FROM actMain WHERE acmYear=110; DELETE FROM actBudget WHERE bgtYear=110
DELETE FROM codPlanCode WHERE codCodeVer IN (109,110) AND plnPlanCode LIKE 'T14%'
DELETE FROM codOutlayCode WHERE codCodeVer IN (109,110) AND oulOutlayCode LIKE 'T14%'
DELETE FROM codDepartName WHERE dptCode LIKE 'T14%'
INSERT INTO codDepartName VALUES ('T14A',N'T14甲科'),('T14B',N'T14乙科')
INSERT INTO codPlanCode (codCodeVer,plnPlanCode,plnPlanName,plnLevel) VALUES
 (110,'T14',N'T14署',1),(110,'T1401',N'T14業務',2),(110,'T140101',N'T14一般行政',3),(110,'T14010101',N'T14行政管理',4),
 (110,'T14010102',N'T14資訊管理',4),(109,'T14',N'T14署',1),(109,'T1401',N'T14業務',2),(109,'T140101',N'T14一般行政',3),
 (109,'T14010103',N'T14舊案管理',4)
INSERT INTO codOutlayCode (codCodeVer,oulOutlayCode,oulOutlayName,oulLevel) VALUES
 (110,'T141',N'T14業務費',1),(110,'T142',N'T14設備費',1),(109,'T141',N'T14業務費',1)
INSERT INTO actMain (acmYear,acmNo,acmWordNum,acmMonth,acmDay,acmMarkDate,acmMemo,acmBgtUnitNo,acmWorkUnitNo,acmBgtKind) VALUES
 (110,1401,'T14-001',11,5,'2021-11-05',N'T14文具','T14A','T14A','0'),(110,1402,'T14-002',12,3,'2021-12-03',N'T14電腦','T14A','T14A','0'),
 (110,1403,'T14-003',12,10,'2021-12-10',N'T14差旅','T14B','T14B','0'),(110,1404,'T14-004',12,12,'2021-12-12',N'T14保留','T14B','T14B','1')
INSERT INTO actVisa (acmYear,acmNo,acvNo,acvPlanCode,acvOutlayYear,acvOutlayCode,acvPrePayFlag,acvMoney) VALUES
 (110,1401,1,'T14010101',110,'T141','0',10000),(110,1402,1,'T14010101',110,'T142','0',5000),
 (110,1403,1,'T14010102',110,'T141','1',8000),(110,1404,1,'T14010103',109,'T141','0',6000)
INSERT INTO actPay (acmYear,acmNo,acpPayYear,acpPayNo,acpPayMonth,acpPayDay,acpMemo,acpMarkDate,acpPassDate,acpPassFlag) VALUES
 (110,1401,110,1,11,20,N'T14文具','2021-11-20','2021-11-20','1'),(110,1402,110,1,12,5,N'T14電腦','2021-12-05','2021-12-05','1'),
 (110,1403,110,1,12,15,N'T14差旅','2021-12-15','2021-12-15','1'),(110,1404,110,1,12,20,N'T14保留','2021-12-20','2021-12-20','1')
INSERT INTO actPayVisa (acmYear,acmNo,acvNo,acmNo1,acvNo1,acmNo2,acvNo2,acpPayYear,acpPayNo,acvSubNo,acvPlanCode,acvOutlayYear,acvOutlayCode,acvPrePayFlag,acvMoney,acvExchNo) VALUES
 (110,1401,1,0,0,0,0,110,1,1,'T14010101',110,'T141','0',4000,'E1401'),(110,1402,1,0,0,0,0,110,1,1,'T14010101',110,'T142','0',3000,'E1402'),
 (110,1402,1,0,0,0,0,110,1,2,'T14010101',110,'T142','0',500,'E1402'),(110,1403,1,0,0,0,0,110,1,1,'T14010102',110,'T141','1',2000,'E1403'),
 (110,1404,1,0,0,0,0,110,1,1,'T14010103',109,'T141','0',1000,'E1404')
INSERT INTO actBudget (bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtBgtUnitNo,bgtMoney) VALUES
 (110,110,'T14010101','T141','T14A',50000),(110,110,'T14010101','T142','T14A',20000),(110,110,'T14010102','T141','T14B',30000)")
    End Sub

    ' Signs in for December 110, opens the page from its menu entry, clicks 列印 and returns the
    ' sheet's data rows by column name (the repeated header rows left out).
    Private Shared Function Print(page As String, menuId As String, rpt As String,
                                  Optional values As Dictionary(Of String, String) = Nothing) As List(Of Dictionary(Of String, String))
        ' In a December session, November's document 1401 counts only toward cumulative figures
        ' and never as a month line.
        Dim c = SiteClient.SignIn("110", "12")
        ' The same page prints a different report for each MenuID, so the menu entry is what picks
        ' Report33 or Report34.
        c.GetPage(page & ".aspx?MenuID=" & menuId)
        ' Fields named in values replace what the page rendered; with values Nothing, the page's
        ' own defaults are posted.
        c.Post("BtnPrint", values)
        ' The Content-Disposition must name the report file, so the test fails here when the page
        ' answers with something other than the sheet.
        Assert.Contains(rpt & ".xls", c.Disposition)
        Dim rows = c.Rows()
        Dim head = rows(0)
        ' Every row equal to the first one is dropped, and each remaining row is zipped with the
        ' header into a name-to-cell map. Zip stops at the shorter list, and ToDictionary throws
        ' if two header names differ only in case.
        Return rows.Where(Function(r) Not r.SequenceEqual(head)).
            Select(Function(r) head.Zip(r, Function(h, v) New KeyValuePair(Of String, String)(h, v)).
                ToDictionary(Function(p) p.Key, Function(p) p.Value, StringComparer.OrdinalIgnoreCase)).ToList()
    End Function

    ' "column column ..." of each row, money such as "3000.0000" written as 3000.
    Private Shared Function Cols(rows As List(Of Dictionary(Of String, String)), ParamArray names() As String) As List(Of String)
        ' Each named cell must exist, or the lookup throws. A cell such as "3000.0000" matches the
        ' decimal pattern and goes through Val, giving "3000". Cells such as "1,234", text and
        ' empty cells stay as they are, so an empty money cell leaves two spaces, as in "T14差旅
        ' 2000".
        Return rows.Select(Function(r) String.Join(" ", names.Select(
            Function(n) If(Text.RegularExpressions.Regex.IsMatch(r(n), "^-?\d+\.\d+$"), CStr(Val(r(n))), r(n))))).ToList()
    End Function

    ' Report33 of December grouped by plan and outlay (計用): detail rows of the month, 本月合計數 per
    ' group and 截至本月止累計數 including November.
    Private Shared ReadOnly Report33ByPlanOutlay As String() = {
        "T14010101 T141 截至本月止累計數 4000 ",
        "T14010101 T142 T14電腦 3000 ", "T14010101 T142 T14電腦 500 ",
        "T14010101 T142 本月合計數 3500 ", "T14010101 T142 截至本月止累計數 3500 ",
        "T14010102 T141 T14差旅  2000", "T14010102 T141 本月合計數  2000", "T14010102 T141 截至本月止累計數  2000",
        "T14010103 T141 T14保留 1000 ", "T14010103 T141 本月合計數 1000 ", "T14010103 T141 截至本月止累計數 1000 "}

    <Fact>
    Public Sub FrmPrint02Report33ListsTheMonthWithMonthAndYearTotals()
        ' Every test seeds first, since all tests share one database.
        Seed()
        Dim rows = Print("FrmPrint02", "104", "Report33")
        ' T141 under T14010101 has only November's 4000, so it shows just a cumulative row. T142
        ' sums 3000 + 500 = 3500. Document 1403 has prepay flag '1', so its 2000 lands in TempPay,
        ' not RealPay.
        Assert.Equal(Report33ByPlanOutlay, Cols(rows, "plnPlanCode", "oulOutlayCode", "acpMemo", "RealPay", "TempPay"))
    End Sub

    <Fact>
    Public Sub FrmPrint02Report34AddsPlanSubtotalsAndUnitTotals()
        Seed()
        ' The start date is in the session's year numbering, where year 110 is 2021 in the seed,
        ' so November's T14-001 is listed.
        Dim rows = Print("FrmPrint02", "105", "Report34", New Dictionary(Of String, String) From {{"TBSDate", "110/11/01"}})
        ' The balance is the visa amount minus real and temporary pay: 10000 − 4000 = 6000, 5000 −
        ' 3500 = 1500 and 8000 − 2000 = 6000. Group 002 holds the T14B documents on two plans, so
        ' it gets two 小計 rows and a 總計 of 8000 + 6000 = 14000.
        Assert.Equal({"001 T14文具 T14-001-0 10000 4000 0 6000", "001 T14電腦 T14-002-0 5000 3500 0 1500",
                      "001 小計  15000 7500 0 7500", "001 總計  15000 7500 0 7500",
                      "002 T14差旅 T14-003-0 8000 0 2000 6000", "002 小計  8000 0 2000 6000",
                      "002 T14保留 T14-004-0 6000 1000 0 5000", "002 小計  6000 1000 0 5000", "002 總計  14000 1000 2000 11000"},
                     Cols(rows, "GroupNo", "摘要", "動支編號", "簽證數", "實付數", "暫付數", "簽證餘額"))
    End Sub

    <Fact>
    Public Sub FrmNoExchNoReport33GroupsByTheChosenFieldsWithBudget()
        Seed()
        ' Default choice 計用; the two December lines of one voucher number get a 傳票金額合計 row.
        Dim rows = Print("FrmNoExchNo", "114", "Report33")
        ' Once the 傳票金額合計 rows are removed, the 計用 layout matches FrmPrint02's Report33 row for
        ' row.
        Assert.Equal(Report33ByPlanOutlay, Cols(rows.Where(Function(r) r("acpMemo") <> "傳票金額合計").ToList(),
                                                "plnPlanCode", "oulOutlayCode", "acpMemo", "RealPay", "TempPay"))
        ' The detail and summary rows of outlay T142 all carry BudgetVal 20000, the budget of plan
        ' T14010101, outlay T142 and unit T14A. Summary rows have an empty exchange number, hence
        ' the leading space.
        Assert.Equal({"E1402 T14電腦 20000", "E1402 T14電腦 20000", " 傳票金額合計 20000", " 本月合計數 20000", " 截至本月止累計數 20000"},
                     Cols(rows.Where(Function(r) r("oulOutlayCode") = "T142").ToList(), "acvExchNo", "acpMemo", "BudgetVal"))
        ' The voucher total row adds up the two E1402 lines: 3000 + 500 = 3500.
        Assert.Equal("3500", rows.Single(Function(r) r("acpMemo") = "傳票金額合計")("acvExchMoney"))
        ' Grouped by budget unit (預) instead: one group per unit, plan and outlay shown as 全部.
        rows = Print("FrmNoExchNo", "114", "Report33", New Dictionary(Of String, String) From {{"TBGroupFiled", "預"}})
        ' Only the summary rows are compared. T14A shows 3500 for the month, a cumulative 4000 +
        ' 3500 = 7500 and a budget of 50000 + 20000 = 70000. T14B shows 1000 real and 2000
        ' temporary pay in both rows, with its 30000 budget coming from plan T14010102 alone.
        Assert.Equal({"T14A 本月合計數 3500  T14甲科 全部 70000", "T14A 截至本月止累計數 7500  T14甲科 全部 70000",
                      "T14B 本月合計數 1000 2000 T14乙科 全部 30000", "T14B 截至本月止累計數 1000 2000 T14乙科 全部 30000"},
                     Cols(rows.Where(Function(r) r("OrderFlag") <> "0").ToList(),
                          "acmBgtUnitNo", "acpMemo", "RealPay", "TempPay", "BgtDepName", "plnPlanName", "BudgetVal"))
    End Sub

    <Fact>
    Public Sub FrmNoExchNoReport34KeepsOpenVisasAndTheMoneyRange()
        Seed()
        ' No start date is posted here, yet November's T14-001 still appears; each visa is
        ' followed by a total row for its outlay name.
        Dim rows = Print("FrmNoExchNo", "115", "Report34")
        Assert.Equal({"T14-001-0 T14文具 10000 4000 6000", " T14業務費合計 10000 4000 6000", "T14-002-0 T14電腦 5000 3500 1500", " T14設備費合計 5000 3500 1500",
                      "T14-003-0 T14差旅 8000 0 6000", " T14業務費合計 8000 0 6000", "T14-004-0 T14保留 6000 1000 5000", " T14業務費合計 6000 1000 5000"},
                     Cols(rows, "動支編號", "摘要", "簽證數", "實付數", "簽證餘額"))
        ' 3,000 to 4500 keeps the visas with an amount in it: T14-001 (paid 4000) and T14-002 (paid 3500).
        rows = Print("FrmNoExchNo", "115", "Report34", New Dictionary(Of String, String) From {{"TBBMoney", "3,000"}, {"TBEMoney", "4500"}})
        ' The "3,000" bound is posted with a thousands separator. Paid amounts 4000 and 3500 lie
        ' inside 3000–4500, while 2000 and 1000 do not. The empty entries are the outlay total
        ' rows.
        Assert.Equal({"T14-001-0", "", "T14-002-0", ""}, Cols(rows, "動支編號"))
    End Sub

    ' Plan choices without a "version:" part: 全部(本年度) (A), 全部(以前年度) (B) and a previous-year plan.
    <Fact>
    Public Sub PlanChoicesWithoutVersionNarrowTheReports()
        Seed()
        ' Builds the DDLPlan override. Post replaces the select's posted value even when that
        ' value is not among the rendered options.
        Dim plan = Function(v As String) New Dictionary(Of String, String) From {{"DDLPlan", v}}
        ' Both choice B and plan T14010103 keep only T14-004, the one document on a year-109
        ' outlay.
        Assert.Equal({"T14-004-0", ""}, Cols(Print("FrmNoExchNo", "115", "Report34", plan("B")), "動支編號"))
        Assert.Equal({"T14-004-0", ""}, Cols(Print("FrmNoExchNo", "115", "Report34", plan("T14010103")), "動支編號"))
        ' Choice A keeps the December detail rows on current-year outlays: T14-002 twice, once for
        ' each pay line, and T14-003, but not T14-004.
        Assert.Equal({"T14-002", "T14-002", "T14-003"},
                     Cols(Print("FrmPrint02", "104", "Report33", plan("A")).Where(Function(r) r("OrderFlag") = "0").ToList(), "acmWordNum"))
        ' Rows with OrderFlag "3" are the cumulative rows; with the previous-year plan, only
        ' T14-004's 1000 remains.
        Assert.Equal({"T14010103 T141 截至本月止累計數 1000 "},
                     Cols(Print("FrmNoExchNo", "114", "Report33", plan("T14010103")).Where(Function(r) r("OrderFlag") = "3").ToList(),
                          "plnPlanCode", "oulOutlayCode", "acpMemo", "RealPay", "TempPay"))
    End Sub
End Class
