' FrmPrint1: Report06, Report07 and the cover sheet of year 108, with 107 as an earlier
' outlay year; codes without a year column, and the 107 codes, carry the tag T12.
Public Class Print1Tests
    ''' <summary>
    ''' The batch first deletes every year-108 row and every T12-tagged code, so it can run before
    ''' each test on any database. The two Report6 rows for doc 1, and the two Report7 rows for doc
    ''' 12, differ only in their pay keys: one has zeros and the other has pay 108/1. Budgets are
    ''' 120000 and 60000 for 108 and 30000 for 107.
    ''' </summary>
    Private Const Seed As String =
        "DELETE FROM actPayVisa WHERE acmYear=108; DELETE FROM actPay WHERE acmYear=108; DELETE FROM actVisa WHERE acmYear=108; DELETE FROM actMain WHERE acmYear=108;
        DELETE FROM Report6 WHERE acmYear=108; DELETE FROM Report7 WHERE acmYear=108; DELETE FROM codReportMemo WHERE rptYear=108;
        DELETE FROM actBudget WHERE bgtYear=108 AND bgtPlanCode LIKE 'T12%'; DELETE FROM codPlanCode WHERE codCodeVer IN (107,108) AND plnPlanCode LIKE 'T12%';
        DELETE FROM codOutlayCode WHERE codCodeVer IN (107,108) AND oulOutlayCode LIKE '%T12%'; DELETE FROM codSubsidyOutlay WHERE codCodeVer IN (107,108) AND OutlayCode LIKE '%T12%';
        DELETE FROM codSubsidyCatName WHERE codCodeVer=108 AND SubCatCode LIKE 'T12%'; DELETE FROM codDepartName WHERE dptCode LIKE 'T12%';
        INSERT INTO codDepartName VALUES ('T12A','T12甲處'),('T12B','T12乙處');
        INSERT INTO codPlanCode (codCodeVer,plnPlanCode,plnPlanName,plnLevel,plnLevelEnd) VALUES (108,'T12P','T12施政計畫',1,2),(108,'T12P1','T12甲工作',3,3),(108,'T12P2','T12乙工作',3,3),(107,'T12Q1','T12前年工作',3,3);
        INSERT INTO codOutlayCode (codCodeVer,oulOutlayCode,oulOutlayName,oulLevel) VALUES (108,'0251T12','T12委辦費',1),(108,'0437T12','T12補助地方',1),(108,'0440T12','T12捐助團體',1),(107,'0251T12','T12前年委辦費',1),(107,'04T12','T12前年補助',1);
        INSERT INTO codSubsidyCatName VALUES (108,'T12A','T12補助',1),(108,'T12A01','T12補助地方政府',2),(108,'T12A02','T12補助團體',2),(108,'T12B','T12捐助',1);
        INSERT INTO codSubsidyOutlay VALUES (108,'T12A01','0437T12'),(108,'T12B','0440T12'),(107,'T12A02','04T12');
        INSERT INTO codReportMemo VALUES (108,'06','T12註六'),(108,'07','T12註七');
        INSERT INTO actBudget (bgtYear,bgtOutlayYear,bgtPlanCode,bgtOutlayCode,bgtMoney) VALUES (108,108,'T12P1','0251T12',120000),(108,108,'T12P2','0251T12',60000),(108,107,'T12Q1','0251T12',30000);
        INSERT INTO actMain (acmYear,acmNo,acmWordNum,acmPayName,acmMemo,acmBgtUnitNo,acmWorkUnitNo,acmBgtYear) VALUES
         (108,1,'T12-601','T12甲顧問公司','T12委辦甲','T12A','T12A',108),(108,2,'T12-602','T12乙研究社','T12委辦乙','T12B','T12B',108),(108,3,'T12-603','T12丙工程','T12委辦丙','T12A','T12B',107),
         (108,11,'T12-711','T12-A協會','T12補助A','T12A','T12A',108),(108,12,'T12-712','T12-B協會','T12補助B','T12A','T12A',108),(108,13,'T12-713','T12-C基金會','T12捐助C','T12B','T12B',108),(108,14,'T12-714','T12-D團體','T12補助D','T12A','T12A',107);
        INSERT INTO actVisa (acmYear,acmNo,acvNo,acvPlanCode,acvOutlayYear,acvOutlayCode,acvPrePayFlag,acvMoney) VALUES
         (108,1,1,'T12P1',108,'0251T12','0',1000),(108,2,1,'T12P2',108,'0251T12','1',500),(108,3,1,'T12Q1',107,'0251T12','0',300),
         (108,11,1,'T12P1',108,'0437T12','1',800),(108,12,1,'T12P1',108,'0437T12','0',500),(108,13,1,'T12P2',108,'0440T12','0',400),(108,14,1,'T12Q1',107,'04T12','0',600);
        INSERT INTO actPay (acmYear,acmNo,acpPayYear,acpPayNo,acpPayMonth,acpPayDay,acpPassFlag) VALUES
         (108,1,108,1,3,10,'1'),(108,2,108,2,4,1,'1'),(108,11,108,11,5,1,'1'),(108,12,108,12,5,2,'1'),(108,13,108,13,6,1,'1'),(108,14,108,14,6,2,'1');
        INSERT INTO actPayVisa (acmYear,acmNo,acvNo,acmNo1,acvNo1,acmNo2,acvNo2,acpPayYear,acpPayNo,acvSubNo,acvPlanCode,acvOutlayYear,acvOutlayCode,acvPrePayFlag,acvMoney) VALUES
         (108,1,1,0,0,0,0,108,1,1,'T12P1',108,'0251T12','0',600),(108,2,1,0,0,0,0,108,2,1,'T12P2',108,'0251T12','1',500),
         (108,11,1,0,0,0,0,108,11,1,'T12P1',108,'0437T12','1',800),(108,12,1,0,0,0,0,108,12,1,'T12P1',108,'0437T12','0',300),
         (108,13,1,0,0,0,0,108,13,1,'T12P2',108,'0440T12','0',400),(108,14,1,0,0,0,0,108,14,1,'T12Q1',107,'04T12','0',600);
        INSERT INTO Report6 (acmYear,acmNo,acvNo,acmNo1,acvNo1,acmNo2,acvNo2,acpPayYear,acpPayNo,acvSubNo,acpPayNo1,acvSubNo1,acmNoPrv,acmMemo,V2Money,gov_y,auth_a,report_y,judge_y,proc_p,check_y,memo1) VALUES
         (108,1,1,0,0,0,0,0,0,0,0,0,1,'T12甲案委辦',900,'V','V','V','V','V','V','T12備一'),(108,1,1,0,0,0,0,108,1,1,0,0,1,'T12甲案委辦',900,'V','V','V','V','V','V','T12備一');
        INSERT INTO Report7 (acmYear,acmNo,acvNo,acmNo1,acvNo1,acmNo2,acvNo2,acpPayYear,acpPayNo,acvSubNo,acpPayNo1,acvSubNo1,acmNoPrv,acmMemo,subsidy_n,finish_n,bgt_y,unfinishmemo,check_n,memo1) VALUES
         (108,12,1,0,0,0,0,0,0,0,0,0,12,'T12B案補助','V','V','V','T12未完','V','T12備七'),(108,12,1,0,0,0,0,108,12,1,0,0,12,'T12B案補助','V','V','V','T12未完','V','T12備七');"

    ' Signs in for 108 and prints the report of the menu entry with the given form values.
    Private Shared Function Print(c As SiteClient, menuId As String, Optional values As Dictionary(Of String, String) = Nothing) As List(Of List(Of String))
        ' The GET sets up the page state that the BtnPrint post needs; a Nothing values argument
        ' posts the default filters.
        c.GetPage("FrmPrint1.aspx?MenuID=" & menuId)
        c.Post("BtnPrint", values)
        ' A print that raises any alert fails here, before its rows are inspected.
        Assert.Empty(c.Alerts())
        Return c.Rows()
    End Function

    ' The given columns of the first sheet row whose column key is keyValue, joined by "|".
    Private Shared Function Cells(rows As List(Of List(Of String)), key As String, keyValue As String, ParamArray cols() As String) As String
        ' Row 0 of the sheet is its header, and every lookup maps a column name to its index
        ' there.
        Dim h = rows(0)
        ' First throws when no row has keyValue in the key column, so a missing row fails the test
        ' at this point.
        Dim r = rows.First(Function(x) x(h.IndexOf(key)) = keyValue)
        Return String.Join("|", cols.Select(Function(n) r(h.IndexOf(n))))
    End Function

    <Fact>
    Public Sub Report06RowsSubtotalsAndTotals()
        TestDb.Exec(Seed)
        Dim c = SiteClient.SignIn("108")
        c.GetPage("FrmPrint1.aspx?MenuID=121")
        ' Before any print, the page must already hold a hidden table row whose first cell starts
        ' with 款別.
        Assert.Matches("<tr style=""display:none"">\s*<td>款別", c.Html)
        Dim money = {"AcpPayMoney", "VisaMoney", "ReserveMoney", "TotalMoney"}
        ' Printing twice in one session checks that nothing carries over from one print to the
        ' next, such as totals growing.
        For pass = 1 To 2
            Dim rows = Print(c, "121")
            Assert.Contains("Report06.xls", c.Disposition)
            ' This count includes the header row.
            Assert.Equal(10, rows.Count)
            ' Doc 1 paid 600 of its 1000 visa, so ReserveMoney is 1000 - 600 = 400 and TotalMoney
            ' is 600 + 0 + 400 = 1000. Visa2Money 900 and gov_y come from its Report6 row, and
            ' FootMemo comes from the '06' memo.
            Assert.Equal("T12甲案委辦|900.0000|600|0|400|1000|T12註六|V", Cells(rows, "PayName", "T12甲顧問公司", "AcmMemo", "Visa2Money", "AcpPayMoney", "VisaMoney", "ReserveMoney", "TotalMoney", "FootMemo", "gov_y"))
            ' Doc 2's 500 has prepay flag '1', so it falls under VisaMoney. The plan budget of
            ' 60000 is shown as 60千元.
            Assert.Equal("T12乙工作(預算總數 60千元)|0|500|0|500", Cells(rows, "DataNo", "00004", {"PlanName"}.Concat(money).ToArray()))
            ' The year total closes year 108 with the budget of its own last plan, not of the 107 plan after it.
            Assert.Equal("T12P2|預算總數 60千元|600|500|400|1500", Cells(rows, "AcmMemo", "108年度總計", {"acvPlanCode", "PlanName"}.Concat(money).ToArray()))
            ' Doc 3 has a visa of 300 and no payment, so all of it lands in ReserveMoney.
            Assert.Equal("T12Q1|預算總數 30千元|0|0|300|300", Cells(rows, "AcmMemo", "107年度總計", {"acvPlanCode", "PlanName"}.Concat(money).ToArray()))
            ' ReserveMoney is 400 + 300 = 700, and TotalMoney is 1000 + 500 + 300 = 1800.
            Assert.Equal("預算總數 180千元|600|500|700|1800", Cells(rows, "AcmMemo", "總計", {"MyField1"}.Concat(money).ToArray()))
        Next
        ' Only doc 2 has budget unit T12B among the Report06 documents, so the narrowed sheet
        ' numbers it from 00001.
        Dim narrowed = Print(c, "121", New Dictionary(Of String, String) From {{"DDLBgtDepName", "T12B"}})
        Assert.Equal("T12乙研究社|0|500|0|500", Cells(narrowed, "DataNo", "00001", {"PayName"}.Concat(money).ToArray()))
        Assert.Equal("0|500|0|500", Cells(narrowed, "AcmMemo", "總計", money))
    End Sub

    <Fact>
    Public Sub Report07CategoriesPayeesAndYearTotals()
        TestDb.Exec(Seed)
        Dim c = SiteClient.SignIn("108")
        ' These are the Report07 amount columns; every expected string below lists them in this
        ' order.
        Dim money = {"Pay", "RealPay", "TempPay", "KeepMoney", "TotalMoney"}
        For pass = 1 To 2
            Dim rows = Print(c, "122")
            Assert.Contains("Report07.xls", c.Disposition)
            ' Doc 12 paid 300 of its 500 with prepay flag '0', so RealPay is 300 and KeepMoney is
            ' 500 - 300 = 200. subsidy_n comes from its Report7 row and FootMemo from the '07'
            ' memo.
            Assert.Equal("T12B案補助|300|300|0|200.0000|500|V|T12註七", Cells(rows, "OulName", "T12-B協會", {"Memo"}.Concat(money).Concat({"subsidy_n", "FootMemo"}).ToArray()))
            ' Each payee's subtotal holds only that payee's advances.
            Assert.Equal("800|0|800|0|800", Cells(rows, "DataNo", "000T12A01003", money))
            Assert.Equal("300|300|0|200|500", Cells(rows, "DataNo", "000T12A01005", money))
            ' The T12A01 category adds the two payees above: 800 + 300 = 1100 paid, and 800 + 500
            ' = 1300 in total.
            Assert.Equal("1100|300|800|200|1300", Cells(rows, "DataNo", "000T12A00000", money))
            ' Doc 13's 400 of real pay joins the category: Pay is 1100 + 400 = 1500 and RealPay is
            ' 300 + 400 = 700.
            Assert.Equal("1500|700|800|200|1700", Cells(rows, "OulName", "108年總計", money))
            ' Doc 14 is the only 107 document. Its 600 is fully paid with prepay flag '0'.
            Assert.Equal("600|600|0|0|600", Cells(rows, "OulName", "107年總計", money))
            ' The grand total is the same on every print.
            Assert.Equal("2100|1300|800|200|2300", Cells(rows, "OulName", "總計", money))
        Next
        ' Only a 107 payee: its year total follows its rows.
        Dim narrowed = Print(c, "122", New Dictionary(Of String, String) From {{"TBPayName", "T12-D"}})
        ' Column 2 of each row after the header must follow this order. It includes category
        ' captions under which this payee has no rows.
        Assert.Equal({"T12補助", "T12補助地方政府", "T12補助團體", "T12-D團體", "小計", "T12捐助", "107年總計", "總計"},
                     narrowed.Skip(1).Select(Function(r) r(2)).ToArray())
        Assert.Equal("600|600|0|0|600", Cells(narrowed, "OulName", "總計", money))
    End Sub

    <Fact>
    Public Sub CoverSheet()
        Dim c = SiteClient.SignIn("108")
        c.GetPage("FrmPrint1.aspx?MenuID=122")
        ' The cover sheet is posted directly, with no print first. Its year comes from the year
        ' used to sign in.
        c.Post("BtnRptCover")
        Assert.Contains("Cover.xls", c.Disposition)
        ' Row 1 is the first row after the header, and its three cells are compared in order.
        Assert.Equal({"一百零八年度", "〈108年01月01日至108年12月31日〉", "補、捐（獎）助其他政府機關或團體私人經費報告表"}, c.Rows()(1).ToArray())
    End Sub
End Class
