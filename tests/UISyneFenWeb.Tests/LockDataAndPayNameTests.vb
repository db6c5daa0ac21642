' FrmLockData and FrmEditPayName, driven through the running site. Rows of
' year 101 only; basBaseData is one row for the whole site and is left NULL afterwards.
Public Class LockDataTests
    <Fact>
    Public Sub SaveReloadBadDateAndClear()
        ' The single basBaseData row is reset before the run, so the first load has a known empty
        ' lock date whatever an earlier run left behind.
        TestDb.Exec("Update basBaseData Set sysCloseDate=NULL")
        Try
            Dim c = SiteClient.SignIn("101")
            c.GetPage("FrmLockData.aspx")
            ' Appending "" turns a Nothing value into an empty string, so a missing field and an
            ' empty box both pass.
            Assert.Equal("", c.Value("TBLockDate") & "")

            ' The date is typed as year/month/day with the site's year 113. The stored Date must
            ' carry that year plus 1911, which is what the assertion below checks.
            c.Post("BtnSave", New Dictionary(Of String, String) From {{"TBLockDate", "113/06/30"}})
            Assert.Equal("113/06/30", c.Value("TBLockDate"))
            Assert.Equal(New Date(2024, 6, 30), TestDb.Scalar("Select sysCloseDate From basBaseData"))

            ' A second save overwrites the first. The fresh GET after it proves that the box is
            ' read back from the database, not echoed from the posted form.
            c.Post("BtnSave", New Dictionary(Of String, String) From {{"TBLockDate", "113/12/31"}})
            c.GetPage("FrmLockData.aspx")
            Assert.Equal("113/12/31", c.Value("TBLockDate"))
            Assert.Equal(New Date(2024, 12, 31), TestDb.Scalar("Select sysCloseDate From basBaseData"))

            ' Text that is not a date must raise exactly one alert and write nothing, so the
            ' previous stored date survives.
            c.Post("BtnSave", New Dictionary(Of String, String) From {{"TBLockDate", "abc"}})
            Assert.Equal({"日期格式不正確。"}, c.Alerts())
            Assert.Equal(New Date(2024, 12, 31), TestDb.Scalar("Select sysCloseDate From basBaseData"))

            ' Clear must empty the box and store NULL, which Scalar hands back as DBNull rather
            ' than Nothing.
            c.Post("BtnClear")
            Assert.Equal("", c.Value("TBLockDate") & "")
            Assert.IsType(Of DBNull)(TestDb.Scalar("Select sysCloseDate From basBaseData"))
        Finally
            ' Because this reset sits in Finally, the shared row is left NULL even when an
            ' assertion above fails.
            TestDb.Exec("Update basBaseData Set sysCloseDate=NULL")
        End Try
    End Sub
End Class

