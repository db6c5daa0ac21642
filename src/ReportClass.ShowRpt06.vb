' Builds a printable contract and payment report as a new DataTable from the rows that GetRpt06DT
' returns. The source rows are sorted by outlay year (newest first) and plan code. Each row is
' matched to a level-3 plan through a per-row query on one shared connection. The loop writes one
' detail row per source row, a "小計" row whenever the plan or budget year changes, a "年度總計" row
' whenever the budget year changes, and a closing "總計" row with a total budget label. The query
' text and parameters from GetRpt06DT are passed back through the ByRef SQL and Params arguments.
Imports System.Data
Imports System.Data.SqlClient

Imports ToolFun = ToolsFun.MsDbFun
Imports DateFun = ToolsFun.WebDateFun

Imports Rep = DB.LSBAct.DAT.ReportFun
Imports BaseBiz = DB.Base.BIZ.BaseBiz


Partial Public Class ReportClass

    ''' <summary>
    ''' Of the filter arguments, only the dates, years, unit numbers, plan and outlay codes,
    ''' acmWordNum, SelectField and parPayName reach GetRpt06DT. EMonth, SMonth and Filter are not
    ''' forwarded; -1, -1 and Nothing are passed in their place.
    ''' </summary>
    Public Shared Function ShowRpt06(Optional ByVal GroupOrder As String = Nothing, _
                                     Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing, Optional ByVal acmYear As Integer = Nothing, _
                                     Optional ByVal acmTeaCode As String = Nothing, Optional ByVal acvOutlayYear As Integer = Nothing, Optional ByVal acvBgtSourceCode As String = Nothing, Optional ByVal acvAccKind As String = Nothing, _
                                     Optional ByVal acmBgtUnitNo As String = Nothing, Optional ByVal acmWorkUnitNo As String = Nothing, Optional ByVal acvBizCode As String = Nothing, Optional ByVal plnPlanCode As String = Nothing, Optional ByVal oulOutlayCode As String = Nothing, Optional ByVal acmWorkUserNo As String = Nothing, _
                                     Optional ByVal acmMemo As String = Nothing, Optional ByVal acmPayName As String = Nothing, Optional ByVal acmWordNum As String = Nothing, Optional ByVal acmProdCaseNum As String = Nothing, Optional ByVal ChkV2Flag As Boolean = Nothing, _
                                     Optional ByVal ChkV2ResFlag As Boolean = Nothing, Optional ByVal ChkPrePayFlag As Boolean = Nothing, Optional ByVal ChkNoFinalFlag As Boolean = Nothing, _
                                     Optional ByVal SelectField As String = Nothing, Optional ByRef SQL As String = Nothing, Optional ByRef Params As IDataParameterCollection = Nothing, Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1, Optional ByVal Filter As String = Nothing, Optional ByVal parPayName As String = Nothing) As DataTable

        ' objFlag is False and is never reassigned here, so whether a subtotal gets a budget label
        ' depends only on the outlay-year test.
        Dim objFlag As Object = False

        Dim DT As New DataTable
        Dim i As Integer
        Dim RecordNo As Integer

        ' The connection is opened before the Try, so a failure in NewConn or Open skips the
        ' Finally. Once open, it is closed in Finally even if building the report throws.
        Dim cn As SqlConnection = ToolFun.NewConn(Nothing, Nothing) : cn.Open()
        Try
        Dim CDateStr As String = DateFun.StrToDate(SDateStr, 0)
        Dim EcDateStr As String = DateFun.StrToDate(EDateStr, 0)

        Dim SelDateStr1 As String = EDateStr
        Dim SelDateStr2 As String = SDateStr
        Dim SelacmYear As Integer = acmYear
        Dim SelacvOutlayYear As Integer = acvOutlayYear
        Dim SelacmBgtUnitNo As String = acmBgtUnitNo
        Dim SelacmWorkUnitNo As String = acmWorkUnitNo
        Dim SelplanCode As String = plnPlanCode
        Dim SeloulOutlayCode As String = oulOutlayCode
        Dim SelMoneyCase As String = acmWordNum
        Dim SelSelectField As String = SelectField
        Dim TmpDT2 As DataTable

        Dim tmpPlan, tmpFiel3, tmpOutlay As String
        Dim BgtYear As Integer
        ' There are three tiers of accumulators. The plain names hold the current plan subtotal,
        ' the now prefix holds the grand total across all rows, and the tot prefix holds the
        ' current budget-year total; totMoney sums the budget amounts shown on subtotals.
        Dim V2Money, ApMoney, SumMoney, ReserveMoney, VisaMoney As Double
        Dim nowV2Money, nowApMoney, nowSumMoney, nowReserveMoney, nowVisaMoney As Double
        Dim totV2Money, totApMoney, totSumMoney, totReserveMoney, totVisaMoney, totMoney As Double
        Dim NewDR As DataRow
        Dim RtnSQL As String = Nothing, FinParams As IDataParameterCollection = Nothing
        ' The filters are passed as local copies. RtnSQL and FinParams receive the query text and
        ' parameter collection, which are then handed to the caller's ByRef SQL and Params.
        DT = GetRpt06DT(SelDateStr1, SelDateStr2, SelacmYear, SelacvOutlayYear, _
                        SelacmBgtUnitNo, SelacmWorkUnitNo, SelplanCode, SeloulOutlayCode, _
                        SelMoneyCase, SelSelectField, RtnSQL, FinParams, -1, -1, Nothing, Nothing, parPayName)
        SQL = RtnSQL : Params = FinParams

        ' Columns added by name alone are String-typed, so money values are stored as text. This
        ' is why later sums re-parse them with Val.
        TmpDT2 = New DataTable
        TmpDT2.Columns.Add("DataNo")
        TmpDT2.Columns.Add("AcmYear")
        TmpDT2.Columns.Add("PayName")
        TmpDT2.Columns.Add("AcmMemo")
        TmpDT2.Columns.Add("Visa2Money")
        TmpDT2.Columns.Add("ContractDate")
        TmpDT2.Columns.Add("ContractBDate")
        TmpDT2.Columns.Add("ContractEDate")

        TmpDT2.Columns.Add("acvPlanCode")
        TmpDT2.Columns.Add("PlanName")

        TmpDT2.Columns.Add("AcpPayMoney")
        TmpDT2.Columns.Add("VisaMoney")
        TmpDT2.Columns.Add("ReserveMoney")
        TmpDT2.Columns.Add("TotalMoney")
        TmpDT2.Columns.Add("DataDate")

        TmpDT2.Columns.Add("MyField1")
        TmpDT2.Columns.Add("acmWordNum")
        TmpDT2.Columns.Add("acmBgtYear")
        TmpDT2.Columns.Add("WorkDepName")
        TmpDT2.Columns.Add("FootMemo")
        ' These check-mark columns hold "V" or an empty string. When the source leaves both or all
        ' options blank, the detail loop fills in a default.
        With TmpDT2.Columns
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

        ' ColorVal is 36 on subtotal rows and 15 on year and grand-total rows. Detail rows leave
        ' it empty.
        TmpDT2.Columns.Add("ColorVal")

        ' tmpPlan, tmpFiel3, tmpOutlay and BgtYear carry the previous row's group keys between
        ' iterations. The break tests compare against them before they are overwritten.
        tmpPlan = ""
        tmpFiel3 = ""
        tmpOutlay = ""
        BgtYear = 0

        totMoney = 0
        If DT.Rows.Count > 0 Then
            DT.DefaultView.RowFilter = ""
            ' Sorting by outlay year descending, then plan code, keeps rows of one plan adjacent,
            ' which the subtotal breaks depend on. The loop walks the DefaultView, not the Rows
            ' collection.
            DT.DefaultView.Sort = "acvOutlayYear Desc, acvPlanCode"
        End If

        Dim nText As String
        If DT.DefaultView.Count > 0 Then

            For i = 0 To DT.DefaultView.Count - 1
                ' This finds plans whose plnPlanCode is a prefix of the row's acvPlanCode and
                ' whose level range contains 3, where a missing plnLevelEnd means the single level
                ' plnLevel. For example, code "510123" matches plan "5101". Single quotes are
                ' doubled so the code can be embedded in the SQL literal.
                Dim PlanSql As String = DB.BasicData.DAT.BasicData.GetPlanSql(" Select plnPlanCode,  plnPlanName, codCodeVer ", CInt(DT.DefaultView(i)("acvOutlayYear")), Nothing, Nothing, "2", Nothing, Nothing, False, _
                                    " And ('" & (DT.DefaultView(i)("acvPlanCode") & "").Replace("'", "''") & "' LIKE plnPlanCode + '%') " _
                                                & "AND (3 BETWEEN plnLevel AND ISNULL(plnLevelEnd, plnLevel))", 1, "codPlanCode")
                Dim MyVal As String
                Dim t1DT As DataTable
                Dim tmpCoutrantDate As String
                Dim Trans As SqlTransaction = Nothing
                ' The lookup reuses the open connection with no transaction, so every row issues
                ' its own query.
                t1DT = ToolFun.GetDbTable(PlanSql, Nothing, cn, Trans, -1)

                ' Only the first returned plan is used. When nothing matches, code and name become
                ' empty strings, so such rows group together under an empty plan.
                If t1DT.Rows.Count > 0 Then
                    nText = t1DT.Rows(0)("plnPlanCode")
                    MyVal = t1DT.Rows(0)("plnPlanName")
                Else
                    nText = ""
                    MyVal = ""
                End If
                ' A subtotal for the previous group is written before the current row when the
                ' plan or budget year changes. It is skipped on the first row, since no group
                ' exists yet. At this point tmpPlan, tmpFiel3 and tmpOutlay still describe the
                ' previous group.
                If (tmpPlan <> nText OrElse BgtYear <> Val(DT.DefaultView(i)("acmBgtYear") & "")) And i > 0 Then
                    NewDR = TmpDT2.NewRow()
                    RecordNo += 1
                    ' RecordNo numbers every emitted row, so subtotals and totals take sequence
                    ' numbers too. For example, 7 formats as "00007".
                    NewDR("DataNo") = Format(RecordNo, "0000#")
                    NewDR("AcmYear") = ""
                    NewDR("PayName") = ""
                    NewDR("AcmMemo") = "小計"
                    NewDR("Visa2Money") = V2Money
                    NewDR("ContractDate") = ""
                    NewDR("ContractBDate") = ""
                    NewDR("ContractEDate") = ""

                    NewDR("acvPlanCode") = tmpPlan
                    NewDR("ColorVal") = 36

                    NewDR("AcpPayMoney") = ApMoney
                    NewDR("VisaMoney") = VisaMoney
                    NewDR("ReserveMoney") = ReserveMoney
                    NewDR("TotalMoney") = SumMoney
                    NewDR("DataDate") = "中華民國 " & acmYear & " 年度"

                    ' The budget is looked up for the previous group's outlay year and plan. For
                    ' example, a TmpMoney of 12345678 is shown as "12,346" thousand.
                    Dim TmpMoney As Double = Val(Rep.GetBudgetVal(EDateStr, Nothing, -1, -1, acmYear, Nothing, CInt(tmpOutlay), Nothing, Nothing, Nothing, Nothing, Nothing, tmpPlan, "0251", Nothing, 0, 0, 0, 0) & "")
                    ' tmpOutlay is a String compared with the Integer acmYear. Only groups from
                    ' the report year get the budget label and add to totMoney; other groups keep
                    ' PlanName empty.
                    If tmpOutlay = acmYear Or objFlag = True Then
                        NewDR("PlanName") = tmpFiel3 & "(預算總數 " & Format(TmpMoney / 1000, "#,0") & "千元)"
                        totMoney += TmpMoney
                    End If

                    TmpDT2.Rows.Add(NewDR)
                    tmpFiel3 = MyVal
                    V2Money = 0
                    ApMoney = 0
                    VisaMoney = 0
                    ReserveMoney = 0
                    SumMoney = 0

                End If

                ' On a budget-year change, the previous year's total row is written after its last
                ' subtotal. On the first row only BgtYear is initialised, because it starts at 0.
                If BgtYear <> Val(DT.DefaultView(i)("acmBgtYear") & "") Then
                    If i > 0 Then
                        NewDR = TmpDT2.NewRow()
                        RecordNo += 1
                        NewDR("DataNo") = Format(RecordNo, "0000#")
                        NewDR("AcmYear") = ""
                        NewDR("PayName") = ""
                        ' The label takes the year from the previous row. For example, acmBgtYear
                        ' 105 gives "105年度總計".
                        NewDR("AcmMemo") = Val(DT.DefaultView(i - 1)("acmBgtYear") & "") & "年度總計"
                        NewDR("Visa2Money") = totV2Money
                        NewDR("ContractDate") = ""
                        NewDR("ContractBDate") = ""
                        NewDR("ContractEDate") = ""

                        NewDR("acvPlanCode") = tmpPlan
                        NewDR("ColorVal") = 15

                        NewDR("AcpPayMoney") = totApMoney
                        NewDR("VisaMoney") = totVisaMoney
                        NewDR("ReserveMoney") = totReserveMoney
                        NewDR("TotalMoney") = totSumMoney
                        NewDR("DataDate") = "中華民國 " & acmYear & " 年度"

                        ' Unlike the subtotal lookup, this call does not pass the fixed code
                        ' argument, and the result always sets PlanName.
                        Dim TmpMoney As Double = Val(Rep.GetBudgetVal(EDateStr, Nothing, -1, -1, acmYear, Nothing, CInt(tmpOutlay), Nothing, Nothing, Nothing, Nothing, Nothing, tmpPlan, Nothing, Nothing, 0, 0, 0, 0) & "")
                        NewDR("PlanName") = "預算總數 " & Format(TmpMoney / 1000, "#,0") & "千元"

                        TmpDT2.Rows.Add(NewDR)
                        totV2Money = 0
                        totApMoney = 0
                        totVisaMoney = 0
                        totReserveMoney = 0
                        totSumMoney = 0
                    End If
                    BgtYear = Val(DT.DefaultView(i)("acmBgtYear") & "")
                End If
                ' tmpOutlay is updated only after both break blocks, so those blocks use the
                ' previous group's outlay year.
                tmpOutlay = DT.DefaultView(i)("acvOutlayYear")

                NewDR = TmpDT2.NewRow()
                RecordNo += 1
                NewDR("DataNo") = Format(RecordNo, "0000#")
                NewDR("AcmYear") = DT.DefaultView(i)("AcmYear")
                NewDR("PayName") = DT.DefaultView(i)("廠商")
                NewDR("AcmMemo") = DT.DefaultView(i)("摘要")
                NewDR("Visa2Money") = DT.DefaultView(i)("決標金額")
                ' The converted date has "/" turned into "." and one leading character dropped
                ' when the first dot-separated part starts with "0". For example, "099.05.01"
                ' becomes "99.05.01".
                tmpCoutrantDate = BaseBiz.WDateToCDate(DT.DefaultView(i)("acmProdCaseVDate") & "").Replace("/", ".")
                If tmpCoutrantDate <> "" Then
                    If Left(tmpCoutrantDate.Split("."c)(0), 1) = "0" Then tmpCoutrantDate = Right(tmpCoutrantDate, tmpCoutrantDate.Length - 1)
                End If
                NewDR("ContractDate") = tmpCoutrantDate
                ' The start date falls back to acmProdCaseVDate when ContractBDate is blank. It is
                ' then converted and trimmed in the same way as the contract date.
                If DT.DefaultView(i)("ContractBDate") & "" <> "" Then
                    tmpCoutrantDate = DT.DefaultView(i)("ContractBDate") & ""
                Else
                    tmpCoutrantDate = DT.DefaultView(i)("acmProdCaseVDate") & ""
                End If
                tmpCoutrantDate = BaseBiz.WDateToCDate(tmpCoutrantDate).Replace("/", ".")
                If tmpCoutrantDate <> "" Then
                    If Left(tmpCoutrantDate.Split("."c)(0), 1) = "0" Then tmpCoutrantDate = Right(tmpCoutrantDate, tmpCoutrantDate.Length - 1)
                End If
                NewDR("ContractBDate") = tmpCoutrantDate
                ' A blank end date falls back to the converted acpMarkDate. A given ContractEDate
                ' is only trimmed and has "/" replaced; it is not converted or stripped of a
                ' leading zero.
                If DT.DefaultView(i)("ContractEDate") & "" = "" Then
                    tmpCoutrantDate = BaseBiz.WDateToCDate(DT.DefaultView(i)("acpMarkDate") & "").Replace("/", ".")
                    If tmpCoutrantDate <> "" Then
                        If Left(tmpCoutrantDate.Split("."c)(0), 1) = "0" Then tmpCoutrantDate = Right(tmpCoutrantDate, tmpCoutrantDate.Length - 1)
                    End If
                Else
                    tmpCoutrantDate = Trim(DT.DefaultView(i)("ContractEDate") & "").Replace("/", ".")
                End If
                NewDR("ContractEDate") = tmpCoutrantDate
                NewDR("WorkDepName") = DT.DefaultView(i)("WorkDepName") & ""
                NewDR("FootMemo") = DT.DefaultView(i)("FootMemo") & ""
                ' When both gov flags are blank, the choice is derived: an acmno2 greater than 0
                ' marks "gov_y", otherwise "gov_n".
                If DT.DefaultView(i)("gov_y") & "" = "" AndAlso DT.DefaultView(i)("gov_n") & "" = "" Then
                    If Val(DT.DefaultView(i)("acmno2") & "") > 0 Then
                        NewDR("gov_y") = "V" : NewDR("gov_n") = ""
                    Else
                        NewDR("gov_y") = "" : NewDR("gov_n") = "V"
                    End If
                Else
                    NewDR("gov_y") = DT.DefaultView(i)("gov_y") : NewDR("gov_n") = DT.DefaultView(i)("gov_n")
                End If
                NewDR("auth_a") = DT.DefaultView(i)("auth_a")
                NewDR("auth_s") = DT.DefaultView(i)("auth_s")
                NewDR("auth_o") = DT.DefaultView(i)("auth_o")
                ' Both report flags blank defaults to "report_y". Likewise, all proc flags blank
                ' defaults to "proc_s", and both check flags blank defaults to "check_n".
                If DT.DefaultView(i)("report_y") & "" = "" AndAlso DT.DefaultView(i)("report_n") & "" = "" Then
                    NewDR("report_y") = "V" : NewDR("report_n") = ""
                Else
                    NewDR("report_y") = DT.DefaultView(i)("report_y") : NewDR("report_n") = DT.DefaultView(i)("report_n")
                End If
                NewDR("judge_y") = DT.DefaultView(i)("judge_y")
                NewDR("judge_n") = DT.DefaultView(i)("judge_n")

                If DT.DefaultView(i)("proc_s") & "" = "" AndAlso DT.DefaultView(i)("proc_p") & "" = "" AndAlso DT.DefaultView(i)("proc_o") & "" = "" Then
                    NewDR("proc_s") = "V" : NewDR("proc_p") = "" : NewDR("proc_o") = ""
                Else
                    NewDR("proc_s") = DT.DefaultView(i)("proc_s") : NewDR("proc_p") = DT.DefaultView(i)("proc_p") : NewDR("proc_o") = DT.DefaultView(i)("proc_o")
                End If
                If DT.DefaultView(i)("check_y") & "" = "" AndAlso DT.DefaultView(i)("check_n") & "" = "" Then
                    NewDR("check_y") = "" : NewDR("check_n") = "V"
                Else
                    NewDR("check_y") = DT.DefaultView(i)("check_y") : NewDR("check_n") = DT.DefaultView(i)("check_n")
                End If
                NewDR("memo1") = DT.DefaultView(i)("memo1")

                NewDR("acvPlanCode") = nText
                NewDR("PlanName") = MyVal
                ' The current plan code and name become the keys for the next row's break test and
                ' the label text for its subtotal.
                tmpPlan = NewDR("acvPlanCode")
                tmpFiel3 = NewDR("PlanName")

                ' Val of a blank or DBNull-derived empty string yields 0. For example, amounts
                ' 100, 20 and blank give a TotalMoney of 120.
                NewDR("AcpPayMoney") = Val(DT.DefaultView(i)("實支金額") & "")
                NewDR("VisaMoney") = Val(DT.DefaultView(i)("暫付金額") & "")
                NewDR("ReserveMoney") = Val(DT.DefaultView(i)("保留金額") & "")
                NewDR("TotalMoney") = Val(NewDR("AcpPayMoney") & "") + Val(NewDR("VisaMoney") & "") + Val(NewDR("ReserveMoney") & "")
                NewDR("DataDate") = "中華民國 " & acmYear & " 年度"

                NewDR("acmBgtYear") = Val(DT.DefaultView(i)("acmBgtYear") & "")
                NewDR("acmWordNum") = DT.DefaultView(i)("acmWordNum")

                ' Each row adds to all three accumulator tiers at once. The row total is re-read
                ' from the String columns just written.
                V2Money += Val(DT.DefaultView(i)("決標金額") & "")
                ApMoney += Val(DT.DefaultView(i)("實支金額") & "")
                VisaMoney += Val(DT.DefaultView(i)("暫付金額") & "")
                ReserveMoney += Val(DT.DefaultView(i)("保留金額") & "")
                SumMoney += Val(NewDR("AcpPayMoney") & "") + Val(NewDR("VisaMoney") & "") + Val(NewDR("ReserveMoney") & "")

                totV2Money += Val(DT.DefaultView(i)("決標金額") & "")
                totApMoney += Val(DT.DefaultView(i)("實支金額") & "")
                totVisaMoney += Val(DT.DefaultView(i)("暫付金額") & "")
                totReserveMoney += Val(DT.DefaultView(i)("保留金額") & "")
                totSumMoney += Val(NewDR("AcpPayMoney") & "") + Val(NewDR("VisaMoney") & "") + Val(NewDR("ReserveMoney") & "")

                nowV2Money += Val(DT.DefaultView(i)("決標金額") & "")
                nowApMoney += Val(DT.DefaultView(i)("實支金額") & "")
                nowVisaMoney += Val(DT.DefaultView(i)("暫付金額") & "")
                nowReserveMoney += Val(DT.DefaultView(i)("保留金額") & "")
                nowSumMoney += Val(NewDR("AcpPayMoney") & "") + Val(NewDR("VisaMoney") & "") + Val(NewDR("ReserveMoney") & "")

                TmpDT2.Rows.Add(NewDR)

                ' The last row closes every open group in order: the plan subtotal, the
                ' budget-year total, and the grand total.
                If i = DT.DefaultView.Count - 1 Then
                    NewDR = TmpDT2.NewRow()
                    RecordNo += 1
                    NewDR("DataNo") = Format(RecordNo, "0000#")
                    NewDR("AcmYear") = ""
                    NewDR("PayName") = ""
                    NewDR("AcmMemo") = "小計"
                    NewDR("Visa2Money") = V2Money
                    NewDR("ContractDate") = ""
                    NewDR("ContractBDate") = ""
                    NewDR("ContractEDate") = ""

                    NewDR("ColorVal") = 36
                    NewDR("acvPlanCode") = nText
                    NewDR("AcpPayMoney") = ApMoney
                    NewDR("VisaMoney") = VisaMoney
                    NewDR("ReserveMoney") = ReserveMoney
                    NewDR("TotalMoney") = SumMoney
                    NewDR("DataDate") = "中華民國 " & acmYear & " 年度"

                    ' Here tmpOutlay and tmpPlan already hold the current row's values, because
                    ' there is no later row to trigger a break.
                    Dim TmpMoney As Double = Val(Rep.GetBudgetVal(EDateStr, Nothing, -1, -1, acmYear, Nothing, CInt(tmpOutlay), Nothing, Nothing, Nothing, Nothing, Nothing, tmpPlan, "0251", Nothing, 0, 0, 0, 0) & "")
                    If tmpOutlay = acmYear Or objFlag = True Then
                        ' The label uses MyVal, the current row's plan name, since tmpFiel3 was
                        ' just set to the same value.
                        NewDR("PlanName") = MyVal & "(預算總數 " & Format(TmpMoney / 1000, "#,0") & "千元)"
                        totMoney += TmpMoney
                    End If

                    TmpDT2.Rows.Add(NewDR)

                    NewDR = TmpDT2.NewRow()
                    RecordNo += 1
                    NewDR("DataNo") = Format(RecordNo, "0000#")
                    NewDR("AcmYear") = ""
                    NewDR("PayName") = ""
                    NewDR("AcmMemo") = Val(DT.DefaultView(i)("acmBgtYear") & "") & "年度總計"
                    NewDR("Visa2Money") = totV2Money
                    NewDR("ContractDate") = ""
                    NewDR("ContractBDate") = ""
                    NewDR("ContractEDate") = ""
                    NewDR("acvPlanCode") = tmpPlan
                    NewDR("ColorVal") = 15

                    NewDR("AcpPayMoney") = totApMoney
                    NewDR("VisaMoney") = totVisaMoney
                    NewDR("ReserveMoney") = totReserveMoney
                    NewDR("TotalMoney") = totSumMoney
                    NewDR("DataDate") = "中華民國 " & acmYear & " 年度"

                    ' The final year total reuses TmpMoney from the subtotal lookup above rather
                    ' than making a second lookup.
                    NewDR("PlanName") = "預算總數 " & Format(TmpMoney / 1000, "#,0") & "千元"
                    TmpDT2.Rows.Add(NewDR)
                    totV2Money = 0
                    totApMoney = 0
                    totReserveMoney = 0
                    totSumMoney = 0

                    NewDR = TmpDT2.NewRow()
                    RecordNo += 1
                    NewDR("DataNo") = Format(RecordNo, "0000#")
                    NewDR("AcmYear") = ""
                    NewDR("PayName") = ""
                    NewDR("AcmMemo") = "總計"
                    NewDR("Visa2Money") = nowV2Money
                    NewDR("ContractDate") = ""
                    NewDR("ContractBDate") = ""
                    NewDR("ContractEDate") = ""
                    NewDR("ColorVal") = 15
                    NewDR("acvPlanCode") = ""
                    NewDR("AcpPayMoney") = nowApMoney
                    NewDR("VisaMoney") = nowVisaMoney
                    NewDR("ReserveMoney") = nowReserveMoney
                    NewDR("TotalMoney") = nowSumMoney
                    NewDR("DataDate") = "中華民國 " & acmYear & " 年度"

                    ' Only the grand-total row sets MyField1, which carries the summed budget of
                    ' the labelled subtotals. For example, a totMoney of 2500000 gives "2,500".
                    NewDR("MyField1") = "預算總數 " & Format((totMoney / 1000), "#,0") & "千元"
                    TmpDT2.Rows.Add(NewDR)

                    tmpPlan = "" : V2Money = 0 : ApMoney = 0 : SumMoney = 0

                End If

            Next

        Else

            ' With no source rows, a single zero "小計" row is returned so the report still has a
            ' row. It has no DataNo.
            NewDR = TmpDT2.NewRow()
            NewDR("AcmYear") = ""
            NewDR("PayName") = ""
            NewDR("AcmMemo") = "小計"
            NewDR("Visa2Money") = 0
            NewDR("ContractDate") = ""
            NewDR("ContractBDate") = ""
            NewDR("ContractEDate") = ""
            NewDR("ColorVal") = 36

            NewDR("acvPlanCode") = ""
            NewDR("PlanName") = ""

            NewDR("AcpPayMoney") = 0
            NewDR("VisaMoney") = "0"
            NewDR("ReserveMoney") = "0"
            NewDR("TotalMoney") = 0
            NewDR("DataDate") = "中華民國 " & acmYear & " 年度"

            TmpDT2.Rows.Add(NewDR)

        End If

        ' The caller receives the rebuilt report table, not the raw query result.
        DT = TmpDT2

        DT.Dispose()

        Finally
        '將資料庫關閉。
        ToolFun.CloseConn(cn)
        End Try

        Return DT

    End Function
End Class
