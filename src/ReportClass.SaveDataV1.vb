' Builds the rows of a disbursement report table from query data. SaveDataV1 takes the source rows
' of one subsidy catalog and groups them by outlay year and payee. It writes detail rows, payee
' subtotals, year totals and a catalog header row into a target table. InsertSubTotal and
' InsertSubTotalV1 sum rows already in the target table that sit one level below a given code and
' insert a parent total row at the top, so repeated calls build a hierarchy. All three work
' through the DefaultView of the table passed in and leave its RowFilter set; when parTotalFlag is
' true they add their sums into Shared accumulators of the class.
Imports System.Data
Imports DB.Base.BIZ
Imports DB.BasicData.DAT
Imports DB.SystemData.DAT

Imports ToolsFun.WebDateFun
Imports DB.Base.DAT
Imports ToolsFun.DateTimeUtil
Imports DB.Base.BIZ.BaseBiz
Imports ToolsFun.MsgUtil
Imports DB.DALRIVIKFun.DAT

Partial Public Class ReportClass

#Region "核撥證明書及核撥書儲存資料的共用方法"
    ''' <summary>
    ''' 核撥證明書及核撥書儲存資料的共用方法
    ''' </summary>
    ''' <param name="parDT"></param>
    ''' <param name="parOulCode"></param>
    ''' <param name="parAimDT"></param>
    ''' <param name="parCatalogNo"></param>
    ''' <param name="parCatalogName"></param>
    ''' <param name="parTotalFlag"></param>
    ''' <param name="parColorValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SaveDataV1(ByVal parDT As DataTable, ByVal parOulCode As String, ByRef parAimDT As DataTable, ByVal parCatalogNo As String, ByVal parCatalogName As String, Optional ByVal parTotalFlag As Boolean = False, Optional ByVal parColorValue As String = Nothing) As DataTable
        ' Walks the filtered, sorted source rows once, keeping three running sums of each money
        ' column: one per payee group, one per outlay year and one for the whole catalog. A change
        ' of year or payee flushes the finished group as total rows before the current row is
        ' counted, and the last row flushes both. After the loop a catalog header row with the
        ' grand sums goes first in parAimDT, and that same table object is returned.
        Dim i As Integer
        Dim dblTempPay As Double = 0
        Dim dblTempRealPay As Double = 0
        Dim dblTempTempPay As Double = 0
        Dim dblTempKeep As Double = 0
        Dim dblTempAll As Double = 0
        Dim dblTempReturn As Double = 0
        Dim strFilter As String
        Dim drNew As DataRow

        ' strFilter starts as Nothing, which concatenation treats as empty, so the filter is just
        ' this equality test. IsNull makes rows with no subsidy code compare as an empty string.
        strFilter += "  IsNull(acmSubsidyCode,'') =  '" & parCatalogNo & "'"

        ' dv is the caller's own DefaultView, so the filter and sort set here stay on parDT after
        ' return, and the payee-name write further down goes into parDT's rows.
        Dim dv As DataView = parDT.DefaultView
        dv.RowFilter = strFilter
        ' Break detection compares each row only with the one before it, so rows of one year and
        ' payee must be adjacent. Trace: rows (112,A),(112,A),(112,B),(111,A) give an A subtotal
        ' at the third row, a B subtotal plus a 112 year total at the fourth, then an A subtotal
        ' plus a 111 year total after the fourth.
        dv.Sort = " acvOutlayYear Desc, AcmPayName, acvPlanCode "
        'Mark式 定要排序，以確保後面的方法 會正確


        Dim strOldPayName As String = ""
        ' Payee-level sums, cleared after each subtotal row is written.
        Dim dblPayGroupPay As Double
        Dim dblPayGroupRealPay As Double
        Dim dblPayGroupTempPay As Double
        Dim dblPayGroupKeepPay As Double
        Dim dblPayGroupAllPay As Double
        Dim dblPayGroupReturnPay As Double

        ' Shared by detail and total rows; it is raised before each DataNo is built, and the
        ' number uses intRowIndex + 1, so the first row added gets suffix 002: catalog "A01" gives
        ' "A01002", then "A01003" and so on.
        Dim intRowIndex As Integer

        '分年度

        Dim strOldOutYear As String
        ' Year-level sums, cleared after each year total row is written.
        Dim dblOutYearPay As Double = 0
        Dim dblOutYearRealPay As Double = 0
        Dim dblOutYearTempPay As Double = 0
        Dim dblOutYearKeepPay As Double = 0
        Dim dblOutYearAllPay As Double = 0
        Dim dblOutYearReturnPay As Double = 0

        Dim strOulName As String = ""

        ' With an empty view the loop does not run and only the zero-valued catalog header is
        ' added.
        For i = 0 To dv.Count - 1
            ' The year break is tested before the payee break so the open payee group is closed
            ' under the year it belongs to; at i = 0 only the year is recorded.
            If strOldOutYear <> dv.Item(i).Item("acvOutlayYear") & "" AndAlso i > 0 Then
                '新增小計
                drNew = parAimDT.NewRow()
                intRowIndex += 1
                drNew("DataNo") = parCatalogNo & Format(intRowIndex + 1, "00#")
                If dv.Count > 0 Then
                    drNew("DataDate") = "中華民國" & WNumToCNum(dv.Item(0)("acmYear")) & "年度"
                Else
                    drNew("DataDate") = "中華民國" & WNumToCNum(GetWorkCYear(Nothing, 0)) & "年度"
                End If

                drNew("OulName") = strOulName & "小計"
                drNew("FootMemo") = dv.Item(0).Item("FootMemo")
                drNew("Pay") = dblPayGroupPay
                drNew("RealPay") = dblPayGroupRealPay
                drNew("TempPay") = dblPayGroupTempPay
                drNew("KeepMoney") = dblPayGroupKeepPay
                drNew("TotalMoney") = dblPayGroupAllPay
                drNew("ReturnMoney") = dblPayGroupReturnPay
                parAimDT.Rows.Add(drNew)

                dblPayGroupPay = 0
                dblPayGroupRealPay = 0
                dblPayGroupTempPay = 0
                dblPayGroupKeepPay = 0
                dblPayGroupAllPay = 0
                dblPayGroupReturnPay = 0
                ' Moving the previous payee name to the current one here keeps the payee test
                ' below from emitting a second, zero-valued subtotal for the same row.
                strOldPayName = dv.Item(i).Item("acmPayName") & ""


                drNew = parAimDT.NewRow()
                intRowIndex += 1
                drNew("DataNo") = parCatalogNo & Format(intRowIndex + 1, "00#")
                If dv.Count > 0 Then
                    drNew("DataDate") = "中華民國" & WNumToCNum(dv.Item(0)("acmYear")) & "年度"
                Else
                    drNew("DataDate") = "中華民國" & WNumToCNum(GetWorkCYear(Nothing, 0)) & "年度"
                End If
                ' Labelled with the year that just ended, because strOldOutYear moves to the new
                ' year only afterwards.
                drNew("OulName") = strOldOutYear & "年度合計"
                drNew("Pay") = dblOutYearPay
                drNew("RealPay") = dblOutYearRealPay
                drNew("TempPay") = dblOutYearTempPay
                drNew("KeepMoney") = dblOutYearKeepPay
                drNew("TotalMoney") = dblOutYearAllPay
                drNew("ReturnMoney") = dblOutYearReturnPay

                ' Year totals take FootMemo from the first physical row of parDT, while subtotals
                ' take it from the first row of the filtered view.
                If parDT.Rows.Count > 0 Then
                    drNew("FootMemo") = parDT.Rows(0).Item("FootMemo")
                End If
                parAimDT.Rows.Add(drNew)

                strOldOutYear = dv.Item(i).Item("acvOutlayYear")

                dblOutYearPay = 0
                dblOutYearRealPay = 0
                dblOutYearTempPay = 0
                dblOutYearKeepPay = 0
                dblOutYearAllPay = 0
                dblOutYearReturnPay = 0
            Else
                strOldOutYear = dv.Item(i).Item("acvOutlayYear") & ""

            End If

            ' Writes back into the source row through the view; both the payee comparison and the
            ' detail row's OulName read this value.
            dv.Item(i).Item("acmPayName") = strOulName & dv.Item(i).Item("acmPayName") & ""
            ' Payee break within the same year: the subtotal holds the previous payee's rows only,
            ' since the current row has not been added yet.
            If strOldPayName <> dv.Item(i).Item("acmPayName") & "" And i > 0 Then
                '新增小計
                drNew = parAimDT.NewRow()
                intRowIndex += 1
                drNew("DataNo") = parCatalogNo & Format(intRowIndex + 1, "00#")
                If dv.Count > 0 Then
                    drNew("DataDate") = "中華民國" & WNumToCNum(dv.Item(0)("acmYear")) & "年度"
                Else
                    drNew("DataDate") = "中華民國" & WNumToCNum(GetWorkCYear(Nothing, 0)) & "年度"
                End If

                drNew("OulName") = strOulName & "小計"
                drNew("FootMemo") = dv.Item(0).Item("FootMemo")
                drNew("Pay") = dblPayGroupPay
                drNew("RealPay") = dblPayGroupRealPay
                drNew("TempPay") = dblPayGroupTempPay
                drNew("KeepMoney") = dblPayGroupKeepPay
                drNew("TotalMoney") = dblPayGroupAllPay
                drNew("ReturnMoney") = dblPayGroupReturnPay
                parAimDT.Rows.Add(drNew)
                dblPayGroupPay = 0
                dblPayGroupRealPay = 0
                dblPayGroupTempPay = 0
                dblPayGroupKeepPay = 0
                dblPayGroupAllPay = 0
                dblPayGroupReturnPay = 0
                strOldPayName = dv.Item(i).Item("acmPayName") & ""
            Else
                strOldPayName = dv.Item(i).Item("acmPayName") & ""
            End If


            ' The current row is added to all three levels only after any break has been flushed,
            ' so it counts toward the new group. Val reads leading digits only: "" from a DBNull
            ' cell gives 0, and "1,200" gives 1.
            dblPayGroupPay += Val(dv.Item(i).Item("已撥數") & "")
            dblPayGroupRealPay += Val(dv.Item(i).Item("實支金額") & "")
            dblPayGroupTempPay += Val(dv.Item(i).Item("暫付金額") & "")
            dblPayGroupKeepPay += Val(dv.Item(i).Item("保留金額") & "")
            ' TotalMoney at every level is the paid amount plus the retained amount; for example,
            ' 已撥數 300 and 保留金額 50 give 350.
            dblPayGroupAllPay += Val(dv.Item(i).Item("已撥數") & "") + Val(dv.Item(i).Item("保留金額") & "")
            dblPayGroupReturnPay += Val(dv.Item(i).Item("繳回款") & "")

            dblOutYearPay += Val(dv.Item(i).Item("已撥數") & "")
            dblOutYearRealPay += Val(dv.Item(i).Item("實支金額") & "")
            dblOutYearTempPay += Val(dv.Item(i).Item("暫付金額") & "")
            dblOutYearKeepPay += Val(dv.Item(i).Item("保留金額") & "")
            dblOutYearAllPay += Val(dv.Item(i).Item("已撥數") & "") + Val(dv.Item(i).Item("保留金額") & "")
            dblOutYearReturnPay += Val(dv.Item(i).Item("繳回款") & "")

            dblTempPay += Val(dv.Item(i).Item("已撥數") & "")
            dblTempRealPay += Val(dv.Item(i).Item("實支金額") & "")
            dblTempTempPay += Val(dv.Item(i).Item("暫付金額") & "")
            dblTempKeep += Val(dv.Item(i).Item("保留金額") & "")
            dblTempAll += Val(dv.Item(i).Item("已撥數") & "") + Val(dv.Item(i).Item("保留金額") & "")
            dblTempReturn += Val(dv.Item(i).Item("繳回款") & "")

            drNew = parAimDT.NewRow()
            intRowIndex += 1
            drNew("DataNo") = parCatalogNo & Format(intRowIndex + 1, "00#")
            ' Detail rows use their own acmYear, whereas total rows use the acmYear of the first
            ' view row.
            drNew("DataDate") = "中華民國" & WNumToCNum(dv.Item(i).Item("acmYear")) & "年度"
            If IsDBNull(dv.Item(i).Item("acmPayName")) Then
                drNew("OulName") = ""
            Else
                drNew("OulName") = dv.Item(i).Item("acmPayName") & ""
            End If
            drNew("Memo") = dv.Item(i).Item("摘要")
            drNew("PlanName") = dv.Item(i).Item("工作計畫")

            drNew("Pay") = Val(dv.Item(i).Item("已撥數") & "")
            drNew("RealPay") = Val(dv.Item(i).Item("實支金額") & "")
            drNew("TempPay") = Val(dv.Item(i).Item("暫付金額") & "")
            ' KeepMoney is copied without Val, but TotalMoney below re-reads it through Val, so a
            ' null retained amount counts as 0 in the total.
            drNew("KeepMoney") = dv.Item(i).Item("保留金額")
            drNew("TotalMoney") = Val(drNew("Pay") & "") + Val(drNew("KeepMoney") & "")
            drNew("ReturnMoney") = Val(dv.Item(i).Item("繳回款") & "")
            drNew("MarkDate") = dv.Item(i).Item("acmMarkDate")
            drNew("ReturnDate") = dv.Item(i).Item("繳回日期")

            drNew("FootMemo") = dv.Item(i).Item("FootMemo")
            drNew("acmWordNum") = dv.Item(i).Item("acmWordNum") & ""
            drNew("WorkDepName") = dv.Item(i).Item("WorkDepName") & ""

            ' When both cells of a yes/no pair are blank, a default mark is filled in: yes for
            ' subsidy, finish and check, and no for budget. Otherwise both source values are
            ' copied as they are.
            If dv.Item(i).Item("subsidy_y") & "" = "" AndAlso dv.Item(i).Item("subsidy_n") & "" = "" Then
                drNew("subsidy_y") = "V"
                drNew("subsidy_n") = ""
            Else
                drNew("subsidy_y") = dv.Item(i).Item("subsidy_y")
                drNew("subsidy_n") = dv.Item(i).Item("subsidy_n")
            End If

            If dv.Item(i).Item("finish_y") & "" = "" AndAlso dv.Item(i).Item("finish_n") & "" = "" Then
                drNew("finish_y") = "V"
                drNew("finish_n") = ""
            Else
                drNew("finish_y") = dv.Item(i).Item("finish_y")
                drNew("finish_n") = dv.Item(i).Item("finish_n")
            End If

            If dv.Item(i).Item("bgt_y") & "" = "" AndAlso dv.Item(i).Item("bgt_n") & "" = "" Then
                drNew("bgt_y") = ""
                drNew("bgt_n") = "V"
            Else
                drNew("bgt_y") = dv.Item(i).Item("bgt_y")
                drNew("bgt_n") = dv.Item(i).Item("bgt_n")
            End If

            drNew("unfinishmemo") = dv.Item(i).Item("unfinishmemo")

            If dv.Item(i).Item("check_y") & "" = "" AndAlso dv.Item(i).Item("check_n") & "" = "" Then
                drNew("check_y") = "V"
                drNew("check_n") = ""
            Else
                drNew("check_y") = dv.Item(i).Item("check_y")
                drNew("check_n") = dv.Item(i).Item("check_n")
            End If
            drNew("Memo1") = dv.Item(i).Item("Memo1")


            ' Detail rows are inserted at index 0 while total rows are appended with Add. As a
            ' result, this call's details end up in reverse processing order ahead of rows already
            ' in parAimDT, and the total rows follow at the end in processing order.
            parAimDT.Rows.InsertAt(drNew, 0)

            ' The last row closes both the payee group and the year, since no later row will
            ' trigger a break.
            If i = dv.Count - 1 Then
                '新增小計
                drNew = parAimDT.NewRow()
                intRowIndex += 1
                drNew("DataNo") = parCatalogNo & Format(intRowIndex + 1, "00#")
                If dv.Count > 0 Then
                    drNew("DataDate") = "中華民國" & WNumToCNum(dv.Item(0)("acmYear")) & "年度"
                Else
                    drNew("DataDate") = "中華民國" & WNumToCNum(GetWorkCYear(Nothing, 0)) & "年度"
                End If

                drNew("OulName") = strOulName & "小計"
                drNew("Pay") = dblPayGroupPay
                drNew("RealPay") = dblPayGroupRealPay
                drNew("TempPay") = dblPayGroupTempPay
                drNew("KeepMoney") = dblPayGroupKeepPay
                drNew("TotalMoney") = dblPayGroupAllPay
                drNew("ReturnMoney") = dblPayGroupReturnPay
                drNew("FootMemo") = dv.Item(i).Item("FootMemo")
                parAimDT.Rows.Add(drNew)

                dblPayGroupPay = 0
                dblPayGroupRealPay = 0
                dblPayGroupTempPay = 0
                dblPayGroupKeepPay = 0
                dblPayGroupAllPay = 0
                dblPayGroupReturnPay = 0
                strOldPayName = dv.Item(i).Item("acmPayName") & ""

                drNew = parAimDT.NewRow()
                intRowIndex += 1
                drNew("DataNo") = parCatalogNo & Format(intRowIndex + 1, "00#")
                If dv.Count > 0 Then
                    drNew("DataDate") = "中華民國" & WNumToCNum(dv.Item(0)("acmYear")) & "年度"
                Else
                    drNew("DataDate") = "中華民國" & WNumToCNum(GetWorkCYear(Nothing, 0)) & "年度"
                End If
                drNew("OulName") = strOldOutYear & "年度合計"
                drNew("Pay") = dblOutYearPay
                drNew("RealPay") = dblOutYearRealPay
                drNew("TempPay") = dblOutYearTempPay
                drNew("KeepMoney") = dblOutYearKeepPay
                drNew("TotalMoney") = dblOutYearAllPay
                drNew("ReturnMoney") = dblOutYearReturnPay
                If parDT.Rows.Count > 0 Then
                    drNew("FootMemo") = parDT.Rows(0).Item("FootMemo")
                End If
                parAimDT.Rows.Add(drNew)
            End If

        Next

        ' Catalog header row. Its DataNo is the bare catalog number, so InsertSubTotalV1 can match
        ' it without matching this call's longer detail numbers. Inserting it at index 0 puts it
        ' before this call's detail rows.
        drNew = parAimDT.NewRow()

        drNew("DataNo") = parCatalogNo

        If dv.Count > 0 Then
            drNew("DataDate") = "中華民國" & WNumToCNum(dv.Item(0)("acmYear")) & "年度"
        Else
            ' With no matching source rows, the year comes from GetWorkCYear instead.
            drNew("DataDate") = "中華民國" & WNumToCNum(GetWorkCYear(Nothing, 0)) & "年度"
        End If

        drNew("OulName") = parCatalogName
        drNew("Pay") = dblTempPay
        drNew("RealPay") = dblTempRealPay
        drNew("TempPay") = dblTempTempPay
        drNew("KeepMoney") = dblTempKeep
        drNew("TotalMoney") = dblTempAll
        drNew("ReturnMoney") = dblTempReturn
        If parDT.Rows.Count > 0 Then
            drNew("FootMemo") = parDT.Rows(0).Item("FootMemo")
        End If

        ' A Nothing colour value becomes an empty string here.
        drNew("ColorVal") = parColorValue & ""


        parAimDT.Rows.InsertAt(drNew, 0)

        dv = Nothing


        ' These Shared accumulators are only added to here, so a run of calls with parTotalFlag
        ' set builds one running total across catalogs.
        If parTotalFlag Then
            dblMyTotalPay += dblTempPay
            dblMyTotalRealPay += dblTempRealPay
            dblMyTotalTempPay += dblTempTempPay
            dblMyTotalKeep += dblTempKeep
            dblMyTotalAll += dblTempAll
            dblMyTotalReturn += dblTempReturn
        End If
        Return parAimDT
    End Function
