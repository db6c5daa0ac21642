' Turns the rows returned by GetRpt06DT into a printable procurement-case control table, one
' detail row per source row, sorted by outlay year (newest first) and then plan code. Each source
' row's plan code is matched to a third-level plan through a per-row query on one shared
' connection, and the plan code and name go on the detail row. Consecutive rows are grouped by
' matched plan and by budget year. A 小計 row closes each plan group and a 年度總計 row closes each
' budget year, and after the last row a subtotal, a year total and a 總計 grand-total row are added.
' Three sets of running sums (plan, year, grand) feed these rows and are cleared only at the
' matching break.
Imports DB.Base.BIZ
Imports DB.CDCFun.DAT
Imports ToolsFun

Partial Public Class ReportClass

    '傳回 TABLE, EDateStr：結束日期, SDateStr：起始日期, 政府採購法案件管制表
    Public Shared Function ShowRpt06_V1(Optional ByVal GroupOrder As String = Nothing _
    , Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing _
    , Optional ByVal acmYear As Integer = 0, Optional ByVal acmTeaCode As String = Nothing _
    , Optional ByVal acvOutlayYear As Integer = 0, Optional ByVal acvBgtSourceCode As String = Nothing _
    , Optional ByVal acvAccKind As String = Nothing, Optional ByVal acmBgtUnitNo As String = Nothing _
    , Optional ByVal acmWorkUnitNo As String = Nothing, Optional ByVal acvBizCode As String = Nothing _
    , Optional ByVal plnPlanCode As String = Nothing, Optional ByVal oulOutlayCode As String = Nothing _
    , Optional ByVal acmWorkUserNo As String = Nothing, Optional ByVal acmMemo As String = Nothing _
    , Optional ByVal acmPayName As String = Nothing, Optional ByVal acmWordNum As String = Nothing _
    , Optional ByVal acmProdCaseNum As String = Nothing, Optional ByVal ChkV2Flag As Boolean = False _
    , Optional ByVal ChkV2ResFlag As Boolean = False, Optional ByVal ChkPrePayFlag As Boolean = False _
    , Optional ByVal ChkNoFinalFlag As Boolean = False, Optional ByVal SelectField As String = Nothing _
    , Optional ByRef SQL As String = Nothing, Optional ByRef Params As IDataParameterCollection = Nothing _
    , Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1, Optional ByVal Filter As String = Nothing _
    , Optional ByVal parPayName As String = Nothing) As DataTable
        ' Flag is never reassigned below, so the `Flag = True` tests always fail and the budget
        ' label on a subtotal depends only on the outlay year matching acmYear.
        Dim Flag As Object = False                             '是否為三級科目
        Dim dTable As New DataTable
        Dim INrr As Integer
        ' Counts every emitted row (detail, subtotal and total alike), so DataNo numbers them all
        ' in one sequence.
        Dim RecordCount As Integer = 0
        ' One connection is opened here and reused for the plan lookup run for every source row.
        ' It is closed at the end, also when a step fails.
        Dim TempConn As SqlClient.SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        TempConn.Open()
        Try
        Dim sdate As String = WebDateFun.StrToDate(SDateStr, 0)
        Dim edate As String = WebDateFun.StrToDate(EDateStr, 0)
        Dim TSDateStr As String = EDateStr
        Dim TEDateStr As String = SDateStr
        Dim TacmYear As Integer = acmYear
        Dim TacvOutlayYear As Integer = acvOutlayYear
        Dim TacmBgtUnitNo As String = acmBgtUnitNo
        Dim TacmWorkUnitNo As String = acmWorkUnitNo
        Dim TplnPlanCode As String = plnPlanCode
        Dim ToulOutlayCode As String = oulOutlayCode
        Dim TacmWordNum As String = acmWordNum
        Dim TSelectField As String = SelectField
        Dim ExpDT As DataTable
        Dim sumt8 As Double, sumt9 As Double, sumt10 As Double, sumt11 As Double
        Dim sumt0 As Double, sumt1 As Double, sumt2 As Double, sumt3 As Double, sumt4 As Double, sumt5 As Double, sumt6 As Double, sumt7 As Double
        Dim drNew As DataRow
        Dim TSQL As String = Nothing
        Dim TParams As IDataParameterCollection = Nothing
        ' The source rows must carry acvOutlayYear, acvPlanCode, acmBgtYear, the Chinese-named
        ' amount, vendor and memo columns, the contract date columns and the check-mark columns
        ' read in the loop, or the indexers below throw.
        dTable = GetRpt06DT(TSDateStr, TEDateStr, TacmYear, TacvOutlayYear, TacmBgtUnitNo, TacmWorkUnitNo, TplnPlanCode, ToulOutlayCode, TacmWordNum, TSelectField, TSQL, TParams, -1, -1, Nothing, Nothing, parPayName)

        ' Columns added by name only are String columns, so every number stored in this table is
        ' kept as text and is read back through Val.
        ExpDT = New DataTable
        ExpDT.Columns.Add("DataNo")
        ExpDT.Columns.Add("AcmYear")
        ExpDT.Columns.Add("PayName")
        ExpDT.Columns.Add("AcmMemo")
        ExpDT.Columns.Add("Visa2Money")
        ExpDT.Columns.Add("ContractDate")
        ExpDT.Columns.Add("ContractBDate")
        ExpDT.Columns.Add("ContractEDate")
        ExpDT.Columns.Add("acvPlanCode")
        ExpDT.Columns.Add("PlanName")
        ExpDT.Columns.Add("AcpPayMoney")
        ExpDT.Columns.Add("VisaMoney")
        ExpDT.Columns.Add("ReserveMoney")
        ExpDT.Columns.Add("TotalMoney")
        ExpDT.Columns.Add("DataDate")
        ExpDT.Columns.Add("MyField1")
        ExpDT.Columns.Add("acmWordNum")
        ExpDT.Columns.Add("acmBgtYear")
        ExpDT.Columns.Add("WorkDepName")
        ExpDT.Columns.Add("FootMemo")
        ' These columns hold check marks: a cell is "V" or empty, and each _y/_n (or _s/_p/_o)
        ' group is read as one choice.
        With ExpDT.Columns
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
        ExpDT.Columns.Add("ColorVal")

        ' XXX and YYY hold the plan code and name of the group now open; ZZZ holds the outlay year
        ' of the previous source row, which the budget lookup for a closing subtotal needs.
        Dim XXX As String = "", YYY As String = "", ZZZ As String = ""
        Dim acmBgtYear As Integer = 0 '年度
        ' Grand budget sum: it grows by one plan budget each time a closing subtotal passes the
        ' outlay-year test, and ends up in MyField1 of the grand-total row.
        Dim PlanProjectMoney As Double = 0

        ' All later reads go through DefaultView, so this sort order fixes the order of detail
        ' rows and where the group breaks fall.
        If dTable.Rows.Count > 0 Then
            dTable.DefaultView.RowFilter = ""
            dTable.DefaultView.Sort = "acvOutlayYear Desc, acvPlanCode"
        End If

        Dim PlanValue As String, planname As String
        Dim d3DT As DataTable
        Dim carWashTime As String
        If dTable.DefaultView.Count > 0 Then
            For INrr = 0 To dTable.DefaultView.Count - 1
                ' Looks up the plan whose code is a prefix of the row's acvPlanCode and whose
                ' level range covers level 3, for that row's outlay year; single quotes are
                ' doubled so a code with a quote cannot end the SQL literal.
                Dim SQLstr As String = DB.BasicData.DAT.BasicData.GetPlanSql(" Select plnPlanCode, " &
                                        " plnPlanName, codCodeVer ", dTable.DefaultView.Item(INrr)("acvOutlayYear"),
                                        Nothing, Nothing, "2", Nothing, Nothing, False,
                                        " And ('" & Replace(dTable.DefaultView.Item(INrr)("acvPlanCode") & "", "'", "''") & "' LIKE plnPlanCode + '%') " &
                                               "AND (3 BETWEEN plnLevel AND ISNULL(plnLevelEnd, plnLevel))",
                                        1, "codPlanCode")
                d3DT = ToolsFun.MsDbFun.GetDbTable(SQLstr, Nothing, TempConn, Nothing, -1)
                ' If no plan matches, the row gets an empty plan code and name, and all such rows
                ' fall into one empty-code group.
                If d3DT.Rows.Count > 0 Then
                    PlanValue = d3DT.Rows(0).Item("plnPlanCode")
                    planname = d3DT.Rows(0).Item("plnPlanName")
                Else
                    PlanValue = ""
                    planname = ""
                End If

                ' Breaks are found only between consecutive rows in view order. A change of
                ' matched plan or of budget year closes the open plan group, so a year change
                ' always yields a 小計 row before the 年度總計 row. The first row (INrr = 0) never
                ' closes a group.
                If (XXX <> PlanValue OrElse acmBgtYear <> Val(dTable.DefaultView.Item(INrr).Item("acmBgtYear") & "")) And INrr > 0 Then
                    drNew = ExpDT.NewRow
                    RecordCount = RecordCount + 1
                    ' The pattern pads to five digits, e.g. RecordCount 7 gives "00007".
                    drNew("DataNo") = Format(RecordCount, "0000#")
                    drNew("AcmYear") = ""
                    drNew("PayName") = ""
                    drNew("AcmMemo") = "小計"
                    drNew("Visa2Money") = sumt0
                    drNew("ContractDate") = ""
                    drNew("ContractBDate") = ""
                    drNew("ContractEDate") = ""
                    drNew("acvPlanCode") = XXX
                    drNew("ColorVal") = 36
                    drNew("AcpPayMoney") = sumt1
                    drNew("VisaMoney") = "0"
                    drNew("ReserveMoney") = sumt3
                    drNew("TotalMoney") = sumt2
                    drNew("DataDate") = "中華民國 " & acmYear & " 年度"

                    ' Gets the budget of the group being closed, using its plan code XXX and the
                    ' previous row's outlay year ZZZ.
                    Dim TTrueYear As Double = Val(DB.LSBAct.DAT.ReportFun.GetBudgetVal(EDateStr, Nothing, -1, -1, acmYear, Nothing, ZZZ, Nothing, Nothing, Nothing, Nothing, Nothing, XXX, "0251", Nothing, 0, 0, 0, 0) & "")

                    ' The budget is shown, in thousands, only when the closed group's outlay year
                    ' equals acmYear. For example, 2,345,600 / 1000 = 2345.6, which formats to
                    ' "2,346".
                    If ZZZ = acmYear Or Flag = True Then
                        drNew("PlanName") = YYY & "(預算總數 " & Format(TTrueYear / 1000, "#,0") & "千元)"
                        PlanProjectMoney = PlanProjectMoney + TTrueYear
                    End If
                    ExpDT.Rows.Add(drNew)

                    ' Opens the new group and clears the plan-level sums. The year and grand sums
                    ' keep running.
                    XXX = PlanValue
                    YYY = planname
                    sumt0 = 0 '決
                    sumt1 = 0 '實
                    sumt3 = 0 '保
                    sumt2 = 0 '總
                End If

                ' Set only after the break test above, so that test still saw the previous row's
                ' outlay year.
                ZZZ = dTable.DefaultView.Item(INrr).Item("acvOutlayYear")

                ' The year total is written for the year just ended, so its label comes from the
                ' previous row (INrr - 1). acmBgtYear starts at 0, so the first row only records
                ' its year.
                If acmBgtYear <> Val(dTable.DefaultView.Item(INrr).Item("acmBgtYear") & "") Then
                    If INrr > 0 Then
                        drNew = ExpDT.NewRow
                        RecordCount = RecordCount + 1
                        drNew("DataNo") = Format(RecordCount, "0000#")
                        drNew("AcmYear") = ""
                        drNew("PayName") = ""
                        drNew("AcmMemo") = Val(dTable.DefaultView.Item(INrr - 1).Item("acmBgtYear") & "") & "年度總計"
                        drNew("Visa2Money") = sumt7
                        drNew("ContractDate") = ""
                        drNew("ContractBDate") = ""
                        drNew("ContractEDate") = ""
                        drNew("acvPlanCode") = XXX
                        drNew("ColorVal") = 15
                        drNew("AcpPayMoney") = sumt8
                        drNew("VisaMoney") = "0"
                        drNew("ReserveMoney") = sumt10
                        drNew("TotalMoney") = sumt9
                        drNew("DataDate") = "中華民國 " & acmYear & " 年度"
                        ExpDT.Rows.Add(drNew)
                        sumt7 = 0
                        sumt8 = 0
                        sumt10 = 0
                        sumt9 = 0
                    End If
                    acmBgtYear = Val(dTable.DefaultView.Item(INrr).Item("acmBgtYear") & "")
                End If

                '建立資料列(NoteRow)。 
                drNew = ExpDT.NewRow
                RecordCount = RecordCount + 1
                ' Detail row: copies the case fields and fills any check-mark group left blank in
                ' the source with a default.
                drNew("DataNo") = Format(RecordCount, "0000#")

                drNew("AcmYear") = dTable.DefaultView.Item(INrr)("AcmYear")
                drNew("PayName") = dTable.DefaultView.Item(INrr)("廠商")
                drNew("AcmMemo") = dTable.DefaultView.Item(INrr)("摘要")
                drNew("Visa2Money") = dTable.DefaultView.Item(INrr)("決標金額")

                ' Converts the date, then turns "/" into "." and drops one leading zero of the
                ' year part. For example, "099.05.03" becomes "99.05.03", but "009.01.02" only
                ' becomes "09.01.02".
                carWashTime = BaseBiz.WDateToCDate(dTable.DefaultView.Item(INrr)("acmProdCaseVDate") & "").Replace("/", ".")
                If carWashTime <> "" Then
                    If Left(carWashTime.Split(".")(0), 1) = "0" Then
                        carWashTime = Right(carWashTime, carWashTime.Length - 1)
                    End If
                End If
                drNew("ContractDate") = carWashTime

                ' The start date falls back to acmProdCaseVDate when ContractBDate is blank, and
                ' is then converted and trimmed the same way.
                If dTable.DefaultView.Item(INrr)("ContractBDate") & "" <> "" Then
                    carWashTime = dTable.DefaultView.Item(INrr)("ContractBDate") & ""   '契約開始日期
                Else
                    carWashTime = dTable.DefaultView.Item(INrr)("acmProdCaseVDate") & ""   '契約開始日期
                End If
                carWashTime = BaseBiz.WDateToCDate(carWashTime).Replace("/", ".")

                If carWashTime <> "" Then
                    If Left(carWashTime.Split(".")(0), 1) = "0" Then
                        carWashTime = Right(carWashTime, carWashTime.Length - 1)
                    End If
                End If
                drNew("ContractBDate") = carWashTime

                ' With no ContractEDate, acpMarkDate is converted and zero-trimmed. A given
                ' ContractEDate is only trimmed and has "/" swapped for "."; it is not converted.
                If dTable.DefaultView.Item(INrr)("ContractEDate") & "" = "" Then
                    carWashTime = BaseBiz.WDateToCDate(dTable.DefaultView.Item(INrr)("acpMarkDate") & "").Replace("/", ".")   '契約結束日期 
                    If carWashTime <> "" Then
                        If Left(carWashTime.Split(".")(0), 1) = "0" Then
                            carWashTime = Right(carWashTime, carWashTime.Length - 1)
                        End If
                    End If
                Else
                    carWashTime = Trim(dTable.DefaultView.Item(INrr)("ContractEDate") & "").Replace("/", ".")   '契約結束日期 
                End If
                drNew("ContractEDate") = carWashTime

                drNew("WorkDepName") = dTable.DefaultView.Item(INrr)("WorkDepName") & ""
                drNew("FootMemo") = dTable.DefaultView.Item(INrr)("FootMemo") & ""

                ' With both marks blank, the mark is derived: acmno2 above 0 ticks gov_y,
                ' otherwise gov_n. Otherwise both source marks are copied as they are.
                If dTable.DefaultView.Item(INrr)("gov_y") & "" = "" AndAlso
                   dTable.DefaultView.Item(INrr)("gov_n") & "" = "" Then
                    If Val(dTable.DefaultView.Item(INrr)("acmno2") & "") > 0 Then
                        drNew("gov_y") = "V"
                        drNew("gov_n") = ""
                    Else
                        drNew("gov_y") = ""
                        drNew("gov_n") = "V"
                    End If
                Else
                    drNew("gov_y") = dTable.DefaultView.Item(INrr)("gov_y")
                    drNew("gov_n") = dTable.DefaultView.Item(INrr)("gov_n")
                End If

                drNew("auth_a") = dTable.DefaultView.Item(INrr)("auth_a")
                drNew("auth_s") = dTable.DefaultView.Item(INrr)("auth_s")
                drNew("auth_o") = dTable.DefaultView.Item(INrr)("auth_o")
                ' With both blank, report_y is ticked by default.
                If dTable.DefaultView.Item(INrr)("report_y") & "" = "" AndAlso
                   dTable.DefaultView.Item(INrr)("report_n") & "" = "" Then
                    drNew("report_y") = "V"
                    drNew("report_n") = ""
                Else
                    drNew("report_y") = dTable.DefaultView.Item(INrr)("report_y")
                    drNew("report_n") = dTable.DefaultView.Item(INrr)("report_n")
                End If

                drNew("judge_y") = dTable.DefaultView.Item(INrr)("judge_y")
                drNew("judge_n") = dTable.DefaultView.Item(INrr)("judge_n")

                ' With all three blank, proc_s is ticked by default.
                If dTable.DefaultView.Item(INrr)("proc_s") & "" = "" AndAlso
                   dTable.DefaultView.Item(INrr)("proc_p") & "" = "" AndAlso
                   dTable.DefaultView.Item(INrr)("proc_o") & "" = "" Then
                    drNew("proc_s") = "V"
                    drNew("proc_p") = ""
                    drNew("proc_o") = ""
                Else
                    drNew("proc_s") = dTable.DefaultView.Item(INrr)("proc_s")
                    drNew("proc_p") = dTable.DefaultView.Item(INrr)("proc_p")
                    drNew("proc_o") = dTable.DefaultView.Item(INrr)("proc_o")
                End If

                ' With both blank, check_n is ticked, the reverse of the report default.
                If dTable.DefaultView.Item(INrr)("check_y") & "" = "" AndAlso
                   dTable.DefaultView.Item(INrr)("check_n") & "" = "" Then
                    drNew("check_y") = ""
                    drNew("check_n") = "V"
                Else
                    drNew("check_y") = dTable.DefaultView.Item(INrr)("check_y")
                    drNew("check_n") = dTable.DefaultView.Item(INrr)("check_n")
                End If
                drNew("memo1") = dTable.DefaultView.Item(INrr)("memo1")

                drNew("acvPlanCode") = PlanValue
                drNew("PlanName") = planname

                ' Read back from the row just filled, so XXX and YYY equal this row's PlanValue
                ' and planname; the next row's break test compares against them.
                XXX = drNew("acvPlanCode")
                YYY = drNew("PlanName")
                drNew("AcpPayMoney") = Val(dTable.DefaultView.Item(INrr)("實支金額") & "")
                drNew("VisaMoney") = "0"
                drNew("ReserveMoney") = Val(dTable.DefaultView.Item(INrr)("保留金額") & "")

                ' VisaMoney is always "0" here, so the total is paid plus reserved. For example,
                ' 1200 paid and 300 reserved gives "1500".
                drNew("TotalMoney") = Val(drNew("AcpPayMoney") & "") +
                                      Val(drNew("VisaMoney") & "") +
                                      Val(drNew("ReserveMoney") & "")
                drNew("DataDate") = "中華民國 " & acmYear & " 年度"
                drNew("acmBgtYear") = Val(dTable.DefaultView.Item(INrr)("acmBgtYear") & "")
                drNew("acmWordNum") = dTable.DefaultView.Item(INrr)("acmWordNum")

                ' Plan-level sums, cleared at each plan or year break and written to the 小計 rows.
                sumt0 = sumt0 +
                        Val(dTable.DefaultView.Item(INrr)("決標金額") & "")
                sumt1 = sumt1 +
                        Val(dTable.DefaultView.Item(INrr)("實支金額") & "")
                sumt3 = sumt3 +
                        Val(dTable.DefaultView.Item(INrr)("保留金額") & "")
                sumt2 = sumt2 + Val(drNew("AcpPayMoney") & "") +
                              Val(drNew("VisaMoney") & "") +
                              Val(drNew("ReserveMoney") & "")
                ' Budget-year sums, cleared only when the year changes and written to the 年度總計
                ' rows.
                sumt7 = sumt7 + Val(dTable.DefaultView.Item(INrr)("決標金額") & "")
                sumt8 = sumt8 + Val(dTable.DefaultView.Item(INrr)("實支金額") & "")
                sumt10 = sumt10 + Val(dTable.DefaultView.Item(INrr)("保留金額") & "")
                sumt9 = sumt9 + Val(drNew("AcpPayMoney") & "") +
                           Val(drNew("VisaMoney") & "") +
                           Val(drNew("ReserveMoney") & "")

                '累計
                sumt4 = sumt4 + Val(dTable.DefaultView.Item(INrr)("決標金額") & "")
                ' Grand sums (with sumt4 above), never cleared inside the loop; they feed only the
                ' final 總計 row.
                sumt5 = sumt5 + Val(dTable.DefaultView.Item(INrr)("實支金額") & "")
                sumt11 = sumt11 + Val(dTable.DefaultView.Item(INrr)("保留金額") & "")
                sumt6 = sumt6 + Val(drNew("AcpPayMoney") & "") +
                           Val(drNew("VisaMoney") & "") +
                           Val(drNew("ReserveMoney") & "")
                ExpDT.Rows.Add(drNew)

                ' No later row exists to trigger a break, so the last row closes the plan group,
                ' the budget year and the report itself, in that order.
                If INrr = dTable.DefaultView.Count - 1 Then   '到最後一筆才壓統計過來的項目 
                    '建立資料列(NoteRow)。 
                    drNew = ExpDT.NewRow
                    RecordCount = RecordCount + 1
                    drNew("DataNo") = Format(RecordCount, "0000#")
                    drNew("AcmYear") = ""
                    drNew("PayName") = ""
                    drNew("AcmMemo") = "小計"
                    drNew("Visa2Money") = sumt0
                    drNew("ContractDate") = ""
                    drNew("ContractBDate") = ""
                    drNew("ContractEDate") = ""
                    drNew("ColorVal") = 36
                    drNew("acvPlanCode") = PlanValue
                    drNew("AcpPayMoney") = sumt1
                    drNew("VisaMoney") = "0"
                    drNew("ReserveMoney") = sumt3
                    drNew("TotalMoney") = sumt2
                    drNew("DataDate") = "中華民國 " & acmYear & " 年度"

                    ' ZZZ now holds the current row's outlay year, and the label uses planname,
                    ' because the group being closed is the current one.
                    Dim TTrueYear As Double = Val(DB.LSBAct.DAT.ReportFun.GetBudgetVal(EDateStr, Nothing, -1, -1, acmYear, Nothing, ZZZ, Nothing, Nothing, Nothing, Nothing, Nothing, XXX, "0251", Nothing, 0, 0, 0, 0) & "")

                    If ZZZ = acmYear Or Flag = True Then
                        drNew("PlanName") = planname & "(預算總數 " & Format(TTrueYear / 1000, "#,0") & "千元)"
                        PlanProjectMoney = PlanProjectMoney + TTrueYear
                    End If
                    ExpDT.Rows.Add(drNew)

                    ' Year total for the last budget year, labelled from the current row.
                    drNew = ExpDT.NewRow
                    RecordCount = RecordCount + 1
                    drNew("DataNo") = Format(RecordCount, "0000#")
                    drNew("AcmYear") = ""
                    drNew("PayName") = ""
                    drNew("AcmMemo") = Val(dTable.DefaultView.Item(INrr).Item("acmBgtYear") & "") & "年度總計"
                    drNew("Visa2Money") = sumt7
                    drNew("ContractDate") = ""
                    drNew("ContractBDate") = ""
                    drNew("ContractEDate") = ""
                    drNew("acvPlanCode") = XXX
                    drNew("ColorVal") = 15
                    drNew("AcpPayMoney") = sumt8
                    drNew("VisaMoney") = "0"
                    drNew("ReserveMoney") = sumt10
                    drNew("TotalMoney") = sumt9
                    drNew("DataDate") = "中華民國 " & acmYear & " 年度"
                    ExpDT.Rows.Add(drNew)
                    sumt7 = 0
                    sumt8 = 0
                    sumt10 = 0
                    sumt9 = 0

                    ' The grand-total row's PlanName shows the last plan's budget (TTrueYear from
                    ' just above), while MyField1 shows the summed PlanProjectMoney.
                    drNew = ExpDT.NewRow
                    RecordCount = RecordCount + 1
                    drNew("DataNo") = Format(RecordCount, "0000#")
                    drNew("AcmYear") = ""
                    drNew("PayName") = ""
                    drNew("AcmMemo") = "總計"
                    drNew("Visa2Money") = sumt4
                    drNew("ContractDate") = ""
                    drNew("ContractBDate") = ""
                    drNew("ContractEDate") = ""
                    drNew("ColorVal") = 15
                    drNew("acvPlanCode") = ""
                    drNew("PlanName") = "預算總數 " & Format(TTrueYear / 1000, "#,0") & "千元"
                    drNew("AcpPayMoney") = sumt5
                    drNew("VisaMoney") = "0"
                    drNew("ReserveMoney") = sumt11
                    drNew("TotalMoney") = sumt6
                    drNew("DataDate") = "中華民國 " & acmYear & " 年度"
                    drNew("MyField1") = "預算總數 " & Format(PlanProjectMoney / 1000, "#,0") & "千元"
                    ExpDT.Rows.Add(drNew)

                    ' Leaves the running state empty once the final rows are written.
                    XXX = ""
                    sumt0 = 0 '決
                    sumt1 = 0 '實
                    sumt2 = 0 '總
                End If
            Next
        Else
            ' With no source rows, the result is a single all-zero 小計 row with no DataNo.
            drNew = ExpDT.NewRow
            drNew("AcmYear") = ""
            drNew("PayName") = ""
            drNew("AcmMemo") = "小計"
            drNew("Visa2Money") = 0
            drNew("ContractDate") = ""
            drNew("ContractBDate") = ""
            drNew("ContractEDate") = ""
            drNew("ColorVal") = 36
            drNew("acvPlanCode") = ""
            drNew("PlanName") = ""
            drNew("AcpPayMoney") = 0
            drNew("VisaMoney") = "0"
            drNew("ReserveMoney") = "0"
            drNew("TotalMoney") = 0
            drNew("DataDate") = "中華民國 " & acmYear & " 年度"
            ExpDT.Rows.Add(drNew)
        End If

        ' The built table replaces the source table as the result.
        dTable = ExpDT
        dTable.Dispose()
        Finally
            ' Runs even when a query or conversion above throws, so the shared lookup connection
            ' is always closed.
            MsDbFun.CloseConn(TempConn)
        End Try
        Return dTable
    End Function
End Class