Public Class EditPayNameTests
    Private Shared Sub CleanUp()
        ' Only year-101 rows are removed, and the stage tables go before actMain. Each test calls
        ' this first, so rows left by a failed run are swept away before the inserts reuse key
        ' 7001.
        For Each t In {"actPay", "actMain2", "actMain1", "actMain"}
            TestDb.Exec("Delete From " & t & " Where acmYear=101")
        Next
    End Sub

    <Fact>
    Public Sub EachStageShowsAndSavesItsName()
        CleanUp()
        TestDb.Exec("Insert Into actMain (acmYear, acmNo, acmPayName) Values (101, 7001, N'甲')")
        TestDb.Exec("Insert Into actMain1 (acmYear, acmNo, acmNo1, acmPayName) Values (101, 7001, 1, N'乙')")
        TestDb.Exec("Insert Into actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmPayName) Values (101, 7001, 1, 1, N'丙')")
        TestDb.Exec("Insert Into actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayName) Values (101, 7001, 101, 1, N'丁')")
        ' Each tuple holds the query-string suffix, the expected Label1 caption, the seeded name
        ' and a query that reads the saved name back. The extra keys pick the table: none means
        ' actMain, acmno1 means actMain1, adding acmno2 means actMain2, and adding acppayyear and
        ' acppayno means actPay.
        Dim stages = {
            ("", "簽證階段", "甲", "Select acmPayName From actMain Where acmYear=101 And acmNo=7001"),
            ("&acmno1=1", "再簽階段", "乙", "Select acmPayName From actMain1 Where acmYear=101 And acmNo=7001 And acmNo1=1"),
            ("&acmno1=1&acmno2=1", "決標階段", "丙", "Select acmPayName From actMain2 Where acmYear=101 And acmNo=7001 And acmNo1=1 And acmNo2=1"),
            ("&acmno1=1&acppayyear=101&acppayno=1", "報支階段", "丁", "Select acpPayName From actPay Where acmYear=101 And acmNo=7001 And acpPayYear=101 And acpPayNo=1")}
        Dim c As New SiteClient
        For Each s In stages
            ' acmnoprv equals acmno here, so the header row and the document coincide;
            ' ReadsAndWritesTheHeaderRow pulls them apart.
            Dim url = "FrmEditPayName.aspx?acmyear=101&acmno=7001&acmnoprv=7001" & s.Item1
            c.GetPage(url)
            Assert.Equal(s.Item2, c.Value("Label1"))
            Assert.Equal(s.Item3, c.Value("TBPayName"))
            ' Appending 新 makes the saved value differ from the seed. For example, 甲 must come
            ' back as 甲新 from actMain and from a fresh page load.
            c.Post("BtnSave", New Dictionary(Of String, String) From {{"TBPayName", s.Item3 & "新"}})
            Assert.Equal("存檔成功。", c.Value("Label2"))
            Assert.Equal(s.Item3 & "新", TestDb.Scalar(s.Item4))
            c.GetPage(url)
            Assert.Equal(s.Item3 & "新", c.Value("TBPayName"))
        Next

        ' No stage numbers: no label, and Save reports the error instead of failing the page.
        c.GetPage("FrmEditPayName.aspx?acmyear=101")
        Assert.Equal("", c.Value("Label1"))
        ' Without stage numbers, Save must still fill Label2, but with something other than the
        ' success text.
        c.Post("BtnSave", New Dictionary(Of String, String) From {{"TBPayName", "x"}})
        Assert.NotEqual("", c.Value("Label2"))
        Assert.NotEqual("存檔成功。", c.Value("Label2"))
        CleanUp()
    End Sub

    ' The name shown and the name saved are both the header row's, acmnoprv or else acmno.
    <Fact>
    Public Sub ReadsAndWritesTheHeaderRow()
        CleanUp()
        ' Two header rows are seeded, so each save can be checked against the row it should touch.
        TestDb.Exec("Insert Into actMain (acmYear, acmNo, acmPayName) Values (101, 7001, N'甲'), (101, 7002, N'乙')")
        Dim c As New SiteClient
        ' acmno is 7002 but acmnoprv is 7001, so the box must show 7001's name 甲.
        c.GetPage("FrmEditPayName.aspx?acmyear=101&acmno=7002&acmnoprv=7001")
        Assert.Equal("甲", c.Value("TBPayName"))
        c.Post("BtnSave", New Dictionary(Of String, String) From {{"TBPayName", "甲新"}})
        ' Without acmnoprv the page falls back to acmno, so this load and save act on row 7002.
        c.GetPage("FrmEditPayName.aspx?acmyear=101&acmno=7002")
        Assert.Equal("乙", c.Value("TBPayName"))
        c.Post("BtnSave", New Dictionary(Of String, String) From {{"TBPayName", "乙新"}})
        ' Ordering by acmNo gives 7001 and then 7002, so 甲新 and 乙新 prove that each save landed on
        ' its own row and on no other.
        Assert.Equal({"甲新", "乙新"}, TestDb.Table("Select acmPayName From actMain Where acmYear=101 Order By acmNo").
                     Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
        CleanUp()
    End Sub
End Class
