' Builds the Excel exports behind one report menu page. Page_Load checks the session and reads the
' menu entry's mode string to fix which report applies and which unit scope the business list
' uses. On a first load it also hides filter rows and fills the filter lists. BtnPrint_Click then
' picks one table builder per report; each builder pulls rows from ReportClass and, for every
' report but Report33, weaves subtotal and total rows into the data and numbers them with GroupNo
' before ShowExcelObj writes the workbook. Selections containing ':' are split into a version and
' a code, while previous-year plans and outlays built by GetLastPlanCodeSQL and GetLastOulCodeSQL
' carry bare codes.
Imports System.Web
Imports System.Web.SessionState
Imports System.web.UI
Imports System.web.UI.WebControls
Imports System.collections
Imports System.Data.SqlClient
Imports System.Data
Imports ToolsFun
Imports ToolsFun.StrFun
Imports DB.BasicData.DAT
Imports DB.LSBAct.DAT
Imports DB.SystemData.DAT
Imports DB.Base.BIZ
Imports ExcelHelper

''' <summary>
''' Instance fields are rebuilt on every request, so Page_Load refills them from session, query
''' string and menu data before BtnPrint_Click reads them later in the same postback.
''' </summary>
Public Class FrmPrint02
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Session default year and month. The year is compared with the Western year minus 1911 and
    ''' has 1911 added for DaysInMonth, so it is held in that calendar; it is also the data year
    ''' passed to every report query.
    ''' </summary>
    Dim intDefYear, intDefMonth As Integer
    Public ShowFlag(1) As String
    ''' <summary>
    ''' True only when the groupdata query string is exactly "1"; it decides whether the Report32
    ''' export groups by GroupNo.
    ''' </summary>
    Dim bolGroupData As Boolean = False
    ''' <summary>
    ''' strRptFlag and strModFlag come from the menu entry's mnuMode string and stay Nothing when
    ''' their keys are absent; strDefDepNo is the session's default unit, used for the business list
    ''' unless mod is 2.
    ''' </summary>
    Dim strModFlag, strRptFlag, strDefDepNo As String

    ''' <summary>
    ''' Runs on every request. A missing MenuID or a menu lookup with no PK_MnuNo is refused with a
    ''' message and Response.End; otherwise the report dropdown is forced to the menu's rptflag.
    ''' Only a first load lays out the filter table for that report, seeds the date range and fills
    ''' the dropdowns.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strMenuID As String
        BasicData.CheckSession(Me, Session("Default_UserName"), 1)

        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")
        ' Appending "" turns a missing parameter into an empty string, so any value other than
        ' "1", including none, leaves grouping off.
        bolGroupData = IIf(Request.QueryString("groupdata") & "" = "1", True, False)
        strDefDepNo = Session("Default_UnitNo")

        strMenuID = Request.QueryString("MenuID")    '取目前程式的功能代號
        If strMenuID = "" Then
            ' Response.End stops the page here, so an empty MenuID never reaches the code that
            ' reads menu data.
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        Else
            Dim ds As SortedList = SysDataDT.GetMenuModeDT(strMenuID, Nothing)
            ' A menu ID with no matching menu row is refused the same way as a missing one.
            If ds("PK_MnuNo") & "" = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                ' mnuMode holds '&'-separated key=value pairs, matched without regard to case. For
                ' "rptflag=Report32&mod=2", strRptFlag becomes "Report32" and strModFlag "2";
                ' other keys are skipped and a repeated key keeps its last value.
                Dim strAll() As String = Split(CStr(ds("mnuMode") & ""), "&")
                Dim intCnt As Integer = UBound(strAll)
                Dim i As Integer = 0
                While i <= intCnt
                    Dim strAry() As String = Split(strAll(i), "=")
                    Select Case LCase(strAry(0))
                        Case LCase("rptflag")
                            strRptFlag = Split(strAll(i), "=")(1) & ""
                        Case LCase("mod")
                            strModFlag = Split(strAll(i), "=")(1) & ""
                    End Select
                    i = i + 1
                End While

            End If
        End If
        ' Set on every request, postbacks included, so the report printed follows the menu's
        ' rptflag rather than any posted choice; FindIdx maps the flag to its position in DDLRpt.
        DDLRpt.SelectedIndex = WebDDListFun.FindIdx(DDLRpt.Items, strRptFlag, False)
        ' The second-to-last table row is hidden for every report, on first loads and postbacks
        ' alike.
        myTable.Rows(myTable.Rows.Count - 2).Visible = False

        If Not IsPostBack Then

            ' Layout per report works by fixed row and cell positions in myTable, so adding or
            ' moving rows in the markup shifts what each case hides. Report33 has no hiding step
            ' and shows every filter.
            Select Case DDLRpt.SelectedValue
                Case "Report31-1" '環署CDC分支機構電子政府付款實付及暫付數月報表
                    TBSDate.Visible = False
                    myTable.Rows(1).Cells(5).Visible = False
                    myTable.Rows(2).Visible = False
                    myTable.Rows(3).Cells(2).Visible = False
                    myTable.Rows(3).Cells(3).Visible = False
                    ' Hides every row from index 6 through the second-to-last; the same loop
                    ' serves both Report31 variants and Report32.
                    For intIndex As Integer = 6 To myTable.Rows.Count - 2
                        myTable.Rows(intIndex).Visible = False
                    Next
                Case "Report31-2"
                    TBSDate.Visible = False
                    myTable.Rows(1).Cells(5).Visible = False
                    myTable.Rows(2).Visible = False
                    myTable.Rows(3).Cells(2).Visible = False
                    myTable.Rows(3).Cells(3).Visible = False
                    For intIndex As Integer = 6 To myTable.Rows.Count - 2
                        myTable.Rows(intIndex).Visible = False
                    Next
                Case "Report32" '外匯未消化明細表
                    TBSDate.Visible = False
                    myTable.Rows(1).Cells(5).Visible = False
                    For intIndex As Integer = 6 To myTable.Rows.Count - 2
                        myTable.Rows(intIndex).Visible = False
                    Next
                Case "Report33"
                Case "Report34"
                    ' Report34 hides the same cell as the others plus the fourth row from the end,
                    ' but keeps the start date and the lower filter rows.
                    myTable.Rows(1).Cells(5).Visible = False
                    myTable.Rows(myTable.Rows.Count - 4).Visible = False
            End Select

            ' The start date is the first day of the default month, written as year/month/01 with
            ' the month not zero-padded.
            TBSDate.Text = intDefYear & "/" & intDefMonth & "/01"
            ' The end date depends on where the default year falls against the current year in the
            ' same calendar: an earlier year ends at 12/31 of that year, a later year ends on the
            ' last day of the default month, and the current year ends on the last day of today's
            ' month.
            If intDefYear < (Date.Today.Date.Year - 1911) Then
                TBEDate.Text = intDefYear & "/12/31"
            ElseIf intDefYear > (Date.Today.Date.Year - 1911) Then
                TBEDate.Text = intDefYear & "/" & intDefMonth & "/" & DateTime.DaysInMonth(intDefYear + 1911, intDefMonth)
            Else
                ' DaysInMonth needs the Western year here, and WDateToCDate is given the resulting
                ' Western date string. Later code splits TBEDate on "/" and reads parts 1 and 2 as
                ' month and day.
                TBEDate.Text = BaseBiz.WDateToCDate(Date.Today.Date.Year & "/" & (Date.Today.Date.Month) & "/" & DateTime.DaysInMonth(Date.Today.Date.Year, Date.Today.Date.Month))
            End If
            '會計科目
            WebDDListFun.SetItems(DDLAccKind, BasicDataDT.GetAccKindDT(Nothing, Nothing, Nothing, Nothing, Nothing), "......", Nothing, False, True)
            '業管計畫主管
            WebDDListFun.SetItems(DDLBgtDep, BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            '業管單位
            WebDDListFun.SetItems(DDLWorkDep, BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            '經費來源
            WebDDListFun.SetItems(DDLBgtSource, BasicDataDT.GetBgtSourceDT(Nothing, intDefYear, Nothing, Nothing, 1, Nothing, Nothing, Nothing, Nothing), "......", Nothing, False, True)

            '工作計畫    實支數及暫付數月報表
            WebDDListFun.SetItems(DDLPlan, BaseCodeDT.GetDepPlanDT(Nothing, intDefYear, Nothing, Nothing, Nothing, 1, ":", False, 2, Nothing, Nothing, False, False), "......", Nothing, False, True)
            ' Must run after DDLPlan is filled: it appends previous-year plans to the end of the
            ' list and then inserts the A and B entries at positions 1 and 2.
            GetProviesPlan()
            '支出用途別
            LoadOulData()

            ' Runs after DDLBgtDep is filled because, when mod is 2, LoadBizData reads that list's
            ' current selection.
            LoadBizData()
        End If
    End Sub
    ''' <summary>
    ''' Fills DDLBizName with business entries whose values are "version:code" strings;
    ''' GetReport33DT and GetReport34DT later split that value on ':' into a version and a kind.
    ''' </summary>
    Private Sub LoadBizData()
        If strModFlag = "2" Then '含子機關
            ' With mod 2 the unit comes from DDLBgtDep's selection, which on a first load is
            ' whatever item SetItems left selected; any other mod uses the session's default unit.
            WebDDListFun.SetItems(DDLBizName, BasicDataDT.GetCtrlDepBizDT(" Select Distinct convert(varchar, A.codCodeVer) + ':' + Convert(varchar, A.dpzBizCode) as BizCode, W.BizName ", intDefYear, DDLBgtDep.SelectedValue, Nothing, Nothing, Nothing, "1"), "......", Nothing, False, True)
        Else
            WebDDListFun.SetItems(DDLBizName, BasicDataDT.GetCtrlDepBizDT(" Select Distinct convert(varchar, A.codCodeVer) + ':' + Convert(varchar, A.dpzBizCode) as BizCode, W.BizName ", intDefYear, strDefDepNo, Nothing, Nothing, Nothing, "1"), "......", Nothing, False, True)
        End If
    End Sub

    ''' <summary>
    ''' Fills DDLOul with level-1 outlays, each valued "version:code" and labelled code plus name,
    ''' then appends previous-year outlays with bare codes through LoadPreviousOul.
    ''' </summary>
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        '支出用途別
        WebDDListFun.SetItems(DDLOul, BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", 0, Nothing, Nothing, Nothing, Nothing, Nothing, ":", True, Nothing, " And A.oulLevel=1 ", Nothing, True), "......", Nothing, False, False)
        ' Called after SetItems so the previous-year entries land after the current ones.
        LoadPreviousOul()
    End Sub

    ''' <summary>
    ''' Builds the Report31-2 sheet. Detail rows are walked once in the order ReportClass returns
    ''' them; when the budget unit, outlay code or level-5 plan changes, a 小計 (unit), 合計 (outlay) or
    ''' 截至本月止 (plan to date) row is inserted ahead of the row that changed, and a final set is
    ''' appended after the last row. Each plan or outlay change opens a new GroupNo.
    ''' </summary>
    Private Function GetGBATable() As DataTable
        Dim tmpDt, dt As DataTable
        ' Extra columns read by the walk below; their GBA-prefixed names are the keys the totals
        ' break on.
        Dim strSelect As String = "  GBAL4PlanCode, GBAL5PlanCode, GBAOulCode, acpBgtUnitNo,  acpMarkDate,   acmWordNum, acmNo1 "
        ' Filters: data year, end date, plan, outlay and budget unit as chosen in the page.
        tmpDt = ReportClass.GetReport31DT(intDefYear, TBEDate.Text, DDLPlan.SelectedValue, DDLOul.SelectedValue, DDLBgtDep.SelectedValue, Nothing, strSelect)

        ' PrintDate and GroupNo are page-side columns filled during the walk; inserted total rows
        ' get a GroupNo but no PrintDate.
        tmpDt.Columns.Add("PrintDate")
        tmpDt.Columns.Add("GroupNo")
        ' Starts at -1 because the Do loop increments before reading, so the first pass handles
        ' row 0.
        Dim intCnt As Integer = -1
        Dim intGroupNo As Integer = 0
        Dim strGBAL4PlanCode As String = ""
        Dim strGBAL5PlanCode As String = ""
        Dim strGBAOulCode As String = ""
        Dim strBgtUnitNo As String = ""
        ' Three running sums: per budget unit, per outlay code and per level-5 plan to date. When
        ' a total row is inserted, its sum restarts from the amount of the row that triggered the
        ' break, so that row opens the next total.
        Dim dblBgtDepTollMoney As Double = 0
        Dim dblOulTollMoney As Double = 0
        Dim dblAllTollMoney As Double = 0
        If tmpDt.Rows.Count > 0 Then

            ' Total rows are inserted into tmpDt while it is being walked; after each insertion
            ' intCnt is advanced so it points back at the detail row under examination, and the
            ' loop test reads Rows.Count afresh on each pass.
            Do

                intCnt = intCnt + 1
                If intCnt = 0 Then '第一筆
                    strGBAL4PlanCode = tmpDt.Rows(intCnt)("GBAL4PlanCode") & ""
                    strGBAL5PlanCode = tmpDt.Rows(intCnt)("GBAL5PlanCode") & ""
                    strGBAOulCode = tmpDt.Rows(intCnt)("GBAOulCode") & ""
                    strBgtUnitNo = tmpDt.Rows(intCnt)("acpBgtUnitNo") & ""
                End If

                ' A change of level-4 plan only updates the tracked code; it inserts no total and
                ' opens no group.
                If strGBAL4PlanCode <> tmpDt.Rows(intCnt)("GBAL4PlanCode") & "" Then
                    strGBAL4PlanCode = tmpDt.Rows(intCnt)("GBAL4PlanCode") & ""
                End If
                ' An L5 plan change (not on the first row) closes the previous plan's group.
                If strGBAL5PlanCode <> tmpDt.Rows(intCnt)("GBAL5PlanCode") & "" And intCnt > 0 Then
                    Dim lastRow As DataRow = tmpDt.Rows(intCnt - 1)   ' the closing group's last detail row, before any total is inserted

                    ' Only a positive sum is written out, so a zero or negative unit sum leaves no
                    ' 小計 row and its sum is not restarted.
                    If dblBgtDepTollMoney > 0 Then '要插入部門小計

                        Dim newRow As DataRow = tmpDt.NewRow()
                        newRow("GroupNo") = intGroupNo
                        newRow("BgtDepName") = "小計"
                        newRow("acvMoney") = dblBgtDepTollMoney

                        ' InsertAt at intCnt puts the total in front of the current detail row and
                        ' pushes that row down one place, which the next line follows.
                        tmpDt.Rows.InsertAt(newRow, intCnt)

                        intCnt = intCnt + 1
                        strBgtUnitNo = tmpDt.Rows(intCnt)("acpBgtUnitNo")
                        dblBgtDepTollMoney = tmpDt.Rows(intCnt)("acvMoney")

                    End If
                    If dblOulTollMoney > 0 Then '要插入支出用途小計

                        Dim newRow As DataRow = tmpDt.NewRow()
                        newRow("GroupNo") = intGroupNo
                        newRow("GBAOulName") = "合計"
                        newRow("acvMoney") = dblOulTollMoney

                        tmpDt.Rows.InsertAt(newRow, intCnt)

                        intCnt = intCnt + 1
                        dblOulTollMoney = tmpDt.Rows(intCnt)("acvMoney")
                        strGBAOulCode = tmpDt.Rows(intCnt)("GBAOulCode")
                    End If

                    ' Unlike the 小計 and 合計 rows, this plan-to-date row is inserted even when its
                    ' sum is zero.
                    Dim newRow2 As DataRow = tmpDt.NewRow()
                    newRow2("GroupNo") = intGroupNo
                    ' The closing group's last detail row labels the to-date total with its plan
                    ' and outlay name.
                    newRow2("GBAL4PlanName") = lastRow("GBAL4PlanName") & vbNewLine & lastRow("GBAOulCode") & "00" & lastRow("GBAOulName")
                    newRow2("GBAOulName") = "截至本月止"
                    newRow2("acvMoney") = dblAllTollMoney

                    tmpDt.Rows.InsertAt(newRow2, intCnt)
                    intCnt = intCnt + 1
                    ' The current row starts the new plan's to-date sum and takes the next
                    ' GroupNo.
                    strGBAL5PlanCode = tmpDt.Rows(intCnt)("GBAL5PlanCode")
                    dblAllTollMoney = tmpDt.Rows(intCnt)("acvMoney")
                    intGroupNo = intGroupNo + 1

                    tmpDt.Rows(intCnt)("GroupNo") = intGroupNo
                    ' The period runs from January 1 of the default year to the month and day
                    ' taken from TBEDate, so the end date needs at least three '/'-separated
                    ' parts. TBEDate "Y/M/D" gives 中華民國{year}年1月1日至{year}年M月D日; TBEDate's own year
                    ' part is not used.
                    tmpDt.Rows(intCnt)("PrintDate") = "中華民國" & intDefYear & "年" & "1月1日" & "至" & intDefYear & "年" & TBEDate.Text.Split("/")(1) & "月" & TBEDate.Text.Split("/")(2) & "日"
                    tmpDt.Rows(intCnt)("GBAL4PlanName") &= vbNewLine & tmpDt.Rows(intCnt)("GBAL5PlanName")
                    ' Appends "-" and acmNo1 when acmNo1 is not blank, so "W" with acmNo1 "3"
                    ' becomes "W-3"; a blank acmNo1 leaves acmWordNum unchanged.
                    tmpDt.Rows(intCnt)("acmWordNum") &= IIf(tmpDt.Rows(intCnt)("acmNo1") & "" = "", "", "-" & tmpDt.Rows(intCnt)("acmNo1"))

                Else

                    ' No plan break: the row keeps the current group and is labelled like any
                    ' detail row before the outlay and unit tests run.
                    tmpDt.Rows(intCnt)("GroupNo") = intGroupNo
                    tmpDt.Rows(intCnt)("PrintDate") = "中華民國" & intDefYear & "年" & "1月1日" & "至" & intDefYear & "年" & TBEDate.Text.Split("/")(1) & "月" & TBEDate.Text.Split("/")(2) & "日"
                    tmpDt.Rows(intCnt)("GBAL4PlanName") &= vbNewLine & tmpDt.Rows(intCnt)("GBAL5PlanName")
                    tmpDt.Rows(intCnt)("acmWordNum") &= IIf(tmpDt.Rows(intCnt)("acmNo1") & "" = "", "", "-" & tmpDt.Rows(intCnt)("acmNo1"))
                    ' An outlay break writes the unit 小計 first, then the outlay 合計, and this row
                    ' opens a new group; intCnt > 0 keeps the first row from counting as a break.
                    If (strGBAOulCode <> tmpDt.Rows(intCnt)("GBAOulCode") And intCnt > 0) Then
                        '支出用途別合計先於部門小計

                        If dblBgtDepTollMoney > 0 Then '要插入部門小計

                            Dim newRow As DataRow = tmpDt.NewRow()
                            newRow("GroupNo") = intGroupNo
                            newRow("BgtDepName") = "小計"
                            newRow("acvMoney") = dblBgtDepTollMoney

                            tmpDt.Rows.InsertAt(newRow, intCnt)
                            intCnt = intCnt + 1
                            strBgtUnitNo = tmpDt.Rows(intCnt)("acpBgtUnitNo")
                            dblBgtDepTollMoney = tmpDt.Rows(intCnt)("acvMoney")

                        End If
                        Dim newRow2 As DataRow = tmpDt.NewRow()
                        newRow2("GroupNo") = intGroupNo
                        newRow2("GBAOulName") = "合計"
                        newRow2("acvMoney") = dblOulTollMoney
                        ' Lands after any 小計 just inserted, since intCnt was already advanced past
                        ' it.
                        tmpDt.Rows.InsertAt(newRow2, intCnt)

                        intCnt = intCnt + 1
                        strGBAOulCode = tmpDt.Rows(intCnt)("GBAOulCode")
                        dblOulTollMoney = tmpDt.Rows(intCnt)("acvMoney")
                        ' The to-date sum keeps running across outlay breaks and is reset only at
                        ' a plan break. The unit sum restarts from this row only when a 小計 was
                        ' written above.
                        dblAllTollMoney = dblAllTollMoney + tmpDt.Rows(intCnt)("acvMoney")
                        intGroupNo = intGroupNo + 1
                        tmpDt.Rows(intCnt)("GroupNo") = intGroupNo ' the new outlay's first row opens the new group
                    ElseIf (strBgtUnitNo <> tmpDt.Rows(intCnt)("acpBgtUnitNo") And intCnt > 0) Then

                        '要插入部門小計
                        Dim newRow As DataRow = tmpDt.NewRow()
                        newRow("GroupNo") = intGroupNo
                        newRow("BgtDepName") = "小計"
                        newRow("acvMoney") = dblBgtDepTollMoney

                        ' A unit break within the same outlay writes only a 小計; the current row
                        ' then starts the unit sum and is added to the outlay and to-date sums.
                        tmpDt.Rows.InsertAt(newRow, intCnt)
                        intCnt = intCnt + 1
                        strBgtUnitNo = tmpDt.Rows(intCnt)("acpBgtUnitNo")
                        dblBgtDepTollMoney = tmpDt.Rows(intCnt)("acvMoney")
                        dblOulTollMoney = dblOulTollMoney + tmpDt.Rows(intCnt)("acvMoney")
                        dblAllTollMoney = dblAllTollMoney + tmpDt.Rows(intCnt)("acvMoney")
                    Else

                        '金額累計
                        dblBgtDepTollMoney = dblBgtDepTollMoney + tmpDt.Rows(intCnt)("acvMoney")
                        dblOulTollMoney = dblOulTollMoney + tmpDt.Rows(intCnt)("acvMoney")
                        dblAllTollMoney = dblAllTollMoney + tmpDt.Rows(intCnt)("acvMoney")

                    End If

                End If

                ' After the last detail row the open totals are appended. Rows (plan P1, outlay
                ' O1, unit U1, 100), (P1, O1, U2, 50), (P2, O1, U1, 30) become 100, 小計 100, 50, 小計
                ' 50, 合計 150, 截至本月止 150, 30, 小計 30, 合計 30, 截至本月止 30; the first six carry GroupNo 0
                ' and the last four GroupNo 1.
                If intCnt = tmpDt.Rows.Count - 1 Then
                    Dim lastRow As DataRow = tmpDt.Rows(intCnt)   ' the closing group's last detail row, before any total is inserted

                    If dblBgtDepTollMoney > 0 Then '要插入部門小計

                        Dim newRow As DataRow = tmpDt.NewRow()
                        newRow("GroupNo") = intGroupNo
                        newRow("BgtDepName") = "小計"
                        newRow("acvMoney") = dblBgtDepTollMoney

                        tmpDt.Rows.Add(newRow)
                        intCnt = intCnt + 1
                        ' The appended total row has no acpBgtUnitNo value, hence the & "" here.
                        strBgtUnitNo = tmpDt.Rows(intCnt)("acpBgtUnitNo") & ""
                        dblBgtDepTollMoney = 0
                    End If
                    If dblOulTollMoney > 0 Then '要插入支出用途小計

                        Dim newRow As DataRow = tmpDt.NewRow()
                        newRow("GroupNo") = intGroupNo
                        newRow("GBAOulName") = "合計"
                        newRow("acvMoney") = dblOulTollMoney

                        tmpDt.Rows.Add(newRow)
                        intCnt = intCnt + 1
                        dblOulTollMoney = 0
                        strGBAOulCode = tmpDt.Rows(intCnt)("GBAOulCode") & ""
                    End If

                    Dim newRow3 As DataRow = tmpDt.NewRow()
                    newRow3("GroupNo") = intGroupNo
                    newRow3("GBAL4PlanName") = lastRow("GBAL4PlanName") & vbNewLine & lastRow("GBAOulCode") & "00" & lastRow("GBAOulName")
                    newRow3("GBAOulName") = "截至本月止"
                    newRow3("acvMoney") = dblAllTollMoney

                    ' After this append intCnt is the last index, which ends the loop.
                    tmpDt.Rows.Add(newRow3)
                    intCnt = intCnt + 1
                    strGBAL5PlanCode = tmpDt.Rows(intCnt)("GBAL5PlanCode") & ""
                    dblAllTollMoney = tmpDt.Rows(intCnt)("acvMoney")

                End If
            Loop While intCnt < tmpDt.Rows.Count - 1
        Else
            ' With no data, one row with GroupNo 1 and the period text is returned, so the table
            ' is never empty and still carries the period.
            Dim newRow2 As DataRow = tmpDt.NewRow()
            newRow2("GroupNo") = 1
            newRow2("PrintDate") = "中華民國" & intDefYear & "年" & "1月1日" & "至" & intDefYear & "年" & TBEDate.Text.Split("/")(1) & "月" & TBEDate.Text.Split("/")(2) & "日"

            tmpDt.Rows.Add(newRow2)
        End If

        Return tmpDt

    End Function

    ''' <summary>
    ''' Builds the Report31-1 sheet with the same walk, totals, labels and grouping as GetGBATable,
    ''' but over GBC-prefixed columns and without tracking the level-4 plan, so changes to the
    ''' totals logic need making in both.
    ''' </summary>
    Private Function GetGBCTable() As DataTable

        ' No select list is passed here; the walk below reads GBC-named columns from this result.
        Dim tmpDt As DataTable = ReportClass.GetReport31DT(intDefYear, TBEDate.Text, DDLPlan.SelectedValue, DDLOul.SelectedValue, DDLBgtDep.SelectedValue, Nothing, Nothing)

        tmpDt.Columns.Add("PrintDate")
        tmpDt.Columns.Add("GroupNo")
        Dim intCnt As Integer = -1
        Dim intGroupNo As Integer = 0
        Dim strGBAL4PlanCode As String = ""
        Dim strGBAL5PlanCode As String = ""
        Dim strGBAOulCode As String = ""
        Dim strBgtUnitNo As String = ""
        Dim dblBgtDepTollMoney As Double = 0
        Dim dblOulTollMoney As Double = 0
        Dim dblAllTollMoney As Double = 0
        If tmpDt.Rows.Count > 0 Then

            Do

                intCnt = intCnt + 1
                If intCnt = 0 Then '第一筆
                    ' The first row's key columns must hold values: they are read without & "",
                    ' and a null would not convert to String.
                    strGBAL4PlanCode = tmpDt.Rows(intCnt)("GBCL4PlanCode")
                    strGBAL5PlanCode = tmpDt.Rows(intCnt)("GBCL5PlanCode")
                    strGBAOulCode = tmpDt.Rows(intCnt)("GBCOulCode")
                    strBgtUnitNo = tmpDt.Rows(intCnt)("acpBgtUnitNo")
                End If

                ' Only the level-5 plan, outlay and unit are tracked here.
                If strGBAL5PlanCode <> tmpDt.Rows(intCnt)("GBCL5PlanCode") And intCnt > 0 Then
                    Dim lastRow As DataRow = tmpDt.Rows(intCnt - 1)   ' the closing group's last detail row, before any total is inserted

                    If dblBgtDepTollMoney > 0 Then '要插入部門小計

                        Dim newRow As DataRow = tmpDt.NewRow()
                        newRow("GroupNo") = intGroupNo
                        newRow("BgtDepName") = "小計"
                        newRow("acvMoney") = dblBgtDepTollMoney

                        tmpDt.Rows.InsertAt(newRow, intCnt)

                        intCnt = intCnt + 1
                        strBgtUnitNo = tmpDt.Rows(intCnt)("acpBgtUnitNo")
                        dblBgtDepTollMoney = tmpDt.Rows(intCnt)("acvMoney")

                    End If
                    If dblOulTollMoney > 0 Then '要插入支出用途小計

                        Dim newRow As DataRow = tmpDt.NewRow()
                        newRow("GroupNo") = intGroupNo
                        newRow("GBCOulName") = "合計"
                        newRow("acvMoney") = dblOulTollMoney

                        tmpDt.Rows.InsertAt(newRow, intCnt)

                        intCnt = intCnt + 1
                        dblOulTollMoney = tmpDt.Rows(intCnt)("acvMoney")
                        strGBAOulCode = tmpDt.Rows(intCnt)("GBCOulCode")
                    End If

                    Dim newRow2 As DataRow = tmpDt.NewRow()
                    newRow2("GroupNo") = intGroupNo
                    ' The closing group's last detail row labels the to-date total.
                    newRow2("GBCL4PlanName") = lastRow("GBCL4PlanName") & vbNewLine & lastRow("GBCOulCode") & "00" & lastRow("GBCOulName")
                    newRow2("GBCOulName") = "截至本月止"   '為了與暫付及實支報表排版相同，原為'小計'
                    newRow2("acvMoney") = dblAllTollMoney

                    tmpDt.Rows.InsertAt(newRow2, intCnt)
                    intCnt = intCnt + 1
                    strGBAL5PlanCode = tmpDt.Rows(intCnt)("GBCL5PlanCode")
                    dblAllTollMoney = tmpDt.Rows(intCnt)("acvMoney")
                    intGroupNo = intGroupNo + 1

                    tmpDt.Rows(intCnt)("GroupNo") = intGroupNo
                    tmpDt.Rows(intCnt)("PrintDate") = "中華民國" & intDefYear & "年" & "1月1日" & "至" & intDefYear & "年" & TBEDate.Text.Split("/")(1) & "月" & TBEDate.Text.Split("/")(2) & "日"
                    tmpDt.Rows(intCnt)("GBCL4PlanName") &= vbNewLine & tmpDt.Rows(intCnt)("GBCL5PlanName")
                    tmpDt.Rows(intCnt)("acmWordNum") &= IIf(tmpDt.Rows(intCnt)("acmNo1") & "" = "", "", "-" & tmpDt.Rows(intCnt)("acmNo1"))

                Else

                    tmpDt.Rows(intCnt)("GroupNo") = intGroupNo
                    tmpDt.Rows(intCnt)("PrintDate") = "中華民國" & intDefYear & "年" & "1月1日" & "至" & intDefYear & "年" & TBEDate.Text.Split("/")(1) & "月" & TBEDate.Text.Split("/")(2) & "日"
                    tmpDt.Rows(intCnt)("GBCL4PlanName") &= vbNewLine & tmpDt.Rows(intCnt)("GBCL5PlanName")
                    tmpDt.Rows(intCnt)("acmWordNum") &= IIf(tmpDt.Rows(intCnt)("acmNo1") & "" = "", "", "-" & tmpDt.Rows(intCnt)("acmNo1"))
                    If (strGBAOulCode <> tmpDt.Rows(intCnt)("GBCOulCode") And intCnt > 0) Then
                        '支出用途別合計先於部門小計

                        If dblBgtDepTollMoney > 0 Then '要插入部門小計

                            Dim newRow As DataRow = tmpDt.NewRow()
                            newRow("GroupNo") = intGroupNo
                            newRow("BgtDepName") = "小計"
                            newRow("acvMoney") = dblBgtDepTollMoney

                            tmpDt.Rows.InsertAt(newRow, intCnt)
                            intCnt = intCnt + 1
                            strBgtUnitNo = tmpDt.Rows(intCnt)("acpBgtUnitNo")
                            dblBgtDepTollMoney = tmpDt.Rows(intCnt)("acvMoney")

                        End If
                        Dim newRow2 As DataRow = tmpDt.NewRow()
                        newRow2("GroupNo") = intGroupNo
                        newRow2("GBCOulName") = "合計"
                        newRow2("acvMoney") = dblOulTollMoney
                        tmpDt.Rows.InsertAt(newRow2, intCnt)

                        intCnt = intCnt + 1
                        strGBAOulCode = tmpDt.Rows(intCnt)("GBCOulCode")
                        dblOulTollMoney = tmpDt.Rows(intCnt)("acvMoney")
                        dblAllTollMoney = dblAllTollMoney + tmpDt.Rows(intCnt)("acvMoney")
                        intGroupNo = intGroupNo + 1
                        tmpDt.Rows(intCnt)("GroupNo") = intGroupNo ' the new outlay's first row opens the new group
                    ElseIf (strBgtUnitNo <> tmpDt.Rows(intCnt)("acpBgtUnitNo") And intCnt > 0) Then

                        '要插入部門小計
                        Dim newRow As DataRow = tmpDt.NewRow()
                        newRow("GroupNo") = intGroupNo
                        newRow("BgtDepName") = "小計"
                        newRow("acvMoney") = dblBgtDepTollMoney

                        tmpDt.Rows.InsertAt(newRow, intCnt)
                        intCnt = intCnt + 1
                        strBgtUnitNo = tmpDt.Rows(intCnt)("acpBgtUnitNo")
                        dblBgtDepTollMoney = tmpDt.Rows(intCnt)("acvMoney")
                        dblOulTollMoney = dblOulTollMoney + tmpDt.Rows(intCnt)("acvMoney")
                        dblAllTollMoney = dblAllTollMoney + tmpDt.Rows(intCnt)("acvMoney")

                    Else

                        '金額累計
                        dblBgtDepTollMoney = dblBgtDepTollMoney + tmpDt.Rows(intCnt)("acvMoney")
                        dblOulTollMoney = dblOulTollMoney + tmpDt.Rows(intCnt)("acvMoney")
                        dblAllTollMoney = dblAllTollMoney + tmpDt.Rows(intCnt)("acvMoney")

                    End If

                End If

                ' Appends the final 小計, 合計 and 截至本月止 rows exactly as GetGBATable does.
                If intCnt = tmpDt.Rows.Count - 1 Then
                    Dim lastRow As DataRow = tmpDt.Rows(intCnt)   ' the closing group's last detail row, before any total is inserted

                    If dblBgtDepTollMoney > 0 Then '要插入部門小計

                        Dim newRow As DataRow = tmpDt.NewRow()
                        newRow("GroupNo") = intGroupNo
                        newRow("BgtDepName") = "小計"
                        newRow("acvMoney") = dblBgtDepTollMoney

                        tmpDt.Rows.Add(newRow)
                        intCnt = intCnt + 1
                        strBgtUnitNo = tmpDt.Rows(intCnt)("acpBgtUnitNo") & ""
                        dblBgtDepTollMoney = 0
                    End If
                    If dblOulTollMoney > 0 Then '要插入支出用途小計

                        Dim newRow As DataRow = tmpDt.NewRow()
                        newRow("GroupNo") = intGroupNo
                        newRow("GBCOulName") = "合計"
                        newRow("acvMoney") = dblOulTollMoney

                        tmpDt.Rows.Add(newRow)
                        intCnt = intCnt + 1
                        dblOulTollMoney = 0
                        strGBAOulCode = tmpDt.Rows(intCnt)("GBCOulCode") & ""
                    End If

                    Dim newRow3 As DataRow = tmpDt.NewRow()
                    newRow3("GroupNo") = intGroupNo
                    newRow3("GBCL4PlanName") = lastRow("GBCL4PlanName") & vbNewLine & lastRow("GBCOulCode") & "00" & lastRow("GBCOulName")
                    newRow3("GBCOulName") = "截至本月止"
                    newRow3("acvMoney") = dblAllTollMoney

                    tmpDt.Rows.Add(newRow3)
                    intCnt = intCnt + 1
                    strGBAL5PlanCode = tmpDt.Rows(intCnt)("GBCL5PlanCode") & ""
                    dblAllTollMoney = tmpDt.Rows(intCnt)("acvMoney")

                End If
            Loop Until intCnt = tmpDt.Rows.Count - 1
        Else
            ' With no data, one row with GroupNo 1 and the period text is returned.
            Dim newRow2 As DataRow = tmpDt.NewRow()
            newRow2("GroupNo") = 1
            newRow2("PrintDate") = "中華民國" & intDefYear & "年" & "1月1日" & "至" & intDefYear & "年" & TBEDate.Text.Split("/")(1) & "月" & TBEDate.Text.Split("/")(2) & "日"

            tmpDt.Rows.Add(newRow2)
        End If

        Return tmpDt

    End Function

    ''' <summary>
    ''' Builds the Report32 sheet. strL3PlanType is the budget kind GetReport32DT keeps (0 本年度, 1 以前年度). The
    ''' rows are then labelled from the g1–g6 flags and numbered into zero-padded GroupNo
    ''' values.
    ''' </summary>
    Private Function GetNoExchNoDataTable() As DataTable
        Dim cn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)

        cn.Open()
        '工作計畫
        Dim strL3PlanType As String
        ' DDLPlan decides the plan type passed on: A or a 'version:code' value gives "0", B or a
        ' bare previous-year code gives "1", and no selection leaves it Nothing.
        If DDLPlan.SelectedValue = "" Then

        Else
            If DDLPlan.SelectedValue = "A" Then '全部(本年度)
                strL3PlanType = "0"
            ElseIf DDLPlan.SelectedValue = "B" Then
                strL3PlanType = "1" '只要列到第四層計畫
            Else
                If DDLPlan.SelectedValue.IndexOf(":") > 0 Then '處室業管計畫(含跨部會計畫)
                    strL3PlanType = "0"
                Else
                    strL3PlanType = "1" '處室業管計畫(只要列到第四層計畫)
                End If
            End If
        End If
        '支出用途別
        If DDLOul.SelectedValue = "" Then
        Else
            ' A bare (previous-year) outlay code overrides the plan choice and forces "1"; a
            ' 'version:code' outlay or no outlay leaves the value set above.
            If DDLOul.SelectedValue.IndexOf(":") > 0 Then '本年度所有及以前年度()(列印到二級)
            Else
                strL3PlanType = "1" '一級+二級用此選項
            End If
        End If
        ' A and B are not plan codes, so they go through as Nothing (no plan filter); any other
        ' selection, including empty, passes unchanged.
        Dim tmpdt As DataTable = ReportClass.GetReport32DT(intDefYear, TBEDate.Text, DDLAccKind.SelectedValue, IIf(DDLPlan.SelectedValue = "A" OrElse DDLPlan.SelectedValue = "B", Nothing, DDLPlan.SelectedValue), DDLOul.SelectedValue, DDLBgtDep.SelectedValue, Nothing, Nothing, strL3PlanType, Nothing)
        Dim intCnt As Integer = -1

        ' Built once from the default year and TBEDate's month and day, then written to every row
        ' in the loop.
        Dim PrintDate As String = "中華民國" & intDefYear & "年" & "1月1日" & "至" & intDefYear & "年" & TBEDate.Text.Split("/")(1) & "月" & TBEDate.Text.Split("/")(2) & "日"
        ' Groups start at 1, and GroupNo is written as a zero-padded string.
        Dim intGroupNo As Integer = 1
        tmpdt.Columns.Add("PrintDate")
        tmpdt.Columns.Add("GroupNo")
        Dim strAccKind As String
        Dim strL4PlanCode As String
        Dim strL1OulCode As String
        If tmpdt.Rows.Count > 0 Then

            ' Each pass first labels the row from its g flags, then decides whether it opens a new
            ' group. Labelling comes first because the account-kind test below compares L3PlanName
            ' after the suffix has been appended.
            Do

                intCnt = intCnt + 1
                tmpdt.Rows(intCnt)("PrintDate") = PrintDate
                ' Rows with g6 = 1 and g3 = 0 are the query's own total rows; their label gathers
                ' L4 plan and outlay, and L1OulName is rewritten to one of two captions.
                If tmpdt.Rows(intCnt)("g6") = 1 AndAlso tmpdt.Rows(intCnt)("g3") = 0 Then
                    '自建總計數-----計畫暫付數總計/計畫實支數總計/GBC分支計畫實支及暫付數總計

                    tmpdt.Rows(intCnt)("L3PlanName") &= vbNewLine & tmpdt.Rows(intCnt)("L4PlanName") & vbNewLine & tmpdt.Rows(intCnt)("L1OulCode") & "00" & tmpdt.Rows(intCnt)("L1OulName")
                    ' The GBC total arrives with its caption in acvMemo; the caption moves into
                    ' L1OulName and the memo is cleared.
                    If tmpdt.Rows(intCnt)("acvMemo") & "" = "截至本月止GBC分支計畫實支及暫付數總計" Then

                        tmpdt.Rows(intCnt)("acvMemo") = ""
                        tmpdt.Rows(intCnt)("L1OulName") = "截至本月止GBC分支計畫實支及暫付數總計"
                        If intCnt > 0 Then
                            ' The row before was relabelled on the previous pass, so this test
                            ' sees the caption set below; it matches only when the
                            ' unissued-voucher total sits directly before the GBC total.
                            If tmpdt.Rows(intCnt - 1)("L1OulName") & "" = "截至本月止未開傳票總計" Then
                                '如果存在未開傳票總計及GBC分支計畫實支及暫付數總計則將總計數應該扣除未開傳票數
                                tmpdt.Rows(intCnt)("acvRealPay") = Val(tmpdt.Rows(intCnt)("acvRealPay") & "") - Val(tmpdt.Rows(intCnt - 1)("acvRealPay") & "")
                                tmpdt.Rows(intCnt)("acvTempPay") = Val(tmpdt.Rows(intCnt)("acvTempPay") & "") - Val(tmpdt.Rows(intCnt - 1)("acvTempPay") & "")
                                tmpdt.Rows(intCnt)("acvTotalMoney") = Val(tmpdt.Rows(intCnt)("acvTotalMoney") & "") - Val(tmpdt.Rows(intCnt - 1)("acvTotalMoney") & "")
                            End If
                        End If
                    Else

                        ' Any other self-built total is captioned as the unissued-voucher total.
                        tmpdt.Rows(intCnt)("L1OulName") = "截至本月止未開傳票總計"
                    End If

                ElseIf tmpdt.Rows(intCnt)("g2") = 1 Then
                    tmpdt.Rows(intCnt)("L3PlanName") &= vbNewLine & "(經常+資本-未開傳票)"
                ElseIf tmpdt.Rows(intCnt)("g3") = 1 Then
                    tmpdt.Rows(intCnt)("L3PlanName") &= vbNewLine & "(已扣未開傳票)"
                Else

                    tmpdt.Rows(intCnt)("L3PlanName") &= vbNewLine & tmpdt.Rows(intCnt)("L4PlanName")
                End If

                ' Break keys are seeded from row 0 so the first row does not count as a change.
                If intCnt = 0 Then
                    strAccKind = tmpdt.Rows(intCnt)("accKind") & ""
                    strL4PlanCode = tmpdt.Rows(intCnt)("L4PlanCode") & ""
                    strL1OulCode = tmpdt.Rows(intCnt)("L1OulCode") & ""
                End If

                ' Before the first kind 1 or kind 2 row, a "(已扣未開傳票)" heading row for that kind is
                ' inserted unless the current row already is that heading.
                If strAccKind <> tmpdt.Rows(intCnt)("accKind") & "" Then
                    If tmpdt.Rows(intCnt)("accKind") & "" = "1" Then '開始第一筆經常門資料之前若是還款數須加上經常門(已扣未開傳票)
                        ' Compares with the label as appended above; vbNewLine matches the
                        ' separator used there.
                        If tmpdt.Rows(intCnt)("L3PlanName") <> "經常門" & vbNewLine & "(已扣未開傳票)" Then
                            ' The heading carries only its label, outlay year, kind and flags,
                            ' with g3 to g6 set to 1, so the group tests that look at the previous
                            ' row treat it as a g3 row.
                            Dim NewRow As DataRow = tmpdt.NewRow()
                            NewRow("L3PlanName") = "經常門" & vbNewLine & "(已扣未開傳票)"

                            NewRow("acvOutlayYear") = tmpdt.Rows(intCnt)("acvOutlayYear")
                            NewRow("accKind") = tmpdt.Rows(intCnt)("accKind")

                            NewRow("g1") = 0
                            NewRow("g2") = 0
                            NewRow("g3") = 1
                            NewRow("g4") = 1
                            NewRow("g5") = 1
                            NewRow("g6") = 1
                            tmpdt.Rows.InsertAt(NewRow, intCnt)
                            ' The heading now sits at the old index; intCnt moves on so the
                            ' current detail row is still the one being grouped.
                            intCnt = intCnt + 1
                        End If
                    ElseIf tmpdt.Rows(intCnt)("accKind") & "" = "2" Then
                        If tmpdt.Rows(intCnt)("L3PlanName") <> "資本門" & vbNewLine & "(已扣未開傳票)" Then

                            Dim NewRow As DataRow = tmpdt.NewRow()
                            NewRow("L3PlanName") = "資本門" & vbNewLine & "(已扣未開傳票)"

                            NewRow("acvOutlayYear") = tmpdt.Rows(intCnt)("acvOutlayYear")
                            NewRow("accKind") = tmpdt.Rows(intCnt)("accKind")

                            NewRow("g1") = 0
                            NewRow("g2") = 0
                            NewRow("g3") = 1
                            NewRow("g4") = 1
                            NewRow("g5") = 1
                            NewRow("g6") = 1
                            tmpdt.Rows.InsertAt(NewRow, intCnt)
                            intCnt = intCnt + 1
                        End If
                    End If
                    ' intCnt - 1 is the inserted heading when one was added, otherwise the
                    ' previous data row; a g2 row on either side keeps the current group across
                    ' the kind change.
                    If tmpdt.Rows(intCnt)("g2") = 0 And tmpdt.Rows(intCnt - 1)("g2") = 0 Then

                        intGroupNo = intGroupNo + 1

                    End If
                    strAccKind = tmpdt.Rows(intCnt)("accKind") & ""
                    strL4PlanCode = tmpdt.Rows(intCnt)("L4PlanCode") & ""
                    strL1OulCode = tmpdt.Rows(intCnt)("L1OulCode") & ""

                Else
                    '只有當自建總計數G6=0分類彙整方式要設G3是因為好在已扣為1之後暫付數為0中間的實現會為合計所以不分類
                    '計畫暫付數總計/計畫實支數計畫總計/GBC分支計畫實支及暫付數總計/

                    If strL4PlanCode <> tmpdt.Rows(intCnt)("L4PlanCode") & "" Then

                        ' Within one account kind, a level-4 plan change opens a group only for
                        ' ordinary rows (g6 = 0) that do not follow a g3 row, so a "(已扣未開傳票)" row
                        ' stays grouped with the rows after it.
                        If tmpdt.Rows(intCnt)("g6") = 0 Then
                            If tmpdt.Rows(intCnt - 1)("g3") = 0 Then
                                intGroupNo = intGroupNo + 1

                            End If
                        End If

                        strL4PlanCode = tmpdt.Rows(intCnt)("L4PlanCode") & ""
                        strL1OulCode = tmpdt.Rows(intCnt)("L1OulCode") & ""
                    Else
                        ' Same plan with a new level-1 outlay: an ordinary row opens a group,
                        ' while a self-built total stays with the group it closes.
                        If strL1OulCode <> tmpdt.Rows(intCnt)("L1OulCode") & "" Then

                            If tmpdt.Rows(intCnt)("g6") = 0 Then
                                intGroupNo = intGroupNo + 1
                            End If

                            strL1OulCode = tmpdt.Rows(intCnt)("L1OulCode") & ""
                        End If
                    End If
                End If

                ' Format "0000#" pads to five characters: group 3 becomes "00003" and group 12
                ' becomes "00012".
                tmpdt.Rows(intCnt)("GroupNo") = Format(intGroupNo, "0000#")
            Loop Until intCnt = tmpdt.Rows.Count - 1
        Else
            ' With no data, one row in group "00001" is returned so the table is never empty.
            Dim NewRow As DataRow = tmpdt.NewRow()

            NewRow("GroupNo") = Format(Val(1), "0000#")

            tmpdt.Rows.Add(NewRow)
        End If

        MsDbFun.CloseConn(cn)
        Return tmpdt

    End Function
    ''' <summary>
    ''' Builds a Report32-shaped table grouped by level-5 plan instead of level 4. After each
    ''' self-built total it looks up visa amounts for that kind, outlay year, plan and outlay
    ''' through GetVisaDT and inserts a GBC total row built from them. The plan choice is passed
    ''' unchanged and no plan type is given.
    ''' </summary>
    Private Function GetNoExchNoDataTableV1() As DataTable
        Dim cn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)

        cn.Open()
        Dim tmpdt As DataTable = ReportClass.GetReport32DT(intDefYear, TBEDate.Text, DDLAccKind.SelectedValue, DDLPlan.SelectedValue, DDLOul.SelectedValue, DDLBgtDep.SelectedValue, Nothing, Nothing, Nothing, Nothing)
        Dim intCnt As Integer = -1

        Dim PrintDate As String = "中華民國" & intDefYear & "年" & "1月1日" & "至" & intDefYear & "年" & TBEDate.Text.Split("/")(1) & "月" & TBEDate.Text.Split("/")(2) & "日"
        Dim intGroupNo As Integer = 1
        tmpdt.Columns.Add("PrintDate")
        tmpdt.Columns.Add("GroupNo")
        Dim strAccKind As String
        Dim strL4PlanCode As String
        Dim strL1OulCode As String
        If tmpdt.Rows.Count > 0 Then

            Do

                intCnt = intCnt + 1
                tmpdt.Rows(intCnt)("PrintDate") = PrintDate
                If tmpdt.Rows(intCnt)("g6") = 1 AndAlso tmpdt.Rows(intCnt)("g3") = 0 Then
                    '自建總計數-----計畫暫付數總計/計畫實支數總計/GBC分支計畫實支及暫付數總計
                    tmpdt.Rows(intCnt)("L4PlanName") &= vbNewLine & tmpdt.Rows(intCnt)("L5PlanName") & vbNewLine & tmpdt.Rows(intCnt)("L1OulCode") & "00" & tmpdt.Rows(intCnt)("L1OulName")
                    tmpdt.Rows(intCnt)("L1OulName") = "截至本月止未開傳票總計"

                    ' GetVisaDT receives the row's account kind, outlay year (through Val, so a
                    ' blank gives 0), level-5 plan and level-1 outlay.
                    Dim tmpVisaOuldt As DataTable = GetVisaDT(intDefYear, tmpdt.Rows(intCnt)("accKind"), Val(tmpdt.Rows(intCnt)("acvOutlayYear") & ""), tmpdt.Rows(intCnt)("L5PlanCode"), tmpdt.Rows(intCnt)("L1OulCode"))
                    If tmpVisaOuldt.Rows.Count > 0 Then
                        Dim NewRow As DataRow = tmpdt.NewRow()
                        NewRow("GroupNo") = Format(intGroupNo, "0000#")
                        NewRow("g1") = 0
                        NewRow("g2") = 0
                        NewRow("g3") = 0
                        NewRow("g4") = 0
                        NewRow("g5") = 0
                        NewRow("g6") = 1
                        NewRow("acvOutlayYear") = tmpdt.Rows(intCnt)("acvOutlayYear")
                        NewRow("accKind") = tmpdt.Rows(intCnt)("accKind")
                        NewRow("L4PlanCode") = tmpdt.Rows(intCnt)("L4PlanCode")
                        NewRow("L4PlanName") = tmpdt.Rows(intCnt)("L4PlanName")
                        NewRow("L5PlanCode") = tmpdt.Rows(intCnt)("L5PlanCode")
                        NewRow("L5PlanName") = tmpdt.Rows(intCnt)("L5PlanName")
                        NewRow("L1OulCode") = tmpdt.Rows(intCnt)("L1OulCode")
                        NewRow("L1OulName") = "截至本月止GBC分支計畫實支及暫付數總計"
                        NewRow("BgtDepName") = "合計"

                        ' Only the first result row is read; Val makes a blank amount 0, and
                        ' acvTotalMoney is the sum of the two, so 暫付數 40 and 實支數 60 give 100.
                        NewRow("acvTempPay") = Val(tmpVisaOuldt.Rows(0)("暫付數") & "")
                        NewRow("acvRealPay") = Val(tmpVisaOuldt.Rows(0)("實支數") & "")
                        NewRow("acvTotalMoney") = Val(tmpVisaOuldt.Rows(0)("暫付數") & "") + Val(tmpVisaOuldt.Rows(0)("實支數") & "")

                        ' Inserted right after the self-built total; intCnt moves onto it, so the
                        ' grouping code below and the GroupNo written at the end of the pass apply
                        ' to the new row.
                        tmpdt.Rows.InsertAt(NewRow, intCnt + 1)
                        intCnt = intCnt + 1

                    End If

                ElseIf tmpdt.Rows(intCnt)("g2") = 1 Then
                    tmpdt.Rows(intCnt)("L4PlanName") &= vbNewLine & "(經常+資本-未開傳票)"
                ElseIf tmpdt.Rows(intCnt)("g3") = 1 Then
                    tmpdt.Rows(intCnt)("L4PlanName") &= vbNewLine & "(已扣未開傳票)"
                Else

                    tmpdt.Rows(intCnt)("L4PlanName") &= vbNewLine & tmpdt.Rows(intCnt)("L5PlanName")
                End If

                If intCnt = 0 Then
                    strAccKind = tmpdt.Rows(intCnt)("accKind") & ""
                    ' strL4PlanCode holds the level-5 code in this builder, so plan breaks follow
                    ' level 5.
                    strL4PlanCode = tmpdt.Rows(intCnt)("L5PlanCode") & ""
                    strL1OulCode = tmpdt.Rows(intCnt)("L1OulCode") & ""
                End If

                ' Unlike GetNoExchNoDataTable, no heading row is inserted on a kind change.
                If strAccKind <> tmpdt.Rows(intCnt)("accKind") & "" Then
                    If tmpdt.Rows(intCnt)("g2") = 0 And tmpdt.Rows(intCnt - 1)("g2") = 0 Then

                        intGroupNo = intGroupNo + 1

                    End If
                    strAccKind = tmpdt.Rows(intCnt)("accKind") & ""
                    strL4PlanCode = tmpdt.Rows(intCnt)("L5PlanCode") & ""
                    strL1OulCode = tmpdt.Rows(intCnt)("L1OulCode") & ""

                Else

                    '只有當自建總計數G6=0分類彙整方式要設G3是因為好在已扣為1之後暫付數為0中間的實現會為合計所以不分類
                    '計畫暫付數總計/計畫實支數計畫總計/GBC分支計畫實支及暫付數總計/

                    If strL4PlanCode <> tmpdt.Rows(intCnt)("L5PlanCode") & "" Then

                        If tmpdt.Rows(intCnt)("g6") = 0 Then
                            If tmpdt.Rows(intCnt - 1)("g3") = 0 Then
                                intGroupNo = intGroupNo + 1

                            End If
                        End If

                        strL4PlanCode = tmpdt.Rows(intCnt)("L5PlanCode") & ""
                        strL1OulCode = tmpdt.Rows(intCnt)("L1OulCode") & ""
                    Else
                        If strL1OulCode <> tmpdt.Rows(intCnt)("L1OulCode") & "" Then

                            If tmpdt.Rows(intCnt)("g6") = 0 Then
                                intGroupNo = intGroupNo + 1
                            End If

                            strL1OulCode = tmpdt.Rows(intCnt)("L1OulCode") & ""
                        End If
                    End If
                End If

                tmpdt.Rows(intCnt)("GroupNo") = Format(intGroupNo, "0000#")
            Loop Until intCnt = tmpdt.Rows.Count - 1
        Else
            Dim NewRow As DataRow = tmpdt.NewRow()

            NewRow("GroupNo") = Format(Val(1), "0000#")

            tmpdt.Rows.Add(NewRow)
        End If

        MsDbFun.CloseConn(cn)
        Return tmpdt

    End Function
    ''' <summary>
    ''' Builds the table for the report fixed by the menu and hands it to ShowExcelObj. Report31 and
    ''' Report34 pass GroupNo as the group field, Report33 passes none, and Report34 also passes
    ''' DataNo.
    ''' </summary>
    Protected Sub BtnPrint_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnPrint.Click
        Dim tmpDt As DataTable
        Dim strGroupField, strDataNoField As String
        Select Case DDLRpt.SelectedValue
            Case "Report31-1" '電子政府付款實付及暫付數月報表
                tmpDt = GetGBCTable()
                strGroupField = "GroupNo"
            Case "Report31-2"
                tmpDt = GetGBATable()
                strGroupField = "GroupNo"
            Case "Report32"
                tmpDt = GetNoExchNoDataTable()
                ' Report32 is grouped by GroupNo only when the page was opened with groupdata=1;
                ' otherwise an empty group field is passed.
                If bolGroupData Then
                    strGroupField = "GroupNo"
                Else
                    strGroupField = ""
                End If
            Case "Report33"

                tmpDt = GetReport33DT()
                ' An empty Report33 result gets one blank row, so the table handed to the export
                ' is never empty.
                If tmpDt.Rows.Count = 0 Then
                    Dim NewRow As DataRow = tmpDt.NewRow()

                    tmpDt.Rows.Add(NewRow)
                End If
            Case "Report34"

                tmpDt = GetReport34DT()
                strGroupField = "GroupNo"
                strDataNoField = "DataNo"

        End Select

        ' The file is named after the report value, such as "Report32.xls"; strGroupField and
        ' strDataNoField stay Nothing for reports that do not set them.
        ShowExcelObj.ShowExcel(tmpDt, DDLRpt.SelectedValue & ".xls", strGroupField, True, strDataNoField, False, Nothing, 1, 0, "1", Nothing, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Forwards to CheckBudget.GetVisaMoneyDT with only the year, outlay year, account kind, plan
    ''' and outlay set, bolAmtZero False, no transaction and the caller's connection if one is
    ''' given.
    ''' </summary>
    Private Function GetVisaDT(ByVal parAcmYear As Integer, ByVal parAccKind As String, ByVal parOulYear As Integer, ByVal parPlanCode As String _
                               , ByVal parOulCode As String, _
             Optional ByVal parCn As SqlConnection = Nothing) As DataTable

        Dim AcmYear As Integer = parAcmYear
        Dim oulYear As Integer = parOulYear
        Dim AccKind As String = parAccKind
        Dim PlanCode As String = parPlanCode
        Dim OulCode As String = parOulCode
        Dim bolAmtZero As Boolean = False
        Dim tmpC As Integer = 0
        Dim tran As SqlTransaction = Nothing
        Dim dt As DataTable = CheckBudget.GetVisaMoneyDT(AcmYear, Nothing, oulYear, Nothing, AccKind, Nothing, Nothing, Nothing, PlanCode, OulCode, Nothing, bolAmtZero, Nothing, parCn, Nothing, tmpC, tran, Nothing)

        Return dt
    End Function
    ''' <summary>
    ''' Appends previous-year plans to DDLPlan and inserts the two "all" choices A and B. Each plan
    ''' comes from GetLastPlanCodeSQL with a custom select list, so its value is the bare plan code
    ''' and its text is the code, "(以前年度)" and the plan name.
    ''' </summary>
    Private Sub GetProviesPlan()
        Dim dt As DataTable
        Dim SourceTable As String = " A.plnPlanCode as Code,A.plnPlanCode +' '+'(以前年度)'+A.plnPlanName as Name "
        ' WorkYear 0 lets GetLastPlanCodeSQL derive the year; GetFlag 2 also admits plans through
        ' their child codes. No version prefix is added because the custom select list replaces
        ' the default one.
        Dim SQLStr As String = GetLastPlanCodeSQL(0, , , , , , 0, , SourceTable, , 2, False)

        dt = ToolsFun.MsDbFun.GetDbTable(SQLStr, Nothing, Nothing, Nothing, -1)
        For i As Integer = 0 To dt.Rows.Count - 1
            ' Column 0 of each result row is the item value and column 1 its text.
            WebDDListFun.AddItem(Me.DDLPlan.Items, dt.Rows(i)(0), dt.Rows(i)(1), -1)
        Next
        Dim itmx As New ListItem
        itmx.Value = "A"
        itmx.Text = "全部(本年度)"
        ' A and B go in at positions 1 and 2, ahead of every plan code and right after the list's
        ' first entry.
        DDLPlan.Items.Insert(1, itmx)
        itmx = New ListItem
        itmx.Value = "B"
        itmx.Text = "全部(以前年度)"
        DDLPlan.Items.Insert(2, itmx)
    End Sub
    ''' <summary>
    ''' Does for outlays what GetProviesPlan does for plans: level-limited (LevelStr " = 1")
    ''' previous-year outlays with bare codes and "(以前年度)" in their text are appended to DDLOul.
    ''' </summary>
    Private Sub LoadPreviousOul()
        Dim dt As DataTable
        Dim SourceTable As String = " A.oulOutlayCode as Code,A.oulOutlayCode +' '+'(以前年度)'+  A.oulOutlayName  As Name "
        Dim SQLStr As String = GetLastOulCodeSQL(0, , , , " = 1", , 0, , SourceTable, , 2, False)

        dt = ToolsFun.MsDbFun.GetDbTable(SQLStr, Nothing, Nothing, Nothing, -1)
        ' Adds a blank "......" entry only when the list is still empty, so the first entry is a
        ' blank choice.
        If DDLOul.Items.Count = 0 Then
            WebDDListFun.AddItem(Me.DDLOul.Items, "", "......", -1)
        End If
        For i As Integer = 0 To dt.Rows.Count - 1
            WebDDListFun.AddItem(Me.DDLOul.Items, dt.Rows(i)(0), dt.Rows(i)(1), -1)
        Next

    End Sub
    ''' <summary>
    ''' Builds, without running it, a SELECT of plan codes that carry visa lines from an earlier
    ''' outlay year (W.acmYear &gt; W.acvOutlayYear). Each optional argument adds a condition only
    ''' when supplied, and every value is concatenated straight into the SQL text.
    ''' </summary>
    Public Shared Function GetLastPlanCodeSQL(Optional ByVal WorkYear As Integer = 0, Optional ByVal DepCode As String = Nothing, Optional ByVal TeamKind As String = Nothing, Optional ByVal OutlayCode As String = Nothing, Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, Optional ByVal oulYear As Integer = 0, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal GetFlag As Integer = 1, _
                                      Optional ByVal FullNameFlag As Boolean = False, Optional ByVal JoinCodeFlag As String = ":") As String

        Dim SqlStr As String

        ' A SelectField that does not start with ',' replaces the whole select list, and no
        ' DISTINCT is added for it; one that starts with ',' is appended as extra columns to the
        ' default list.
        If SelectField <> Nothing AndAlso SelectField.StartsWith(",") = False Then
            SqlStr = "SELECT " & SelectField
        Else

            If JoinCodeFlag <> "" Then
                ' The default Code is version, JoinCodeFlag and plan code, so version V and code C
                ' give "V:C"; an empty JoinCodeFlag gives the bare code.
                SqlStr = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                SqlStr = "SELECT DISTINCT "
            End If

            If FullNameFlag Then
                ' FullNameFlag prefixes the parent plan's name, from join C one level up, to the
                ' plan name with '－'.
                SqlStr &= "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                SqlStr &= "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.plnPlanName as Name"
            End If

            If SelectField <> Nothing Then
                SqlStr &= SelectField
            End If

        End If

        ' A plan matches a visa line when the line's outlay year is 0 or equals the plan's
        ' version, and the line's plan code is empty or starts with the plan's code.
        SqlStr &= " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear JOIN codPlanCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvPlanCode='' or  W.acvPlanCode Like A.plnPlanCode+'%')"
        If GetFlag > 0 Then
            ' B is any longer code under A in the same version; it feeds the GetFlag tests at the
            ' end. LevelStr also narrows this join.
            SqlStr &= " LEFT OUTER JOIN codPlanCode B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"
            If LevelStr <> Nothing Then
                If ToolsFun.StrFun.atoi(LevelStr) <> 0 Then
                    SqlStr &= " AND A.plnLevel >=" & ToolsFun.StrFun.atoi(LevelStr) & " "
                Else
                    SqlStr &= " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If
        ' C is A's direct parent one level up, used only for the full name.
        If FullNameFlag Then
            SqlStr &= " LEFT OUTER JOIN codPlanCode C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        End If
        Dim ConditionStr As String = ""

        '一、取上年度的代碼
        If JoinCodeFlag <> "" Then
            Dim tmpYear As Integer = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                tmpYear = ToolsFun.StrFun.atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                tmpYear = ToolsFun.StrFun.atoi(OutlayCode)
            End If
            If tmpYear <> 0 Then
                oulYear = tmpYear
            End If
        End If

        ' WorkYear 0 asks GetWorkCYear for the year from DateStr.
        If WorkYear = 0 Then
            WorkYear = ToolsFun.WebDateFun.GetWorkCYear(DateStr, 0)
        End If
        ConditionStr = " W.acmYear=" & WorkYear

        '二、依代碼條件篩選
        If DateStr <> Nothing Then
            ' DateStr is one date or "start,end"; StrToDate gets 1 for the start and 31 for the
            ' end, and the plan must be created by the end and not stopped before the start.
            Dim SDate, EDate As String
            If DateStr.IndexOf(",") >= 0 Then
                Dim tmpAry() As String = DateStr.Split(",")
                SDate = ToolsFun.WebDateFun.StrToDate(tmpAry(0), 1)
                EDate = ToolsFun.WebDateFun.StrToDate(tmpAry(1), 31)
            Else
                SDate = ToolsFun.WebDateFun.StrToDate(DateStr, 1)
                EDate = ToolsFun.WebDateFun.StrToDate(DateStr, 31)
            End If

            ConditionStr &= "  AND (ISNULL( A.plnCreateDate,'')<='" & EDate & "' AND ( ISNULL(A.plnStopFlag,'')<>'Y' OR A.plnStopDate>'" & SDate & "') "
        End If
        ' Code is used as a LIKE pattern, so callers add any wildcards; a 'version:code' value
        ' contributes only the part after the separator.
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                ConditionStr &= " AND A.plnPlanCode Like '" & Code.Split(JoinCodeFlag)(1) & "' "
            Else
                ConditionStr &= " AND A.plnPlanCode Like '" & Code & "' "
            End If
        End If
        ' When atoi yields a nonzero number the filter is A.plnLevel >= that number; otherwise
        ' LevelStr is written right after A.plnLevel and must supply its own operator.
        If LevelStr <> Nothing Then
            If ToolsFun.StrFun.atoi(LevelStr) <> 0 Then
                ConditionStr &= " AND A.plnLevel >=" & ToolsFun.StrFun.atoi(LevelStr) & " "
            Else
                ConditionStr &= " AND A.plnLevel " & LevelStr & " "
            End If
        End If

        ' The unit matches acmBgtUnitNo, or acmWorkUnitNo when acmBgtUnitNo is null or blank.
        If DepCode <> Nothing Then
            ConditionStr &= " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & DepCode & "')"
        End If

        ' Visa lines with an empty outlay code always pass the outlay filter.
        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                ConditionStr &= " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Split(JoinCodeFlag)(1) & "')"
            Else
                ConditionStr &= " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode & "')"
            End If

        End If

        ' Filter is raw SQL joined with AND.
        If Filter <> Nothing Then
            ConditionStr &= " AND " & Filter
        End If
        ' ConditionStr always holds at least the year test, so the WHERE branch is the one taken.
        If ConditionStr <> Nothing Then
            SqlStr &= " WHERE (" & ConditionStr & ")"
        Else
            SqlStr &= " WHERE 1=1 "
        End If
        ' GetFlag 2 ORs a copy of the conditions with each " A." reference preceded by a space
        ' switched to B, so a plan also qualifies through a child; the OR sits outside the first
        ' group's parentheses. GetFlag 1 keeps plans with no child, or with FullNameFlag, plans
        ' that have a parent or no child.
        If GetFlag = 2 Then
            SqlStr &= " OR (" & ConditionStr.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                SqlStr &= " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                SqlStr &= " AND B.plnPlanCode IS NULL"
            End If
        End If

        Return SqlStr
    End Function

    ''' <summary>
    ''' Builds the same query for outlay codes over codOutlayCode, with the arguments and rules of
    ''' GetLastPlanCodeSQL; it differs in the oul columns and in ordering the result by its first
    ''' column.
    ''' </summary>
    Public Shared Function GetLastOulCodeSQL(Optional ByVal WorkYear As Integer = 0, Optional ByVal DepCode As String = Nothing, Optional ByVal TeamKind As String = Nothing, Optional ByVal OutlayCode As String = Nothing, Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, Optional ByVal oulYear As Integer = 0, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal GetFlag As Integer = 1, _
                                      Optional ByVal FullNameFlag As Boolean = False, Optional ByVal JoinCodeFlag As String = ":") As String

        Dim SqlStr As String

        If SelectField <> Nothing AndAlso SelectField.StartsWith(",") = False Then
            SqlStr = "SELECT " & SelectField
        Else

            If JoinCodeFlag <> "" Then
                SqlStr = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                SqlStr = "SELECT DISTINCT "
            End If

            If FullNameFlag Then
                SqlStr &= "A.oulOutlayCode as Code,A.oulOutlayCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.oulOutlayCode IS NULL THEN A.oulOutlayName WHEN C.oulOutlayCode IS NOT NULL THEN C.oulOutlayName + '－' + A.oulOutlayName END As Name "
            Else
                SqlStr &= "A.oulOutlayCode as Code,A.oulOutlayCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.oulOutlayName as Name"
            End If

            If SelectField <> Nothing Then
                SqlStr &= SelectField
            End If

        End If

        ' An outlay matches a visa line when the line's outlay year is 0 or equals the outlay's
        ' version, and the line's outlay code is empty or starts with the outlay's code.
        SqlStr &= " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear JOIN codOutlayCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvOutlayCode='' or  W.acvOutlayCode Like A.oulOutlayCode+'%')"
        If GetFlag > 0 Then
            SqlStr &= " LEFT OUTER JOIN codOutlayCode B ON A.codCodeVer=B.codCodeVer AND B.oulOutlayCode LIKE A.oulOutlayCode + '_%'"
            If LevelStr <> Nothing Then
                If ToolsFun.StrFun.atoi(LevelStr) <> 0 Then
                    SqlStr &= " AND A.oulLevel >=" & ToolsFun.StrFun.atoi(LevelStr) & " "
                Else
                    SqlStr &= " AND A.oulLevel " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag Then
            SqlStr &= " LEFT OUTER JOIN codOutlayCode C ON A.codCodeVer=C.codCodeVer AND A.oulOutlayCode LIKE C.oulOutlayCode + '_%' AND A.oulLevel = C.oulLevel + 1"
        End If
        Dim ConditionStr As String = ""
        If JoinCodeFlag <> "" Then
            Dim tmpYear As Integer = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                tmpYear = ToolsFun.StrFun.atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                tmpYear = ToolsFun.StrFun.atoi(OutlayCode)
            End If
            If tmpYear <> 0 Then
                oulYear = tmpYear
            End If
        End If

        If WorkYear = 0 Then
            WorkYear = ToolsFun.WebDateFun.GetWorkCYear(DateStr, 0)
        End If
        ConditionStr = " W.acmYear=" & WorkYear

        If DateStr <> Nothing Then
            Dim SDate, EDate As String
            If DateStr.IndexOf(",") >= 0 Then
                Dim tmpAry() As String = DateStr.Split(",")
                SDate = ToolsFun.WebDateFun.StrToDate(tmpAry(0), 1)
                EDate = ToolsFun.WebDateFun.StrToDate(tmpAry(1), 31)
            Else
                SDate = ToolsFun.WebDateFun.StrToDate(DateStr, 1)
                EDate = ToolsFun.WebDateFun.StrToDate(DateStr, 31)
            End If
            ConditionStr &= "  AND (ISNULL( A.oulCreateDate,'')<='" & EDate & "' AND ( ISNULL(A.oulStopFlag,'')<>'Y' OR A.joulStopDate>'" & SDate & "') "
        End If
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                ConditionStr &= " AND A.oulOutlayCode Like '" & Code.Split(JoinCodeFlag)(1) & "' "
            Else
                ConditionStr &= " AND A.oulOutlayCode Like '" & Code & "' "
            End If

        End If
        If LevelStr <> Nothing Then
            If ToolsFun.StrFun.atoi(LevelStr) <> 0 Then
                ConditionStr &= " AND A.oulLevel >=" & ToolsFun.StrFun.atoi(LevelStr) & " "
            Else
                ConditionStr &= " AND A.oulLevel " & LevelStr & " "
            End If
        End If

        If DepCode <> Nothing Then
            ConditionStr &= " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & DepCode & "')"
        End If

        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                ConditionStr &= " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Split(JoinCodeFlag)(1) & "')"
            Else
                ConditionStr &= " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode & "')"
            End If

        End If

        If Filter <> Nothing Then
            ConditionStr &= " AND " & Filter
        End If
        If ConditionStr <> Nothing Then
            SqlStr &= " WHERE (" & ConditionStr & ")"
        Else
            SqlStr &= " WHERE 1=1 "
        End If
        If GetFlag = 2 Then
            SqlStr &= " OR (" & ConditionStr.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                SqlStr &= " AND (C.oulOutlayCode IS NOT NULL OR B.oulOutlayCode IS NULL)"
            Else
                SqlStr &= " AND B.oulOutlayCode IS NULL"
            End If
        End If
        ' Order By 1 sorts by the first selected column, Code in LoadPreviousOul's list.
        SqlStr &= " Order By 1 "

        Return SqlStr
    End Function
    ''' <summary>
    ''' Builds Report33 straight from ReportClass.GetReport33DT with no rows added; the page's
    ''' selections are first turned into a version number, a plan code, an outlay code and a kind.
    ''' </summary>
    Private Function GetReport33DT() As DataTable

        Dim strDef As String = "000"
        '工作計畫(層級)
        Dim strPlanNo As String
        Dim strVisaPlanNo As String
        Dim intLevel As Integer
        Dim dtRpt1 As DataTable

        Dim strOulCode As String
        Dim strKind As String

        ' Each non-empty selection is split as 'version:code'. The plan, outlay and business
        ' choices all write strPlanNo, so the last non-empty one decides the version passed
        ' on. Val gives 0 when none is set.
        ' A (全部(本年度)), B (全部(以前年度)) and the previous-year plans (bare codes) have no ':'.
        If DDLPlan.SelectedValue.Contains(":") Then
            strPlanNo = DDLPlan.SelectedValue.Split(":")(0)
            strVisaPlanNo = DDLPlan.SelectedValue.Split(":")(1)
        ElseIf DDLPlan.SelectedValue = "A" Then
            ' A stands for the current year, so the default year becomes the version and no plan
            ' code is passed; B sets neither.
            strPlanNo = intDefYear
        ElseIf DDLPlan.SelectedValue <> "B" Then
            strVisaPlanNo = DDLPlan.SelectedValue
        End If

        '支出用途別(層級)
        If DDLOul.SelectedValue.Contains(":") Then
            strPlanNo = DDLOul.SelectedValue.Split(":")(0)
            strOulCode = DDLOul.SelectedValue.Split(":")(1)
        Else ' a previous-year outlay: its bare code
            ' An empty outlay selection passes "" here, not Nothing.
            strOulCode = DDLOul.SelectedValue
        End If

        '科目
        If DDLBizName.SelectedValue <> "" Then
            strPlanNo = DDLBizName.SelectedValue.Split(":")(0)
            strKind = DDLBizName.SelectedValue.Split(":")(1)

        End If

        ' Val(strPlanNo) gives 0 when no selection set a version. Unlike the Report31 and Report32
        ' builders, this query uses both TBSDate and TBEDate, and TBGroupFiled's value is passed
        ' as well.
        dtRpt1 = ReportClass.GetReport33DT(TBSDate.Text, TBEDate.Text, intDefYear, DDLBgtDep.SelectedValue, DDLWorkDep.SelectedValue _
                             , Val(strPlanNo), strOulCode, strVisaPlanNo, TBAcmWordNum.Text, TBUserName.Text, TBPayName.Text _
                              , strKind, DDLAccKind.SelectedValue, TBMemo.Text, DDLBgtSource.SelectedValue, DDLAcvExchNoStatus.SelectedValue _
                              , TBAcvExchNo.Text, TBGroupFiled.Value, "1")

        Dim dt As New DataTable
        Return dtRpt1
    End Function

    ''' <summary>
    ''' Fetches Report34 rows with the same selection parsing as GetReport33DT, then groups them by
    ''' work unit. A 小計 is added at each plan change, and a 小計 plus a 總計 at each unit change and on
    ''' reaching the last row. GroupNo numbers the units; DataNo numbers every row, totals included,
    ''' in one sequence.
    ''' </summary>
    Private Function GetReport34DT() As DataTable

        Dim strDef As String = "000"
        '工作計畫(層級)
        Dim strPlanNo As String
        Dim strVisaPlanNo As String
        Dim intLevel As Integer
        Dim dtRpt1 As DataTable

        Dim strOulCode As String
        Dim strKind As String

        ' A (全部(本年度)), B (全部(以前年度)) and the previous-year plans (bare codes) have no ':'.
        If DDLPlan.SelectedValue.Contains(":") Then
            strPlanNo = DDLPlan.SelectedValue.Split(":")(0)
            strVisaPlanNo = DDLPlan.SelectedValue.Split(":")(1)
        ElseIf DDLPlan.SelectedValue = "A" Then
            strPlanNo = intDefYear
        ElseIf DDLPlan.SelectedValue <> "B" Then
            strVisaPlanNo = DDLPlan.SelectedValue
        End If

        '支出用途別(層級)
        If DDLOul.SelectedValue.Contains(":") Then
            strPlanNo = DDLOul.SelectedValue.Split(":")(0)
            strOulCode = DDLOul.SelectedValue.Split(":")(1)
        Else ' a previous-year outlay: its bare code
            strOulCode = DDLOul.SelectedValue
        End If

        '科目
        If DDLBizName.SelectedValue <> "" Then
            strPlanNo = DDLBizName.SelectedValue.Split(":")(0)
            strKind = DDLBizName.SelectedValue.Split(":")(1)

        End If

        ' Passes DDLMoneyKind and, when B (全部(以前年度)) is chosen, "1" as the last argument;
        ' otherwise Nothing.
        dtRpt1 = ReportClass.GetReport34DT(TBSDate.Text, TBEDate.Text, intDefYear, DDLBgtDep.SelectedValue, DDLWorkDep.SelectedValue _
                             , Val(strPlanNo), strOulCode, strVisaPlanNo, TBAcmWordNum.Text, TBUserName.Text, TBPayName.Text _
                              , strKind, DDLAccKind.SelectedValue, TBMemo.Text, DDLBgtSource.SelectedValue, DDLAcvExchNoStatus.SelectedValue _
                              , TBAcvExchNo.Text, DDLMoneyKind.SelectedValue, False, 0, 0, Nothing, If(DDLPlan.SelectedValue = "B", "1", Nothing))

        ' DataCnt counts work units and becomes GroupNo in "000" format, so 2 gives "002";
        ' GroupCnt numbers rows across the whole table and becomes DataNo in "00000" format. The
        ' sum_ totals cover the current plan and the All_sum_ totals the current unit.
        Dim GroupCnt As Integer = 0
        Dim DataCnt As Integer = 0
        Dim intCnt As Integer = 0

        dtRpt1.Columns.Add("GroupNo")
        dtRpt1.Columns.Add("DataNo")
        dtRpt1.Columns.Add("DataDate")

        Dim strInitBgtNo As String = ""
        Dim strInitPlan As String = ""
        Dim sum_acvMoney As Double = 0
        Dim sum_actMoney As Double = 0
        Dim sum_atpMoney As Double = 0
        Dim sum_Acm00Balance As Double = 0
        Dim All_sum_acvMoney As Double = 0
        Dim All_sum_actMoney As Double = 0
        Dim All_sum_atpMoney As Double = 0
        Dim All_sum_Acm00Balance As Double = 0
        ' Period text from both date boxes: start Y1/M1/D1 and end Y2/M2/D2 give
        ' 中華民國Y1年M1月D1日至Y2年M2月D2日止, so both boxes need three '/'-separated parts.
        Dim strDateStr As String = "中華民國" & TBSDate.Text.Split("/")(0) & "年" & TBSDate.Text.Split("/")(1) & "月" & TBSDate.Text.Split("/")(2) & "日至" & TBEDate.Text.Split("/")(0) & "年" & TBEDate.Text.Split("/")(1) & "月" & TBEDate.Text.Split("/")(2) & "日止"

        ' The 用途別 rollup rows of GetReport34Sql (動支編號 Null) would be summed twice into 小計/總計.
        For Each r As DataRow In dtRpt1.Select("動支編號 Is Null") : dtRpt1.Rows.Remove(r) : Next
        ' Do While, not For: the rows inserted below move the end of the table.
        Do While intCnt <= dtRpt1.Rows.Count - 1

            ' A unit change, and the first row since the tracked unit starts empty, goes here; a
            ' first row whose unit is blank takes the other branch and stays in group "000".
            If strInitBgtNo <> dtRpt1.Rows(intCnt)("acmWorkUnitNo") & "" Then

                If intCnt = 0 Then
                    strInitBgtNo = dtRpt1.Rows(intCnt)("acmWorkUnitNo") & ""
                    strInitPlan = dtRpt1.Rows(intCnt)("acvPlanCode") & ""

                End If
                ' Closing the previous unit: its plan 小計 and then its 總計 are inserted ahead of the
                ' current row, both keeping the old group number.
                If intCnt > 0 Then

                    GroupCnt = GroupCnt + 1
                    Dim newRow As DataRow = dtRpt1.NewRow()

                    newRow("GroupNo") = Format(DataCnt, strDef)
                    newRow("DataNo") = Format(GroupCnt, "00000")
                    newRow("DataDate") = strDateStr
                    newRow("摘要") = "小計"

                    newRow("簽證數") = sum_acvMoney
                    newRow("實付數") = sum_actMoney
                    newRow("暫付數") = sum_atpMoney
                    newRow("簽證餘額") = sum_Acm00Balance
                    dtRpt1.Rows.InsertAt(newRow, intCnt)
                    intCnt = intCnt + 1
                    strInitBgtNo = dtRpt1.Rows(intCnt)("acmWorkUnitNo") & ""
                    strInitPlan = dtRpt1.Rows(intCnt)("acvPlanCode") & ""

                    sum_acvMoney = 0
                    sum_actMoney = 0
                    sum_atpMoney = 0
                    sum_Acm00Balance = 0

                    GroupCnt = GroupCnt + 1
                    Dim newRow2 As DataRow = dtRpt1.NewRow()

                    newRow2("GroupNo") = Format(DataCnt, strDef)
                    newRow2("DataNo") = Format(GroupCnt, "00000")
                    newRow2("DataDate") = strDateStr
                    newRow2("摘要") = "總計"

                    newRow2("簽證數") = All_sum_acvMoney
                    newRow2("實付數") = All_sum_actMoney
                    newRow2("暫付數") = All_sum_atpMoney
                    newRow2("簽證餘額") = All_sum_Acm00Balance
                    dtRpt1.Rows.InsertAt(newRow2, intCnt)
                    intCnt = intCnt + 1
                    All_sum_acvMoney = 0
                    All_sum_actMoney = 0
                    All_sum_atpMoney = 0
                    All_sum_Acm00Balance = 0
                End If

                ' The current row opens the next group and starts both sums afresh.
                DataCnt = DataCnt + 1
                GroupCnt = GroupCnt + 1

                All_sum_acvMoney = All_sum_acvMoney + Val(dtRpt1.Rows(intCnt)("簽證數") & "")
                All_sum_actMoney = All_sum_actMoney + Val(dtRpt1.Rows(intCnt)("實付數") & "")
                All_sum_atpMoney = All_sum_atpMoney + Val(dtRpt1.Rows(intCnt)("暫付數") & "")
                All_sum_Acm00Balance = All_sum_Acm00Balance + Val(dtRpt1.Rows(intCnt)("簽證餘額") & "")
                sum_acvMoney = sum_acvMoney + Val(dtRpt1.Rows(intCnt)("簽證數") & "")
                sum_actMoney = sum_actMoney + Val(dtRpt1.Rows(intCnt)("實付數") & "")
                sum_atpMoney = sum_atpMoney + Val(dtRpt1.Rows(intCnt)("暫付數") & "")
                sum_Acm00Balance = sum_Acm00Balance + Val(dtRpt1.Rows(intCnt)("簽證餘額") & "")
                dtRpt1.Rows(intCnt)("GroupNo") = Format(DataCnt, strDef)
                dtRpt1.Rows(intCnt)("DataNo") = Format(GroupCnt, "00000")
                dtRpt1.Rows(intCnt)("DataDate") = strDateStr
                ' On the last row the open plan 小計 and unit 總計 are written out, each with the next
                ' DataNo. Rows (U1,P1), (U1,P2), (U2,P1) get DataNo 00001, 00003 and 00006; totals
                ' take 00002 (小計), 00004 and 00005 (小計, 總計), then 00007 and 00008. DataNo 00001 to
                ' 00005 are in group 001 and the rest in 002.
                If intCnt = dtRpt1.Rows.Count - 1 Then

                    GroupCnt = GroupCnt + 1
                    Dim newRow As DataRow = dtRpt1.NewRow()

                    newRow("GroupNo") = Format(DataCnt, strDef)
                    newRow("DataNo") = Format(GroupCnt, "00000")
                    newRow("DataDate") = strDateStr
                    newRow("摘要") = "小計"

                    newRow("簽證數") = sum_acvMoney
                    newRow("實付數") = sum_actMoney
                    newRow("暫付數") = sum_atpMoney
                    newRow("簽證餘額") = sum_Acm00Balance
                    dtRpt1.Rows.InsertAt(newRow, intCnt)
                    intCnt = intCnt + 1
                    strInitBgtNo = dtRpt1.Rows(intCnt)("acmWorkUnitNo") & ""

                    sum_acvMoney = 0
                    sum_actMoney = 0
                    sum_atpMoney = 0
                    sum_Acm00Balance = 0

                    GroupCnt = GroupCnt + 1
                    Dim newRow2 As DataRow = dtRpt1.NewRow()

                    newRow2("GroupNo") = Format(DataCnt, strDef)
                    newRow2("DataNo") = Format(GroupCnt, "00000")
                    newRow2("摘要") = "總計"

                    newRow2("簽證數") = All_sum_acvMoney
                    newRow2("實付數") = All_sum_actMoney
                    newRow2("暫付數") = All_sum_atpMoney
                    newRow2("簽證餘額") = All_sum_Acm00Balance
                    dtRpt1.Rows.InsertAt(newRow2, intCnt)
                    intCnt = intCnt + 1
                    All_sum_acvMoney = 0
                    All_sum_actMoney = 0
                    All_sum_atpMoney = 0
                    All_sum_Acm00Balance = 0

                End If

            Else

                ' Same unit with a new plan: the plan 小計 is inserted ahead of this row and the
                ' plan sum restarts, while the unit sum carries on.
                If strInitPlan <> dtRpt1.Rows(intCnt)("acvPlanCode") & "" Then

                    GroupCnt = GroupCnt + 1

                    Dim newRow As DataRow = dtRpt1.NewRow()

                    newRow("GroupNo") = Format(DataCnt, strDef)
                    newRow("DataNo") = Format(GroupCnt, "00000")
                    newRow("DataDate") = strDateStr
                    newRow("摘要") = "小計"

                    newRow("簽證數") = sum_acvMoney
                    newRow("實付數") = sum_actMoney
                    newRow("暫付數") = sum_atpMoney
                    newRow("簽證餘額") = sum_Acm00Balance
                    dtRpt1.Rows.InsertAt(newRow, intCnt)
                    intCnt = intCnt + 1
                    strInitPlan = dtRpt1.Rows(intCnt)("acvPlanCode") & ""
                    sum_acvMoney = 0
                    sum_actMoney = 0
                    sum_atpMoney = 0
                    sum_Acm00Balance = 0
                End If

                GroupCnt = GroupCnt + 1
                dtRpt1.Rows(intCnt)("GroupNo") = Format(DataCnt, strDef)
                dtRpt1.Rows(intCnt)("DataNo") = Format(GroupCnt, "00000")
                dtRpt1.Rows(intCnt)("DataDate") = strDateStr

                sum_acvMoney = sum_acvMoney + Val(dtRpt1.Rows(intCnt)("簽證數") & "")
                sum_actMoney = sum_actMoney + Val(dtRpt1.Rows(intCnt)("實付數") & "")
                sum_atpMoney = sum_atpMoney + Val(dtRpt1.Rows(intCnt)("暫付數") & "")
                sum_Acm00Balance = sum_Acm00Balance + Val(dtRpt1.Rows(intCnt)("簽證餘額") & "")

                All_sum_acvMoney = All_sum_acvMoney + Val(dtRpt1.Rows(intCnt)("簽證數") & "")
                All_sum_actMoney = All_sum_actMoney + Val(dtRpt1.Rows(intCnt)("實付數") & "")
                All_sum_atpMoney = All_sum_atpMoney + Val(dtRpt1.Rows(intCnt)("暫付數") & "")
                All_sum_Acm00Balance = All_sum_Acm00Balance + Val(dtRpt1.Rows(intCnt)("簽證餘額") & "")

                If intCnt = dtRpt1.Rows.Count - 1 Then

                    GroupCnt = GroupCnt + 1
                    Dim newRow As DataRow = dtRpt1.NewRow()

                    newRow("GroupNo") = Format(DataCnt, strDef)
                    newRow("DataNo") = Format(GroupCnt, "00000")
                    newRow("DataDate") = strDateStr
                    newRow("摘要") = "小計"

                    newRow("簽證數") = sum_acvMoney
                    newRow("實付數") = sum_actMoney
                    newRow("暫付數") = sum_atpMoney
                    newRow("簽證餘額") = sum_Acm00Balance
                    dtRpt1.Rows.InsertAt(newRow, intCnt)
                    intCnt = intCnt + 1
                    strInitBgtNo = dtRpt1.Rows(intCnt)("acmWorkUnitNo") & ""

                    sum_acvMoney = 0
                    sum_actMoney = 0
                    sum_atpMoney = 0
                    sum_Acm00Balance = 0

                    GroupCnt = GroupCnt + 1
                    Dim newRow2 As DataRow = dtRpt1.NewRow()

                    newRow2("GroupNo") = Format(DataCnt, strDef)
                    newRow2("DataNo") = Format(GroupCnt, "00000")

                    newRow2("摘要") = "總計"

                    newRow2("簽證數") = All_sum_acvMoney
                    newRow2("實付數") = All_sum_actMoney
                    newRow2("暫付數") = All_sum_atpMoney
                    newRow2("簽證餘額") = All_sum_Acm00Balance
                    dtRpt1.Rows.InsertAt(newRow2, intCnt)
                    intCnt = intCnt + 1
                    All_sum_acvMoney = 0
                    All_sum_actMoney = 0
                    All_sum_atpMoney = 0
                    All_sum_Acm00Balance = 0

                End If
            End If

            ' Steps past the row just handled; inserted totals were already skipped by the
            ' increments above, so each detail row is handled once.
            intCnt = intCnt + 1
        Loop

        Return dtRpt1
    End Function
End Class
