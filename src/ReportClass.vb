' Builds the row set for a subsidy-category report. LoadDataSetRpt07 fetches the filtered detail
' rows. ShowRpt07 reads the category tree for the requested year from codSubsidyCatName and walks
' it once per distinct acvOutlayYear, sending leaf categories to SaveData and parent categories to
' InsertSubTotal, then appends a total row for each year and a final 總計 row. The thread-static
' totals are reset before a walk and copied into the total rows after it, so the helpers must run
' between those two points. ShowRpt07V1 walks the tree in a single pass with no year blocks.
Imports Microsoft.VisualBasic
Imports System
Imports System.Drawing.Imaging
Imports System.Data
Imports System.Data.SqlClient

Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Web.HttpApplication

Imports ToolsFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.EncryptFun
Imports ToolsFun.WebMessageFun

Imports DB.Base.BIZ


Partial Public Class ReportClass
    ''' <summary>
    ''' Grand totals shared by all years. This method only resets and reads them, and the 總計 row
    ''' takes their final values. Each request thread keeps its own totals, so two reports built at
    ''' once do not add into each other.
    ''' </summary>
    <ThreadStatic> Private Shared dblMyTotalPay As Double
    <ThreadStatic> Private Shared dblMyTotalRealPay As Double '實撥數
    <ThreadStatic> Private Shared dblMyTotalTempPay As Double '暫付款
    <ThreadStatic> Private Shared dblMyTotalKeep As Double
    <ThreadStatic> Private Shared dblMyTotalAll As Double
    <ThreadStatic> Private Shared dblMyTotalReturn As Double

    ''' <summary>
    ''' Per-year totals, cleared before each year's pass over the categories and copied into that
    ''' year's 年總計 row when the pass ends; ShowRpt07V1 never clears or reads them.
    ''' </summary>
    <ThreadStatic> Private Shared dblMyTotalYearPay As Double
    <ThreadStatic> Private Shared dblMyTotalRealYearPay As Double
    <ThreadStatic> Private Shared dblMyTotalTempYearPay As Double
    <ThreadStatic> Private Shared dblMyTotalYearKeep As Double
    <ThreadStatic> Private Shared dblMyTotalYearAll As Double
    <ThreadStatic> Private Shared dblMyTotalYearReturn As Double
    ''' <summary>
    ''' Returns the finished report table: one block per outlay year (the latest year in sort order
    ''' first, then the rest), each closed by a 年總計 row, and then a single 總計 row. An empty or
    ''' missing parOulCode is replaced by "04" before loading.
    ''' </summary>
    Public Shared Function ShowRpt07(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parBDate As String = Nothing, Optional ByVal parEDate As String = Nothing, Optional ByVal parOulCode As String = Nothing, Optional ByVal parOulYear As Integer = 0, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmBgtDepCode As String = Nothing, Optional ByVal parAcmWorkDepCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parMoneyKind As String = Nothing, Optional ByVal parPayName As String = Nothing) As DataTable
        '函數功能:取得報表DicData
        '傳出參數:DicData
        Dim myDT As New DataTable
        Dim myRow As DataRow
        ' Columns.Add with only a name creates String columns, so the Double totals assigned below
        ' are stored as text.
        With myDT
            .Columns.Add("DataNo")
            .Columns.Add("DataDate")
            .Columns.Add("OulName")
            .Columns.Add("Memo")
            .Columns.Add("PlanName")
            .Columns.Add("Pay")
            .Columns.Add("RealPay")
            .Columns.Add("TempPay")
            .Columns.Add("KeepMoney")
            .Columns.Add("TotalMoney")
            .Columns.Add("ReturnMoney")
            .Columns.Add("MarkDate")
            .Columns.Add("ReturnDate")
            .Columns.Add("acmWordNum")
            .Columns.Add("WorkDepName")
            .Columns.Add("subsidy_y")
            .Columns.Add("subsidy_n")
            .Columns.Add("finish_y")
            .Columns.Add("finish_n")
            .Columns.Add("bgt_y")
            .Columns.Add("bgt_n")
            .Columns.Add("unfinishmemo")
            .Columns.Add("check_y")
            .Columns.Add("check_n")
            .Columns.Add("Memo1")
            .Columns.Add("ColorVal")
            .Columns.Add("FootMemo")
            .Columns.Add("oulYear")
            .Columns.Add("acmSubsidyCode")
        End With

        ' These are ThreadStatic, and a pooled request thread keeps the values from its previous
        ' call, so every call must clear them before any helper runs.
        dblMyTotalPay = 0
        dblMyTotalRealPay = 0
        dblMyTotalTempPay = 0
        dblMyTotalKeep = 0
        dblMyTotalAll = 0
        dblMyTotalReturn = 0
        Dim mybll As New BLLSubsidy
        Dim mySql As String = "  Select" & _
            "    codCodeVer, SubCatCode, SubCatName, SubCatLevel  " & vbCrLf & _
            "       ,(Select TOP 1 SubCatCode From codSubsidyCatName S   " & vbCrLf & _
            "                           Where S.codCodeVer = codCodeVer   " & vbCrLf & _
            "                               And S.subcatcode LIKE subcatcode + '_%') AS EndLevelCode "

        ' EndLevelCode is the highest code that extends this code by at least one character,
        ' because '_%' needs one more character. For 01, 0101 and 010101, the code 0101 gets
        ' 010101 and 010101 gets nothing, which marks it as a leaf. The descending order puts
        ' 010101 before 0101 before 01, so children are handled before their parents.
        mySql = " Select" & _
                    "    codCodeVer, SubCatCode, SubCatName, SubCatLevel  " & vbCrLf & _
                    "           ,(Select TOP 1 SubCatCode From codSubsidyCatName S  " & vbCrLf & _
                    "                   Where(S.codCodeVer = a.codCodeVer) " & vbCrLf & _
                    "                           And s.subcatcode LIKE  a.subcatcode + '_%' order by subcatcode desc) AS EndLevelCode  " & vbCrLf & _
                    "   FROM codSubsidyCatName a where(codcodever =  " & parAcmYear & " )  " & vbCrLf & _
                    "   Order By a.SubCatCode Desc "

        Dim dt_code As DataTable
        dt_code = MsDbFun.GetDbTable(mySql)

        Dim dtR As DataTable
        ' In VB a String compared with Nothing treats Nothing as "", so an empty parOulCode also
        ' takes the "04" branch.
        If parOulCode <> Nothing Then
            dtR = LoadDataSetRpt07(parAcmYear:=parAcmYear, parSDate:=parBDate, parEDate:=parEDate, _
                                                   parOulCode:=parOulCode, parOulYear:=parOulYear, _
                                                   parAcmWorkDepCode:=parAcmWorkDepCode, _
                                                   parAcmBgtDepCode:=parAcmBgtDepCode, parAcmWordNum:=parAcmWordNum, _
                                                   parPlanCode:=parPlanCode, parMoneyKind:=parMoneyKind, parPayName:=parPayName)
        Else
            dtR = LoadDataSetRpt07(parAcmYear:=parAcmYear, parSDate:=parBDate, parEDate:=parEDate, _
                                                              parOulCode:="04", parOulYear:=parOulYear, _
                                                              parAcmWorkDepCode:=parAcmWorkDepCode, _
                                                              parAcmBgtDepCode:=parAcmBgtDepCode, parAcmWordNum:=parAcmWordNum, _
                                                              parPlanCode:=parPlanCode, parMoneyKind:=parMoneyKind, parPayName:=parPayName)
        End If

        '取得年度
        Dim myDataSetHelper As New DataSetHelper
        Dim dt_sort As DataTable
        ' One row per distinct acvOutlayYear in the loaded data; the sorted view decides which
        ' year counts as the latest (its last entry) and the order of the others.
        dt_sort = myDataSetHelper.SelectDistinct(dtR.TableName, dtR, "acvOutlayYear")
        dt_sort.DefaultView.Sort = " acvOutlayYear "

        Dim i As Integer
        Dim iColorVal As Integer
        ' With no loaded rows there are no years, so no category or year rows are added and only
        ' the 總計 row with the cleared totals is produced.
        If dt_sort.DefaultView.Count > 0 Then
            dblMyTotalYearPay = 0
            dblMyTotalRealYearPay = 0
            dblMyTotalTempYearPay = 0
            dblMyTotalYearKeep = 0
            dblMyTotalYearAll = 0
            dblMyTotalYearReturn = 0

            ' First pass: only the last year in the sorted view, and it is the only pass that
            ' passes True as the final argument to SaveData and InsertSubTotal.
            For i = 0 To dt_code.Rows.Count - 1
                ' The Select has no Else, so a level other than 1, 2 or 3 keeps the colour of the
                ' row before it, or 0 for the first row.
                Select Case dt_code.Rows(i)("SubCatLevel")
                    Case 1
                        iColorVal = 15
                    Case 2
                        iColorVal = 36
                    Case 3
                        iColorVal = 40
                End Select
                ' Appending "" turns a DBNull from the subquery into an empty string, so a
                ' category with no longer codes counts as a leaf.
                If (dt_code.Rows(i)("EndLevelCode") & "") = "" Then
                    ' Leaf category: the detail rows in dtR are passed in together with the
                    ' category code, name, a flag that is true only for level 1, the colour, the
                    ' year being built, the requested year and the padded code.
                    myDT = SaveData(dtR, "", _
                            myDT, dt_code.Rows(i)("SubCatCode"), _
                            dt_code.Rows(i)("SubCatName"), _
                            IIf(dt_code.Rows(i)("SubCatLevel") = 1, True, False), iColorVal, dt_sort.DefaultView(dt_sort.DefaultView.Count - 1)("acvOutlayYear"), parAcmYear, Left(dt_code.Rows(i)("SubCatCode") & "0000", 6), True)
                Else
                    ' Parent category: the code is padded or cut to six characters before it is
                    ' passed, e.g. "0102" becomes "010200" and "1234567" becomes "123456".
                    myDT = InsertSubTotal(Left(dt_code.Rows(i)("SubCatCode") & "0000", 6), myDT, dt_code.Rows(i)("SubCatCode"), dt_code.Rows(i)("SubCatName"), IIf(dt_code.Rows(i)("SubCatLevel") = 1, True, False), iColorVal, dt_sort.DefaultView(dt_sort.DefaultView.Count - 1)("acvOutlayYear"), parAcmYear, True)

                End If
            Next

            myRow = myDT.NewRow
            ' Year prefix plus ten z's. The requested year gives "000", and any other year is
            ' formatted with "00#", so 5 gives "005" and 112 gives "112". With the z's, this row
            ' compares after other DataNo values with the same prefix and lower characters in
            ' ordinal order.
            myRow("DataNo") = IIf(dt_sort.DefaultView(dt_sort.DefaultView.Count - 1)("acvOutlayYear") = parAcmYear, "000", Format(Val(dt_sort.DefaultView(dt_sort.DefaultView.Count - 1)("acvOutlayYear") & ""), "00#")) & "zzzzzzzzzz"
            If myDT.Rows.Count > 0 Then
                ' Every total row copies DataDate from the first row of the table, so the whole
                ' report shows one date heading; the fallback text is used only when no rows exist
                ' yet.
                myRow("DataDate") = myDT.Rows(0)("DataDate")
            Else
                myRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear()) & "年度"
            End If
            myRow("OulName") = dt_sort.DefaultView(dt_sort.DefaultView.Count - 1)("acvOutlayYear") & "年總計"
            myRow("Pay") = dblMyTotalYearPay
            myRow("RealPay") = dblMyTotalRealYearPay
            myRow("TempPay") = dblMyTotalTempYearPay
            myRow("KeepMoney") = dblMyTotalYearKeep
            myRow("TotalMoney") = dblMyTotalYearAll
            myRow("ReturnMoney") = dblMyTotalYearReturn
            myRow("ColorVal") = 15
            ' dtR has at least one row here, because dt_sort is built from its rows and is not
            ' empty.
            myRow("FootMemo") = dtR.Rows(0)("FootMemo")
            myDT.Rows.Add(myRow)

            ' The other years are done in view order after the latest year's block, each with
            ' False as the final helper argument.
            If dt_sort.DefaultView.Count > 1 Then
                Dim ii As Integer

                ' Count - 2 stops before the last view entry, which the first pass already
                ' covered.
                For ii = 0 To dt_sort.DefaultView.Count - 2
                    ' Year totals are cleared on every pass so that each 年總計 row holds only that
                    ' year's amounts.
                    dblMyTotalYearPay = 0
                    dblMyTotalRealYearPay = 0
                    dblMyTotalTempYearPay = 0
                    dblMyTotalYearKeep = 0
                    dblMyTotalYearAll = 0
                    dblMyTotalYearReturn = 0
                    i = 0
                    ' The colour starts at 0 again for each year pass, so a leading row with an
                    ' unmatched level gets 0, as in the first pass.
                    iColorVal = 0
                    For i = 0 To dt_code.Rows.Count - 1
                        Select Case dt_code.Rows(i)("SubCatLevel")
                            Case 1
                                iColorVal = 15
                            Case 2
                                iColorVal = 36
                            Case 3
                                iColorVal = 40
                        End Select
                        If (dt_code.Rows(i)("EndLevelCode") & "") = "" Then
                            myDT = SaveData(dtR, "", _
                                    myDT, dt_code.Rows(i)("SubCatCode"), _
                                    dt_code.Rows(i)("SubCatName"), _
                                    IIf(dt_code.Rows(i)("SubCatLevel") = 1, True, False), iColorVal, dt_sort.DefaultView(ii)("acvOutlayYear"), parAcmYear, Left(dt_code.Rows(i)("SubCatCode") & "0000", 6), False)
                        Else
                            myDT = InsertSubTotal(Left(dt_code.Rows(i)("SubCatCode") & "0000", 6), myDT, dt_code.Rows(i)("SubCatCode"), dt_code.Rows(i)("SubCatName"), IIf(dt_code.Rows(i)("SubCatLevel") = 1, True, False), iColorVal, dt_sort.DefaultView(ii)("acvOutlayYear"), parAcmYear, False)


                        End If
                    Next

                    myRow = myDT.NewRow
                    ' Same DataNo rule as the first year row, applied to the year at position ii.
                    myRow("DataNo") = IIf(dt_sort.DefaultView(ii)("acvOutlayYear") = parAcmYear, "000", _
                                          Format(Val(dt_sort.DefaultView(ii)("acvOutlayYear") & ""), "00#")) & "zzzzzzzzzz"
                    If myDT.Rows.Count > 0 Then
                        myRow("DataDate") = myDT.Rows(0)("DataDate")
                    Else
                        myRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear()) & "年度"
                    End If
                    myRow("OulName") = dt_sort.DefaultView(ii)("acvOutlayYear") & "年總計"
                    myRow("Pay") = dblMyTotalYearPay
                    myRow("RealPay") = dblMyTotalRealYearPay
                    myRow("TempPay") = dblMyTotalTempYearPay
                    myRow("KeepMoney") = dblMyTotalYearKeep
                    myRow("TotalMoney") = dblMyTotalYearAll
                    myRow("ReturnMoney") = dblMyTotalYearReturn
                    myRow("ColorVal") = 15
                    myRow("FootMemo") = dtR.Rows(0)("FootMemo")
                    myDT.Rows.Add(myRow)

                Next

            End If

        End If
        myRow = myDT.NewRow
        ' Twelve z's, so this row compares after the year total rows, which have a three-character
        ' prefix and ten z's.
        myRow("DataNo") = "zzzzzzzzzzzz"
        If myDT.Rows.Count > 0 Then
            myRow("DataDate") = myDT.Rows(0)("DataDate")
        Else
            myRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear()) & "年度"
        End If
        myRow("OulName") = "總計"
        myRow("Pay") = dblMyTotalPay
        myRow("RealPay") = dblMyTotalRealPay
        myRow("TempPay") = dblMyTotalTempPay
        myRow("KeepMoney") = dblMyTotalKeep
        myRow("TotalMoney") = dblMyTotalAll
        myRow("ReturnMoney") = dblMyTotalReturn
        myRow("ColorVal") = 15
        ' Unlike the year total rows, this row is also added when dtR is empty, so the FootMemo
        ' read is guarded.
        If dtR.Rows.Count > 0 Then
            myRow("FootMemo") = dtR.Rows(0)("FootMemo")
        End If
        myDT.Rows.Add(myRow)
        Return myDT
    End Function

    ''' <summary>
    ''' Single pass over the category tree using SaveDataV1 and InsertSubTotalV1, with no year
    ''' blocks and no Memo-kind or payee filters; only the grand totals are cleared and written.
    ''' </summary>
    Public Shared Function ShowRpt07V1(Optional ByVal parAcmYear As Integer = 0, Optional ByVal parBDate As String = Nothing, Optional ByVal parEDate As String = Nothing, Optional ByVal parOulCode As String = Nothing, Optional ByVal parOulYear As Integer = 0, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parAcmBgtDepCode As String = Nothing, Optional ByVal parAcmWorkDepCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing) As DataTable
        '廢棄程式V1
        '函數功能:取得報表DicData
        '傳出參數:DicData
        Dim myDT As New DataTable
        With myDT
            .Columns.Add("DataNo")
            .Columns.Add("DataDate")
            .Columns.Add("OulName")
            .Columns.Add("Memo")
            .Columns.Add("PlanName")
            .Columns.Add("Pay")
            .Columns.Add("RealPay")
            .Columns.Add("TempPay")
            .Columns.Add("KeepMoney")
            .Columns.Add("TotalMoney")
            .Columns.Add("ReturnMoney")
            .Columns.Add("MarkDate")
            .Columns.Add("ReturnDate")
            .Columns.Add("acmWordNum")
            .Columns.Add("WorkDepName")
            .Columns.Add("subsidy_y")
            .Columns.Add("subsidy_n")
            .Columns.Add("finish_y")
            .Columns.Add("finish_n")
            .Columns.Add("bgt_y")
            .Columns.Add("bgt_n")
            .Columns.Add("unfinishmemo")
            .Columns.Add("check_y")
            .Columns.Add("check_n")
            .Columns.Add("Memo1")
            .Columns.Add("ColorVal")
            .Columns.Add("FootMemo")
            .Columns.Add("oulYear")
        End With

        ' Only the grand totals are cleared; the per-year fields keep whatever a previous call on
        ' this thread left in them.
        dblMyTotalPay = 0
        dblMyTotalRealPay = 0
        dblMyTotalTempPay = 0
        dblMyTotalKeep = 0
        dblMyTotalAll = 0
        dblMyTotalReturn = 0
        Dim mybll As New BLLSubsidy
        Dim mySql As String = "  Select" & _
            "    codCodeVer, SubCatCode, SubCatName, SubCatLevel  " & vbCrLf & _
            "       ,(Select TOP 1 SubCatCode From codSubsidyCatName S   " & vbCrLf & _
            "                           Where S.codCodeVer = codCodeVer   " & vbCrLf & _
            "                               And S.subcatcode LIKE subcatcode + '_%') AS EndLevelCode "

        ' Same category query as ShowRpt07: children come before parents, and an empty
        ' EndLevelCode marks a leaf.
        mySql = " Select" & _
                "    codCodeVer, SubCatCode, SubCatName, SubCatLevel  " & vbCrLf & _
                "           ,(Select TOP 1 SubCatCode From codSubsidyCatName S  " & vbCrLf & _
                "                   Where(S.codCodeVer = a.codCodeVer) " & vbCrLf & _
                "                           And s.subcatcode LIKE  a.subcatcode + '_%' order by subcatcode desc) AS EndLevelCode  " & vbCrLf & _
                "   FROM codSubsidyCatName a where(codcodever =  " & parAcmYear & " )  " & vbCrLf & _
                "   Order By a.SubCatCode Desc "

        Dim dt_code As DataTable
        dt_code = MsDbFun.GetDbTable(mySql)

        Dim dtR As DataTable
        ' Same rule as ShowRpt07: Nothing or "" falls back to office code "04".
        If parOulCode <> Nothing Then
            dtR = LoadDataSetRpt07(parAcmYear:=parAcmYear, parSDate:=parBDate, parEDate:=parEDate, _
                                                   parOulCode:=parOulCode, parOulYear:=parOulYear, _
                                                   parAcmWorkDepCode:=parAcmWorkDepCode, _
                                                   parAcmBgtDepCode:=parAcmBgtDepCode, parAcmWordNum:=parAcmWordNum, _
                                                   parPlanCode:=parPlanCode)
        Else
            dtR = LoadDataSetRpt07(parAcmYear:=parAcmYear, parSDate:=parBDate, parEDate:=parEDate, _
                                                              parOulCode:="04", parOulYear:=parOulYear, _
                                                              parAcmWorkDepCode:=parAcmWorkDepCode, _
                                                              parAcmBgtDepCode:=parAcmBgtDepCode, parAcmWordNum:=parAcmWordNum, _
                                                              parPlanCode:=parPlanCode)
        End If


        ' Distinct outlay years of the loaded rows; only the last one in sort order is used, and
        ' only by InsertSubTotalV1.
        Dim dt_sort As DataTable = New DataSetHelper().SelectDistinct(dtR.TableName, dtR, "acvOutlayYear")
        dt_sort.DefaultView.Sort = " acvOutlayYear "
        Dim i As Integer
        Dim iColorVal As Integer

        For i = 0 To dt_code.Rows.Count - 1
            ' No Else branch, so an unmatched level keeps the previous colour, or 0 for the first
            ' row.
            Select Case dt_code.Rows(i)("SubCatLevel")
                Case 1
                    iColorVal = 15
                Case 2
                    iColorVal = 36
                Case 3
                    iColorVal = 40
            End Select
            If (dt_code.Rows(i)("EndLevelCode") & "") = "" Then
                ' Leaf rows are written without any year argument, unlike SaveData in ShowRpt07.
                myDT = SaveDataV1(dtR, "",
                        myDT, dt_code.Rows(i)("SubCatCode"),
                        dt_code.Rows(i)("SubCatName"),
                        IIf(dt_code.Rows(i)("SubCatLevel") = 1, True, False), iColorVal)
            Else
                ' Gets the last year in sort order, or 0 when no rows were loaded, so an empty
                ' result does not index into an empty view.
                myDT = InsertSubTotalV1(Left(dt_code.Rows(i)("SubCatCode") & "0000", 6), myDT, dt_code.Rows(i)("SubCatCode"), dt_code.Rows(i)("SubCatName"), IIf(dt_code.Rows(i)("SubCatLevel") = 1, True, False), iColorVal, If(dt_sort.DefaultView.Count > 0, dt_sort.DefaultView(dt_sort.DefaultView.Count - 1)("acvOutlayYear"), 0))

            End If
        Next

        Dim myRow As DataRow

        myRow = myDT.NewRow
        ' Seven z's, so this row compares after DataNo values that have lower characters at the
        ' same positions.
        myRow("DataNo") = "zzzzzzz"
        If myDT.Rows.Count > 0 Then
            myRow("DataDate") = myDT.Rows(0)("DataDate")
        Else
            myRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear()) & "年度"
        End If
        myRow("OulName") = "總計"
        myRow("Pay") = dblMyTotalPay
        myRow("RealPay") = dblMyTotalRealPay
        myRow("TempPay") = dblMyTotalTempPay
        myRow("KeepMoney") = dblMyTotalKeep
        myRow("TotalMoney") = dblMyTotalAll
        myRow("ReturnMoney") = dblMyTotalReturn
        myRow("ColorVal") = 15
        If dtR.Rows.Count > 0 Then
            myRow("FootMemo") = dtR.Rows(0)("FootMemo")
        End If
        myDT.Rows.Add(myRow)
        Return myDT
    End Function

    ''' <summary>
    ''' Runs the detail query for the report. GetDataSql builds the SQL text from the same filters
    ''' and the open connection object, and each filter that is set is then bound as a parameter, so
    ''' the text and this parameter list have to follow the same conditions.
    ''' </summary>
    Public Shared Function LoadDataSetRpt07(
    Optional ByVal parAcmYear As Integer = 0, Optional ByVal parSDate As String = Nothing,
    Optional ByVal parEDate As String = Nothing, Optional ByVal parOulCode As String = Nothing,
    Optional ByVal parOulYear As Integer = 0, Optional ByVal parAcmWorkDepCode As String = Nothing,
    Optional ByVal parAcmBgtDepCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing,
    Optional ByVal parPlanCode As String = Nothing, Optional ByVal parMoneyKind As String = Nothing, Optional parPayName As String = Nothing) As DataTable

        Dim myDBCmd As New SqlCommand
        Dim myConn As SqlConnection = MsDbFun.NewConn()
        With myDBCmd
            .CommandType = CommandType.Text
            .Connection = myConn
            ' The connection is passed to GetDataSql as well as assigned to the command, so SQL
            ' building and execution share one connection object.
            .CommandText = GetDataSql(parAcmYear, parSDate, parEDate,
                                      parOulCode, parOulYear,
                                      parAcmWordNum, parAcmBgtDepCode,
                                      parAcmWorkDepCode, parPlanCode, parMoneyKind,
                                      myConn, parPayName)
            With .Parameters
                ' Years of 0 or below add no parameter, which is how the optional Integer filters
                ' mean "not set".
                If parAcmYear > 0 Then
                    .Add(New SqlParameter("@acmYear", SqlDbType.SmallInt, 0))
                    .Item("@acmYear").Value = parAcmYear
                End If
                ' As with the other String filters, Nothing or "" leaves the parameter out; the
                ' two dates go through WebDateFun.StrToDate with 1 for the start date and 31 for
                ' the end date.
                If parSDate <> Nothing Then
                    .Add(New SqlParameter("@SDate", SqlDbType.DateTime, 0))
                    .Item("@SDate").Value = WebDateFun.StrToDate(parSDate, 1)
                End If
                If parEDate <> Nothing Then
                    .Add(New SqlParameter("@EDate", SqlDbType.DateTime, 0))
                    .Item("@EDate").Value = WebDateFun.StrToDate(parEDate, 31)
                End If
                If parOulYear > 0 Then
                    .Add(New SqlParameter("@parOulYear", SqlDbType.SmallInt, 0))
                    .Item("@parOulYear").Value = parOulYear
                End If
                If parOulCode <> Nothing Then
                    .Add(New SqlParameter("@parOulCode", SqlDbType.VarChar, 0))
                    ' A trailing % makes the office code a prefix match, so the default "04"
                    ' selects every code that starts with 04.
                    .Item("@parOulCode").Value = (parOulCode & "%")
                End If
                If parAcmWorkDepCode <> Nothing Then
                    .Add(New SqlParameter("@parAcmWorkDepCode", SqlDbType.VarChar, 0))
                    ' Work department, budget department and document number are bound as given,
                    ' with no wildcard added.
                    .Item("@parAcmWorkDepCode").Value = (parAcmWorkDepCode)
                End If
                If parAcmBgtDepCode <> Nothing Then
                    .Add(New SqlParameter("@parAcmBgtDepCode", SqlDbType.VarChar, 0))
                    .Item("@parAcmBgtDepCode").Value = (parAcmBgtDepCode)
                End If
                If parPlanCode <> Nothing Then
                    .Add(New SqlParameter("@parPlanCode", SqlDbType.VarChar, 0))
                    ' Plan code is a prefix match, in the same way as the office code.
                    .Item("@parPlanCode").Value = (parPlanCode & "%")
                End If

                If parAcmWordNum <> Nothing Then
                    .Add(New SqlParameter("@parAcmWordNum", SqlDbType.VarChar, 0))
                    .Item("@parAcmWordNum").Value = (parAcmWordNum)
                End If

                If parPayName <> Nothing Then
                    .Add(New SqlParameter("@parPayName", SqlDbType.VarChar, 0))
                    ' The payee name is wrapped in % on both sides, so any payee whose name
                    ' contains the text matches.
                    .Item("@parPayName").Value = "%" & parPayName & "%"
                End If
            End With
        End With
        ' The table returned here is the dtR that both ShowRpt07 variants group by acvOutlayYear
        ' and read FootMemo from.
        Return MsDbFun.GetDbTable(myDBCmd)
    End Function
End Class
