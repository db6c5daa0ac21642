' Builds the rows of a summary report of approval documents for one fiscal year, inserting
' subtotal and total rows between detail rows. Source rows come from GetRpt06DT, are sorted by
' outlay year (newest first) and plan code, and each row is matched to its level-3 plan with a
' lookup over one shared open connection. Running sums are kept in three sets: per plan (and
' budget year) group, per budget year, and for the whole report. A subtotal row is emitted when
' the plan or budget year changes, and a year total is emitted when the budget year changes. After
' the last row, closing subtotal, year total and grand total rows are added, and the new table
' replaces the source table as the result.
Imports System.Data.SqlClient
Imports ToolsFun
Imports System.Web.HttpContext
Imports DB.LSBAct.DAT
Imports DB.BasicData
Imports DB.SystemData
Imports DB.CDCFun
Imports System.Web.UI
Imports ComponentArt.Web.UI


Partial Public Class ReportClass

#Region " 101年版核定書總表 ShowRpt06_V2 "
    Public Shared Function ShowRpt06_V2(Optional ByVal GroupOrder As String = Nothing, Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing, Optional ByVal acmYear As Integer = Nothing, _
    Optional ByVal acmTeaCode As String = Nothing, Optional ByVal acvOutlayYear As Integer = Nothing, Optional ByVal acvBgtSourceCode As String = Nothing, _
    Optional ByVal acvAccKind As String = Nothing, Optional ByVal acmBgtUnitNo As String = Nothing, Optional ByVal acmWorkUnitNo As String = Nothing, Optional ByVal acvBizCode As String = Nothing, _
    Optional ByVal plnPlanCode As String = Nothing, Optional ByVal oulOutlayCode As String = Nothing, Optional ByVal acmWorkUserNo As String = Nothing, Optional ByVal acmMemo As String = Nothing, _
    Optional ByVal acmPayName As String = Nothing, Optional ByVal acmWordNum As String = Nothing, Optional ByVal acmProdCaseNum As String = Nothing, Optional ByVal ChkV2Flag As Boolean = False, _
    Optional ByVal ChkV2ResFlag As Boolean = False, Optional ByVal ChkPrePayFlag As Boolean = False, Optional ByVal ChkNoFinalFlag As Boolean = False, Optional ByVal SelectField As String = Nothing, _
    Optional ByRef SQL As String = Nothing, Optional ByRef Params As System.Data.IDataParameterCollection = Nothing, _
    Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1, Optional ByVal Filter As String = Nothing, Optional ByVal parPayName As String = Nothing) As System.Data.DataTable
        Dim ChkAllYear0Flag As Object = False
        Dim myDS As System.Data.DataTable = New System.Data.DataTable
        Dim k As Integer
        Dim myRowNo As Integer = 0
        ' One connection is opened for the whole report and reused by every plan lookup in the
        ' loop; it is closed just before returning.
        Dim myConn As SqlClient.SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        myConn.Open()

        Dim myStartDate As String = WebDateFun.StrToDate(SDateStr, 0)
        Dim myEndDate As String = WebDateFun.StrToDate(EDateStr, 0)

        ' These locals, not the parameters, are what the source query receives, so nothing it does
        ' to its arguments can change EDateStr or acmYear, which the budget lookups and the
        ' DataDate captions still read later.
        Dim xxEDateStr As String = EDateStr
        Dim xxSDateStr As String = SDateStr
        Dim xxacmYear As Integer = acmYear
        Dim xxacvOutlayYear As Integer = acvOutlayYear
        Dim xxacmBgtUnitNo As String = acmBgtUnitNo
        Dim xxacmWorkUnitNo As String = acmWorkUnitNo
        Dim xxplnPlanCode As String = plnPlanCode
        Dim xxoulOutlayCode As String = oulOutlayCode
        Dim xxacmWordNum As String = acmWordNum
        Dim xxSelectField As String = SelectField

        Dim mySQL As String = Nothing, myParams As System.Data.IDataParameterCollection = Nothing
        ' Fetches the raw detail rows. The month arguments are fixed at -1 and the filter
        ' arguments at Nothing here, whatever the caller passed for them.
        myDS = GetRpt06DT(xxEDateStr, xxSDateStr, xxacmYear, xxacvOutlayYear, _
                                 xxacmBgtUnitNo, xxacmWorkUnitNo, xxplnPlanCode, xxoulOutlayCode, _
                                 xxacmWordNum, xxSelectField, mySQL, myParams, -1, -1, Nothing, Nothing, parPayName)

        ' The output table has every column untyped, so the money columns hold whatever value is
        ' assigned to them, and the grouping logic below sets ColorVal to 36 on subtotal rows and
        ' to 15 on year and grand total rows.
        Dim myNewDS As System.Data.DataTable = New System.Data.DataTable
        myNewDS.Columns.Add("DataNo")
        '--回傳結果欄位 --
        myNewDS.Columns.Add("AcmYear")
        myNewDS.Columns.Add("PayName")
        myNewDS.Columns.Add("AcmMemo")
        myNewDS.Columns.Add("Visa2Money")
        myNewDS.Columns.Add("ContractDate")
        myNewDS.Columns.Add("ContractBDate")
        myNewDS.Columns.Add("ContractEDate")
        myNewDS.Columns.Add("acvPlanCode")
        myNewDS.Columns.Add("PlanName")
        myNewDS.Columns.Add("AcpPayMoney")
        myNewDS.Columns.Add("VisaMoney")
        myNewDS.Columns.Add("ReserveMoney")
        myNewDS.Columns.Add("TotalMoney")
        myNewDS.Columns.Add("DataDate")
        myNewDS.Columns.Add("MyField1")
        myNewDS.Columns.Add("acmWordNum")
        myNewDS.Columns.Add("acmBgtYear")
        myNewDS.Columns.Add("WorkDepName")
        myNewDS.Columns.Add("FootMemo")
        With myNewDS.Columns
            .Add("gov_y")
            .Add("gov_n")
            .Add("auth_a")
            .Add("auth_s")
            .Add("auth_o")
            .Add("report_y")
            .Add("report_n")
            .Add("judge_y")
            .Add("judge_n")
            .Add("proc_s")
            .Add("proc_p")
            .Add("proc_o")
            .Add("check_y")
            .Add("check_n")
            .Add("memo1")
        End With
        myNewDS.Columns.Add("ColorVal")
        ' OldPlanCode, OldPlanName, OldOutlayYear and OldBgtYear describe the group that is
        ' currently open. They are compared with each new row to decide when to close that group.
        ' OldBgtYear starts at 0, so the first row always counts as a year change.
        Dim OldPlanCode As String = "", OldPlanName As String = ""
        Dim OldOutlayYear As String = ""
        Dim OldBgtYear As Integer = 0
        ' The MySum0x/4x/99 set accumulates per plan group, MySum02/42/53/54/59 accumulates per
        ' budget year, and MySum51/52/55/56/58 accumulates over the whole report. The per-plan and
        ' per-year sets are zeroed after their total row is written.
        Dim MySum01 As Double, MySum41 As Double, MySum99 As Double, MySum43 As Double, MySum44 As Double
        Dim MySum51 As Double, MySum52 As Double, MySum58 As Double, MySum55 As Double, MySum56 As Double
        Dim MySum02 As Double, MySum42 As Double, MySum59 As Double, MySum53 As Double, MySum54 As Double
        Dim MyTotalBudgetVal As Double = 0

        If myDS.Rows.Count > 0 Then
            myDS.DefaultView.RowFilter = ""
            ' Sorting on the default view decides the grouping. Consecutive rows with the same
            ' plan and budget year form one subtotal group, so groups are only correct as far as
            ' this order keeps such rows together.
            myDS.DefaultView.Sort = "acvOutlayYear Desc, acvPlanCode"
        End If
        If myDS.DefaultView.Count > 0 Then
            For k = 0 To myDS.DefaultView.Count - 1
                ' Looks up the plan for this row's outlay year whose code is a prefix of the row's
                ' acvPlanCode and whose level range covers level 3. For example, a row code ABC123
                ' matches a plan ABC whose plnLevel to plnLevelEnd range includes 3. Results are
                ' ordered by codPlanCode, and only the first match is used.
                Dim mySQL1 As String = DB.BasicData.DAT.BasicData.GetPlanSql(" Select plnPlanCode, " & _
                                                              " plnPlanName, codCodeVer " _
                                                              , myDS.DefaultView(k)("acvOutlayYear"), Nothing, Nothing, "2", Nothing, Nothing, FaceData:=False, _
                                                              Filter:=" And ('" & myDS.DefaultView(k)("acvPlanCode") & "' LIKE plnPlanCode + '%') AND (3 BETWEEN plnLevel AND ISNULL(plnLevelEnd, plnLevel))", _
                                                              IsReturnTable:=1, OrderBy:="codPlanCode")
                Dim objtran22 As SqlTransaction = Nothing
                Dim objTable = MsDbFun.GetDbTable(mySQL1, , myConn, objtran22, -1)
                Dim TmpPlanCode As String
                Dim TmpPlanName As String
                ' When no plan matches, code and name become empty strings. All such rows then
                ' group together under an empty plan.
                If objTable.Rows.Count > 0 Then
                    TmpPlanCode = objTable.Rows(0)("plnPlanCode")
                    TmpPlanName = objTable.Rows(0)("plnPlanName")
                Else
                    TmpPlanCode = ""
                    TmpPlanName = ""
                End If
                ' Closes the previous plan group when the matched plan or the budget year differs
                ' from the open group's. The first row is excluded because nothing is open yet. A
                ' budget year change therefore always produces a subtotal before the year total
                ' below.
                If (OldPlanCode <> TmpPlanCode OrElse OldBgtYear <> Val(myDS.DefaultView(k)("acmBgtYear") & "")) And k > 0 Then
                    '加入一筆為小計
                    Dim aNewRow As System.Data.DataRow = myNewDS.NewRow
                    myRowNo += 1
                    aNewRow("DataNo") = Format(myRowNo, "0000#")

                    aNewRow("AcmYear") = ""
                    aNewRow("PayName") = ""
                    aNewRow("AcmMemo") = "小計"
                    aNewRow("Visa2Money") = MySum01
                    aNewRow("ContractDate") = ""
                    aNewRow("ContractBDate") = ""
                    aNewRow("ContractEDate") = ""
                    aNewRow("acvPlanCode") = OldPlanCode
                    aNewRow("ColorVal") = 36

                    aNewRow("AcpPayMoney") = MySum41
                    aNewRow("VisaMoney") = MySum44
                    aNewRow("ReserveMoney") = MySum43
                    aNewRow("TotalMoney") = MySum99

                    aNewRow("DataDate") = "中華民國 " & acmYear & " 年度"

                    ' The budget is fetched for the group being closed, using OldOutlayYear and
                    ' OldPlanCode, because those have not yet been moved on to the current row.
                    Dim TmpBudget2 As Double = Val(DB.LSBAct.DAT.ReportFun.GetBudgetVal(EDateStr, Nothing, -1, -1, acmYear, Nothing, OldOutlayYear, Nothing, Nothing, Nothing, Nothing, Nothing, OldPlanCode, "0251", Nothing, 0, 0, 0, 0) & "") '取內控額度
                    ' The budget is appended to the plan name, and added to the report-wide
                    ' budget, only when the group's outlay year equals the report year. Groups
                    ' from other outlay years get a subtotal row with no PlanName.
                    If OldOutlayYear = acmYear Or ChkAllYear0Flag = True Then
                        ' Shown in thousands with rounding. For example, 12,345,678 divided by
                        ' 1000 is formatted with #,0 as 12,346.
                        aNewRow("PlanName") = OldPlanName & "(預算總數 " & Format(TmpBudget2 / 1000, "#,0") & "千元)"
                        MyTotalBudgetVal = MyTotalBudgetVal + TmpBudget2
                    End If
                    myNewDS.Rows.Add(aNewRow)

                    OldPlanCode = TmpPlanCode
                    OldPlanName = TmpPlanName
                    MySum01 = 0
                    MySum41 = 0
                    MySum44 = 0
                    MySum43 = 0
                    MySum99 = 0
                End If
                ' Updated only after the plan subtotal is written, so that subtotal's budget
                ' lookup still sees the previous group's outlay year.
                OldOutlayYear = myDS.DefaultView(k)("acvOutlayYear")
                ' A budget year change also closes the year total. Its label uses the previous
                ' row's budget year, since the sums cover the rows before this one.
                If OldBgtYear <> Val(myDS.DefaultView(k)("acmBgtYear") & "") Then
                    If k > 0 Then
                        '加入一筆為小計
                        Dim aNewRow As System.Data.DataRow = myNewDS.NewRow
                        myRowNo += 1
                        aNewRow("DataNo") = Format(myRowNo, "0000#")

                        aNewRow("AcmYear") = ""
                        aNewRow("PayName") = ""
                        aNewRow("AcmMemo") = Val(myDS.DefaultView(k - 1)("acmBgtYear") & "") & "年度總計"
                        aNewRow("Visa2Money") = MySum02
                        aNewRow("ContractDate") = ""
                        aNewRow("ContractBDate") = ""
                        aNewRow("ContractEDate") = ""
                        aNewRow("acvPlanCode") = OldPlanCode
                        aNewRow("ColorVal") = 15

                        aNewRow("AcpPayMoney") = MySum42
                        aNewRow("VisaMoney") = MySum54
                        aNewRow("ReserveMoney") = MySum53
                        aNewRow("TotalMoney") = MySum59

                        aNewRow("DataDate") = "中華民國 " & acmYear & " 年度"
                        myNewDS.Rows.Add(aNewRow)
                        MySum02 = 0
                        MySum42 = 0
                        MySum54 = 0
                        MySum53 = 0
                        MySum59 = 0
                    End If
                    OldBgtYear = Val(myDS.DefaultView(k)("acmBgtYear") & "")
                End If
                ' Detail row for the current source row. DataNo is the running row counter padded
                ' to five digits, for example 7 becomes 00007.
                Dim aNewRow1 As System.Data.DataRow = myNewDS.NewRow
                myRowNo += 1
                aNewRow1("DataNo") = Format(myRowNo, "0000#")
                aNewRow1("AcmYear") = myDS.DefaultView(k)("AcmYear")
                aNewRow1("PayName") = myDS.DefaultView(k)("廠商")
                aNewRow1("AcmMemo") = myDS.DefaultView(k)("摘要")

                aNewRow1("Visa2Money") = myDS.DefaultView(k)("決標金額")
                ' The case date is converted, slashes become dots, and a leading zero on the year
                ' part is dropped. For example, a result of 099/05/01 becomes 99.05.01. An empty
                ' date stays empty.
                Dim aDate As String = DB.Base.BIZ.BaseBiz.WDateToCDate(myDS.DefaultView(k)("acmProdCaseVDate") & "").Replace("/", ".")
                If aDate <> "" Then
                    If Left(aDate.Split(".")(0), 1) = "0" Then
                        aDate = Right(aDate, aDate.Length - 1)
                    End If
                End If
                aNewRow1("ContractDate") = aDate

                ' The contract start date falls back to the case date when ContractBDate is empty,
                ' and then goes through the same conversion and zero trimming.
                If CStr(myDS.DefaultView(k)("ContractBDate") & "") <> "" Then
                    aDate = CStr(myDS.DefaultView(k)("ContractBDate") & "")
                Else
                    aDate = CStr(myDS.DefaultView(k)("acmProdCaseVDate") & "")
                End If
                aDate = DB.Base.BIZ.BaseBiz.WDateToCDate(aDate).Replace("/", ".")
                If aDate <> "" Then
                    If Left(aDate.Split(".")(0), 1) = "0" Then
                        aDate = Right(aDate, aDate.Length - 1)
                    End If
                End If
                aNewRow1("ContractBDate") = aDate

                ' With no ContractEDate, the mark date is converted and trimmed like the dates
                ' above. A stored ContractEDate is used as given, with only trimming of spaces and
                ' slash-to-dot replacement, and no conversion or zero stripping.
                If CStr(myDS.DefaultView(k)("ContractEDate") & "") = "" Then
                    aDate = DB.Base.BIZ.BaseBiz.WDateToCDate(CStr(myDS.DefaultView(k)("acpMarkDate") & "")).Replace("/", ".")
                    If aDate <> "" Then
                        If Left(aDate.Split(".")(0), 1) = "0" Then
                            aDate = Right(aDate, aDate.Length - 1)
                        End If
                    End If
                Else
                    aDate = Trim(CStr(myDS.DefaultView(k)("ContractEDate") & "")).Replace("/", ".")
                End If
                aNewRow1("ContractEDate") = aDate
                aNewRow1("WorkDepName") = myDS.DefaultView(k)("WorkDepName") & ""
                aNewRow1("FootMemo") = myDS.DefaultView(k)("FootMemo") & ""
                ' When neither gov flag is set in the source, the mark is derived: gov_y when
                ' acmno2 is a positive number, otherwise gov_n.
                If CStr(myDS.DefaultView(k)("gov_y") & "") = "" AndAlso CStr(myDS.DefaultView(k)("gov_n") & "") = "" Then
                    If Val(myDS.DefaultView(k)("acmno2") & "") > 0 Then
                        aNewRow1("gov_y") = "V"
                        aNewRow1("gov_n") = ""
                    Else
                        aNewRow1("gov_y") = ""
                        aNewRow1("gov_n") = "V"
                    End If
                Else
                    aNewRow1("gov_y") = myDS.DefaultView(k)("gov_y")
                    aNewRow1("gov_n") = myDS.DefaultView(k)("gov_n")
                End If
                aNewRow1("auth_a") = myDS.DefaultView(k)("auth_a")
                aNewRow1("auth_s") = myDS.DefaultView(k)("auth_s")
                aNewRow1("auth_o") = myDS.DefaultView(k)("auth_o")
                ' Blank flag groups get a default mark: report_y for report, proc_s for proc, and
                ' check_n for check. Source values are copied when any flag in the group is set.
                If CStr(myDS.DefaultView(k)("report_y") & "") = "" AndAlso CStr(myDS.DefaultView(k)("report_n") & "") = "" Then
                    aNewRow1("report_y") = "V"
                    aNewRow1("report_n") = ""
                Else
                    aNewRow1("report_y") = myDS.DefaultView(k)("report_y")
                    aNewRow1("report_n") = myDS.DefaultView(k)("report_n")
                End If
                aNewRow1("judge_y") = myDS.DefaultView(k)("judge_y")
                aNewRow1("judge_n") = myDS.DefaultView(k)("judge_n")
                If CStr(myDS.DefaultView(k)("proc_s") & "") = "" AndAlso CStr(myDS.DefaultView(k)("proc_p") & "") = "" AndAlso CStr(myDS.DefaultView(k)("proc_o") & "") = "" Then
                    aNewRow1("proc_s") = "V"
                    aNewRow1("proc_p") = ""
                    aNewRow1("proc_o") = ""
                Else
                    aNewRow1("proc_s") = myDS.DefaultView(k)("proc_s")
                    aNewRow1("proc_p") = myDS.DefaultView(k)("proc_p")
                    aNewRow1("proc_o") = myDS.DefaultView(k)("proc_o")
                End If
                If CStr(myDS.DefaultView(k)("check_y") & "") = "" AndAlso CStr(myDS.DefaultView(k)("check_n") & "") = "" Then
                    aNewRow1("check_y") = ""
                    aNewRow1("check_n") = "V"
                Else
                    aNewRow1("check_y") = myDS.DefaultView(k)("check_y")
                    aNewRow1("check_n") = myDS.DefaultView(k)("check_n")
                End If
                aNewRow1("memo1") = myDS.DefaultView(k)("memo1")

                aNewRow1("acvPlanCode") = TmpPlanCode
                aNewRow1("PlanName") = TmpPlanName
                ' The detail row's plan becomes the open group, so the next row's comparison and
                ' the next subtotal refer to it.
                OldPlanCode = aNewRow1("acvPlanCode")
                OldPlanName = aNewRow1("PlanName")
                ' Val turns an empty or non-numeric amount into 0, so missing amounts add nothing
                ' to the row total or to the sums. For example, actual payment 100, advance 20 and
                ' reserved 5 give TotalMoney 125.
                aNewRow1("AcpPayMoney") = Val(myDS.DefaultView(k)("實支金額") & "")
                aNewRow1("VisaMoney") = Val(myDS.DefaultView(k)("暫付金額") & "")
                aNewRow1("ReserveMoney") = Val(myDS.DefaultView(k)("保留金額") & "")
                aNewRow1("TotalMoney") = Val(aNewRow1("AcpPayMoney") & "") + Val(aNewRow1("VisaMoney") & "") + Val(aNewRow1("ReserveMoney") & "")
                aNewRow1("DataDate") = "中華民國 " & acmYear & " 年度"

                aNewRow1("acmBgtYear") = Val(myDS.DefaultView(k)("acmBgtYear") & "")
                aNewRow1("acmWordNum") = myDS.DefaultView(k)("acmWordNum")
                ' Each row's award, actual, advance and reserved amounts and its row total are
                ' added to all three sum sets at once. This keeps plan subtotals, year totals and
                ' the grand total consistent with the detail rows.
                MySum01 += Val(myDS.DefaultView(k)("決標金額") & "")
                MySum41 += Val(myDS.DefaultView(k)("實支金額") & "")
                MySum44 += Val(myDS.DefaultView(k)("暫付金額") & "")
                MySum43 += Val(myDS.DefaultView(k)("保留金額") & "")
                MySum99 += Val(aNewRow1("AcpPayMoney") & "") + Val(aNewRow1("VisaMoney") & "") + Val(aNewRow1("ReserveMoney") & "")
                MySum02 += Val(myDS.DefaultView(k)("決標金額") & "")
                MySum42 += Val(myDS.DefaultView(k)("實支金額") & "")
                MySum54 += Val(myDS.DefaultView(k)("暫付金額") & "")
                MySum53 += Val(myDS.DefaultView(k)("保留金額") & "")
                MySum59 += Val(aNewRow1("AcpPayMoney") & "") + Val(aNewRow1("VisaMoney") & "") + Val(aNewRow1("ReserveMoney") & "")
                MySum51 += Val(myDS.DefaultView(k)("決標金額") & "")
                MySum52 += Val(myDS.DefaultView(k)("實支金額") & "")
                MySum56 += Val(myDS.DefaultView(k)("暫付金額") & "")
                MySum55 += Val(myDS.DefaultView(k)("保留金額") & "")
                MySum58 = MySum58 + Val(aNewRow1("AcpPayMoney") & "") + Val(aNewRow1("VisaMoney") & "") + Val(aNewRow1("ReserveMoney") & "")
                myNewDS.Rows.Add(aNewRow1)
                ' On the last source row, the still-open plan group and budget year are closed,
                ' and the report-wide total is appended.
                If k = myDS.DefaultView.Count - 1 Then
                    '加入一筆為小計
                    Dim aNewRow As System.Data.DataRow = myNewDS.NewRow
                    myRowNo += 1
                    aNewRow("DataNo") = Format(myRowNo, "0000#")

                    aNewRow("AcmYear") = ""
                    aNewRow("PayName") = ""
                    aNewRow("AcmMemo") = "小計"
                    aNewRow("Visa2Money") = MySum01
                    aNewRow("ContractDate") = ""
                    aNewRow("ContractBDate") = ""
                    aNewRow("ContractEDate") = ""
                    aNewRow("ColorVal") = 36
                    aNewRow("acvPlanCode") = TmpPlanCode
                    aNewRow("AcpPayMoney") = MySum41
                    aNewRow("VisaMoney") = MySum44
                    aNewRow("ReserveMoney") = MySum43
                    aNewRow("TotalMoney") = MySum99

                    aNewRow("DataDate") = "中華民國 " & acmYear & " 年度"
                    ' Same budget lookup as for a mid-report subtotal, but the name comes from
                    ' TmpPlanName, which here equals the open group's plan name.
                    Dim TmpBudget1 As Double = Val(DB.LSBAct.DAT.ReportFun.GetBudgetVal(EDateStr, Nothing, -1, -1, acmYear, Nothing, OldOutlayYear, Nothing, Nothing, Nothing, Nothing, Nothing, OldPlanCode, "0251", Nothing, 0, 0, 0, 0) & "") '取內控額度
                    If OldOutlayYear = acmYear Or ChkAllYear0Flag = True Then
                        aNewRow("PlanName") = TmpPlanName & "(預算總數 " & Format(TmpBudget1 / 1000, "#,0") & "千元)"
                        MyTotalBudgetVal = MyTotalBudgetVal + TmpBudget1
                    End If
                    myNewDS.Rows.Add(aNewRow)

                    '加入一筆為年度小計
                    aNewRow = myNewDS.NewRow
                    myRowNo += 1
                    aNewRow("DataNo") = Format(myRowNo, "0000#")

                    aNewRow("AcmYear") = ""
                    aNewRow("PayName") = ""
                    aNewRow("AcmMemo") = Val(myDS.DefaultView(k)("acmBgtYear") & "") & "年度總計"
                    aNewRow("Visa2Money") = MySum02
                    aNewRow("ContractDate") = ""
                    aNewRow("ContractBDate") = ""
                    aNewRow("ContractEDate") = ""
                    aNewRow("acvPlanCode") = OldPlanCode
                    aNewRow("ColorVal") = 15

                    aNewRow("AcpPayMoney") = MySum42
                    aNewRow("VisaMoney") = MySum54
                    aNewRow("ReserveMoney") = MySum53
                    aNewRow("TotalMoney") = MySum59

                    aNewRow("DataDate") = "中華民國 " & acmYear & " 年度"
                    myNewDS.Rows.Add(aNewRow)
                    MySum02 = 0
                    MySum42 = 0
                    MySum53 = 0
                    MySum59 = 0

                    '小計總計數
                    aNewRow = myNewDS.NewRow
                    myRowNo += 1
                    aNewRow("DataNo") = Format(myRowNo, "0000#")
                    aNewRow("AcmYear") = ""
                    aNewRow("PayName") = ""
                    ' The grand total row carries the report-wide award, actual and reserved sums.
                    ' Its PlanName and MyField1 both show the budgets accumulated from subtotals
                    ' whose outlay year matched the report year, in thousands.
                    aNewRow("AcmMemo") = "總計"
                    aNewRow("Visa2Money") = MySum51
                    aNewRow("ContractDate") = ""
                    aNewRow("ContractBDate") = ""
                    aNewRow("ContractEDate") = ""
                    aNewRow("ColorVal") = 15
                    aNewRow("acvPlanCode") = ""
                    aNewRow("PlanName") = "預算總數 " & Format(MyTotalBudgetVal / 1000, "#,0") & "千元"
                    aNewRow("AcpPayMoney") = MySum52
                    aNewRow("VisaMoney") = dblMyTotalTempPay
                    aNewRow("ReserveMoney") = MySum55
                    aNewRow("TotalMoney") = MySum58
                    aNewRow("DataDate") = "中華民國 " & acmYear & " 年度"
                    aNewRow("MyField1") = "預算總數 " & Format(MyTotalBudgetVal / 1000, "#,0") & "千元"
                    myNewDS.Rows.Add(aNewRow)

                    OldPlanCode = ""
                    MySum01 = 0
                    MySum41 = 0
                    MySum99 = 0

                End If
            Next
        Else
            ' With no source rows, the report consists of one subtotal row with zero amounts and
            ' no DataNo. This gives the consumer at least one row to bind.
            Dim aNewRow1 As System.Data.DataRow = myNewDS.NewRow
            aNewRow1("AcmYear") = ""
            aNewRow1("PayName") = ""
            aNewRow1("AcmMemo") = "小計"
            aNewRow1("Visa2Money") = 0
            aNewRow1("ContractDate") = ""
            aNewRow1("ContractBDate") = ""
            aNewRow1("ContractEDate") = ""
            aNewRow1("ColorVal") = 36

            aNewRow1("acvPlanCode") = ""
            aNewRow1("PlanName") = ""
            aNewRow1("AcpPayMoney") = 0
            aNewRow1("VisaMoney") = "0"
            aNewRow1("ReserveMoney") = "0"
            aNewRow1("TotalMoney") = 0
            aNewRow1("DataDate") = "中華民國 " & acmYear & " 年度"
            myNewDS.Rows.Add(aNewRow1)
        End If
        ' The built table replaces the source table as the value returned to the caller.
        myDS = myNewDS

        myDS.Dispose()

        MsDbFun.CloseConn(myConn)
        Return myDS
    End Function
#End Region

End Class
