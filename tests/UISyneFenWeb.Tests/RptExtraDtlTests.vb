Imports System.Text.RegularExpressions

' FrmRptExtraDtl (report-6 and report-7 extra details of one record) and the BLLReport6/7 update
' calls no page uses. Year 106: document T10W1 (acmNo 1001, and its correction 1002 pointing back
' with acmNoPrv) holds outlay 0251 lines, document T10W7 (acmNo 1011) outlay 04 lines.
Public Class RptExtraDtlTests
    Private Const Rpt6 As String = "FrmRptExtraDtl.aspx?acmyear=106&acmno=1001&acvno=2&oulcode=025101&acmmemo=T10%E5%A7%94%E8%A8%97"
    Private Const Rpt7 As String = "FrmRptExtraDtl.aspx?acmyear=106&acmno=1011&acvno=1&oulcode=043702&acmmemo=T10"
    Private Const Pay7 As String = "&acppayyear=106&acppayno=1&acvsubno=1"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test first has every year-106 row cleared
    ''' and then re-seeded. Report rows and pay lines are deleted before visas and documents.
    ''' </summary>
    Public Sub New()
        For Each t In {"Report6", "Report7", "actPayVisa", "actPay", "actVisa1", "actVisa", "actMain"}
            TestDb.Exec("Delete From " & t & " Where acmYear = 106")
        Next
        ' Document 1002 points back to 1001 through acmSourWordNum; the whole-document save also
        ' writes a row for it.
        TestDb.Exec("Insert Into actMain (acmYear, acmNo, acmWordNum, acmSourWordNum) Values (106, 1001, 'T10W1', Null), (106, 1002, 'T10W1A', 'T10W1'), (106, 1011, 'T10W7', Null)")
        TestDb.Exec("Insert Into actVisa (acmYear, acmNo, acvNo, acmNoPrv, acvOutlayCode, acvMoney) Values (106, 1001, 1, Null, '025101', 1000), (106, 1001, 2, Null, '025101', 500)," &
                    " (106, 1002, 1, 1001, '025101', 200), (106, 1011, 1, Null, '043702', 800), (106, 1011, 2, Null, '040101', 300)")
        TestDb.Exec("Insert Into actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acvOutlayCode, acvMoney) Values (106, 1001, 1, 1, 1, '025101', 900)")
        TestDb.Exec("Insert Into actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay) Values (106, 1001, 106, 1, 3, 1), (106, 1011, 106, 1, 3, 1)")
        TestDb.Exec("Insert Into actPayVisa (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvOutlayCode, acvMoney)" &
                    " Values (106, 1001, 1, 1, 1, 0, 0, 106, 1, 1, '025101', 800), (106, 1011, 1, 0, 0, 0, 0, 106, 1, 1, '043702', 700)")
    End Sub

    Private Shared Function Checked(c As SiteClient, id As String) As Boolean
        ' The pattern only matches when id comes before checked in the tag, so an input that
        ' writes checked first reads as unchecked; the id goes into the pattern unescaped.
        Return Regex.IsMatch(c.Html, "<input[^>]*id=""" & id & """[^>]*checked", RegexOptions.IgnoreCase)
    End Function

    <Fact>
    Public Sub Report6SingleRecordSavesAndReloads()
        Dim c = SiteClient.SignIn("106")
        c.GetPage(Rpt6)
        ' On first load, TB154 holds the year's last day, 106/12/31.
        Assert.Equal("T10委託", c.Value("TB151"))
        Assert.Equal("106/12/31", c.Value("TB154"))
        ' & "" turns a missing field (Nothing) into "", so absent and empty inputs compare alike.
        Assert.Equal({"", "V", "", "V", "V", "V", "V", "", "V"}, {"TB101", "TB102", "TB103", "TB104", "TB106", "TB108", "TB110", "TB113", "TB114"}.Select(Function(id) c.Value(id) & ""))
        ' The Report-7 field TB251 is not on this page.
        Assert.Null(c.Value("TB251"))
        ' Ticking 是 for gov and typing another procurement as the page's script does.
        c.Post("BtnSaveRpt6", New Dictionary(Of String, String) From {
            {"TB151", "T10 委託研究"}, {"TBV2Money", "1,234,567"}, {"TBContractDate", "106/03/15"}, {"TBContractBDate", "106/03/20"},
            {"CB101", "on"}, {"TB101", "V"}, {"CB102", Nothing}, {"TB102", ""},
            {"CB110", Nothing}, {"TB110", ""}, {"CB112", "on"}, {"TB112", "V"}, {"TB152", "選擇性招標"}, {"TB153", "T10 備註"}})
        Assert.Equal({"存檔成功"}, c.Alerts())
        Dim r = TestDb.Table("Select * From Report6 Where acmYear = 106 Order By acvNo").Rows
        ' Saving the single record leaves two rows, and the lower-acvNo row carries the same memo;
        ' the last step of this test relies on that row.
        Assert.Equal(2, r.Count)
        Assert.Equal("T10 委託研究", r(0)("acmMemo"))
        ' Money "1,234,567" is stored as 1234567, and 106/03/15 as 2017-03-15 (106 + 1911).
        ' ContractEDate is compared as the text 106/12/31, and & "" turns a null gov_n into "".
        Assert.Equal({"T10 委託研究", "1234567", "2017-03-15", "2017-03-20", "106/12/31", "V", "", "選擇性招標", "T10 備註"},
                     {r(1)("acmMemo"), CDec(r(1)("V2Money")).ToString("0"), CDate(r(1)("ContractDate")).ToString("yyyy-MM-dd"),
                      CDate(r(1)("ContractBDate")).ToString("yyyy-MM-dd"), r(1)("ContractEDate"), r(1)("gov_y"), r(1)("gov_n") & "", r(1)("proc_o"), r(1)("memo1")})

        c.GetPage(Rpt6 & "&workstatus=edit")
        ' In edit mode the saved row is read back, with money shown with separators again and
        ' dates in the 106/mm/dd form.
        Assert.Equal({"T10 委託研究", "1,234,567", "106/03/15", "106/03/20", "V", "", "選擇性招標"},
                     {"TB151", "TBV2Money", "TBContractDate", "TBContractBDate", "TB101", "TB102", "TB152"}.Select(Function(id) c.Value(id) & ""))
        Assert.True(Checked(c, "CB101"))
        ' LBRpt6 is absent once the single record is saved.
        Assert.Null(c.Value("LBRpt6"))
        ' Another line of the document shows the memo saved for it, not the one in its link.
        c.GetPage(Rpt6.Replace("acvno=2", "acvno=1") & "&workstatus=edit")
        Assert.Equal("T10 委託研究", c.Value("TB151"))
    End Sub

    <Fact>
    Public Sub Report6WholeDocumentSavesRollsBackAndDeletes()
        Dim c = SiteClient.SignIn("106")
        c.GetPage(Rpt6 & "&workstatus=edit")
        ' Edit mode offers CBRpt6, which turns the save into a whole-document save.
        Assert.Contains("id=""CBRpt6""", c.Html)
        c.Post("BtnSaveRpt6", New Dictionary(Of String, String) From {
            {"CBRpt6", "on"}, {"TB151", "T10 整筆"}, {"TBV2Money", "5,000"}, {"TBContractDate", "106/04/01"}, {"TB153", "T10 整筆備註"}})
        Assert.Equal({"存檔成功"}, c.Alerts())
        ' One detail row per visa and pay line of the document (1002 included), plus memo rows.
        Dim sel = "Select Count(*) From Report6 Where acmYear = 106 And acmMemo = 'T10 整筆'"
        ' The five rows written with this memo also carry the posted note, 5000 from "5,000" and
        ' 2017/04/01 from 106/04/01.
        Assert.Equal(5, CInt(TestDb.Scalar(sel & " And memo1 = 'T10 整筆備註' And V2Money = 5000 And ContractDate = '2017/04/01'")))
        Assert.Equal(1, CInt(TestDb.Scalar(sel & " And acmNo = 1002 And acvNo = 1 And acmNoPrv = 1001 And memo1 Is Not Null")))
        ' This count is kept to show that the failing save below changes no row.
        Dim total = CInt(TestDb.Scalar(sel))

        ' A date SQL Server's datetime cannot hold: the database refuses it and nothing changes.
        c.Post("BtnSaveRpt6", New Dictionary(Of String, String) From {{"CBRpt6", "on"}, {"TB151", "T10 不該存"}, {"TBContractDate", "1106/04/01"}})
        ' The alert carries the database's out-of-range message, and both counts stay at total, so
        ' no row of that save was kept.
        Assert.Contains("out-of-range", String.Join("", c.Alerts()))
        Assert.Equal(total, CInt(TestDb.Scalar(sel)))
        Assert.Equal(total, CInt(TestDb.Scalar("Select Count(*) From Report6 Where acmYear = 106")))

        c.Post("BtnSaveRpt8")
        Assert.Equal({"整筆套用資料已刪除。"}, c.Alerts())
        ' After BtnSaveRpt8, no row keyed with acmNo1 0 and pay number 0 remains, while four rows
        ' of 1001 with acmNo1 1 stay.
        Assert.Equal(0, CInt(TestDb.Scalar("Select Count(*) From Report6 Where acmYear = 106 And acmNo1 = 0 And acpPayNo = 0")))
        Assert.Equal(4, CInt(TestDb.Scalar("Select Count(*) From Report6 Where acmYear = 106 And acmNo = 1001 And acmNo1 = 1")))
    End Sub

    <Fact>
    Public Sub Report7SingleRecordStoresMarksAndCarriesThemDown()
        Dim c = SiteClient.SignIn("106")
        c.GetPage(Rpt7)
        ' The Report-7 page has no TB151, but it renders CB209.
        Assert.Null(c.Value("TB151"))
        Assert.Contains("id=""CB209""", c.Html)
        ' On a fresh Report-7 record, these four marks default to V.
        Assert.Equal({"V", "V", "V", "V"}, {"TB201", "TB203", "TB206", "TB207"}.Select(Function(id) c.Value(id)))
        ' CB2060, CB2070 and CB209 are ticked; the stored row below shows them as bgt_y -1,
        ' check_y -1 and subsidykind 1.
        c.Post("BtnSaveRpt7", New Dictionary(Of String, String) From {
            {"TB251", "T10 補助單筆"}, {"CB2060", "on"}, {"CB2070", "on"}, {"CB209", "on"}, {"TB252", "T10 未完成"}})
        Assert.Equal({"存檔成功"}, c.Alerts())
        Dim r = TestDb.Table("Select * From Report7 Where acmYear = 106").Rows
        Assert.Equal(1, r.Count)
        Assert.Equal({"1011", "1", "0", "1011", "T10 補助單筆", "V", "-1", "", "-1", "", "1"},
                     {"acmNo", "acvNo", "acpPayNo", "acmNoPrv", "acmMemo", "subsidy_y", "bgt_y", "bgt_n", "check_y", "check_n", "subsidykind"}.Select(Function(k) r(0)(k) & ""))

        c.GetPage(Rpt7 & "&workstatus=edit")
        Assert.Equal("T10 補助單筆", c.Value("TB251"))
        Assert.True(Checked(c, "CB2060") AndAlso Checked(c, "CB2070") AndAlso Checked(c, "CB209"))
        ' The pay line under it starts from the record's answers: 不適用 stays 不適用.
        c.GetPage(Rpt7 & Pay7)
        ' Opening the pay line without edit state starts from the record's ticked boxes and leaves
        ' CB205, CB207 and their text fields empty.
        Assert.True(Checked(c, "CB2060") AndAlso Checked(c, "CB2070"))
        Assert.False(Checked(c, "CB205") OrElse Checked(c, "CB207"))
        Assert.Equal("", c.Value("TB205") & c.Value("TB207"))
    End Sub

    <Fact>
    Public Sub Report7WholeDocumentSavesAndDeletes()
        Dim c = SiteClient.SignIn("106")
        ' The page opens on the pay line in edit mode, and CBRpt7 makes the save cover the whole
        ' document.
        c.GetPage(Rpt7 & Pay7 & "&workstatus=edit")
        c.Post("BtnSaveRpt7", New Dictionary(Of String, String) From {{"CBRpt7", "on"}, {"TB251", "T10 補助整筆"}, {"CB2060", "on"}})
        Assert.Equal({"存檔成功"}, c.Alerts())
        ' The pay line, what is left on visa line 1, and visa line 2.
        Dim keys = TestDb.Table("Select acvNo, acpPayNo From Report7 Where acmYear = 106 And acmNo = 1011 And acmMemo = 'T10 補助整筆' And bgt_y = '-1' Order By acvNo, acpPayNo").
            Rows.Cast(Of DataRow)().Select(Function(x) x("acvNo") & "/" & x("acpPayNo"))
        ' All three rows carry the memo and bgt_y -1, and they are ordered by line, then pay
        ' number.
        Assert.Equal({"1/0", "1/1", "2/0"}, keys)

        c.Post("BtnSaveRpt9")
        Assert.Equal({"整筆套用資料已刪除。"}, c.Alerts())
        ' BtnSaveRpt9 leaves no year-106 Report7 row at all.
        Assert.Equal(0, CInt(TestDb.Scalar("Select Count(*) From Report7 Where acmYear = 106")))
    End Sub

    <Fact>
    Public Sub PublicUpdateCallsRewriteAndMoveRows()
        ' These are zeros for the nine key columns from acmNo1 to acvSubNo1.
        Dim zeros = " 0, 0, 0, 0, 0, 0, 0, 0, 0"
        TestDb.Exec("Insert Into Report6 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acmMemo) Values (106, 1001, 3," & zeros & ", 'old')")
        TestDb.Exec("Insert Into Report7 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acmMemo) Values (106, 1011, 3," & zeros & ", 'old')")
        Dim b6 As New UI.SyneFen.Web.BLLReport6
        Dim b7 As New UI.SyneFen.Web.BLLReport7

        ' UpdateData takes the twelve key values in column order and then named field values, and
        ' answers "Y" when it succeeds.
        Assert.Equal("Y", b6.UpdateData(106, 1001, 3, 0, 0, 0, 0, 0, 0, 0, 0, 0, parAcmMemo:="T10 改", parV2Money:=500.0, parContractDate:="2017/05/01", parGov_y:="V"))
        Assert.Equal("Y", b7.UpdateData(106, 1011, 3, 0, 0, 0, 0, 0, 0, 0, 0, 0, parAcmMemo:="T10 改", parBgt_y:="-1", parMarkdate:="2017/06/01"))
        ' Dates print as yyyy-MM-dd and decimals with no fraction, so 500.0 reads as 500.
        Assert.Equal("T10 改|500|2017-05-01|V", String.Join("|", TestDb.Table("Select acmMemo, V2Money, ContractDate, gov_y From Report6 Where acmYear = 106 And acvNo = 3").Rows(0).ItemArray.
            Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd"), If(TypeOf v Is Decimal, CDec(v).ToString("0"), v & "")))))
        Assert.Equal("T10 改|-1|2017-06-01", String.Join("|", TestDb.Table("Select acmMemo, bgt_y, markdate From Report7 Where acmYear = 106 And acvNo = 3").Rows(0).ItemArray.
            Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd"), v & ""))))

        ' Move each row from acvNo 3 to acvNo 4 with pay keys 106/2/1.
        Assert.Equal("Y", b6.UpdateKeyData(106, 1001, 4, 0, 0, 0, 0, 106, 2, 1, 0, 0, 106, 1001, 3, 0, 0, 0, 0, 0, 0, 0, 0, 0))
        ' Both UpdateKeyData calls take the twelve new key values first and then the twelve
        ' current ones, moving each row to acvNo 4 under pay 106/2/1.
        Assert.Equal("Y", b7.UpdateKeyData(106, 1011, 4, 0, 0, 0, 0, 106, 2, 1, 0, 0, 106, 1011, 3, 0, 0, 0, 0, 0, 0, 0, 0, 0))
        For Each t In {"Report6", "Report7"}
            ' Each table holds a single year-106 row here, so Rows(0) is the moved row.
            Assert.Equal("4/106/2/1/T10 改", String.Join("/", TestDb.Table("Select acvNo, acpPayYear, acpPayNo, acvSubNo, acmMemo From " & t & " Where acmYear = 106").Rows(0).ItemArray))
        Next
    End Sub
End Class
