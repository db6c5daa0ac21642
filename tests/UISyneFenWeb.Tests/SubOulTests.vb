Imports System.Text.RegularExpressions

' FrmSubOul: subsidy categories (codSubsidyCatName) and the outlay codes linked to them
' (codSubsidyOutlay). Years 103-105 only.
Public Class SubOulTests
    ' Clears the year and gives it three outlay codes to choose from.
    Private Shared Sub Seed(year As Integer)
        ' Link rows are deleted before the categories and outlay codes they name, so the year is
        ' left with no links to removed rows.
        TestDb.Exec("Delete From codSubsidyOutlay Where codCodeVer = @p0", year)
        TestDb.Exec("Delete From codSubsidyCatName Where codCodeVer = @p0", year)
        TestDb.Exec("Delete From codOutlayCode Where codCodeVer = @p0", year)
        ' Seeds one level-1 code and two level-2 codes. Every test asserts the option and link
        ' lists against these three codes.
        TestDb.Exec("Insert Into codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) Values " &
                    "(@p0, '51', N'業務費', 1), (@p0, '5101', N'物品', 2), (@p0, '5102', N'一般事務費', 2)", year)
    End Sub

    ' Option values of a list box on the last page.
    Private Shared Function Options(c As SiteClient, id As String) As List(Of String)
        ' Singleline lets the lazy group span the newlines inside the select and stop at its first
        ' closing tag. When no box has that id, the group is empty and the list comes back empty.
        Dim box = Regex.Match(c.Html, "<select[^>]*id=""" & id & """[^>]*>(.*?)</select>", RegexOptions.Singleline).Groups(1).Value
        Return Regex.Matches(box, "value=""([^""]*)""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    ''' <summary>
    ''' Reads the links the site actually stored, sorted by code, so they can be compared with
    ''' arrays in a fixed order.
    ''' </summary>
    Private Shared Function Links(year As Integer, code As String) As List(Of String)
        Return TestDb.Table("Select OutlayCode From codSubsidyOutlay Where codCodeVer = @p0 And SubCatCode = @p1 Order By OutlayCode", year, code).
            Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))).ToList()
    End Function

    Private Shared Function Grid(c As SiteClient) As List(Of String)
        ' Keeps only five-cell rows, drops the first of them as the header, then joins every cell
        ' but the first with "|". A row of x,105,T9A,T9 類別,1 becomes "105|T9A|T9 類別|1".
        Return c.Rows().Where(Function(r) r.Count = 5).Skip(1).Select(Function(r) String.Join("|", r.Skip(1))).ToList()
    End Function

    <Fact>
    Public Sub CategoryRoundWithItsOutlays()
        Seed(105)
        ' A year-104 category is planted so the grid assertions below show that other years stay
        ' hidden. The last line of the test removes it again.
        TestDb.Exec("Delete From codSubsidyCatName Where codCodeVer = 104 And SubCatCode = 'T9Z'")
        TestDb.Exec("Insert Into codSubsidyCatName Values (104, 'T9Z', N'T9 other year', 1)")
        Dim c = SiteClient.SignIn("105")
        c.GetPage("FrmSubOul.aspx")
        c.Post("BtnEdit")
        Assert.Contains("請點選一筆資料。", c.Alerts())

        ' Add in an empty year: the selected list must exist before the first move.
        c.Post("BtnAdd")
        Assert.Equal({"51", "5101", "5102"}, Options(c, "LBUnSelect"))
        ' Both codes are sent in the one LBUnSelect field, joined by ChrW(1), and the selected box
        ' then holds exactly those two.
        c.Post("BtnSelect", New Dictionary(Of String, String) From {{"LBUnSelect", "5101" & ChrW(1) & "5102"}})
        Assert.Equal({"5101", "5102"}, Options(c, "LBSelect"))
        c.Post("BtnSave", New Dictionary(Of String, String) From {{"TBSubCatCode", "T9A"}, {"TBSubCatName", "T9 類別"}, {"TBSubCatLevel", "1"}})
        ' Only the year-105 row is listed, even though T9Z exists in year 104.
        Assert.Equal({"105|T9A|T9 類別|1"}, Grid(c))
        Assert.Equal({"5101", "5102"}, Links(105, "T9A"))

        ' Sorting keeps to the working year.
        c.Post(Nothing, Nothing, "DataGrid1$ctl01$ctl01")
        Assert.Equal({"105|T9A|T9 類別|1"}, Grid(c))

        ' Edit: the key boxes stay locked; rename and move one outlay back.
        c.Post("BtnEdit")
        ' The pattern needs the disabled attribute to come before the id inside the same tag.
        Assert.Matches("disabled=""disabled""[^>]*id=""TBSubCatCode""", c.Html)
        c.Post("BtnRemove", New Dictionary(Of String, String) From {{"LBSelect", "5102"}})
        c.Post("BtnSave", New Dictionary(Of String, String) From {{"TBSubCatName", "T9 類別改"}})
        Assert.Equal({"105|T9A|T9 類別改|1"}, Grid(c))
        Assert.Equal({"5101"}, Options(c, "LBSelect"))
        Assert.Equal({"5101"}, Links(105, "T9A"))
        ' Checks the database as well as the grid, so a rename that only shows on the page would
        ' fail here.
        Assert.Equal("T9 類別改", TestDb.Scalar("Select SubCatName From codSubsidyCatName Where codCodeVer = 105 And SubCatCode = 'T9A'"))

        ' The search dialog's text is matched as text; the code box jumps back to the row.
        c.Post("BtnSearch", New Dictionary(Of String, String) From {{"TBFindSql", "9 類別"}})
        Assert.Equal({"105|T9A|T9 類別改|1"}, Grid(c))
        ' The quote in the text must simply find nothing, and the grid comes back empty.
        c.Post("BtnSearch", New Dictionary(Of String, String) From {{"TBFindSql", "T9'"}})
        Assert.Empty(Grid(c))
        c.Post("BtnSearch", New Dictionary(Of String, String) From {{"TBFindSql", ""}})
        ' Only the code box is posted as the event target, with T9A typed into it, so the row is
        ' selected again for the delete below.
        c.Post(Nothing, New Dictionary(Of String, String) From {{"TBSearchSql", "T9A"}}, "TBSearchSql")

        c.Post("BtnDelete")
        Assert.Empty(Grid(c))
        ' Deleting removes the category row for the year and, as the next line checks, its links
        ' as well.
        Assert.Equal(0, CInt(TestDb.Scalar("Select Count(*) From codSubsidyCatName Where codCodeVer = 105")))
        Assert.Empty(Links(105, "T9A"))
        TestDb.Exec("Delete From codSubsidyCatName Where codCodeVer = 104 And SubCatCode = 'T9Z'")
    End Sub

    <Fact>
    Public Sub TwoUsersEditingAtOnceKeepTheirOwnOutlays()
        Seed(105)
        TestDb.Exec("Insert Into codSubsidyCatName Values (105, 'T9A', N'T9 A', 1)")
        TestDb.Exec("Insert Into codSubsidyOutlay Values (105, 'T9A', '5101'), (105, 'T9A', '5102')")
        ' The two sessions work in different years, 105 and 104, on the same page.
        Dim a = SiteClient.SignIn("105"), b = SiteClient.SignIn("104")
        a.GetPage("FrmSubOul.aspx")
        a.Post("BtnEdit")
        ' These page snapshots are put back before every post, so each pass replays the same form
        ' state.
        Dim editing = a.Html
        b.GetPage("FrmSubOul.aspx")
        Dim opened = b.Html, done = False
        ' While one user saves the same edit over and over, another keeps clicking 新增.
        Dim other As New Threading.Thread(Sub()
                                              While Not done
                                                  b.Html = opened
                                                  ' Errors from the second user are swallowed, because
                                                  ' only user a's outcome is measured.
                                                  Try : b.Post("BtnAdd") : Catch : End Try
                                              End While
                                          End Sub)
        other.Start()
        Dim lost = 0
        For i = 1 To 30
            a.Html = editing
            a.Post("BtnSave")
            ' A pass counts as lost if it shows any alert or leaves T9A without exactly its two
            ' links.
            If a.Alerts().Count > 0 OrElse Links(105, "T9A").Count <> 2 Then lost += 1
        Next
        ' Clearing the flag ends the other thread's loop, and Join waits for that thread's last
        ' post to finish.
        done = True
        other.Join()
        Assert.Equal(0, lost)
    End Sub

    <Fact>
    Public Sub ImportCopiesLastYearOnceOnly()
        Seed(103)
        Seed(104)
        ' Year 103 is the source year, with two categories and three links in total.
        TestDb.Exec("Insert Into codSubsidyCatName Values (103, 'T9A', N'T9 甲', 1), (103, 'T9B', N'T9 乙', 2)")
        TestDb.Exec("Insert Into codSubsidyOutlay Values (103, 'T9A', '5101'), (103, 'T9A', '5102'), (103, 'T9B', '5101')")
        ' A category of its own without outlays already blocks the import.
        TestDb.Exec("Insert Into codSubsidyCatName Values (104, 'T9X', N'T9 自建', 1)")
        Dim c = SiteClient.SignIn("104")
        c.GetPage("FrmSubOul.aspx")
        c.Post("BtnImport")
        Assert.Contains("本年度獎補助類別資料已存在，無法匯入資料。", c.Alerts())
        Assert.Equal("T9 自建", TestDb.Scalar("Select SubCatName From codSubsidyCatName Where codCodeVer = 104"))

        ' The categories of year 104 are removed, and Seed has already emptied its links, so the
        ' import now has nothing in the way.
        TestDb.Exec("Delete From codSubsidyCatName Where codCodeVer = 104")
        c.GetPage("FrmSubOul.aspx")
        c.Post("BtnImport")
        Assert.Contains("匯入成功。", c.Alerts())
        Assert.Equal({"104|T9A|T9 甲|1", "104|T9B|T9 乙|2"}, Grid(c))
        ' The level-2 category is listed with a leading full-width space.
        Assert.Contains("<td>　T9 乙</td>", c.Html)
        ' After the import the selected box shows the two links of the first row, T9A.
        Assert.Equal({"5101", "5102"}, Options(c, "LBSelect"))
        Assert.Equal({"5101", "5102"}, Links(104, "T9A"))
        Assert.Equal({"5101"}, Links(104, "T9B"))

        c.Post("BtnImport")
        Assert.Contains("本年度獎補助類別資料已存在，無法匯入資料。", c.Alerts())
        ' The count is still 3 (2 for T9A plus 1 for T9B), so the refused import added nothing.
        Assert.Equal(3, CInt(TestDb.Scalar("Select Count(*) From codSubsidyOutlay Where codCodeVer = 104")))
    End Sub

    ' BLLSubOul.UpdateData and GetSelectData have no caller in the site.
    <Fact>
    Public Sub PublicSubOulCallsWork()
        Seed(103)
        TestDb.Exec("Insert Into codSubsidyCatName Values (103, 'T9A', N'T9 甲', 1)")
        TestDb.Exec("Insert Into codSubsidyOutlay Values (103, 'T9A', '5101'), (103, 'T9A', '5102')")
        Dim bll As New UI.SyneFen.Web.BLLSubOul

        ' Updating with a code the category already links returns "Y", and the links stay exactly
        ' as they were.
        Assert.Equal("Y", bll.UpdateData(103, "T9A", "5101"))
        Assert.Equal({"5101", "5102"}, Links(103, "T9A"))

        Dim dt As DataTable = bll.GetSelectData(103, "T9A")
        ' The names are sorted before comparing, because the query's row order is not checked.
        ' Each name carries a full-width space and its code.
        Assert.Equal({"　5101 物品", "　5102 一般事務費"}, dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("oulOutlayName"))).OrderBy(Function(n) n))
        dt = bll.GetSelectData(103, "T9A", "5102")
        ' The third argument narrows the result to that one outlay code.
        Assert.Equal("5102", dt.Rows.Cast(Of DataRow)().Single()("oulOutlayCode"))
    End Sub
End Class
