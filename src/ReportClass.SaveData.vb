' Turns the source rows for one subsidy catalog, and optionally one outlay year, into report rows
' in a target table. The output has detail lines, subtotal lines whenever the pay name or the
' outlay year changes, and one header line with the catalog's grand totals. The shared SaveData
' method filters and sorts the source table's DefaultView, walks it once and keeps three sets of
' sums at the same time: per pay-name group, per year and per catalog. Each output row gets a
' DataNo code built from the year arguments, parDataNo and a running counter. When parTotalFlag is
' set, the catalog sums are also added to running totals held outside the method.
Imports DB.Base.BIZ
Imports ToolsFun

Partial Public Class ReportClass
#Region "成員變數"
    '總數

    '年總數
#End Region

    ''' <summary>
    ''' parDT must contain every source column read below, and parAimDT must already have the output
    ''' columns written. The rows go straight into parAimDT, which is also the return value.
    ''' </summary>
    Public Shared Function SaveData(ByVal parDT As System.Data.DataTable, ByVal parOulCode As String, _
                                    ByRef parAimDT As System.Data.DataTable, ByVal parCatalogNo As String, ByVal parCatalogName As String, _
                                    Optional ByVal parTotalFlag As Boolean = False, Optional ByVal parColorValue As String = Nothing, _
                                    Optional ByVal parOulYear As Integer = 0, _
                                    Optional ByVal parAcmYear As Integer = 0, _
                                    Optional ByVal parDataNo As String = Nothing, _
                                    Optional ByVal parAddZeroDataFlag As Boolean = False) As System.Data.DataTable
        '取數據後填入表內
        Dim mrow As System.Data.DataRow
        Dim i, intCount As Integer
        Dim dblMyPay, dblMyRealPay, dblMyTempPay, dblMyKeep As Double
        Dim dblMyAll As Double
        Dim dblMyReturn As Double
        Dim strFieldName As String
        Dim filter As String
        Dim mdv As System.Data.DataView
        Dim oldName As String
        Dim oldYear As String
        Dim intMyOulYear As Integer
        Dim dblMyPay1, dblMyRealPay1, dblMyTempPay1, dblMyKeep1 As Double
        Dim dblMyAll1 As Double
        Dim dblMyReturn1 As Double
        Dim dblMyYearPay1, dblMyYearRealPay1, dblMyYearTempPay1, dblMyYearKeep1 As Double
        Dim dblMyYearAll1 As Double
        Dim dblMyYearReturn1 As Double
        Dim strMyOulName As String = ""

        dblMyPay = 0
        dblMyRealPay = 0
        dblMyTempPay = 0
        dblMyKeep = 0
        dblMyAll = 0
        dblMyReturn = 0

        '1.設定where條件
        filter = ""
        ' The filter uses DataView expression syntax. IsNull makes a null subsidy code compare as
        ' an empty string instead of dropping out of the comparison.
        filter &= "  IsNull(acmSubsidyCode,'') =  " & "'" & parCatalogNo & "'"

        ' A year of 0 or less keeps every outlay year in the view.
        If parOulYear > 0 Then
            filter &= " And acvOutlayYear =" & parOulYear
        End If

        '2.筛挑資料
        mdv = parDT.DefaultView
        ' DefaultView belongs to the source table, so this filter and sort stay on
        ' parDT.DefaultView after the method returns.
        mdv.RowFilter = filter
        ' Sorting by year descending, then pay name, keeps each year's rows together and, within a
        ' year, each pay name's rows together. The break checks in the loop depend on that
        ' grouping.
        mdv.Sort = " acvOutlayYear Desc, AcmPayName, acvPlanCode, 摘要 "

        oldName = ""
        intMyOulYear = 0

        dblMyPay1 = 0
        dblMyRealPay1 = 0
        dblMyTempPay1 = 0
        dblMyKeep1 = 0
        dblMyAll1 = 0
        dblMyReturn1 = 0
        '年间
        dblMyYearPay1 = 0
        dblMyYearRealPay1 = 0
        dblMyYearTempPay1 = 0
        dblMyYearKeep1 = 0
        dblMyYearAll1 = 0
        dblMyYearReturn1 = 0

        '項次
        intMyOulYear = 0
        ' DefaultView is the same view as mdv, so this is the filtered count. With no matching
        ' rows the loop is skipped and only the header row below can appear.
        If parDT.DefaultView.Count > 0 Then
            intCount = mdv.Count - 1
            '資料筆數
            For i = 0 To intCount
                ' Year break, which fires at the first row of a new outlay year but never at row
                ' 0. It closes the previous pay-name group and the previous year before the
                ' current row is counted, so this row's amounts start the new sums.
                If oldYear <> CStr(mdv(i)("acvOutlayYear") & "") AndAlso i > 0 Then
                    mrow = parAimDT.NewRow

                    intMyOulYear = intMyOulYear + 1
                    ' DataNo is the year part, then parDataNo, then the counter plus one, padded
                    ' with "00#". Example: parOulYear 110, parAcmYear 112, parDataNo "05" and
                    ' counter 3 give "110" & "05" & "004" = "11005004". When parOulYear equals
                    ' parAcmYear the year part is "000".
                    mrow("DataNo") = IIf(parOulYear = parAcmYear, "000", Format(Val(CStr(parOulYear) & ""), "00#")) & (parDataNo & Format(intMyOulYear + 1, "00#"))

                    ' Inside the loop the view always has rows, so the year label here comes from
                    ' the first filtered row's acmYear.
                    If mdv.Count > 0 Then
                        mrow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(CInt(mdv(0)("acmYear"))) & "年度"
                    Else
                        mrow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear(Nothing, 0)) & "年度"
                    End If

                    mrow("OulName") = strMyOulName & "小計"
                    ' The subtotal takes FootMemo and the year from the previous row, which is the
                    ' last row of the group being closed.
                    mrow("FootMemo") = mdv(i - 1)("FootMemo")
                    mrow("Pay") = dblMyPay1
                    mrow("RealPay") = dblMyRealPay1
                    mrow("TempPay") = dblMyTempPay1
                    mrow("KeepMoney") = dblMyKeep1
                    mrow("TotalMoney") = dblMyAll1
                    mrow("ReturnMoney") = dblMyReturn1
                    mrow("oulYear") = mdv(i - 1)("acvOutlayYear")
                    parAimDT.Rows.Add(mrow)


                    '合計
                    mrow = parAimDT.NewRow
                    intMyOulYear = intMyOulYear + 1

                    dblMyPay1 = 0
                    dblMyRealPay1 = 0
                    dblMyTempPay1 = 0
                    dblMyKeep1 = 0
                    dblMyAll1 = 0
                    dblMyReturn1 = 0
                    ' Setting oldName to the current name here means the name-break test below
                    ' sees no change for this row. A year change therefore yields one name
                    ' subtotal, not two.
                    oldName = CStr(mdv(i)("acmPayName") & "")
                    '年间
                    mrow("DataNo") = IIf(parOulYear = parAcmYear, "000", Format(Val(CStr(parOulYear) & ""), "00#")) & (parDataNo & Format(intMyOulYear + 1, "00#"))

                    If mdv.Count > 0 Then
                        mrow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(CInt(mdv(0)("acmYear"))) & "年度"
                    Else
                        mrow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear(Nothing, 0)) & "年度"
                    End If

                    ' oldYear still holds the previous year at this point; it is moved to the
                    ' current year only afterwards.
                    mrow("OulName") = oldYear & "年度合計"

                    mrow("Pay") = dblMyYearPay1
                    mrow("RealPay") = dblMyYearRealPay1
                    mrow("TempPay") = dblMyYearTempPay1
                    mrow("KeepMoney") = dblMyYearKeep1
                    mrow("TotalMoney") = dblMyYearAll1
                    mrow("ReturnMoney") = dblMyYearReturn1
                    If parDT.Rows.Count > 0 Then
                        ' Year and catalog total rows take FootMemo from the first row of the
                        ' unfiltered table, not from the filtered view.
                        mrow("FootMemo") = parDT.Rows(0)("FootMemo")
                    End If
                    mrow("oulYear") = mdv(i)("acvOutlayYear")

                    oldYear = CStr(mdv(i)("acvOutlayYear"))

                    ' Year sums restart so that the current row becomes the first amount of its
                    ' year.
                    dblMyYearPay1 = 0
                    dblMyYearRealPay1 = 0
                    dblMyYearTempPay1 = 0
                    dblMyYearKeep1 = 0
                    dblMyYearAll1 = 0
                    dblMyYearReturn1 = 0
                Else
                    ' With no break, oldYear just follows the current row; at row 0 this sets its
                    ' first value.
                    oldYear = CStr(mdv(i)("acvOutlayYear") & "")
                End If


                ' Writes the pay name, prefixed with strMyOulName, back into the source row
                ' through the view, so this call changes parDT itself.
                mdv(i)("acmPayName") = CStr(strMyOulName & mdv(i)("acmPayName")) & ""

                ' Name break: a new pay name within the same year closes the previous name group
                ' with a subtotal row.
                If oldName <> CStr(mdv(i)("acmPayName") & "") And i > 0 Then
                    mrow = parAimDT.NewRow

                    intMyOulYear = intMyOulYear + 1

                    mrow("DataNo") = IIf(parOulYear = parAcmYear, "000", Format(Val(CStr(parOulYear) & ""), "00#")) & (parDataNo & Format(intMyOulYear + 1, "00#"))

                    If mdv.Count > 0 Then
                        mrow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(CInt(mdv(0)("acmYear"))) & "年度"
                    Else
                        mrow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear(Nothing, 0)) & "年度"
                    End If

                    mrow("OulName") = strMyOulName & "小計"
                    mrow("FootMemo") = mdv(i - 1)("FootMemo")
                    mrow("Pay") = dblMyPay1
                    mrow("RealPay") = dblMyRealPay1
                    mrow("TempPay") = dblMyTempPay1
                    mrow("KeepMoney") = dblMyKeep1
                    mrow("TotalMoney") = dblMyAll1
                    mrow("ReturnMoney") = dblMyReturn1
                    mrow("oulYear") = mdv(i - 1)("acvOutlayYear")
                    parAimDT.Rows.Add(mrow)

                    ' Name sums restart so the current row opens the new pay-name group.
                    dblMyPay1 = 0
                    dblMyRealPay1 = 0
                    dblMyTempPay1 = 0
                    dblMyKeep1 = 0
                    dblMyAll1 = 0
                    dblMyReturn1 = 0
                    oldName = CStr(mdv(i)("acmPayName") & "")
                Else
                    oldName = CStr(mdv(i)("acmPayName") & "")
                End If

                ' Every amount goes through Val, so an empty or null cell counts as 0 and text is
                ' read only up to its first non-numeric character. TotalMoney adds 已撥數 and 保留金額
                ' only; for example, 1000 and 200 add 1200.
                dblMyPay1 = dblMyPay1 + Val(CStr(mdv(i)("已撥數") & ""))
                dblMyRealPay1 = dblMyRealPay1 + Val(CStr(mdv(i)("實支金額") & ""))
                dblMyTempPay1 = dblMyTempPay1 + Val(CStr(mdv(i)("暫付金額") & ""))
                dblMyKeep1 = dblMyKeep1 + Val(CStr(mdv(i)("保留金額") & ""))
                dblMyAll1 = dblMyAll1 + (Val(CStr(mdv(i)("已撥數") & "")) + Val(CStr(mdv(i)("保留金額") & "")))
                dblMyReturn1 = dblMyReturn1 + Val(CStr(mdv(i)("繳回款") & ""))

                '年间
                dblMyYearPay1 = dblMyYearPay1 + Val(CStr(mdv(i)("已撥數") & ""))
                dblMyYearRealPay1 = dblMyYearRealPay1 + Val(CStr(mdv(i)("實支金額") & ""))
                dblMyYearTempPay1 = dblMyYearTempPay1 + Val(CStr(mdv(i)("暫付金額") & ""))
                dblMyYearKeep1 = dblMyYearKeep1 + Val(CStr(mdv(i)("保留金額") & ""))
                dblMyYearAll1 = dblMyYearAll1 + (Val(CStr(mdv(i)("已撥數") & "")) + Val(CStr(mdv(i)("保留金額") & "")))
                dblMyYearReturn1 = dblMyYearReturn1 + Val(CStr(mdv(i)("繳回款") & ""))

                ' Catalog sums are never reset during the call. They feed the header row and, when
                ' asked, the outside totals.
                dblMyPay = dblMyPay + Val(CStr(mdv(i)("已撥數") & ""))
                dblMyRealPay = dblMyRealPay + Val(CStr(mdv(i)("實支金額") & ""))
                dblMyTempPay = dblMyTempPay + Val(CStr(mdv(i)("暫付金額") & ""))
                dblMyKeep = dblMyKeep + Val(CStr(mdv(i)("保留金額") & ""))
                dblMyAll = dblMyAll + (Val(CStr(mdv(i)("已撥數") & "")) + Val(CStr(mdv(i)("保留金額") & "")))
                dblMyReturn = dblMyReturn + Val(CStr(mdv(i)("繳回款") & ""))

                mrow = parAimDT.NewRow

                intMyOulYear = intMyOulYear + 1

                mrow("DataNo") = IIf(parOulYear = parAcmYear, "000", Format(Val(CStr(parOulYear) & ""), "00#")) & (parDataNo & Format(intMyOulYear + 1, "00#"))

                ' Detail rows take the year label from their own acmYear, unlike the summary rows,
                ' which use the first filtered row.
                mrow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(CInt(mdv(i)("acmYear"))) & "年度"

                If IsDBNull(mdv(i)("acmPayName")) Then
                    mrow("OulName") = ""
                Else
                    mrow("OulName") = mdv(i)("acmPayName") & ""
                End If

                mrow("Memo") = mdv(i)("摘要")
                mrow("PlanName") = mdv(i)("工作計畫")

                mrow("Pay") = Val(mdv(i)("已撥數") & "")
                mrow("RealPay") = Val(mdv(i)("實支金額") & "")
                mrow("TempPay") = Val(mdv(i)("暫付金額") & "")
                ' KeepMoney is copied as it is. The total on the next step reads it back through
                ' Val, so a null reserve counts as 0 there.
                mrow("KeepMoney") = mdv(i)("保留金額")

                mrow("TotalMoney") = Val(mrow("Pay") & "") + Val(mrow("KeepMoney") & "")

                mrow("ReturnMoney") = Val(mdv(i)("繳回款") & "")
                mrow("MarkDate") = mdv(i)("acmMarkDate")
                mrow("ReturnDate") = mdv(i)("繳回日期")
                mrow("FootMemo") = mdv(i)("FootMemo")
                mrow("acmWordNum") = mdv(i)("acmWordNum") & ""
                mrow("WorkDepName") = mdv(i)("WorkDepName") & ""
                mrow("oulYear") = mdv(i)("acvOutlayYear")

                ' Paired yes/no mark columns: when both are empty, the row defaults to "V" in
                ' subsidy_y.
                If CStr(mdv(i)("subsidy_y") & "") = "" And CStr(mdv(i)("subsidy_n") & "") = "" Then
                    mrow("subsidy_y") = "V"
                    mrow("subsidy_n") = ""
                Else
                    mrow("subsidy_y") = mdv(i)("subsidy_y")
                    mrow("subsidy_n") = mdv(i)("subsidy_n")
                End If

                ' Same defaulting for the finish marks: both empty gives "V" in finish_y.
                If CStr(mdv(i)("finish_y") & "") = "" And CStr(mdv(i)("finish_n") & "") = "" Then
                    mrow("finish_y") = "V"
                    mrow("finish_n") = ""
                Else
                    mrow("finish_y") = mdv(i)("finish_y")
                    mrow("finish_n") = mdv(i)("finish_n")
                End If

                ' For bgt, a stored "-1" blanks both marks. Both empty defaults to "V" in bgt_n,
                ' the opposite side from the subsidy and finish defaults.
                If CStr(mdv(i)("bgt_y") & "") = "-1" Then
                    mrow("bgt_y") = ""
                    mrow("bgt_n") = ""
                Else
                    If CStr(mdv(i)("bgt_y") & "") = "" And CStr(mdv(i)("bgt_n") & "") = "" Then
                        mrow("bgt_y") = ""
                        mrow("bgt_n") = "V"
                    Else
                        mrow("bgt_y") = mdv(i)("bgt_y")
                        mrow("bgt_n") = mdv(i)("bgt_n")
                    End If
                End If

                mrow("unfinishmemo") = mdv(i)("unfinishmemo")

                '是否餘額繳回
                If CStr(mdv(i)("check_y") & "") = "-1" Then
                    mrow("check_y") = ""
                    mrow("check_n") = ""
                Else
                    ' Both empty defaults to "V" in check_y, while a stored "-1" clears both
                    ' marks.
                    If CStr(mdv(i)("check_y") & "") = "" And CStr(mdv(i)("check_n") & "") = "" Then
                        mrow("check_y") = "V"
                        mrow("check_n") = ""
                    Else
                        mrow("check_y") = mdv(i)("check_y")
                        mrow("check_n") = mdv(i)("check_n")
                    End If
                End If

                mrow("Memo1") = mdv(i)("Memo1")

                ' Detail rows are inserted at position 0 but subtotals are appended, so the
                ' table's row order is not the loop order. DataNo carries the sequence.
                parAimDT.Rows.InsertAt(mrow, 0)

                '合計
                If i = intCount Then
                    ' At the last row, the open pay-name group is closed here, because no later
                    ' break will close it.
                    mrow = parAimDT.NewRow
                    intMyOulYear = intMyOulYear + 1
                    mrow("DataNo") = IIf(parOulYear = parAcmYear, "000", Format(Val(CStr(parOulYear) & ""), "00#")) & (parDataNo & Format(intMyOulYear + 1, "00#"))

                    If mdv.Count > 0 Then
                        mrow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(CInt(mdv(0)("acmYear"))) & "年度"
                    Else
                        mrow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear(Nothing, 0)) & "年度"
                    End If

                    mrow("OulName") = strMyOulName & "小計"
                    mrow("Pay") = dblMyPay1
                    mrow("RealPay") = dblMyRealPay1
                    mrow("TempPay") = dblMyTempPay1
                    mrow("KeepMoney") = dblMyKeep1
                    mrow("TotalMoney") = dblMyAll1
                    mrow("ReturnMoney") = dblMyReturn1
                    mrow("FootMemo") = mdv(i)("FootMemo")
                    mrow("oulYear") = mdv(i)("acvOutlayYear")
                    parAimDT.Rows.Add(mrow)

                    dblMyPay1 = 0
                    dblMyRealPay1 = 0
                    dblMyTempPay1 = 0
                    dblMyKeep1 = 0
                    dblMyAll1 = 0
                    dblMyReturn1 = 0
                    oldName = CStr(mdv(i)("acmPayName") & "")

                    '年间合計
                    mrow = parAimDT.NewRow

                    intMyOulYear = intMyOulYear + 1

                    mrow("DataNo") = IIf(parOulYear = parAcmYear, "000", Format(Val(CStr(parOulYear) & ""), "00#")) & (parDataNo & Format(intMyOulYear + 1, "00#"))

                    If mdv.Count > 0 Then
                        mrow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(CInt(mdv(0)("acmYear"))) & "年度"
                    Else
                        mrow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear(Nothing, 0)) & "年度"
                    End If

                    ' The last year's label comes from oldYear, which the year-break logic has
                    ' kept on the current year.
                    mrow("OulName") = oldYear & "年度合計"

                    mrow("Pay") = dblMyYearPay1
                    mrow("RealPay") = dblMyYearRealPay1
                    mrow("TempPay") = dblMyYearTempPay1
                    mrow("KeepMoney") = dblMyYearKeep1
                    mrow("TotalMoney") = dblMyYearAll1
                    mrow("ReturnMoney") = dblMyYearReturn1
                    If parDT.Rows.Count > 0 Then
                        mrow("FootMemo") = parDT.Rows(0)("FootMemo")
                    End If
                    mrow("oulYear") = oldYear
                End If
            Next

        End If

        ' Header row with the catalog-wide sums. It is written when rows matched, or when
        ' parAddZeroDataFlag asks for a line even for an empty catalog. Its DataNo ends in "000"
        ' and it goes in at position 0.
        If parAddZeroDataFlag OrElse mdv.Count > 0 Then
            mrow = parAimDT.NewRow
            '年间
            mrow("DataNo") = IIf(parOulYear = parAcmYear, "000", Format(Val(CStr(parOulYear) & ""), "00#")) & CStr(parDataNo) & "000"

            If mdv.Count > 0 Then
                mrow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(CInt(mdv(0)("acmYear"))) & "年度"
            Else
                ' With an empty view, the year label falls back to WebDateFun.GetWorkCYear.
                mrow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear(Nothing, 0)) & "年度"
            End If

            mrow("OulName") = parCatalogName
            mrow("Pay") = dblMyPay
            mrow("RealPay") = dblMyRealPay
            mrow("TempPay") = dblMyTempPay
            mrow("KeepMoney") = dblMyKeep
            mrow("TotalMoney") = dblMyAll
            mrow("ReturnMoney") = dblMyReturn
            If parDT.Rows.Count > 0 Then
                mrow("FootMemo") = parDT.Rows(0)("FootMemo")
            End If
            ' ColorVal and acmSubsidyCode are set only on this header row.
            mrow("ColorVal") = CStr(parColorValue & "")
            mrow("oulYear") = oldYear
            mrow("acmSubsidyCode") = CStr(parCatalogNo)
            parAimDT.Rows.InsertAt(mrow, 0)
        End If
        mdv = Nothing
        '合計.....................

        If parTotalFlag = True Then
            ' With parTotalFlag, the catalog sums are added to two sets of running totals declared
            ' outside this method. Both sets get the same amounts from one call, and nothing here
            ' resets them, so they grow over successive calls.
            dblMyTotalYearPay = dblMyTotalYearPay + dblMyPay
            dblMyTotalRealYearPay = dblMyTotalRealYearPay + dblMyRealPay
            dblMyTotalTempYearPay = dblMyTotalTempYearPay + dblMyTempPay
            dblMyTotalYearKeep = dblMyTotalYearKeep + dblMyKeep
            dblMyTotalYearAll = dblMyTotalYearAll + dblMyAll
            dblMyTotalYearReturn = dblMyTotalYearReturn + dblMyReturn

            dblMyTotalPay = dblMyTotalPay + dblMyPay
            dblMyTotalRealPay = dblMyTotalRealPay + dblMyRealPay
            dblMyTotalTempPay = dblMyTotalTempPay + dblMyTempPay
            dblMyTotalKeep = dblMyTotalKeep + dblMyKeep
            dblMyTotalAll = dblMyTotalAll + dblMyAll
            dblMyTotalReturn = dblMyTotalReturn + dblMyReturn
        End If

        Return parAimDT
    End Function
End Class
