Imports DB.Base.BIZ
Imports DB.LSBAct.DAT
Imports DB.SystemData.DAT
Imports DB.BasicData.DAT

Imports System.Data.SqlClient


Partial Class FrmNoExchNo
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Working year from the session, read again on every load. The page counts it as a year offset
    ''' by 1911 from the Gregorian year: it is compared with Date.Today.Year - 1911, gets 1911 added
    ''' back before Date.DaysInMonth, and is written into every "中華民國…年" title the reports print.
    ''' </summary>
    Private intDefYear As Int32
    ''' <summary>
    ''' Working month from the session. It sets the Report33 start date, and the end date when the
    ''' working year lies after the current year.
    ''' </summary>
    Private intDefMonth As Int32
    Public ShowFlag(1) As String
    ''' <summary>
    ''' True only when the query string carries groupdata=1. BtnPrint_Click then groups the Report32
    ''' export by GroupNo; otherwise Report32 is exported without a grouping column.
    ''' </summary>
    Private bolGroupData As Boolean = False
    ''' <summary>
    ''' strRptFlag and strModFlag are parsed from the menu's mode string in Page_Load on every
    ''' request. strDefDepNo is the session unit that LoadBizData filters by when the mode flag is
    ''' not "2".
    ''' </summary>
    Private strModFlag, strRptFlag As String, strDefDepNo As String

    ''' <summary>
    ''' Checks access and reads the menu mode on every request. On the first request it also lays
    ''' out the criteria table for the chosen report and fills every dropdown. On every request it
    ''' then rebuilds the two list boxes from TBGroupFiled, so the user's grouping order survives
    ''' postbacks.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Integer, tmpPath As String

        ' The session check runs before any session value is read, so the year, month and unit
        ' below are only taken after it.
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), 1)
        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")

        ' Appending "" turns a missing query value into an empty string, so anything other than
        ' exactly "1" leaves grouping off.
        bolGroupData = IIf(Request.QueryString("groupdata") & "" = "1", True, False)
        strDefDepNo = Session("Default_UnitNo")
        tmpPath = Request.QueryString("MenuID")

        ' VB compares a Nothing string as "", so both a missing and an empty MenuID take the
        ' refusal branch at the bottom.
        If tmpPath <> Nothing Then
            Dim tmpSL As Object
            tmpSL = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(tmpPath, Nothing)

            ' An empty PK_MnuNo means no menu entry was found for this MenuID. The message is
            ' shown and Response.End stops the request before any control is touched.
            If tmpSL("PK_MnuNo") & "" = "" Then
                ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                Dim tmpStr(), ID As String
                Dim tmpLen As Int32

                ' mnuMode is a query-string-like list of key=value pairs joined by "&". Keys are
                ' matched case-insensitively and values are kept as written. For example
                ' "RptFlag=Report33&mod=2" yields strRptFlag "Report33" and strModFlag "2".
                ' Unknown keys are ignored. An empty mode string gives one empty pair that matches
                ' nothing, so both flags stay Nothing.
                tmpStr = Split(tmpSL("mnuMode") & "", "&")
                tmpLen = UBound(tmpStr)

                For i = 0 To tmpLen
                    ID = LCase(Split(tmpStr(i), "=")(0))
                    Select Case ID
                        Case LCase("rptflag") : strRptFlag = Split(tmpStr(i), "=")(1) & ""
                        Case LCase("mod") : strModFlag = Split(tmpStr(i), "=")(1) & ""
                    End Select
                Next
            End If
        Else
            ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        ' This also runs on postbacks, so the selected report always follows the menu's rptflag
        ' rather than any posted value. Every later Select Case on DDLRpt.SelectedValue depends on
        ' it.
        DDLRpt.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(Me.DDLRpt.Items, strRptFlag, False)

        ' Layout defaults and dropdown contents are set once; on postbacks they come back from
        ' view state.
        If Not IsPostBack Then
            ' Each character of this value names one grouping field; BtnPrint_Click maps "計" to
            ' the plan code and "用" to the outlay code. The default therefore groups Report33 by
            ' plan and then by outlay.
            TBGroupFiled.Value = "計用"
            ' By default the second-to-last row, the third cell of row 1 and rows 10 and 11 are
            ' hidden. Report33 shows the cell again and Report34 shows rows 10 and 11 again.
            myTable.Rows(myTable.Rows.Count - 2).Visible = False
            myTable.Rows(1).Cells(2).Visible = False
            myTable.Rows(10).Visible = False
            myTable.Rows(11).Visible = False
            Select Case DDLRpt.SelectedValue
                ' Report31-1 and Report31-2 share one layout. The start date is fixed to January 1
                ' of the working year and hidden, and every criteria row from index 6 to the
                ' second-to-last is hidden, leaving only the upper filters.
                Case "Report31-1"
                    TBSDate.Text = intDefYear & "/01/01"
                    TBSDate.Visible = False
                    myTable.Rows(2).Visible = False
                    myTable.Rows(3).Cells(2).Visible = False
                    myTable.Rows(3).Cells(3).Visible = False
                    For i = 6 To myTable.Rows.Count - 2
                        myTable.Rows(i).Visible = False
                    Next
                Case "Report31-2"
                    TBSDate.Text = intDefYear & "/01/01"
                    TBSDate.Visible = False
                    myTable.Rows(2).Visible = False
                    myTable.Rows(3).Cells(2).Visible = False
                    myTable.Rows(3).Cells(3).Visible = False
                    For i = 6 To myTable.Rows.Count - 2
                        myTable.Rows(i).Visible = False
                    Next
                ' Report32 keeps rows 2 and 3 fully visible but still fixes the hidden start date
                ' to the start of the working year.
                Case "Report32"
                    TBSDate.Text = intDefYear & "/01/01"
                    TBSDate.Visible = False
                    For i = 6 To myTable.Rows.Count - 2
                        myTable.Rows(i).Visible = False
                    Next
                ' Report33 is the only report whose start date stays editable. It defaults to the
                ' first day of the working month, so month 4 gives text ending in "/4/01".
                Case "Report33"
                    myTable.Rows(1).Cells(2).Visible = True
                    TBSDate.Text = intDefYear & "/" & intDefMonth & "/01"
                ' Report34 hides row 9 and shows rows 10 and 11, which the defaults above hid.
                Case "Report34"
                    TBSDate.Text = intDefYear & "/01/01"
                    TBSDate.Visible = False
                    myTable.Rows(9).Visible = False
                    myTable.Rows(10).Visible = True
                    myTable.Rows(11).Visible = True
            End Select

            ' Default end date by case. A working year before the current one ends on its December
            ' 31. A later year ends on the last day of the working month, computed on the
            ' Gregorian year (intDefYear + 1911), so month 2 gives 28 or 29. The current year ends
            ' on the last day of today's month, built in Gregorian form and converted by
            ' WDateToCDate. Every report later splits TBEDate.Text on "/" and reads parts 1 and 2,
            ' so the text needs two separators.
            If intDefYear < Date.Today.Year - 1911 Then
                TBEDate.Text = intDefYear & "/12/31"
            ElseIf intDefYear > Date.Today.Year - 1911 Then
                TBEDate.Text = intDefYear & "/" & intDefMonth & "/" & Date.DaysInMonth(intDefYear + 1911, intDefMonth)
            Else
                TBEDate.Text = BaseBiz.WDateToCDate(Date.Today().Date.Year & "/" & Date.Today().Date.Month & "/" & Date.DaysInMonth(Date.Today().Date.Year, Date.Today().Date.Month))
            End If

            ' Every dropdown gets a leading "......" entry before its data rows. GetProviesPlan
            ' relies on that entry being at index 0 when it inserts the two "全部" choices at
            ' indexes 1 and 2.
            ToolsFun.WebDDListFun.SetItems(DDLAccKind, DB.BasicData.DAT.BasicDataDT.GetAccKindDT(Nothing, Nothing, Nothing, Nothing, Nothing), "......", Nothing, False, True)

            ' The same department list feeds both the budget-department and the work-department
            ' filter.
            ToolsFun.WebDDListFun.SetItems(DDLBgtDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            ToolsFun.WebDDListFun.SetItems(DDLWorkDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            ' Budget sources and plans are loaded for the working year only. Earlier-year plans
            ' are appended afterwards by GetProviesPlan with bare codes.
            ToolsFun.WebDDListFun.SetItems(DDLBgtSource, DB.BasicData.DAT.BasicDataDT.GetBgtSourceDT(Nothing, intDefYear, Nothing, Nothing, 1, Nothing, Nothing, Nothing, Nothing), "......", Nothing, False, True)
            ToolsFun.WebDDListFun.SetItems(DDLPlan, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(Nothing, intDefYear, Nothing, Nothing, Nothing, 1, ":", False, 2, Nothing, Nothing, False, False), "......", Nothing, False, True)
            GetProviesPlan()

            ' LoadBizData runs after the budget-department list is bound, because in mode "2" it
            ' filters by DDLBgtDep.SelectedValue. On the first load that is the placeholder entry.
            LoadOulData()
            LoadBizData()

        End If

        ' Everything below runs on every request. All chosen items go back to ListBox2, then the
        ' items named by TBGroupFiled are moved into ListBox1 in the order of its characters.
        Dim strTmp As String
        strTmp = TBGroupFiled.Value

        With ListBox1
            ' Walking backwards keeps the remaining indexes valid while RemoveAt shrinks the list.
            For i = .Items.Count - 1 To 0 Step -1
                ListBox2.Items.Add(.Items(i))
                .Items.RemoveAt(i)
            Next
        End With

        Dim Item As ListItem

        ' Each character is looked up as an item value. With "計用" the item valued "計" is moved
        ' first and "用" second, so ListBox1's order matches the string. Characters with no
        ' matching item are skipped silently.
        For i = 0 To strTmp.Length - 1
            Item = ListBox2.Items.FindByValue(strTmp(i))
            If Not Item Is Nothing Then
                ListBox1.Items.Add(Item)
                ListBox2.Items.Remove(Item)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Business-name values have the form "codeVersion:bizCode". GetReport33DT and GetReport34DT
    ''' split them on ":" and let the version override the plan year taken from the other dropdowns.
    ''' </summary>
    Private Sub LoadBizData()
        ' Mode "2" lists businesses of the selected budget department. Any other mode, including a
        ' missing mode flag, uses the session unit.
        If strModFlag = "2" Then
            ToolsFun.WebDDListFun.SetItems(Me.DDLBizName, DB.BasicData.DAT.BasicDataDT.GetCtrlDepBizDT(" Select Distinct convert(varchar, A.codCodeVer) + ':' + Convert(varchar, A.dpzBizCode) as BizCode, W.BizName ", intDefYear, DDLBgtDep.SelectedValue, Nothing, Nothing, Nothing, "1"), "......", Nothing, False, True)
        Else
            ToolsFun.WebDDListFun.SetItems(Me.DDLBizName, DB.BasicData.DAT.BasicDataDT.GetCtrlDepBizDT(" Select Distinct convert(varchar, A.codCodeVer) + ':' + Convert(varchar, A.dpzBizCode) as BizCode, W.BizName ", intDefYear, strDefDepNo, Nothing, Nothing, Nothing, "1"), "......", Nothing, False, True)
        End If

    End Sub

    ''' <summary>
    ''' Fills DDLOul for the working year with values of the form "codeVersion:outlayCode".
    ''' LoadPreviousOul then appends earlier-year outlays as bare codes, which the report builders
    ''' recognise by the missing ":".
    ''' </summary>
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        Dim strLevel As String

        ' Report33 and Report34 offer outlays at every level; all other reports list only level-1
        ' outlays.
        If (strRptFlag = "Report34" OrElse strRptFlag = "Report33") Then
            strLevel = ""
        Else
            strLevel = " And A.oulLevel=1 "
        End If

        ' LTRIM removes the padding STR puts before the code version, so Code reads "version:code"
        ' with nothing before the version.
        ToolsFun.WebDDListFun.SetItems(Me.DDLOul, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT( _
            " DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code," & _
            " A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", _
            0, Nothing, Nothing, Nothing, Nothing, Nothing, ":", True, Nothing, strLevel, Nothing, True), "......", Nothing, False, False)

        ' Earlier-year outlays are appended after this binding, so they always follow the
        ' current-year entries.
        LoadPreviousOul()
    End Sub

    ''' <summary>
    ''' Builds the Report31-2 table from GetReport31DT by walking the detail rows in order and
    ''' inserting total rows as keys change. A "小計" row (in BgtDepName) is inserted when the budget
    ''' unit changes, a "合計" row (in GBAOulName) when the outlay code changes, and a "截至本月止" row
    ''' when the level-5 plan changes. Inserted rows take the closing group's GroupNo j, and the row
    ''' that opens a new plan or outlay gets j + 1. Only adjacent rows are compared, so the query's
    ''' ordering decides where breaks fall.
    ''' </summary>
    Private Function GetGBATable() As DataTable
        ' A 業務費申請
        Dim StrCol As String, dt As DataTable, AllDt As DataRow
        Dim i As Int32, j As Int32
        Dim old4planCode As String, old5PlanCode As String, oldOulCode As String, oldBgtDepNo As String
        Dim sum4 As Double, sum5 As Double, sum6 As Double
        ' Besides these columns, the loop reads and writes BgtDepName, GBAOulName, GBAL4PlanName,
        ' GBAL5PlanName, GBAOulName and acvMoney, so the returned table has to contain them.
        StrCol = "  GBAL4PlanCode, GBAL5PlanCode, GBAOulCode, acpBgtUnitNo,  acpMarkDate,   acmWordNum, acmNo1 "
        dt = ReportClass.GetReport31DT(intDefYear, TBEDate.Text, DDLPlan.SelectedValue,
             DDLOul.SelectedValue, DDLBgtDep.SelectedValue, Nothing, StrCol)

        With dt
            .Columns.Add("PrintDate")
            .Columns.Add("GroupNo")

            ' i starts at -1 because the loop increments first. Every InsertAt is followed by i =
            ' i + 1, so i keeps pointing at the same detail row after it moves down.
            i = -1
            j = 0
            old4planCode = ""        ' 分類計畫編號 (只抓前面兩碼)
            old5PlanCode = ""        ' 計畫編號
            oldOulCode = ""
            oldBgtDepNo = ""
            ' As the code uses them, sum4 accumulates the current budget-unit run, sum5 the
            ' current outlay run and sum6 the current level-5 plan run.
            sum4 = 0                 ' 各計畫分錄數額
            sum5 = 0                 ' 各預算機關分錄數額
            sum6 = 0                 ' 各用途別分錄數額
            ' An empty result takes the Else branch and becomes a single row holding only GroupNo
            ' 1 and the print title.
            If dt.Rows.Count > 0 Then
                Do
                    i = i + 1
                    ' The first row seeds every "old" key, so it never counts as a break. It falls
                    ' into the Else branch, where its money starts all three sums.
                    If i = 0 Then
                        old4planCode = .Rows(i)("GBAL4PlanCode") & ""
                        old5PlanCode = .Rows(i)("GBAL5PlanCode") & ""
                        oldOulCode = .Rows(i)("GBAOulCode") & ""
                        oldBgtDepNo = .Rows(i)("acpBgtUnitNo") & ""
                    End If

                    ' old4planCode only tracks the level-4 code; no total row is inserted for it.
                    If .Rows(i)("GBAL4PlanCode") & "" <> old4planCode Then
                        old4planCode = (.Rows(i)("GBAL4PlanCode") & "")
                    End If

                    ' Level-5 plan break, traced with rows P1/O1/U1 100, P1/O1/U2 50 and P2/O2/U3
                    ' 30. The unit change at the second row inserts 小計 100, leaving sum4 50 and
                    ' sum5 and sum6 both 150. At the P2 row, 小計 50, 合計 150 and 截至本月止 150 are
                    ' inserted above it in that order, and all three sums restart at 30.
                    If ((old5PlanCode <> .Rows(i)("GBAL5PlanCode") & "" And
                         i > 0)) Then
                        Dim lastRow As DataRow = .Rows(i - 1)   ' the closing group's last detail row, before any total is inserted

                        '統計小計
                        If sum4 > 0 Then
                            AllDt = .NewRow()
                            AllDt("GroupNo") = j
                            AllDt("BgtDepName") = "小計"
                            AllDt("acvMoney") = sum4
                            .Rows.InsertAt(AllDt, i)
                            i = i + 1
                            ' After the insert, i points at the detail row that opened the break,
                            ' so the new subtotal run starts from that row's unit and money.
                            oldBgtDepNo = .Rows(i)("acpBgtUnitNo")
                            sum4 = .Rows(i)("acvMoney")
                        End If

                        '統計合計
                        If sum5 > 0 Then
                            AllDt = .NewRow()
                            AllDt("GroupNo") = j
                            AllDt("GBAOulName") = "合計"
                            AllDt("acvMoney") = sum5
                            .Rows.InsertAt(AllDt, i)
                            i = i + 1
                            sum5 = .Rows(i)("acvMoney")
                            oldOulCode = .Rows(i)("GBAOulCode")
                        End If

                        '第１筆資料,先作截至上一月止資料
                        AllDt = .NewRow()
                        AllDt("GroupNo") = j
                        AllDt("GBAL4PlanName") = lastRow("GBAL4PlanName") & _
                                                 Chr(13) & Chr(10) & lastRow("GBAOulCode") & _
                                                 "00" & lastRow("GBAOulName")
                        AllDt("GBAOulName") = "截至本月止"
                        AllDt("acvMoney") = sum6
                        .Rows.InsertAt(AllDt, i)
                        i = i + 1
                        old5PlanCode = .Rows(i)("GBAL5PlanCode")
                        sum6 = .Rows(i)("acvMoney")
                        j = j + 1
                        ' The opening row of the new plan receives the incremented group number
                        ' and the same formatting the Else branch gives ordinary rows. Its money
                        ' enters only through the reseeded sums, so it is not added twice.
                        .Rows(i)("GroupNo") = j
                        ' The title runs from January 1 of the working year to the month and day
                        ' taken from TBEDate; an end date ending "/3/31" gives "…年3月31日". Text
                        ' without two "/" separators makes the index throw.
                        .Rows(i)("PrintDate") = "中華民國" & intDefYear & "年1月1日至" & intDefYear & "年" & TBEDate.Text.Split("/")(1) & "月" & TBEDate.Text.Split("/")(2) & "日"
                        .Rows(i)("GBAL4PlanName") &= Chr(13) & Chr(10) & .Rows(i)("GBAL5PlanName")
                        ' When acmNo1 is present the document number becomes "acmWordNum-acmNo1";
                        ' otherwise it is left unchanged.
                        .Rows(i)("acmWordNum") &= IIf((.Rows(i)("acmNo1") & "") = "", "", "-" & .Rows(i)("acmNo1"))

                    Else
                        '計畫相同但用途別不同時需統計合計
                        .Rows(i)("GroupNo") = j
                        .Rows(i)("PrintDate") = "中華民國" & intDefYear & "年1月1日至" & intDefYear & "年" & TBEDate.Text.Split("/")(1) & "月" & TBEDate.Text.Split("/")(2) & "日"
                        .Rows(i)("GBAL4PlanName") &= Chr(13) & Chr(10) & .Rows(i)("GBAL5PlanName")
                        .Rows(i)("acmWordNum") &= IIf((.Rows(i)("acmNo1") & "") = "", "", "-" & .Rows(i)("acmNo1"))

                        ' Outlay break within the same plan. A pending budget-unit subtotal is
                        ' closed first. Then a "合計" for the outlay is always inserted, even when
                        ' sum5 is zero, and the opening row starts the next group.
                        If (oldOulCode <> .Rows(i)("GBAOulCode") And
                           i > 0) Then


                            '統計小計
                            If sum4 > 0 Then
                                AllDt = .NewRow()
                                AllDt("GroupNo") = j
                                AllDt("BgtDepName") = "小計"
                                AllDt("acvMoney") = sum4
                                .Rows.InsertAt(AllDt, i)
                                i = i + 1
                                oldBgtDepNo = .Rows(i)("acpBgtUnitNo")
                                sum4 = .Rows(i)("acvMoney")
                            End If
                            '統計合計
                            AllDt = .NewRow()
                            AllDt("GroupNo") = j
                            AllDt("GBAOulName") = "合計"
                            AllDt("acvMoney") = sum5
                            .Rows.InsertAt(AllDt, i)
                            i = i + 1
                            oldOulCode = .Rows(i)("GBAOulCode")
                            sum5 = .Rows(i)("acvMoney")
                            ' sum6 keeps running across outlays of the same plan, so the plan's
                            ' cumulative row includes every outlay in it.
                            sum6 += .Rows(i)("acvMoney")
                            j = j + 1
                            .Rows(i)("GroupNo") = j ' the new outlay's first row opens the new group
                        Else
                            '不同預算機關需統計小計
                            If (oldBgtDepNo <> .Rows(i)("acpBgtUnitNo") And i > 0) Then
                                AllDt = .NewRow()
                                AllDt("GroupNo") = j
                                AllDt("BgtDepName") = "小計"
                                AllDt("acvMoney") = sum4
                                .Rows.InsertAt(AllDt, i)
                                i = i + 1
                                oldBgtDepNo = .Rows(i)("acpBgtUnitNo")
                                sum4 = .Rows(i)("acvMoney")
                                sum5 += .Rows(i)("acvMoney")
                                sum6 += .Rows(i)("acvMoney")
                            Else
                                sum4 += .Rows(i)("acvMoney")
                                sum5 += .Rows(i)("acvMoney")
                                sum6 += .Rows(i)("acvMoney")
                            End If

                        End If
                    End If

                    ' After the last detail row the same three totals are appended with Rows.Add.
                    ' i ends on the final added row, which also ends the Do loop.
                    If i = .Rows.Count - 1 Then
                        Dim lastRow As DataRow = .Rows(i)   ' the closing group's last detail row, before any total is inserted
                        '統計小計
                        If sum4 > 0 Then
                            AllDt = .NewRow()
                            AllDt("GroupNo") = j
                            AllDt("BgtDepName") = "小計"
                            AllDt("acvMoney") = sum4
                            .Rows.Add(AllDt)
                            i = i + 1
                            ' Appending "" lets the empty key columns of the added total row read
                            ' as "" rather than DBNull.
                            oldBgtDepNo = .Rows(i)("acpBgtUnitNo") & ""
                            sum4 = 0
                        End If
                        '統計合計
                        If sum5 > 0 Then
                            AllDt = .NewRow()
                            AllDt("GroupNo") = j
                            AllDt("GBAOulName") = "合計"
                            AllDt("acvMoney") = sum5
                            .Rows.Add(AllDt)
                            i = i + 1
                            sum5 = 0
                            oldOulCode = .Rows(i)("GBAOulCode") & ""
                        End If
                        '作截至上一月止
                        AllDt = .NewRow()
                        AllDt("GroupNo") = j
                        AllDt("GBAL4PlanName") = lastRow("GBAL4PlanName") & _
                                                 Chr(13) & Chr(10) & lastRow("GBAOulCode") &
                                                 "00" & lastRow("GBAOulName")
                        AllDt("GBAOulName") = "截至本月止"
                        AllDt("acvMoney") = sum6
                        .Rows.Add(AllDt)
                        i = i + 1
                        old5PlanCode = (.Rows(i)("GBAL5PlanCode") & "")
                        sum6 = .Rows(i)("acvMoney")
                    End If
                Loop While i < .Rows.Count - 1
            Else
                ' For an empty result, one row carrying GroupNo 1 and the title keeps the export
                ' from being blank.
                AllDt = .NewRow()
                AllDt("GroupNo") = 1
                AllDt("PrintDate") = "中華民國" & intDefYear & "年1月1日至" & intDefYear & "年" & TBEDate.Text.Split("/")(1) & "月" & TBEDate.Text.Split("/")(2) & "日"
                .Rows.Add(AllDt)
            End If
        End With
        Return dt
    End Function

    ''' <summary>
    ''' Builds the Report31-1 table with the same walk as GetGBATable over the GBC-prefixed columns.
    ''' It inserts "小計", "合計" and "截至本月止" rows at budget-unit, outlay and level-5 plan breaks. Here
    ''' GetReport31DT is called without a column list. The loop uses Loop Until instead of Loop
    ''' While, and both forms stop once i reaches the last row.
    ''' </summary>
    Private Function GetGBCTable() As DataTable
        ' C 自償性業務
        Dim dt As DataTable, AllDt As DataRow
        Dim i As Int32, j As Int32

        Dim old4planCode As String, old5PlanCode As String, oldOulCode As String, oldBgtDepNo As String
        Dim sum4 As Double, sum5 As Double, sum6 As Double
        dt = ReportClass.GetReport31DT(intDefYear, TBEDate.Text, DDLPlan.SelectedValue,
             DDLOul.SelectedValue, DDLBgtDep.SelectedValue, Nothing, Nothing)

        With dt
            .Columns.Add("PrintDate")
            .Columns.Add("GroupNo")

            ' i starts at -1 because the loop increments first; j is the group number given to
            ' rows of the plan or outlay in progress.
            i = -1 : j = 0
            old4planCode = ""        ' 分類計畫編號 (只抓前面兩碼)
            old5PlanCode = ""        ' 計畫編號
            oldOulCode = ""
            oldBgtDepNo = ""
            sum4 = 0                 ' 各計畫分錄數額
            sum5 = 0                 ' 各預算機關分錄數額
            sum6 = 0                 ' 各用途別分錄數額
            ' An empty result becomes a single row with GroupNo 1 and the title.
            If dt.Rows.Count > 0 Then
                Do
                    i = i + 1
                    If i = 0 Then
                        ' The first row's keys are assigned to String variables without appending
                        ' "", so these columns must hold values rather than DBNull.
                        old4planCode = .Rows(i)("GBCL4PlanCode")
                        old5PlanCode = .Rows(i)("GBCL5PlanCode")
                        oldOulCode = .Rows(i)("GBCOulCode")
                        oldBgtDepNo = .Rows(i)("acpBgtUnitNo")
                    End If
                    ' The same level-5 plan break as in GetGBATable. The pending subtotal and
                    ' outlay total come first, then the cumulative row carrying sum6, and the
                    ' opening row starts group j + 1.
                    If ((old5PlanCode <> .Rows(i)("GBCL5PlanCode") And
                         i > 0)) Then
                        Dim lastRow As DataRow = .Rows(i - 1)   ' the closing group's last detail row, before any total is inserted

                        '統計小計
                        If sum4 > 0 Then
                            AllDt = .NewRow()
                            AllDt("GroupNo") = j
                            AllDt("BgtDepName") = "小計"
                            AllDt("acvMoney") = sum4
                            ' InsertAt places the total above the current detail row, and i + 1
                            ' moves back onto that row.
                            .Rows.InsertAt(AllDt, i)
                            i = i + 1
                            oldBgtDepNo = .Rows(i)("acpBgtUnitNo")
                            sum4 = .Rows(i)("acvMoney")
                        End If

                        '統計合計
                        If sum5 > 0 Then
                            AllDt = .NewRow()
                            AllDt("GroupNo") = j
                            AllDt("GBCOulName") = "合計"
                            AllDt("acvMoney") = sum5
                            .Rows.InsertAt(AllDt, i)
                            i = i + 1
                            sum5 = .Rows(i)("acvMoney")
                            oldOulCode = .Rows(i)("GBCOulCode")
                        End If

                        '第１筆資料,先作截至上一月止資料
                        AllDt = .NewRow()
                        AllDt("GroupNo") = j
                        AllDt("GBCL4PlanName") = lastRow("GBCL4PlanName") & _
                                                 Chr(13) & Chr(10) & lastRow("GBCOulCode") & _
                                                 "00" & lastRow("GBCOulName")
                        AllDt("GBCOulName") = "截至本月止"
                        AllDt("acvMoney") = sum6
                        .Rows.InsertAt(AllDt, i)
                        i = i + 1
                        ' The sums restart from the opening row's money, so it counts once in each
                        ' new run.
                        old5PlanCode = .Rows(i)("GBCL5PlanCode")
                        sum6 = .Rows(i)("acvMoney")
                        j = j + 1
                        .Rows(i)("GroupNo") = j
                        .Rows(i)("PrintDate") = "中華民國" & intDefYear & "年1月1日至" & intDefYear & "年" & TBEDate.Text.Split("/")(1) & "月" & TBEDate.Text.Split("/")(2) & "日"
                        .Rows(i)("GBCL4PlanName") &= Chr(13) & Chr(10) & .Rows(i)("GBCL5PlanName")
                        .Rows(i)("acmWordNum") &= IIf((.Rows(i)("acmNo1") & "") = "", "", "-" & .Rows(i)("acmNo1"))
                    Else
                        '計畫相同但用途別不同時需統計合計
                        .Rows(i)("GroupNo") = j
                        .Rows(i)("PrintDate") = "中華民國" & intDefYear & "年1月1日至" & intDefYear & "年" & TBEDate.Text.Split("/")(1) & "月" & TBEDate.Text.Split("/")(2) & "日"
                        .Rows(i)("GBCL4PlanName") &= Chr(13) & Chr(10) & .Rows(i)("GBCL5PlanName")
                        .Rows(i)("acmWordNum") &= IIf((.Rows(i)("acmNo1") & "") = "", "", "-" & .Rows(i)("acmNo1"))
                        ' Outlay break: "合計" is inserted unconditionally here, whereas at a plan
                        ' break a zero sum5 is skipped.
                        If (oldOulCode <> .Rows(i)("GBCOulCode") And
                           i > 0) Then
                            '統計小計
                            If sum4 > 0 Then
                                AllDt = .NewRow()
                                AllDt("GroupNo") = j
                                AllDt("BgtDepName") = "小計"
                                AllDt("acvMoney") = sum4
                                .Rows.InsertAt(AllDt, i)
                                i = i + 1
                                oldBgtDepNo = .Rows(i)("acpBgtUnitNo")
                                sum4 = .Rows(i)("acvMoney")
                            End If
                            '統計合計
                            AllDt = .NewRow()
                            AllDt("GroupNo") = j
                            AllDt("GBCOulName") = "合計"
                            AllDt("acvMoney") = sum5
                            .Rows.InsertAt(AllDt, i)
                            i = i + 1
                            oldOulCode = .Rows(i)("GBCOulCode")
                            sum5 = .Rows(i)("acvMoney")
                            sum6 += .Rows(i)("acvMoney")
                            j = j + 1
                            .Rows(i)("GroupNo") = j ' the new outlay's first row opens the new group
                        Else
                            ' Budget-unit break inside one outlay: only the subtotal closes, and
                            ' the outlay and plan sums carry on.
                            If (oldBgtDepNo <> .Rows(i)("acpBgtUnitNo") And i > 0) Then
                                '不同預算機關需統計小計
                                AllDt = .NewRow()
                                AllDt("GroupNo") = j
                                AllDt("BgtDepName") = "小計"
                                AllDt("acvMoney") = sum4
                                .Rows.InsertAt(AllDt, i)
                                i = i + 1
                                oldBgtDepNo = .Rows(i)("acpBgtUnitNo")
                                sum4 = .Rows(i)("acvMoney")
                                sum5 += .Rows(i)("acvMoney")
                                sum6 += .Rows(i)("acvMoney")
                            Else
                                sum4 += .Rows(i)("acvMoney")
                                sum5 += .Rows(i)("acvMoney")
                                sum6 += .Rows(i)("acvMoney")
                            End If

                        End If
                    End If
                    ' End-of-data totals are appended with Rows.Add after the final detail row, in
                    ' the same order as at a plan break.
                    If i = .Rows.Count - 1 Then
                        Dim lastRow As DataRow = .Rows(i)   ' the closing group's last detail row, before any total is inserted
                        '統計小計
                        If sum4 > 0 Then
                            AllDt = .NewRow()
                            AllDt("GroupNo") = j
                            AllDt("BgtDepName") = "小計"
                            AllDt("acvMoney") = sum4
                            .Rows.Add(AllDt)
                            i = i + 1
                            oldBgtDepNo = .Rows(i)("acpBgtUnitNo") & ""
                            sum4 = 0
                        End If
                        '統計合計
                        If sum5 > 0 Then
                            AllDt = .NewRow()
                            AllDt("GroupNo") = j
                            AllDt("GBCOulName") = "合計"
                            AllDt("acvMoney") = sum5
                            .Rows.Add(AllDt)
                            i = i + 1
                            sum5 = 0
                            oldOulCode = (.Rows(i)("GBCOulCode") & "")
                        End If
                        '作截至上一月止
                        AllDt = .NewRow()
                        AllDt("GroupNo") = j
                        AllDt("GBCL4PlanName") = lastRow("GBCL4PlanName") &
                                                 Chr(13) & Chr(10) & lastRow("GBCOulCode") &
                                                 "00" & lastRow("GBCOulName")
                        AllDt("GBCOulName") = "截至本月止"
                        AllDt("acvMoney") = sum6
                        .Rows.Add(AllDt)
                        i = i + 1
                        old5PlanCode = (.Rows(i)("GBCL5PlanCode") & "")
                        sum6 = .Rows(i)("acvMoney")
                    End If
                Loop Until i = .Rows.Count - 1
            Else
                AllDt = .NewRow()
                AllDt("GroupNo") = 1
                AllDt("PrintDate") = "中華民國" & intDefYear & "年1月1日至" & intDefYear & "年" & TBEDate.Text.Split("/")(1) & "月" & TBEDate.Text.Split("/")(2) & "日"
                .Rows.Add(AllDt)
            End If
        End With

        Return dt
    End Function

    ''' <summary>
    ''' Builds the Report32 table. It turns the plan and outlay selections into a plan code, an
    ''' outlay code and a current/previous-year flag, then loads GetReport32DT. Each row is then
    ''' decorated in order: the title, a compound document number, plan-name suffixes driven by the
    ''' g2, g3 and g6 flags, and the offsetting of a GBC total against the row above it. Heading
    ''' rows are inserted at accKind changes, and a five-digit GroupNo increases at kind, plan and
    ''' outlay breaks.
    ''' </summary>
    Private Function GetNoExchNoDataTable() As DataTable
        Dim Report32Conn As SqlConnection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        Report32Conn.Open()

        Dim dt As DataTable

        Dim intIdx As Int32

        Dim tmpFlag, tmpPlanCode, tmpOulCode As String

        ' Plan selection sets the flag. "A" (all, current year) sends "0" with no plan code, and
        ' "B" (all, earlier years) sends "1". A "version:code" value sends "0" with the part after
        ' ":". A bare code, as appended by GetProviesPlan, sends "1" with the code itself. With
        ' the placeholder selected the flag stays Nothing.
        If DDLPlan.SelectedValue <> "" Then
            If DDLPlan.SelectedValue = "A" Then
                tmpFlag = "0" : tmpPlanCode = ""
            ElseIf DDLPlan.SelectedValue = "B" Then
                tmpFlag = "1" : tmpPlanCode = ""
            Else
                ' IndexOf(":") > 0 needs something before the colon; a value starting with ":" is
                ' treated as a bare code.
                If DDLPlan.SelectedValue.IndexOf(":") > 0 Then
                    tmpFlag = "0" : tmpPlanCode = DDLPlan.SelectedValue.Split(":")(1)
                Else
                    tmpFlag = "1" : tmpPlanCode = DDLPlan.SelectedValue
                End If
            End If
        End If
        ' The outlay is read after the plan, so its flag wins. Plan "B" combined with an outlay
        ' "version:code" ends with flag "0".
        If DDLOul.SelectedValue <> "" Then
            If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                tmpFlag = "0" : tmpOulCode = DDLOul.SelectedValue.Split(":")(1)
            Else
                tmpFlag = "1" : tmpOulCode = DDLOul.SelectedValue
            End If
        End If

        dt = ReportClass.GetReport32DT(intDefYear, TBEDate.Text, DDLAccKind.SelectedValue,
             tmpPlanCode, tmpOulCode, DDLBgtDep.SelectedValue, Nothing, Nothing, tmpFlag, "1")
        intIdx = -1

        ' The same title is computed once for every row; TBEDate must contain two "/" separators.
        Dim strTitle As String = "中華民國" & intDefYear & "年1月1日至" & intDefYear & "年" & TBEDate.Text.Split("/")(1) & "月" & TBEDate.Text.Split("/")(2) & "日"
        Dim intGroupNo As Integer = 1


        Dim old4planCode As String, old5PlanCode As String, oldOulCode As String, tmpDr As DataRow

        With dt
            .Columns.Add("PrintDate")
            .Columns.Add("GroupNo")

            If dt.Rows.Count > 0 Then
                Do
                    intIdx = intIdx + 1

                    .Rows(intIdx)("PrintDate") = strTitle
                    ' Builds a dash-joined reference from four parts, with Val turning missing
                    ' numbers into 0. For example word "X", acmNo1 "3" and empty pay numbers give
                    ' "X-3-0-0". Rows without a word number keep it empty.
                    If .Rows(intIdx)("acmWordNum") & "" <> "" Then
                        .Rows(intIdx)("acmWordNum") = .Rows(intIdx)("acmWordNum") & "-" & _
                            Val(.Rows(intIdx)("acmNo1") & "") & "-" &
                            Val(.Rows(intIdx)("acpPayNo") & "") & "-" &
                            Val(.Rows(intIdx)("acpPayNo1") & "")
                    End If
                    ' g6 = 1 with g3 = 0 marks an unvouchered-plan row. Its level-4 name and its
                    ' outlay code and name are appended under the level-3 name, and L1OulName is
                    ' replaced by one of two fixed labels.
                    If .Rows(intIdx)("g6") = 1 AndAlso .Rows(intIdx)("g3") = 0 Then
                        '未開傳票計畫要併付資料
                        .Rows(intIdx)("L3PlanName") &= (Chr(13) & Chr(10) & .Rows(intIdx)("L4PlanName") & _
                                                       Chr(13) & Chr(10) & .Rows(intIdx)("L1OulCode") & _
                                                       "00" & .Rows(intIdx)("L1OulName"))

                        ' A row whose memo carries the GBC label moves that label into L1OulName
                        ' and clears the memo. If the row directly above was relabelled
                        ' "截至本月止未開傳票總計" on the previous pass, its real pay, temporary pay and
                        ' total are subtracted from this row; real pay 500 here and 120 above
                        ' leaves 380. Only the row immediately above is checked, so the
                        ' unvouchered total must come just before the GBC total.
                        If .Rows(intIdx)("acvMemo") & "" = "截至本月止GBC分支計畫實支及暫付數總計" Then
                            '暫付數沖銷
                            .Rows(intIdx)("acvMemo") = ""
                            .Rows(intIdx)("L1OulName") = "截至本月止GBC分支計畫實支及暫付數總計"
                            If intIdx > 0 Then
                                If (.Rows(intIdx - 1)("L1OulName") & "") = "截至本月止未開傳票總計" Then
                                    .Rows(intIdx)("acvRealPay") = Val(.Rows(intIdx)("acvRealPay") & "") - Val(.Rows(intIdx - 1)("acvRealPay") & "")
                                    .Rows(intIdx)("acvTempPay") = Val(.Rows(intIdx)("acvTempPay") & "") - Val(.Rows(intIdx - 1)("acvTempPay") & "")
                                    .Rows(intIdx)("acvTotalMoney") = Val(.Rows(intIdx)("acvTotalMoney") & "") - Val(.Rows(intIdx - 1)("acvTotalMoney") & "")
                                End If
                            End If
                        Else
                            .Rows(intIdx)("L1OulName") = "截至本月止未開傳票總計"
                        End If
                    ' g2 = 1 marks the combined recurrent-plus-capital line net of unvouchered
                    ' amounts, and g3 = 1 marks lines already net of them. Any other row gets its
                    ' level-4 plan name on a second line.
                    ElseIf .Rows(intIdx)("g2") = 1 Then
                        .Rows(intIdx)("L3PlanName") &= (Chr(13) & Chr(10) & "(經常+資本-未開傳票)")
                    ElseIf .Rows(intIdx)("g3") = 1 Then
                        .Rows(intIdx)("L3PlanName") &= (Chr(13) & Chr(10) & "(已扣未開傳票)")
                    Else
                        .Rows(intIdx)("L3PlanName") &= (Chr(13) & Chr(10) & .Rows(intIdx)("L4PlanName"))
                    End If

                    ' The first row seeds the kind, plan and outlay keys, so it never counts as a
                    ' break and intIdx - 1 is never read at index 0.
                    If intIdx = 0 Then
                        old4planCode = .Rows(intIdx)("accKind") & ""
                        old5PlanCode = .Rows(intIdx)("L4PlanCode") & ""
                        oldOulCode = .Rows(intIdx)("L1OulCode") & ""
                    End If

                    ' accKind change. For kind "1" or "2", a heading row "經常門/資本門 (已扣未開傳票)" with
                    ' g3 to g6 set to 1 is inserted above the row, unless the row already carries
                    ' that text. A g3 row named "經常門" matches because its suffix was appended
                    ' above. intIdx then advances so it points at the same row again.
                    If .Rows(intIdx)("accKind") & "" <> old4planCode Then
                        If .Rows(intIdx)("accKind") & "" = "1" Then
                            If .Rows(intIdx)("L3PlanName") <> "經常門" & _
                               Chr(13) & Chr(10) & "(已扣未開傳票)" Then
                                tmpDr = dt.NewRow()
                                tmpDr("L3PlanName") = "經常門" & Chr(13) & Chr(10) & "(已扣未開傳票)"
                                tmpDr("acvOutlayYear") = .Rows(intIdx)("acvOutlayYear")
                                tmpDr("accKind") = .Rows(intIdx)("accKind")
                                tmpDr("g1") = 0
                                tmpDr("g2") = 0
                                tmpDr("g3") = 1
                                tmpDr("g4") = 1
                                tmpDr("g5") = 1
                                tmpDr("g6") = 1

                                dt.Rows.InsertAt(tmpDr, intIdx)
                                intIdx = intIdx + 1
                            End If

                        ElseIf .Rows(intIdx)("accKind") & "" = "2" Then
                            If .Rows(intIdx)("L3PlanName") <> "資本門" & _
                               Chr(13) & Chr(10) & "(已扣未開傳票)" Then

                                tmpDr = dt.NewRow()
                                tmpDr("L3PlanName") = "資本門" & Chr(13) & Chr(10) & "(已扣未開傳票)"
                                tmpDr("acvOutlayYear") = .Rows(intIdx)("acvOutlayYear")
                                tmpDr("accKind") = .Rows(intIdx)("accKind")
                                tmpDr("g1") = 0
                                tmpDr("g2") = 0
                                tmpDr("g3") = 1
                                tmpDr("g4") = 1
                                tmpDr("g5") = 1
                                tmpDr("g6") = 1

                                dt.Rows.InsertAt(tmpDr, intIdx)
                                intIdx = intIdx + 1
                            End If
                        End If

                        ' At a kind change the group number grows only when neither this row nor
                        ' the row above is a g2 combined line. After an insert, the row above is
                        ' the new heading, whose g2 is 0.
                        If .Rows(intIdx)("g2") = 0 And .Rows(intIdx - 1)("g2") = 0 Then
                            intGroupNo += 1
                        End If
                        old4planCode = .Rows(intIdx)("accKind") & ""
                        old5PlanCode = .Rows(intIdx)("L4PlanCode") & ""
                        oldOulCode = .Rows(intIdx)("L1OulCode") & ""
                    Else
                        '計畫相同但用途別不同時需統計合計
                        If old5PlanCode <> .Rows(intIdx)("L4PlanCode") & "" Then
                            ' 資料未開傳票就是沒付數,不統計高斯數,只有L1OulName 有截至本月止一筆計畫為截至本月止GBC
                            If (.Rows(intIdx)("g6") = 0) Then
                                If .Rows(intIdx - 1)("g3") = 0 Then
                                    intGroupNo += 1
                                End If
                            End If
                            old5PlanCode = .Rows(intIdx)("L4PlanCode") & ""
                            oldOulCode = .Rows(intIdx)("L1OulCode") & ""
                        Else
                            ' An outlay change within one plan starts a new group, except for g6 =
                            ' 1 rows.
                            If oldOulCode <> .Rows(intIdx)("L1OulCode") & "" Then
                                If (.Rows(intIdx)("g6") = 0) Then
                                    intGroupNo += 1
                                End If
                                oldOulCode = .Rows(intIdx)("L1OulCode") & ""
                            End If
                        End If
                    End If

                    ' Format "0000#" pads to five digits, so 3 becomes "00003".
                    .Rows(intIdx)("GroupNo") = Format(intGroupNo, "0000#")

                Loop Until intIdx = .Rows.Count - 1
            Else
                ' An empty result becomes one row with GroupNo "00001", so the export still has a
                ' group.
                tmpDr = dt.NewRow()
                tmpDr("GroupNo") = Format(Val(1), "0000#")
                dt.Rows.Add(tmpDr)
            End If
        End With

        ToolsFun.MsDbFun.CloseConn(Report32Conn)

        Return dt
    End Function

    ''' <summary>
    ''' A Report32 builder that passes the dropdown values to GetReport32DT unchanged, with no year
    ''' flag, and works on the level-4 and level-5 plan columns. For each unvouchered-plan row it
    ''' queries visa money through GetVisaDT and, when a row comes back, inserts a GBC total line
    ''' directly below. Group numbering follows the same kind, plan and outlay breaks as
    ''' GetNoExchNoDataTable, but no heading rows are inserted.
    ''' </summary>
    Private Function GetNoExchNoDataTableV1() As DataTable
        Dim Report32Conn As SqlConnection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        Report32Conn.Open()

        Dim dt As DataTable
        Dim intIdx As Int32

        dt = ReportClass.GetReport32DT(intDefYear, TBEDate.Text, DDLAccKind.SelectedValue,
             DDLPlan.SelectedValue, DDLOul.SelectedValue, DDLBgtDep.SelectedValue, Nothing, Nothing, Nothing, Nothing)
        intIdx = -1

        Dim strTitle As String = "中華民國" & intDefYear & "年1月1日至" & intDefYear & "年" & TBEDate.Text.Split("/")(1) & "月" & TBEDate.Text.Split("/")(2) & "日"
        Dim intGroupNo As Integer = 1


        Dim old4planCode As String, old5PlanCode As String, oldOulCode As String, tmpDr As DataRow

        With dt
            .Columns.Add("PrintDate")
            .Columns.Add("GroupNo")

            If .Rows.Count > 0 Then
                Do
                    intIdx = intIdx + 1

                    .Rows(intIdx)("PrintDate") = strTitle

                    Dim countDt As DataTable

                    ' Unvouchered-plan row (g6 = 1, g3 = 0). The level-5 name and the outlay line
                    ' go under the level-4 name, and L1OulName is replaced by the
                    ' unvouchered-total label before the visa lookup.
                    If .Rows(intIdx)("g6") = 1 AndAlso .Rows(intIdx)("g3") = 0 Then
                        '未開傳票計畫要併付資料
                        .Rows(intIdx)("L4PlanName") &= (Chr(13) & Chr(10) & .Rows(intIdx)("L5PlanName") & _
                                                        Chr(13) & Chr(10) & .Rows(intIdx)("L1OulCode") & _
                                                        "00" & .Rows(intIdx)("L1OulName"))

                        .Rows(intIdx)("L1OulName") = "截至本月止未開傳票總計"

                        ' Looks up temporary and real payments in the working year for this row's
                        ' kind, outlay year (Val makes an empty year 0), level-5 plan and outlay.
                        countDt = GetVisaDT(intDefYear, .Rows(intIdx)("accKind"), Val(.Rows(intIdx)("acvOutlayYear") & ""), .Rows(intIdx)("L5PlanCode"), .Rows(intIdx)("L1OulCode"))

                        ' Only the first returned row is used. The inserted line copies the plan
                        ' and outlay keys, so the break checks below see no change. It carries g6
                        ' = 1 and the current group number, and its total is temporary plus real
                        ' pay, e.g. 200 + 300 = 500, with Val turning a missing amount into 0.
                        If countDt.Rows.Count > 0 Then

                            tmpDr = dt.NewRow()
                            tmpDr("GroupNo") = Format(intGroupNo, "0000#")
                            tmpDr("g1") = 0
                            tmpDr("g2") = 0
                            tmpDr("g3") = 0
                            tmpDr("g4") = 0
                            tmpDr("g5") = 0
                            tmpDr("g6") = 1


                            tmpDr("acvOutlayYear") = .Rows(intIdx)("acvOutlayYear")
                            tmpDr("accKind") = .Rows(intIdx)("accKind")
                            tmpDr("L4PlanCode") = .Rows(intIdx)("L4PlanCode")
                            tmpDr("L4PlanName") = .Rows(intIdx)("L4PlanName")
                            tmpDr("L5PlanCode") = .Rows(intIdx)("L5PlanCode")
                            tmpDr("L5PlanName") = .Rows(intIdx)("L5PlanName")
                            tmpDr("L1OulCode") = .Rows(intIdx)("L1OulCode")
                            tmpDr("L1OulName") = "截至本月止GBC分支計畫實支及暫付數總計"
                            tmpDr("BgtDepName") = "合計"

                            tmpDr("acvTempPay") = Val(countDt.Rows(0)("暫付數") & "")
                            tmpDr("acvRealPay") = Val(countDt.Rows(0)("實支數") & "")
                            tmpDr("acvTotalMoney") = Val(countDt.Rows(0)("暫付數") & "") + Val(countDt.Rows(0)("實支數") & "")
                            ' intIdx moves onto the inserted line, so the rest of this pass (break
                            ' checks and GroupNo) applies to that line.
                            dt.Rows.InsertAt(tmpDr, intIdx + 1)
                            intIdx = intIdx + 1
                        End If

                    ElseIf .Rows(intIdx)("g2") = 1 Then
                        .Rows(intIdx)("L4PlanName") &= (Chr(13) & Chr(10) & "(經常+資本-未開傳票)")
                    ElseIf .Rows(intIdx)("g3") = 1 Then
                        .Rows(intIdx)("L4PlanName") &= (Chr(13) & Chr(10) & "(已扣未開傳票)")
                    Else
                        .Rows(intIdx)("L4PlanName") &= (Chr(13) & Chr(10) & .Rows(intIdx)("L5PlanName"))
                    End If

                    If intIdx = 0 Then
                        old4planCode = .Rows(intIdx)("accKind") & ""
                        old5PlanCode = .Rows(intIdx)("L5PlanCode") & ""
                        oldOulCode = .Rows(intIdx)("L1OulCode") & ""
                    End If

                    ' At a kind change a new group starts unless this row or the previous one is a
                    ' g2 combined line.
                    If .Rows(intIdx)("accKind") & "" <> old4planCode Then
                        If .Rows(intIdx)("g2") = 0 And
                           .Rows(intIdx - 1)("g2") = 0 Then
                            intGroupNo += 1
                        End If
                        old4planCode = .Rows(intIdx)("accKind") & ""
                        old5PlanCode = .Rows(intIdx)("L5PlanCode") & ""
                        oldOulCode = .Rows(intIdx)("L1OulCode") & ""
                    Else
                        '計畫相同但用途別不同時需統計合計
                        If old5PlanCode <> .Rows(intIdx)("L5PlanCode") & "" Then
                            ' 資料未開傳票就是沒付數,不統計高斯數,只有L1OulName 有截至本月止一筆計畫為截至本月止GBC
                            If (.Rows(intIdx)("g6") = 0) Then
                                If .Rows(intIdx - 1)("g3") = 0 Then
                                    intGroupNo += 1
                                End If
                            End If
                            old5PlanCode = .Rows(intIdx)("L5PlanCode") & ""
                            oldOulCode = .Rows(intIdx)("L1OulCode") & ""
                        Else
                            If oldOulCode <> .Rows(intIdx)("L1OulCode") & "" Then
                                If (.Rows(intIdx)("g6") = 0) Then
                                    intGroupNo += 1
                                End If
                                oldOulCode = .Rows(intIdx)("L1OulCode") & ""
                            End If
                        End If
                    End If

                    ' Five-digit zero-padded group number, e.g. 12 becomes "00012".
                    .Rows(intIdx)("GroupNo") = Format(intGroupNo, "0000#")

                Loop Until intIdx = .Rows.Count - 1
            Else
                tmpDr = dt.NewRow()
                tmpDr("GroupNo") = Format(Val(1), "0000#")
                dt.Rows.Add(tmpDr)
            End If
        End With

        ToolsFun.MsDbFun.CloseConn(Report32Conn)

        Return dt

    End Function

    ''' <summary>
    ''' Picks the table builder for the selected report, decides the grouping columns passed to
    ''' ExcelHelper, and exports the result as "&lt;report value&gt;.xls". Report31 groups by
    ''' GroupNo, Report32 only when groupdata=1, Report33 by the fields arranged in TBGroupFiled,
    ''' and Report34 by plan and outlay code.
    ''' </summary>
    Protected Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        Dim dtData As DataTable
        Dim tmpStr, tmpStr2 As String
        Dim ExcWord As String

        Select Case DDLRpt.SelectedValue
            Case "Report31-1"
                dtData = GetGBCTable()
                tmpStr = "GroupNo"
            Case "Report31-2"
                dtData = GetGBATable()
                tmpStr = "GroupNo"
            Case "Report32"
                dtData = GetNoExchNoDataTable()
                If bolGroupData Then
                    tmpStr = "GroupNo"
                Else
                    tmpStr = ""
                End If
            Case "Report33"
                dtData = GetReport33DT()
                ' Each grouping character becomes a database column name, joined with ", " in the
                ' order the user arranged them; "計用" yields " plnPlanCode ,  oulOutlayCode ".
                ' ExcWord starts as Nothing, which VB compares equal to "", so no separator comes
                ' before the first name. If no character matches, the grouping string stays
                ' Nothing.
                For i As Integer = 1 To TBGroupFiled.Value.Length
                    Dim tmpFld As String = Mid(TBGroupFiled.Value, i, 1)
                    Select Case tmpFld
                        Case "預"
                            If ExcWord <> "" Then ExcWord = ExcWord & ", "
                            ExcWord = ExcWord & "  acmBgtUnitNo "
                        Case "申"
                            If ExcWord <> "" Then ExcWord = ExcWord & ", "
                            ExcWord = ExcWord & " acmWorkUnitNo "
                        Case "計"
                            If ExcWord <> "" Then ExcWord = ExcWord & ", "
                            ExcWord = ExcWord & " plnPlanCode "
                        Case "門"
                            If ExcWord <> "" Then ExcWord = ExcWord & ", "
                            ExcWord = ExcWord & " acvAccKind "
                        Case "用"
                            If ExcWord <> "" Then ExcWord = ExcWord & ", "
                            ExcWord = ExcWord & " oulOutlayCode "
                        Case "承"
                            If ExcWord <> "" Then ExcWord = ExcWord & ", "
                            ExcWord = ExcWord & " acvBizCode "
                        Case "來"
                            If ExcWord <> "" Then ExcWord = ExcWord & ", "
                            ExcWord = ExcWord & " acvBgtSourceCode "
                    End Select
                Next
                tmpStr = ExcWord
                ' Only Report33 passes a second key, DataNo, which GetReport33DT fills on its
                ' rows.
                tmpStr2 = " DataNo "
            Case "Report34"
                dtData = GetReport34DT()
                tmpStr = "acvPlanCode, acvOutlayCode "
        End Select

        ' tmpStr2 is Nothing for every report except Report33.
        ExcelHelper.ShowExcelObj.ShowExcel(dtData, DDLRpt.SelectedValue & ".xls", tmpStr, True, tmpStr2, False, Nothing, 1, 0, "1", Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Thin wrapper over CheckBudget.GetVisaMoneyDT. It fixes the remaining options (IsGetNoExch
    ''' False, GetFlag 0, no transaction) and forwards the year, kind, outlay year, plan and outlay.
    ''' Callers read the "暫付數" and "實支數" columns of its first row.
    ''' </summary>
    Private Function GetVisaDT(ByVal parAcmYear As Int32,
                               ByVal parAccKind As String,
                               ByVal parOulYear As Int32,
                               ByVal parPlanCode As String,
                               ByVal parOulCode As String,
                               Optional ByVal parCn As SqlConnection = Nothing) As DataTable
        Dim AcmYear As Int32 = parAcmYear
        Dim OulYear As Int32 = parOulYear
        Dim AcvAccKind As String = parAccKind
        Dim PlanCode As String = parPlanCode
        Dim OulCode As String = parOulCode
        Dim IsGetNoExch As Boolean = False
        Dim GetFlag As Int32 = 0
        Dim Trans As SqlTransaction = Nothing

        Return DB.LSBAct.DAT.CheckBudget.GetVisaMoneyDT(AcmYear, Nothing, OulYear, Nothing, AcvAccKind, Nothing, Nothing, Nothing, PlanCode, OulCode, Nothing, IsGetNoExch, Nothing, parCn, Nothing, GetFlag, Trans, Nothing)
    End Function

    ''' <summary>
    ''' Appends to DDLPlan every plan referenced by visa entries charged to an earlier outlay year,
    ''' using the bare plan code as value and a "(以前年度)" name. It then inserts the fixed choices "A"
    ''' and "B" at indexes 1 and 2, just after the placeholder. Values without ":" are how the
    ''' report builders recognise these earlier-year entries.
    ''' </summary>
    Private Sub GetProviesPlan()
        Dim i As Integer
        Dim dt As DataTable
        Dim SelectField As String = " A.plnPlanCode as Code,A.plnPlanCode +' '+'(以前年度)'+A.plnPlanName as Name "
        ' GetFlag 2 makes the generated WHERE also accept rows whose child plan matches. No year
        ' or date is given, so the year condition comes from GetWorkCYear.
        Dim SQL As String = GetLastPlanCodeSQL(, , , , , , , , SelectField, , 2, , JoinCodeFlag:=":")
        Dim tmItem As ListItem
        Dim cn As SqlConnection = Nothing
        Dim trans As SqlTransaction = Nothing

        dt = ToolsFun.MsDbFun.GetDbTable(SQL, Nothing, cn, trans, -1)

        For i = 0 To dt.Rows.Count - 1
            ToolsFun.WebDDListFun.AddItem(DDLPlan.Items, dt.Rows(i).Item(0), dt.Rows(i).Item(1), -1)
        Next
        tmItem = New ListItem
        tmItem.Value = "A"         '自己加上近年的計畫選項
        tmItem.Text = "全部(本年度)"
        ' The choices are inserted after the loop, so the two "全部" entries sit above both the
        ' current-year and the earlier-year plans.
        DDLPlan.Items.Insert(1, tmItem)
        tmItem = New ListItem
        tmItem.Value = "B"          '自己加上以年度選項
        tmItem.Text = "全部(以前年度)"
        DDLPlan.Items.Insert(2, tmItem)
    End Sub

    ''' <summary>
    ''' Appends to DDLOul the earlier-year outlays referenced by visa entries, valued by bare outlay
    ''' code and named with "(以前年度)". They follow the current-year entries bound by LoadOulData.
    ''' </summary>
    Private Sub LoadPreviousOul()
        Dim i As Integer
        Dim dt As DataTable
        Dim SelectField As String = " A.oulOutlayCode as Code,A.oulOutlayCode +' '+'(以前年度)'+  A.oulOutlayName  As Name "
        ' LevelStr " = 1" goes to GetLastOulCodeSQL. That function appends it verbatim after
        ' A.oulLevel when atoi reads it as 0, and as ">= n" otherwise, both in the child join and
        ' in the WHERE.
        Dim SQL As String = GetLastOulCodeSQL(, , , , " = 1", , , , SelectField, , 2, , JoinCodeFlag:=":")
        Dim cn As SqlConnection = Nothing
        Dim trans As SqlTransaction = Nothing

        dt = ToolsFun.MsDbFun.GetDbTable(SQL, Nothing, cn, trans, -1)
        ' The "......" placeholder is added only when LoadOulData left the list with no items at
        ' all.
        If DDLOul.Items.Count = 0 Then
            ToolsFun.WebDDListFun.AddItem(DDLOul.Items, "", "......", -1)
        End If
        For i = 0 To dt.Rows.Count - 1
            ToolsFun.WebDDListFun.AddItem(DDLOul.Items, dt.Rows(i).Item(0), dt.Rows(i).Item(1), -1)
        Next

    End Sub

    ''' <summary>
    ''' Builds the text of a query for plan codes used by visa lines whose document year is later
    ''' than their outlay year. A visa line matches a codPlanCode row A of the same code version
    ''' (any version when its outlay year is 0) whose code is a prefix of the visa plan code (any
    ''' plan when that code is empty). Optional arguments add date, code, level, department, outlay
    ''' and free-text filters. GetFlag chooses leaf plans only (1), plans or their descendants (2),
    ''' or no child handling (0).
    ''' </summary>
    Public Shared Function GetLastPlanCodeSQL(Optional ByVal WorkYear As Int32 = 0,
                                              Optional ByVal DepCode As String = Nothing,
                                              Optional ByVal TeamKind As String = Nothing,
                                              Optional ByVal OutlayCode As String = Nothing,
                                              Optional ByVal LevelStr As String = Nothing,
                                              Optional ByVal DateStr As String = Nothing,
                                              Optional ByVal oulYear As Int32 = 0,
                                              Optional ByVal Code As String = Nothing,
                                              Optional ByVal SelectField As String = Nothing,
                                              Optional ByVal Filter As String = Nothing,
                                              Optional ByVal GetFlag As Int32 = 1,
                                              Optional ByVal FullNameFlag As Boolean = False,
                                              Optional ByVal JoinCodeFlag As String = ":") As String
        Dim sqlStr As String, sqlWhere As String
        ' A SelectField that does not start with "," replaces the whole column list. One that
        ' starts with "," is appended after the default Code and Name columns.
        If SelectField <> Nothing AndAlso
           Not SelectField.StartsWith(",") Then
            sqlStr = "SELECT " & SelectField
        Else
            ' With a join flag, the default Code column is the code version, then the flag, then
            ' the plan code, e.g. "v:P01" for ":". This matches the "version:code" values the
            ' dropdowns carry.
            If JoinCodeFlag <> "" Then
                sqlStr = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                sqlStr = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                sqlStr &= "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                sqlStr &= "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.plnPlanName as Name"
            End If

            If SelectField <> Nothing Then sqlStr &= SelectField
        End If
        sqlStr &= " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear JOIN codPlanCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvPlanCode='' or  W.acvPlanCode Like A.plnPlanCode+'%')"

        If GetFlag > 0 Then
            ' B is any plan of the same version whose code extends A's by at least one character
            ' ("_%"), i.e. a descendant. GetFlag 1 later keeps only A rows that have none.
            sqlStr &= " LEFT OUTER JOIN codPlanCode B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"

            ' Here the level test becomes part of the LEFT JOIN's ON clause, not a filter on the
            ' result. A numeric LevelStr such as "2" yields ">= 2"; anything atoi reads as 0 is
            ' appended verbatim.
            If LevelStr <> Nothing Then
                If ToolsFun.StrFun.atoi(LevelStr) <> 0 Then
                    sqlStr &= " AND A.plnLevel >=" & ToolsFun.StrFun.atoi(LevelStr) & " "
                Else
                    sqlStr &= " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag Then
            ' C is A's direct parent: one level up, with a code that is a proper prefix of A's. It
            ' supplies the "parent－child" full name.
            sqlStr &= " LEFT OUTER JOIN codPlanCode C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        End If
        sqlWhere = ""
        If JoinCodeFlag <> "" Then
            Dim tmpVal As Integer = 0
            If Code <> Nothing AndAlso
               Code.IndexOf(JoinCodeFlag) >= 0 Then
                tmpVal = ToolsFun.StrFun.atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso
                OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                tmpVal = ToolsFun.StrFun.atoi(OutlayCode)
            End If
            If tmpVal <> Nothing Then oulYear = tmpVal
        End If
        ' A WorkYear of 0 is resolved from DateStr by GetWorkCYear. The year condition is always
        ' written, so sqlWhere is never empty.
        If WorkYear = 0 Then WorkYear = ToolsFun.WebDateFun.GetWorkCYear(DateStr, 0)
        sqlWhere = " W.acmYear=" & WorkYear
        ' DateStr may be "start,end" or a single value used for both bounds; StrToDate gets 1 for
        ' the start bound and 31 for the end bound. A plan counts when it was created by the end
        ' bound and is either not stopped or stopped after the start bound.
        If DateStr <> Nothing Then
            Dim tmpSDate, tmpEdate As String
            If DateStr.IndexOf(",") >= 0 Then
                Dim tmpAryStr() As String = DateStr.Split(",")
                tmpSDate = ToolsFun.WebDateFun.StrToDate(tmpAryStr(0), 1)
                tmpEdate = ToolsFun.WebDateFun.StrToDate(tmpAryStr(1), 31)
            Else
                tmpSDate = ToolsFun.WebDateFun.StrToDate(DateStr, 1)
                tmpEdate = ToolsFun.WebDateFun.StrToDate(DateStr, 31)
            End If
            sqlWhere &= "  AND (ISNULL( A.plnCreateDate,'')<='" & tmpEdate & "' AND ( ISNULL(A.plnStopFlag,'')<>'Y' OR A.plnStopDate>'" & tmpSDate & "') "
        End If
        ' When the join flag is present only the part after it is matched, so "v:P01%" matches
        ' codes starting with "P01". The value goes into LIKE, so "%" and "_" in it act as
        ' wildcards.
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso
               Code <> Nothing AndAlso
               Code.IndexOf(JoinCodeFlag) >= 0 Then
                sqlWhere &= " AND A.plnPlanCode Like '" & Code.Split(JoinCodeFlag)(1) & "' "
            Else
                sqlWhere &= " AND A.plnPlanCode Like '" & Code & "' "
            End If
        End If
        If LevelStr <> Nothing Then
            If ToolsFun.StrFun.atoi(LevelStr) <> 0 Then
                sqlWhere &= " AND A.plnLevel >=" & ToolsFun.StrFun.atoi(LevelStr) & " "
            Else
                sqlWhere &= " AND A.plnLevel " & LevelStr & " "
            End If
        End If

        ' The department is the budget unit, or the work unit when the budget unit is empty.
        If DepCode <> Nothing Then
            sqlWhere &= " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & DepCode & "')"
        End If

        ' Visa lines with an empty outlay code pass every outlay filter.
        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso
               OutlayCode <> Nothing AndAlso
               OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                sqlWhere &= " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Split(JoinCodeFlag)(1) & "')"
            Else
                sqlWhere &= " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode & "')"
            End If
        End If
        ' Filter is appended as raw SQL after AND.
        If Filter <> Nothing Then sqlWhere &= " AND " & Filter

        If sqlWhere <> Nothing Then
            sqlStr &= " WHERE (" & sqlWhere & ")"
        Else
            sqlStr &= " WHERE 1=1 "
        End If
        ' GetFlag 2 appends the same conditions, with " A." rewritten to " B.", as an OR outside
        ' the WHERE parentheses. A row then also qualifies when a descendant plan meets them. Only
        ' references preceded by a space are rewritten.
        If GetFlag = 2 Then
            sqlStr &= " OR (" & sqlWhere.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            ' GetFlag 1 keeps plans without descendants. With full names it also keeps any plan
            ' that has a parent.
            If FullNameFlag Then
                sqlStr &= " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                sqlStr &= " AND B.plnPlanCode IS NULL"
            End If
        End If

        Return sqlStr
    End Function

    ''' <summary>
    ''' The outlay-code counterpart of GetLastPlanCodeSQL. It has the same structure over
    ''' codOutlayCode and matches the visa outlay code by prefix, with the same SelectField,
    ''' GetFlag, LevelStr and join-flag rules, and it orders the result by its first column.
    ''' </summary>
    Public Shared Function GetLastOulCodeSQL(Optional ByVal WorkYear As Int32 = 0,
                                             Optional ByVal DepCode As String = Nothing,
                                             Optional ByVal TeamKind As String = Nothing,
                                             Optional ByVal OutlayCode As String = Nothing,
                                             Optional ByVal LevelStr As String = Nothing,
                                             Optional ByVal DateStr As String = Nothing,
                                             Optional ByVal oulYear As Int32 = 0,
                                             Optional ByVal Code As String = Nothing,
                                             Optional ByVal SelectField As String = Nothing,
                                             Optional ByVal Filter As String = Nothing,
                                             Optional ByVal GetFlag As Int32 = 1,
                                             Optional ByVal FullNameFlag As Boolean = False,
                                             Optional ByVal JoinCodeFlag As String = ":") As String
        Dim sqlStr As String, sqlWhere As String

        If SelectField <> Nothing AndAlso
           Not SelectField.StartsWith(",") Then
            sqlStr = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                sqlStr = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                sqlStr = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                sqlStr &= "A.oulOutlayCode as Code,A.oulOutlayCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.oulOutlayCode IS NULL THEN A.oulOutlayName WHEN C.oulOutlayCode IS NOT NULL THEN C.oulOutlayName + '－' + A.oulOutlayName END As Name "
            Else
                sqlStr &= "A.oulOutlayCode as Code,A.oulOutlayCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.oulOutlayName as Name"
            End If
            If SelectField <> Nothing Then sqlStr &= SelectField
        End If
        ' Each visa line joins every outlay row of its version whose code is a prefix of the
        ' line's outlay code. One line can therefore match several outlay levels and several lines
        ' the same outlay; only the default column list adds DISTINCT.
        sqlStr &= " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear JOIN codOutlayCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvOutlayCode='' or  W.acvOutlayCode Like A.oulOutlayCode+'%')"

        If GetFlag > 0 Then
            sqlStr &= " LEFT OUTER JOIN codOutlayCode B ON A.codCodeVer=B.codCodeVer AND B.oulOutlayCode LIKE A.oulOutlayCode + '_%'"

            If LevelStr <> Nothing Then
                If ToolsFun.StrFun.atoi(LevelStr) <> 0 Then
                    sqlStr &= " AND A.oulLevel >=" & ToolsFun.StrFun.atoi(LevelStr) & " "
                Else
                    sqlStr &= " AND A.oulLevel " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag Then
            sqlStr &= " LEFT OUTER JOIN codOutlayCode C ON A.codCodeVer=C.codCodeVer AND A.oulOutlayCode LIKE C.oulOutlayCode + '_%' AND A.oulLevel = C.oulLevel + 1"
        End If
        sqlWhere = ""
        If JoinCodeFlag <> "" Then
            Dim tmpVal As Integer = 0
            If Code <> Nothing AndAlso
               Code.IndexOf(JoinCodeFlag) >= 0 Then
                tmpVal = ToolsFun.StrFun.atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso
                OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                tmpVal = ToolsFun.StrFun.atoi(OutlayCode)
            End If
            If tmpVal <> Nothing Then oulYear = tmpVal
        End If
        If WorkYear = 0 Then WorkYear = ToolsFun.WebDateFun.GetWorkCYear(DateStr, 0)
        sqlWhere = " W.acmYear=" & WorkYear
        If DateStr <> Nothing Then
            Dim tmpSDate, tmpEdate As String
            If DateStr.IndexOf(",") >= 0 Then
                Dim tmpAryStr() As String = DateStr.Split(",")
                tmpSDate = ToolsFun.WebDateFun.StrToDate(tmpAryStr(0), 1)
                tmpEdate = ToolsFun.WebDateFun.StrToDate(tmpAryStr(1), 31)
            Else
                tmpSDate = ToolsFun.WebDateFun.StrToDate(DateStr, 1)
                tmpEdate = ToolsFun.WebDateFun.StrToDate(DateStr, 31)
            End If

            ' The same created-by-end and not-stopped-before-start rule as for plans, on the
            ' outlay table's columns.
            sqlWhere &= "  AND (ISNULL( A.oulCreateDate,'')<='" & tmpEdate & "' AND ( ISNULL(A.oulStopFlag,'')<>'Y' OR A.joulStopDate>'" & tmpSDate & "') "
        End If
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso
               Code <> Nothing AndAlso
               Code.IndexOf(JoinCodeFlag) >= 0 Then
                sqlWhere &= " AND A.oulOutlayCode Like '" & Code.Split(JoinCodeFlag)(1) & "' "
            Else
                sqlWhere &= " AND A.oulOutlayCode Like '" & Code & "' "
            End If
        End If
        If LevelStr <> Nothing Then
            If ToolsFun.StrFun.atoi(LevelStr) <> 0 Then
                sqlWhere &= " AND A.oulLevel >=" & ToolsFun.StrFun.atoi(LevelStr) & " "
            Else
                sqlWhere &= " AND A.oulLevel " & LevelStr & " "
            End If
        End If
        If DepCode <> Nothing Then
            sqlWhere &= " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & DepCode & "')"
        End If

        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso
               OutlayCode <> Nothing AndAlso
               OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                sqlWhere &= " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Split(JoinCodeFlag)(1) & "')"
            Else
                sqlWhere &= " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode & "')"
            End If
        End If
        If Filter <> Nothing Then sqlWhere &= " AND " & Filter

        If sqlWhere <> Nothing Then
            sqlStr &= " WHERE (" & sqlWhere & ")"
        Else
            sqlStr &= " WHERE 1=1 "
        End If
        If GetFlag = 2 Then
            ' As for plans, the OR branch lets an outlay qualify through a descendant row B
            ' meeting the same conditions.
            sqlStr &= " OR (" & sqlWhere.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                sqlStr &= " AND (C.oulOutlayCode IS NOT NULL OR B.oulOutlayCode IS NULL)"
            Else
                sqlStr &= " AND B.oulOutlayCode IS NULL"
            End If
        End If
        ' Ordering by the first column sorts the list by Code.
        sqlStr &= " Order By 1 "
        Return sqlStr
    End Function

    ''' <summary>
    ''' Loads Report33 rows for every criterion on the form, then walks them in order. Each row gets
    ''' "全部" in the display columns of fields not chosen for grouping, a budget figure fetched once
    ''' per run of rows sharing the grouping key, a six-digit DataNo and the date range. Runs of
    ''' detail rows sharing one exchange number get a "傳票金額合計" row inserted when the number changes.
    ''' </summary>
    Private Function GetReport33DT() As DataTable
        Dim PlanCode As String, OulCode As String, BizName As String, PlanName As String
        Dim dt As DataTable
        ' A (全部(本年度)), B (全部(以前年度)) and the previous-year plans and outlays (bare codes) have no ':'.
        If Me.DDLPlan.SelectedValue.Contains(":") Then
            ' A "version:code" plan value supplies the year (before ":") and the plan code (after
            ' it); the code is passed as PlanName.
            PlanCode = Me.DDLPlan.SelectedValue.Split(":")(0)
            PlanName = Me.DDLPlan.SelectedValue.Split(":")(1)
        ElseIf Me.DDLPlan.SelectedValue = "A" Then
            ' "A" restricts to the working year. A bare earlier-year code goes in as PlanName with
            ' no year, and "B" or the placeholder sets neither.
            PlanCode = intDefYear
        ElseIf Me.DDLPlan.SelectedValue <> "B" Then
            PlanName = Me.DDLPlan.SelectedValue
        End If
        ' An outlay "version:code" overrides the year taken from the plan, and a selected business
        ' overrides it again. Val turns an unset year into 0.
        If Me.DDLOul.SelectedValue.Contains(":") Then
            PlanCode = Me.DDLOul.SelectedValue.Split(":")(0)
            OulCode = Me.DDLOul.SelectedValue.Split(":")(1)
        Else
            OulCode = Me.DDLOul.SelectedValue
        End If
        If Me.DDLBizName.SelectedValue <> "" Then
            PlanCode = Me.DDLBizName.SelectedValue.Split(":")(0)
            BizName = Me.DDLBizName.SelectedValue.Split(":")(1)
        End If
        dt = ReportClass.GetReport33DT(TBSDate.Text, TBEDate.Text, intDefYear,
                                                     DDLBgtDep.SelectedValue,
                                                     DDLWorkDep.SelectedValue,
                                                     Val(PlanCode), OulCode, PlanName,
                                                     TBAcmWordNum.Text, TBUserName.Text, TBPayName.Text, BizName, DDLAccKind.SelectedValue,
                                                     TBMemo.Text, DDLBgtSource.SelectedValue, DDLAcvExchNoStatus.SelectedValue,
                                                     TBAcvExchNo.Text, TBGroupFiled.Value, "1")

        With dt
            ' GroupNo, DataNo and DataDate are filled by the walk below; acvExchMoney and
            ' BudgetVal carry the run totals and the budget figure.
            .Columns.Add("GroupNo")
            .Columns.Add("DataNo")
            .Columns.Add("DataDate")
            .Columns.Add("acvExchMoney") '結案金額
            .Columns.Add("BudgetVal") '預算數

            Dim i As Int32
            Dim old_acvExchNo As String
            Dim oldAcpNo As Int32
            Dim sumDr As DataRow
            ' is_manu becomes True after any row whose OrderFlag is not 0. The next OrderFlag-0
            ' row then restarts the exchange-number run instead of counting as a break.
            Dim is_manu As Boolean = False

            Dim sum_data1 As Double
            Dim sum_data2 As Double
            Dim sum_data3 As Double
            Dim sum_data4 As Double

            old_acvExchNo = ""
            sum_data1 = 0   '暫付數
            sum_data2 = 0   '結案數
            sum_data3 = 0   '調整數(已送審核數)
            sum_data4 = 0   '調整數(未送審核數)

            ' An empty result is returned with the added columns but no rows.
            If .Rows.Count > 0 Then

                Dim bolBdkBan As Boolean = False, bolBdkDat As Boolean = False, bolBdkDep As Boolean = False
                Dim bolBdkPln As Boolean = False, bolBdkOul As Boolean = False, bolBizCode As Boolean = False
                Dim bolBdkSrc As Boolean = False
                Dim sumCol As String
                Dim tmpBdkBan As Double, tmpBdkDep As String

                ' 合途化除外判斷開始-- 2013-4/8

                For i = 1 To Me.TBGroupFiled.Value.Length
                    Dim tmpFld As String = Mid(Me.TBGroupFiled.Value, i, 1)
                    Select Case tmpFld
                        Case "預" : bolBdkBan = True
                        Case "申" : bolBdkDep = True
                        Case "計" : bolBdkPln = True
                        Case "門" : bolBdkDat = True
                        Case "用" : bolBdkOul = True
                        Case "承" : bolBizCode = True
                        Case "來" : bolBdkSrc = True
                    End Select
                Next

                ' 合途化除外判斷結束-- 2013-4/8
                tmpBdkBan = 0
                ' sumCol holds the grouping key of the last budget lookup and tmpBdkBan its
                ' result. tmpBdkDep is rebuilt from "" for every row.
                sumCol = "" : tmpBdkDep = ""
                i = -1 : oldAcpNo = 0
                Do
                    i = i + 1
                    ' For each of the seven fields, an ungrouped field puts "全部" in its display
                    ' column, and a grouped one adds its code to the row key with "─". With "計用",
                    ' a row gets the key "planCode─outlayCode" and "全部" in BgtDepName,
                    ' WorkDepName, accKindName, BizName and orgName.
                    If bolBdkBan = False Then
                        .Rows(i).Item("BgtDepName") = "全部"
                    Else
                        If tmpBdkDep <> "" Then tmpBdkDep += "─"
                        tmpBdkDep = tmpBdkDep & .Rows(i).Item("acmBgtUnitNo")
                    End If
                    If bolBdkDep = False Then
                        .Rows(i).Item("WorkDepName") = "全部"
                    Else
                        If tmpBdkDep <> "" Then tmpBdkDep += "─"
                        tmpBdkDep = tmpBdkDep & .Rows(i).Item("acmWorkUnitNo")
                    End If
                    If bolBdkPln = False Then
                        .Rows(i).Item("plnPlanName") = "全部"
                    Else
                        If tmpBdkDep <> "" Then tmpBdkDep += "─"
                        tmpBdkDep = tmpBdkDep & .Rows(i).Item("plnPlanCode")
                    End If
                    If bolBdkDat = False Then
                        .Rows(i).Item("accKindName") = "全部"
                    Else
                        If tmpBdkDep <> "" Then tmpBdkDep += "─"
                        tmpBdkDep = tmpBdkDep & .Rows(i).Item("acvAccKind")
                    End If
                    If bolBdkOul = False Then
                        .Rows(i).Item("oulOutlayName") = "全部"
                    Else
                        If tmpBdkDep <> "" Then tmpBdkDep += "─"
                        tmpBdkDep = tmpBdkDep & .Rows(i).Item("oulOutlayCode")
                    End If
                    If bolBizCode = False Then
                        .Rows(i).Item("BizName") = "全部"
                    Else
                        If tmpBdkDep <> "" Then tmpBdkDep += "─"
                        tmpBdkDep = tmpBdkDep & .Rows(i).Item("acvBizCode")
                    End If
                    If bolBdkSrc = False Then
                        .Rows(i).Item("orgName") = "全部"
                    Else
                        If tmpBdkDep <> "" Then tmpBdkDep += "─"
                        tmpBdkDep = tmpBdkDep & .Rows(i).Item("acvBgtSourceCode")
                    End If
                    ' GetBudgetVal runs only when the key differs from the previous lookup's, so
                    ' adjacent rows with the same key share one call. An outlay year of 0 is
                    ' replaced by the working year. If no field is grouped, the key stays "",
                    ' equals the initial sumCol, and BudgetVal stays 0 on every row.
                    If sumCol <> tmpBdkDep Then
                        tmpBdkBan = DB.LSBAct.DAT.ReportFun.GetBudgetVal(TBEDate.Text, Nothing, -1, -1,
                                                                intDefYear, Nothing,
                                                                IIf(Val(.Rows(i)("acvOutlayYear") & "") = 0, intDefYear, Val(.Rows(i)("acvOutlayYear") & "")),
                                                                .Rows(i)("acvBgtSourceCode") & "",
                                                                .Rows(i)("acvAccKind") & "", .Rows(i)("acmBgtUnitNo") & "", .Rows(i)("acmWorkUnitNo") & "",
                                                                .Rows(i)("acvBizCode") & "", .Rows(i)("plnPlanCode") & "", .Rows(i)("oulOutlayCode") & "",
                                                                Nothing, 0, 0, 0, 0)

                        sumCol = tmpBdkDep
                    End If
                    .Rows(i).Item("BudgetVal") = tmpBdkBan
                    tmpBdkDep = ""

                    ' Val drops leading zeros, so "03" prints as 3; both dates need two "/"
                    ' separators.
                    .Rows(i).Item("DataDate") = "中華民國" & Val(Me.TBSDate.Text.Split("/")(0)) & "年" & Val(Me.TBSDate.Text.Split("/")(1)) & "月" & Val(Me.TBSDate.Text.Split("/")(2)) & "日 至 " & Val(Me.TBEDate.Text.Split("/")(0)) & "年" & Val(Me.TBEDate.Text.Split("/")(1)) & "月" & Val(Me.TBEDate.Text.Split("/")(2)) & "日"
                    ' OrderFlag-0 rows are detail lines grouped into runs by acvExchNo. VB's
                    ' numeric conversion makes the string "0" equal to 0.
                    If .Rows(i).Item("OrderFlag") & "" = 0 Then
                        ' The first row, and the first detail row after a closing row, start a run
                        ' without triggering a total.
                        If i = 0 OrElse is_manu Then
                            old_acvExchNo = .Rows(i).Item("acvExchNo") & ""
                            is_manu = False
                        End If

                        ' Exchange-number change. A total row is inserted only when the closing
                        ' run had at least two detail rows. Numbers X, X, Y insert a "傳票金額合計"
                        ' above the Y row holding the two X rows' sums, while a lone X row gets
                        ' none. The total takes the current DataNo and pushes the Y row to the
                        ' next one.
                        If .Rows(i).Item("acvExchNo") & "" <> old_acvExchNo Then
                            If oldAcpNo > 1 Then
                                sumDr = .NewRow()
                                sumDr.Item("DataNo") = Format(i, "00000#")
                                '以下防止除年度與金額資料為另外維置
                                sumDr.Item("acvOutlayYear") = .Rows(i - 1).Item("acvOutlayYear")
                                sumDr.Item("acmBgtUnitNo") = .Rows(i - 1).Item("acmBgtUnitNo")
                                sumDr.Item("acmWorkUnitNo") = .Rows(i - 1).Item("acmWorkUnitNo")
                                sumDr.Item("plnPlanCode") = .Rows(i - 1).Item("plnPlanCode")
                                sumDr.Item("oulOutlayCode") = .Rows(i - 1).Item("oulOutlayCode")
                                sumDr.Item("acvAccKind") = .Rows(i - 1).Item("acvAccKind")
                                sumDr.Item("acvBizCode") = .Rows(i - 1).Item("acvBizCode")
                                sumDr.Item("acvBgtSourceCode") = .Rows(i - 1).Item("acvBgtSourceCode")
                                '以上防止覆蓋除年度與金額資料
                                sumDr.Item("acpMemo") = "傳票金額合計"
                                ' The total shows tmpBdkBan, the budget last fetched, which is the
                                ' figure for the current row's key.
                                sumDr.Item("BudgetVal") = tmpBdkBan
                                sumDr.Item("TempPay") = sum_data1
                                sumDr.Item("acvExchMoney") = sum_data2
                                sumDr.Item("acvAdjustMoneyPV1") = sum_data3
                                sumDr.Item("acvAdjustMoneyPV") = sum_data4
                                sumDr.Item("OrderFlag") = 0
                                ' Names on the total follow the same rule as detail rows: "全部" for
                                ' ungrouped fields, otherwise the previous detail row's name.
                                If bolBdkBan = False Then
                                    sumDr.Item("BgtDepName") = "全部"
                                Else
                                    sumDr.Item("BgtDepName") = .Rows(i - 1).Item("BgtDepName")
                                End If
                                If bolBdkDep = False Then
                                    sumDr.Item("WorkDepName") = "全部"
                                Else
                                    sumDr.Item("WorkDepName") = .Rows(i - 1).Item("WorkDepName")
                                End If

                                If bolBdkPln = False Then
                                    sumDr.Item("plnPlanName") = "全部"
                                Else
                                    sumDr.Item("plnPlanName") = .Rows(i - 1).Item("plnPlanName")
                                End If
                                If bolBdkDat = False Then
                                    sumDr.Item("accKindName") = "全部"
                                Else
                                    sumDr.Item("accKindName") = .Rows(i - 1).Item("accKindName")
                                End If
                                If bolBdkOul = False Then
                                    sumDr.Item("oulOutlayName") = "全部"
                                Else
                                    sumDr.Item("oulOutlayName") = .Rows(i - 1).Item("oulOutlayName")
                                End If
                                If bolBizCode = False Then
                                    sumDr.Item("BizName") = "全部"
                                Else
                                    sumDr.Item("BizName") = .Rows(i - 1).Item("BizName")
                                End If
                                If bolBdkSrc = False Then
                                    sumDr.Item("orgName") = "全部"
                                Else
                                    sumDr.Item("orgName") = .Rows(i - 1).Item("orgName")
                                End If
                                sumDr.Item("DataDate") = "中華民國" & Val(Me.TBSDate.Text.Split("/")(0)) & "年" & Val(Me.TBSDate.Text.Split("/")(1)) & "月" & Val(Me.TBSDate.Text.Split("/")(2)) & "日 至 " & Val(Me.TBEDate.Text.Split("/")(0)) & "年" & Val(Me.TBEDate.Text.Split("/")(1)) & "月" & Val(Me.TBEDate.Text.Split("/")(2)) & "日"

                                ' InsertAt places the total above the current row, and i += 1
                                ' moves back onto that row.
                                .Rows.InsertAt(sumDr, i)
                                i += 1
                            End If
                            ' The new run starts from the current row's amounts; RealPay feeds the
                            ' acvExchMoney total.
                            sum_data1 = 0
                            sum_data2 = 0
                            sum_data3 = 0
                            sum_data4 = 0
                            old_acvExchNo = .Rows(i).Item("acvExchNo") & ""
                            sum_data1 += Val(.Rows(i)("TempPay") & "")
                            sum_data2 += Val(.Rows(i)("RealPay") & "")
                            sum_data3 += Val(.Rows(i)("acvAdjustMoneyPV1") & "")
                            sum_data4 += Val(.Rows(i)("acvAdjustMoneyPV") & "")
                            oldAcpNo = 1
                            ' DataNo is the row position formatted "00000#", six digits, so 7
                            ' becomes "000007".
                            .Rows(i).Item("DataNo") = Format(i, "00000#")
                        Else
                            sum_data1 += Val(.Rows(i)("TempPay") & "")
                            sum_data2 += Val(.Rows(i)("RealPay") & "")
                            sum_data3 += Val(.Rows(i)("acvAdjustMoneyPV1") & "")
                            sum_data4 += Val(.Rows(i)("acvAdjustMoneyPV") & "")
                            .Rows(i).Item("DataNo") = Format(i, "00000#")
                            oldAcpNo += 1
                        End If
                    Else
                        ' OrderFlag 2 closes a pending run of two or more rows with the same kind
                        ' of total row. Every non-zero OrderFlag then resets the sums and sets
                        ' is_manu.
                        If .Rows(i).Item("OrderFlag") & "" = 2 AndAlso i > 0 Then '資料結案
                            If oldAcpNo > 1 Then

                                sumDr = .NewRow()
                                sumDr.Item("DataNo") = Format(i, "00000#")
                                '以下防止除年度與金額資料為另外維置
                                sumDr.Item("acvOutlayYear") = .Rows(i - 1).Item("acvOutlayYear")
                                sumDr.Item("acmBgtUnitNo") = .Rows(i - 1).Item("acmBgtUnitNo")
                                sumDr.Item("acmWorkUnitNo") = .Rows(i - 1).Item("acmWorkUnitNo")
                                sumDr.Item("plnPlanCode") = .Rows(i - 1).Item("plnPlanCode")
                                sumDr.Item("oulOutlayCode") = .Rows(i - 1).Item("oulOutlayCode")
                                sumDr.Item("acvAccKind") = .Rows(i - 1).Item("acvAccKind")
                                sumDr.Item("acvBizCode") = .Rows(i - 1).Item("acvBizCode")
                                sumDr.Item("acvBgtSourceCode") = .Rows(i - 1).Item("acvBgtSourceCode")
                                '以上防止覆蓋除年度與金額資料
                                sumDr.Item("acpMemo") = "傳票金額合計"
                                sumDr.Item("BudgetVal") = tmpBdkBan
                                sumDr.Item("TempPay") = sum_data1
                                sumDr.Item("acvExchMoney") = sum_data2
                                sumDr.Item("acvAdjustMoneyPV1") = sum_data3
                                sumDr.Item("acvAdjustMoneyPV") = sum_data4
                                sumDr.Item("OrderFlag") = 0
                                If bolBdkBan = False Then
                                    sumDr.Item("BgtDepName") = "全部"
                                Else
                                    sumDr.Item("BgtDepName") = .Rows(i - 1).Item("BgtDepName")
                                End If
                                If bolBdkDep = False Then
                                    sumDr.Item("WorkDepName") = "全部"
                                Else
                                    sumDr.Item("WorkDepName") = .Rows(i - 1).Item("WorkDepName")
                                End If

                                If bolBdkPln = False Then
                                    sumDr.Item("plnPlanName") = "全部"
                                Else
                                    sumDr.Item("plnPlanName") = .Rows(i - 1).Item("plnPlanName")
                                End If
                                If bolBdkDat = False Then
                                    sumDr.Item("accKindName") = "全部"
                                Else
                                    sumDr.Item("accKindName") = .Rows(i - 1).Item("accKindName")
                                End If
                                If bolBdkOul = False Then
                                    sumDr.Item("oulOutlayName") = "全部"
                                Else
                                    sumDr.Item("oulOutlayName") = .Rows(i - 1).Item("oulOutlayName")
                                End If
                                If bolBizCode = False Then
                                    sumDr.Item("BizName") = "全部"
                                Else
                                    sumDr.Item("BizName") = .Rows(i - 1).Item("BizName")
                                End If
                                If bolBdkSrc = False Then
                                    sumDr.Item("orgName") = "全部"
                                Else
                                    sumDr.Item("orgName") = .Rows(i - 1).Item("orgName")
                                End If
                                sumDr.Item("DataDate") = "中華民國" & Val(Me.TBSDate.Text.Split("/")(0)) & "年" & Val(Me.TBSDate.Text.Split("/")(1)) & "月" & Val(Me.TBSDate.Text.Split("/")(2)) & "日 至 " & Val(Me.TBEDate.Text.Split("/")(0)) & "年" & Val(Me.TBEDate.Text.Split("/")(1)) & "月" & Val(Me.TBEDate.Text.Split("/")(2)) & "日"

                                .Rows.InsertAt(sumDr, i)
                                i += 1
                            Else
                                .Rows(i).Item("DataNo") = Format(i, "00000#")
                            End If
                        End If
                        sum_data1 = 0
                        sum_data2 = 0
                        sum_data3 = 0
                        sum_data4 = 0
                        old_acvExchNo = .Rows(i).Item("acvExchNo") & ""
                        .Rows(i).Item("DataNo") = Format(i, "00000#")
                        ' oldAcpNo 0 means no run is open; the next detail row starts one with
                        ' count 1.
                        oldAcpNo = 0
                        is_manu = True

                    End If

                Loop Until i = .Rows.Count - 1
            End If
        End With
        Return dt
    End Function

    ''' <summary>
    ''' Turns the plan, outlay and business selections into a year, plan and outlay filter plus a
    ''' current/previous-year flag. It loads Report34 rows with all form criteria and the amount
    ''' range, then fills each row's date range and a three-line plan name. The name is built from
    ''' the plans whose codes are prefixes of the row's plan code. One connection serves the main
    ''' query and every per-row plan lookup and is closed after the loop.
    ''' </summary>
    Private Function GetReport34DT() As DataTable
        Dim workPlanCode As String, OulCode As String, BizName As String, PlanName As String

        Dim resultDa As DataTable

        Dim RptFlag As String
        ' "A" sends flag "0" with the working year, and "B" sends "1" with no plan. A bare
        ' earlier-year code sends "1" as PlanName. "version:code" sends the year and code and
        ' leaves the flag to the outlay check below.
        If Me.DDLPlan.SelectedValue <> "" Then
            If Me.DDLPlan.SelectedValue = "A" Then
                RptFlag = "0" : PlanName = "" : workPlanCode = intDefYear
            ElseIf Me.DDLPlan.SelectedValue = "B" Then
                RptFlag = "1" : PlanName = ""
            ElseIf Me.DDLPlan.SelectedValue.IndexOf(":") < 0 Then
                RptFlag = "1" : PlanName = Me.DDLPlan.SelectedValue
            Else
                workPlanCode = Me.DDLPlan.SelectedValue.Split(":")(0)
                PlanName = Me.DDLPlan.SelectedValue.Split(":")(1)
            End If
        End If
        ' As in GetNoExchNoDataTable, the outlay's flag overrides the plan's.
        If Me.DDLOul.SelectedValue <> "" Then
            If Me.DDLOul.SelectedValue.IndexOf(":") > 0 Then
                RptFlag = "0" : OulCode = Me.DDLOul.SelectedValue.Split(":")(1)
            Else
                RptFlag = "1" : OulCode = Me.DDLOul.SelectedValue
            End If
        End If
        ' A business selection overrides the year taken from the plan.
        If Me.DDLBizName.SelectedValue <> "" Then
            workPlanCode = Me.DDLBizName.SelectedValue.Split(":")(0)
            BizName = Me.DDLBizName.SelectedValue.Split(":")(1)
        End If

        Dim Report34Conn As SqlConnection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)

        ' Commas are stripped before Val, so "1,200" gives 1200 and an empty box gives 0.
        resultDa = ReportClass.GetReport34DT(TBSDate.Text, TBEDate.Text, intDefYear,
                                                            DDLBgtDep.SelectedValue,
                                                            DDLWorkDep.SelectedValue,
                                                            Val(workPlanCode), OulCode, PlanName,
                                                            TBAcmWordNum.Text, TBUserName.Text, TBPayName.Text,
                                                            BizName, DDLAccKind.SelectedValue,
                                                            TBMemo.Text, DDLBgtSource.SelectedValue,
                                                            DDLAcvExchNoStatus.SelectedValue, TBAcvExchNo.Text,
                                                            DDLMoneyKind.SelectedValue, IIf(CBShowDataType.Checked, True, False),
                                                            Val(Replace(TBBMoney.Text, ",", "")), Val(Replace(TBEMoney.Text, ",", "")),
                                                            Report34Conn, RptFlag)

        Dim DateStr As String, tmpDt As DataTable
        Dim tmpWord As String, tmpW1 As String, tmpW2 As String, tmpW3 As String

        With resultDa

            .Columns.Add("GroupNo")
            .Columns.Add("DataNo")
            .Columns.Add("DataDate")

            ' Unlike in Report33, the date parts keep their zero padding because they do not pass
            ' through Val.
            DateStr = "中華民國" & TBSDate.Text.Split("/")(0) & "年" &
                      TBSDate.Text.Split("/")(1) & "月" &
                      TBSDate.Text.Split("/")(2) & "日至" &
                      TBEDate.Text.Split("/")(0) & "年" &
                      TBEDate.Text.Split("/")(1) & "月" &
                      TBEDate.Text.Split("/")(2) & "日止"
            ' Every row, including those without a plan code, gets the same date range.
            For Dataindex As Integer = 0 To .Rows.Count - 1
                .Rows(Dataindex).Item("DataDate") = DateStr
                tmpWord = ""
                tmpW1 = ""
                tmpW2 = ""
                tmpW3 = ""

                If .Rows(Dataindex).Item("acvPlanCode") & "" <> "" Then

                    ' For the row's outlay year, fetches every plan whose code is a prefix of the
                    ' row's plan code, i.e. the row's own plan and its ancestors, over the shared
                    ' connection.
                    tmpDt = DB.BasicData.DAT.BasicDataDT.GetPlanDT("",
                                                                   Val(.Rows(Dataindex).Item("acvOutlayYear") & ""), Nothing, Nothing, "2", Nothing, Nothing, False,
                                        " And '" & .Rows(Dataindex).Item("acvPlanCode") & "' Like A.plnPlanCode + '%' ", Nothing,
                                        Report34Conn, "codPlanCode")

                    ' An outlay year earlier than the document year is marked in parentheses
                    ' before the first plan name.
                    If Val(.Rows(Dataindex).Item("acvOutlayYear") & "") < Val(.Rows(Dataindex).Item("acmYear") & "") Then
                        tmpWord = tmpWord & "(" & Val(.Rows(Dataindex).Item("acvOutlayYear") & "") & ")"
                    End If

                    ' The first plan row extends tmpWord, and the second gives tmpW1 its name. The
                    ' third and fourth give tmpW2 and tmpW3 as the last two code characters plus
                    ' the name, so code "ABCD12" gives "12 name". Further rows are ignored, and
                    ' the result depends on the order GetPlanDT returns.
                    For i As Int32 = 0 To tmpDt.Rows.Count - 1

                        Select Case i
                            Case 0
                                tmpWord = tmpWord & tmpDt.Rows(i).Item("plnPlanName")
                            Case 1
                                tmpW1 = tmpDt.Rows(i).Item("plnPlanName")
                            Case 2
                                tmpW2 = Right(tmpDt.Rows(i).Item("plnPlanCode"), 2) & " " & tmpDt.Rows(i).Item("plnPlanName")
                            Case 3
                                tmpW3 = Right(tmpDt.Rows(i).Item("plnPlanCode"), 2) & " " & tmpDt.Rows(i).Item("plnPlanName")
                            Case Else

                        End Select
                    Next
                End If
                ' The column always gets two line breaks, so a row without a plan code shows only
                ' empty lines.
                .Rows(Dataindex).Item("計畫名稱") = tmpW1 & Chr(13) & Chr(10) &
                                            tmpW2 & Chr(13) & Chr(10) &
                                            tmpW3
            Next
            ' Closes the connection shared by the main query and the per-row plan lookups.
            ToolsFun.MsDbFun.CloseConn(Report34Conn)

        End With

        Return resultDa

    End Function

    ''' <summary>
    ''' A Report34 builder without the amount range or year flag. It inserts totals while walking
    ''' the rows: a "小計" per plan within a work unit and a "總計" per work unit. Groups are numbered
    ''' with "000" and rows with "00000".
    ''' </summary>
    Private Function GetReport34DTV1() As DataTable
        Dim workPlanCode As String, OulCode As String, BizName As String, PlanName As String
        Dim dt As DataTable
        ' Each selected value is split on ":" and index 1 is read. A value without ":", such as
        ' "A", "B" or an earlier-year code, therefore raises an IndexOutOfRangeException.
        If Me.DDLPlan.SelectedValue <> "" Then
            workPlanCode = Me.DDLPlan.SelectedValue.Split(":")(0)
            PlanName = Me.DDLPlan.SelectedValue.Split(":")(1)
        End If
        If Me.DDLOul.SelectedValue <> "" Then
            workPlanCode = Me.DDLOul.SelectedValue.Split(":")(0)
            OulCode = Me.DDLOul.SelectedValue.Split(":")(1)
        End If
        If Me.DDLBizName.SelectedValue <> "" Then
            workPlanCode = Me.DDLBizName.SelectedValue.Split(":")(0)
            BizName = Me.DDLBizName.SelectedValue.Split(":")(1)
        End If
        Dim Report34Conn As SqlConnection = Nothing
        dt = ReportClass.GetReport34DT(TBSDate.Text, TBEDate.Text, intDefYear,
                                                     DDLBgtDep.SelectedValue,
                                                     DDLWorkDep.SelectedValue,
                                                     Val(workPlanCode), OulCode, PlanName,
                                                     TBAcmWordNum.Text, TBUserName.Text, TBPayName.Text,
                                                     BizName, DDLAccKind.SelectedValue,
                                                     TBMemo.Text, DDLBgtSource.SelectedValue,
                                                     DDLAcvExchNoStatus.SelectedValue, TBAcvExchNo.Text,
                                                     DDLMoneyKind.SelectedValue, IIf(CBShowDataType.Checked, True, False),
                                                     0, 0, Report34Conn, Nothing)

        Dim j As Int32, n As Int32, GroupNo As Int32
        Dim a1PlanCode As String, a2PlanCode As String
        ' sum1 to sum4 total the current plan's 簽證數, 實付數, 暫付數 and 簽證餘額; g1 to g4 total the same
        ' for the current work unit.
        Dim sum1 As Double, sum2 As Double, sum3 As Double, sum4 As Double
        Dim g1 As Double, g2 As Double, g3 As Double, g4 As Double
        With dt
            .Columns.Add("GroupNo")
            .Columns.Add("DataNo")
            .Columns.Add("DataDate")

            a1PlanCode = "" : a2PlanCode = ""
            sum1 = 0 : sum2 = 0 : sum3 = 0 : sum4 = 0
            g1 = 0 : g2 = 0 : g3 = 0 : g4 = 0
            n = 0 : GroupNo = 0

            Dim DateStr As String = "中華民國" & TBSDate.Text.Split("/")(0) & "年" &
                                    TBSDate.Text.Split("/")(1) & "月" &
                                    TBSDate.Text.Split("/")(2) & "日至" &
                                    TBEDate.Text.Split("/")(0) & "年" &
                                    TBEDate.Text.Split("/")(1) & "月" &
                                    TBEDate.Text.Split("/")(2) & "日止"
            For j = 0 To .Rows.Count - 1
                ' 單位不一樣時
                If .Rows(j).Item("acmWorkUnitNo") & "" <> a1PlanCode Then
                    If j = 0 Then
                        a1PlanCode = .Rows(j).Item("acmWorkUnitNo") & ""
                        a2PlanCode = .Rows(j).Item("acvPlanCode") & ""
                    End If

                    If j > 0 Then
                        n = n + 1
                        Dim ddr1 As DataRow = .NewRow()
                        ' Format "000" pads to three digits, so 4 becomes "004". n counts every
                        ' row written, inserted ones included, so DataNo runs continuously.
                        ddr1("GroupNo") = Format(GroupNo, "000")
                        ddr1("DataNo") = Format(n, "00000")
                        ddr1("DataDate") = DateStr
                        ddr1("摘要") = "小計"
                        ddr1("簽證數") = sum1
                        ddr1("實付數") = sum2
                        ddr1("暫付數") = sum3
                        ddr1("簽證餘額") = sum4
                        .Rows.InsertAt(ddr1, j)
                        j += 1
                        a1PlanCode = .Rows(j).Item("acmWorkUnitNo") & ""
                        a2PlanCode = .Rows(j).Item("acvPlanCode") & ""
                        sum1 = 0
                        sum2 = 0
                        sum3 = 0
                        sum4 = 0
                        n += 1
                        Dim ddr0 As DataRow = .NewRow()
                        ddr0("GroupNo") = Format(GroupNo, "000")
                        ddr0("DataNo") = Format(n, "00000")
                        ddr0("DataDate") = DateStr
                        ddr0("摘要") = "總計"
                        ddr0("簽證數") = g1
                        ddr0("實付數") = g2
                        ddr0("暫付數") = g3
                        ddr0("簽證餘額") = g4
                        .Rows.InsertAt(ddr0, j)
                        j += 1
                        g1 = 0
                        g2 = 0
                        g3 = 0
                        g4 = 0
                    End If
                    GroupNo += 1
                    n += 1
                    g1 += Val(.Rows(j)("簽證數") & "")
                    g2 += Val(.Rows(j)("實付數") & "")
                    g3 += Val(.Rows(j)("暫付數") & "")
                    g4 += Val(.Rows(j)("簽證餘額") & "")
                    sum1 += Val(.Rows(j)("簽證數") & "")
                    sum2 += Val(.Rows(j)("實付數") & "")
                    sum3 += Val(.Rows(j)("暫付數") & "")
                    sum4 += Val(.Rows(j)("簽證餘額") & "")
                    .Rows(j)("GroupNo") = Format(GroupNo, "000")
                    .Rows(j)("DataNo") = Format(n, "00000")
                    .Rows(j)("DataDate") = DateStr
                    ' At the last row, the closing 小計 and 總計 for the final unit are inserted, and
                    ' the sums reset.
                    If j = .Rows.Count - 1 Then
                        n += 1
                        Dim ddr1 As DataRow = .NewRow()
                        ddr1("GroupNo") = Format(GroupNo, "000")
                        ddr1("DataNo") = Format(n, "00000")
                        ddr1("DataDate") = DateStr
                        ddr1("摘要") = "小計"
                        ddr1("簽證數") = sum1
                        ddr1("實付數") = sum2
                        ddr1("暫付數") = sum3
                        ddr1("簽證餘額") = sum4
                        .Rows.InsertAt(ddr1, j)
                        j += 1
                        a1PlanCode = .Rows(j).Item("acmWorkUnitNo") & ""
                        sum1 = 0
                        sum2 = 0
                        sum3 = 0
                        sum4 = 0
                        n += 1
                        Dim ddr0 As DataRow = .NewRow()
                        ddr0("GroupNo") = Format(GroupNo, "000")
                        ddr0("DataNo") = Format(n, "00000")
                        ddr0("摘要") = "總計"
                        ddr0("簽證數") = g1
                        ddr0("實付數") = g2
                        ddr0("暫付數") = g3
                        ddr0("簽證餘額") = g4
                        .Rows.InsertAt(ddr0, j)
                        j += 1
                        g1 = 0
                        g2 = 0
                        g3 = 0
                        g4 = 0
                    End If
                Else
                    ' 計畫不一樣時
                    If .Rows(j).Item("acvPlanCode") & "" <> a2PlanCode Then
                        ' 計畫小計
                        n += 1
                        Dim ddr1 As DataRow = .NewRow()
                        ddr1("GroupNo") = Format(GroupNo, "000")
                        ddr1("DataNo") = Format(n, "00000")
                        ddr1("DataDate") = DateStr
                        ddr1("摘要") = "小計"
                        ddr1("簽證數") = sum1
                        ddr1("實付數") = sum2
                        ddr1("暫付數") = sum3
                        ddr1("簽證餘額") = sum4
                        .Rows.InsertAt(ddr1, j)
                        j += 1
                        a2PlanCode = .Rows(j).Item("acvPlanCode") & ""
                        sum1 = 0
                        sum2 = 0
                        sum3 = 0
                        sum4 = 0
                    End If
                    n += 1
                    .Rows(j)("GroupNo") = Format(GroupNo, "000")
                    .Rows(j)("DataNo") = Format(n, "00000")
                    .Rows(j)("DataDate") = DateStr
                    sum1 += Val(.Rows(j)("簽證數") & "")
                    sum2 += Val(.Rows(j)("實付數") & "")
                    sum3 += Val(.Rows(j)("暫付數") & "")
                    sum4 += Val(.Rows(j)("簽證餘額") & "")
                    g1 += Val(.Rows(j)("簽證數") & "")
                    g2 += Val(.Rows(j)("實付數") & "")
                    g3 += Val(.Rows(j)("暫付數") & "")
                    g4 += Val(.Rows(j)("簽證餘額") & "")

                    ' The final row of the table closes both the plan subtotal and the unit total,
                    ' as at a unit change.
                    If j = .Rows.Count - 1 Then
                        n += 1
                        Dim ddr1 As DataRow = .NewRow()
                        ddr1("GroupNo") = Format(GroupNo, "000")
                        ddr1("DataNo") = Format(n, "00000")
                        ddr1("DataDate") = DateStr
                        ddr1("摘要") = "小計"
                        ddr1("簽證數") = sum1
                        ddr1("實付數") = sum2
                        ddr1("暫付數") = sum3
                        ddr1("簽證餘額") = sum4
                        .Rows.InsertAt(ddr1, j)
                        j += 1
                        a1PlanCode = .Rows(j).Item("acmWorkUnitNo") & ""
                        sum1 = 0
                        sum2 = 0
                        sum3 = 0
                        sum4 = 0
                        n += 1
                        Dim ddr0 As DataRow = .NewRow()
                        ddr0("GroupNo") = Format(GroupNo, "000")
                        ddr0("DataNo") = Format(n, "00000")
                        ddr0("摘要") = "總計"
                        ddr0("簽證數") = g1
                        ddr0("實付數") = g2
                        ddr0("暫付數") = g3
                        ddr0("簽證餘額") = g4
                        .Rows.InsertAt(ddr0, j)
                        j += 1
                        g1 = 0
                        g2 = 0
                        g3 = 0
                        g4 = 0
                    End If
                End If
            Next
        End With
        Return dt
    End Function

End Class