#End Region

    ''' <summary>
    ''' 插入小計
    ''' </summary>
    ''' <param name="parDataNo"></param>
    ''' <param name="parAimDT"></param>
    ''' <param name="parCatalogNo"></param>
    ''' <param name="parCatalogName"></param>
    ''' <param name="parTotalFlag"></param>
    ''' <param name="parColorValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertSubTotal( _
    ByVal parDataNo As String, _
    ByVal parAimDT As DataTable, _
    ByVal parCatalogNo As String, ByVal parCatalogName As String, _
    Optional ByVal parTotalFlag As Boolean = False, Optional ByVal parColorValue As String = Nothing, _
    Optional ByVal parOulYear As Integer = 0, Optional ByVal parAcmYear As Integer = 0, _
    Optional ByVal parAddZeorDataFlag As Boolean = False _
    ) As DataTable
        ' Sums the rows of parAimDT that are direct children of parCatalogNo in year parOulYear.
        ' If there are any, or parAddZeorDataFlag is set, it inserts one parent row carrying those
        ' sums at index 0.
        Dim i As Integer
        Dim dblTempPay As Double = 0
        Dim dblTempRealPay As Double = 0
        Dim dblTempTempPay As Double = 0
        Dim dblTempKeep As Double = 0
        Dim dblTempAll As Double = 0
        Dim dblTempReturn As Double = 0
        Dim drNew As DataRow
        ' A child code is parCatalogNo followed by exactly two more characters: for "01", "0101"
        ' matches but "01" and "010101" do not. The new row stores oulYear and acmSubsidyCode =
        ' parCatalogNo, so a later call with a code two characters shorter counts it as a child;
        ' levels must therefore be built from the deepest up.
        parAimDT.DefaultView.RowFilter = "  oulYear =" & parOulYear & " And acmSubsidyCode Like '" & parCatalogNo & "%'   And Len(acmSubsidyCode) =Len('" & parCatalogNo & "') +2 "

        Dim dv As DataView = parAimDT.DefaultView

        If dv.Count > 0 Then
            For i = 0 To dv.Count - 1
                dblTempPay += Val(dv.Item(i)("Pay") & "")
                dblTempRealPay += Val(dv.Item(i)("RealPay") & "")
                dblTempTempPay += Val(dv.Item(i)("TempPay") & "")
                dblTempKeep += Val(dv.Item(i)("KeepMoney") & "")
                dblTempAll += Val(dv.Item(i)("TotalMoney") & "")
                dblTempReturn += Val(dv.Item(i)("ReturnMoney") & "")
            Next
        End If

        ' Without the flag, a code with no children adds no row.
        If parAddZeorDataFlag OrElse dv.Count > 0 Then
            drNew = parAimDT.NewRow()
            ''DataNo by 類別的階層
            drNew("DataNo") = IIf(parOulYear = parAcmYear, "000", Format(Val(parOulYear & ""), "00#")) & parDataNo & "000"
            ' Same count as dv; with the zero-data flag and no children the date falls back to the
            ' working year.
            If parAimDT.DefaultView.Count > 0 Then
                drNew("DataDate") = dv.Item(0)("DataDate")
            Else
                drNew("DataDate") = "中華民國" & WNumToCNum(GetWorkCYear(Nothing, 0)) & "年度"
            End If
            drNew("OulName") = parCatalogName
            drNew("Pay") = dblTempPay
            drNew("RealPay") = dblTempRealPay
            drNew("TempPay") = dblTempTempPay
            drNew("KeepMoney") = dblTempKeep
            drNew("TotalMoney") = dblTempAll
            drNew("ReturnMoney") = dblTempReturn
            If parAimDT.Rows.Count > 0 Then
                ' FootMemo comes from whatever row is physically first, which may be a row
                ' inserted by an earlier call.
                drNew("FootMemo") = parAimDT.Rows(0).Item("FootMemo")
            End If

            drNew("ColorVal") = parColorValue & ""

            drNew("oulYear") = parOulYear
            drNew("acmSubsidyCode") = parCatalogNo
            parAimDT.Rows.InsertAt(drNew, 0)
        End If

        dv = Nothing
        ' Adds to both the per-year and the overall Shared accumulators.
        If parTotalFlag Then

            dblMyTotalYearPay += dblTempPay
            dblMyTotalRealYearPay += dblTempRealPay
            dblMyTotalTempYearPay += dblTempTempPay
            dblMyTotalYearKeep += dblTempKeep
            dblMyTotalYearAll += dblTempAll
            dblMyTotalYearReturn += dblTempReturn

            dblMyTotalPay += dblTempPay
            dblMyTotalRealPay += dblTempRealPay
            dblMyTotalTempPay += dblTempTempPay
            dblMyTotalKeep += dblTempKeep
            dblMyTotalAll += dblTempAll
            dblMyTotalReturn += dblTempReturn

        End If
        Return parAimDT
    End Function

    Private Function GetSubCatDT() As DataTable

    End Function

#Region "大類小計 "
    ''' <summary>
    ''' 插入大類小計
    ''' </summary>
    ''' <param name="parDataNo"></param>
    ''' <param name="parAimDT"></param>
    ''' <param name="parCatalogNo"></param>
    ''' <param name="parCatalogName"></param>
    ''' <param name="parTotalFlag"></param>
    ''' <param name="parColorValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertSubTotalV1(ByVal parDataNo As String, ByVal parAimDT As DataTable, ByVal parCatalogNo As String, ByVal parCatalogName As String, Optional ByVal parTotalFlag As Boolean = False, Optional ByVal parColorValue As String = Nothing, Optional ByVal parOulYear As Integer = 0) As DataTable
        ' Works like InsertSubTotal, but matches children by DataNo instead of subsidy code and
        ' year, and always inserts a row, even when every sum is zero.
        Dim i As Integer
        Dim dblTempPay As Double = 0
        Dim dblTempRealPay As Double = 0
        Dim dblTempTempPay As Double = 0
        Dim dblTempKeep As Double = 0
        Dim dblTempAll As Double = 0
        Dim dblTempReturn As Double = 0
        Dim drNew As DataRow
        ' Matches DataNo values exactly two characters longer than parDataNo. With parDataNo "A",
        ' the SaveDataV1 header "A01" matches, but its detail and total rows such as "A01002" are
        ' longer and do not, so amounts are not counted twice.
        parAimDT.DefaultView.RowFilter = " DataNo Like '" & parDataNo & "%' And Len(DataNo)=Len('" & parDataNo & "')+2"

        Dim dv As DataView = parAimDT.DefaultView

        For i = 0 To dv.Count - 1
            dblTempPay += Val(dv.Item(i)("Pay") & "")
            dblTempRealPay += Val(dv.Item(i)("RealPay") & "")
            dblTempTempPay += Val(dv.Item(i)("TempPay") & "")
            dblTempKeep += Val(dv.Item(i)("KeepMoney") & "")
            dblTempAll += Val(dv.Item(i)("TotalMoney") & "")
            dblTempReturn += Val(dv.Item(i)("ReturnMoney") & "")
        Next

        drNew = parAimDT.NewRow()

        ' The new row's DataNo is parCatalogNo, not parDataNo, so whether a later call picks it up
        ' depends on that code's length.
        drNew("DataNo") = parCatalogNo


        If parAimDT.DefaultView.Count > 0 Then
            drNew("DataDate") = dv.Item(0)("DataDate")
        Else
            drNew("DataDate") = "中華民國" & WNumToCNum(GetWorkCYear(Nothing, 0)) & "年度"
        End If

        drNew("OulName") = parCatalogName
        drNew("Pay") = dblTempPay
        drNew("RealPay") = dblTempRealPay
        drNew("TempPay") = dblTempTempPay
        drNew("KeepMoney") = dblTempKeep
        drNew("TotalMoney") = dblTempAll
        drNew("ReturnMoney") = dblTempReturn
        If parAimDT.Rows.Count > 0 Then
            drNew("FootMemo") = parAimDT.Rows(0).Item("FootMemo")
        End If

        drNew("ColorVal") = parColorValue & ""

        ' oulYear is 0 when the caller does not pass a year.
        drNew("oulYear") = parOulYear
        parAimDT.Rows.InsertAt(drNew, 0)

        dv = Nothing

        ' Only the overall accumulators are updated here, not the per-year ones.
        If parTotalFlag Then
            dblMyTotalPay += dblTempPay
            dblMyTotalRealPay += dblTempRealPay
            dblMyTotalTempPay += dblTempTempPay
            dblMyTotalKeep += dblTempKeep
            dblMyTotalAll += dblTempAll
            dblMyTotalReturn += dblTempReturn
        End If
        Return parAimDT
    End Function
#End Region
End Class
