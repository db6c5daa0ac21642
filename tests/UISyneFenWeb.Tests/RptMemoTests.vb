' FrmRptMemo: report foot memos of year 102; other years' rows may be listed too.
Public Class RptMemoTests
    ' Year and code of the row marked "V" (the selected row) in the grid.
    Private Shared Function Selected(c As SiteClient) As String
        Dim r = c.Rows().FirstOrDefault(Function(x) x.Count = 5 AndAlso x(0) = "V")
        Return If(r Is Nothing, Nothing, r(1) & "/" & r(2))
    End Function

    Private Shared Function Memos() As String
        Return String.Join(";", TestDb.Table("Select RptCode, RptMemo From codReportMemo Where RptYear = 102 Order By RptCode").
            Rows.Cast(Of DataRow)().Select(Function(r) r(0) & "=" & r(1)))
    End Function

    <Fact>
    Public Sub AddEditDeleteRound()
        TestDb.Exec("Delete From codReportMemo Where RptYear = 102")
        Dim c = SiteClient.SignIn("102")
        c.GetPage("FrmRptMemo.aspx")
        For Each code In {"07", "06"}
            c.Post("BtnAdd")
            c.Post("BtnSave", New Dictionary(Of String, String) From {{"DDLRptName", code}, {"TBRptMemo", "T8 附註 " & code}})
        Next
        ' The grid lands on the memo just added.
        Assert.Equal("102/06", Selected(c))
        Assert.Equal("T8 附註 06", c.Value("TBRptMemo"))
        Assert.Equal("06=T8 附註 06;07=T8 附註 07", Memos())

        c.Post("BtnEdit")
        c.Post("BtnSave", New Dictionary(Of String, String) From {{"TBRptMemo", "T8 修改 06"}})
        c.GetPage("FrmRptMemo.aspx")
        c.Post(Nothing, New Dictionary(Of String, String) From {{"TBSearchSql", "06"}}, "TBSearchSql")
        Assert.Equal("102/06", Selected(c))
        Assert.Equal("T8 修改 06", c.Value("TBRptMemo"))

        c.Post("BtnDelete")
        Assert.Equal("07=T8 附註 07", Memos())
        Assert.DoesNotContain(c.Rows(), Function(r) r.Count = 5 AndAlso r(1) = "102" AndAlso r(2) = "06")
    End Sub

    <Fact>
    Public Sub SearchAndJump()
        TestDb.Exec("Delete From codReportMemo Where RptYear = 102")
        For i = 10 To 21
            TestDb.Exec("Insert Into codReportMemo (RptYear, RptCode, RptMemo) Values (102, @p0, @p1)", CStr(i), "T8 x" & i)
        Next
        Dim c = SiteClient.SignIn("102")
        c.GetPage("FrmRptMemo.aspx")
        Dim search = Sub(s As String) c.Post("BtnSearch", New Dictionary(Of String, String) From {{"TBFindSql", s}})
        Dim jump = Sub(code As String) c.Post(Nothing, New Dictionary(Of String, String) From {{"TBSearchSql", code}}, "TBSearchSql")
        Dim listed = Function() String.Join(",", c.Rows().Where(Function(r) r.Count = 5 AndAlso r(1) <> "年度").Select(Function(r) r(1) & "/" & r(2)))

        ' Search, then sort by code: the filter holds.
        search("T8 x2")
        Assert.Equal("102/21,102/20", listed())
        ' The dialog's text is matched as text, quotes included.
        TestDb.Exec("Update codReportMemo Set RptMemo = N'T8 x21''s' Where RptYear = 102 And RptCode = '21'")
        search("x21's")
        Assert.Equal("102/21", listed())
        search("T8 x2")
        c.Post(Nothing, Nothing, "DataGrid1$ctl01$ctl01")
        Assert.Equal("102/20,102/21", listed())
        jump("21")
        Assert.Equal("102/21", Selected(c))
        jump("99")
        Assert.Contains("找不到該筆資料。", c.Alerts())

        ' Without a filter the jump pages to the row.
        search("")
        jump("10")
        Assert.Equal("102/10", Selected(c))
        Assert.Equal("T8 x10", c.Value("TBRptMemo"))

        ' On an empty grid, 修改 and 刪除 only warn.
        search("T8 none")
        Assert.Equal("", listed())
        c.Post("BtnEdit")
        Assert.Contains("請點選一筆資料。", c.Alerts())
        c.Post("BtnDelete")
        Assert.Contains("無資料可刪除。", c.Alerts())
        Assert.Equal(12, CInt(TestDb.Scalar("Select Count(*) From codReportMemo Where RptYear = 102")))
    End Sub
End Class
