' Builds SQL text for reports that total real and provisional payments by outlay year, account
' kind, plan and top-level outlay code, and returns the text without running it. Each function
' starts from a source of payment detail rows: a fixed table, a table the caller names, or a
' subquery from a GetPayDetailSQL helper. It limits those rows to one voucher year, adds optional
' filters, joins code tables for names and groups the result. GetVisaMoneyDT adds subtotal and
' total rows with ROLLUP, while GetVisaMoneyDTV1 returns flat grouped rows. The caller must run
' the text with @acmYear bound, plus each named parameter whose filter clause was added.
Imports DB.LSBAct.DAT

Partial Public Class ReportClass

    Public Shared Function GetVisaMoneyDT(Optional ByVal acmYear As Integer = 0, Optional _
  ByVal acmTeaCode As String = Nothing, Optional ByVal acvOutlayYear As Integer = 0, Optional _
  ByVal acvBgtSourceCode As String = Nothing, Optional ByVal acvAccKind As String = Nothing, Optional _
  ByVal acmBgtUnitNo As String = Nothing, Optional ByVal acmWorkUnitNo As String = Nothing, Optional _
  ByVal acvBizCode As String = Nothing, Optional ByVal plnPlanCode As String = Nothing, Optional _
  ByVal oulOutlayCode As String = Nothing, Optional ByVal acmWordNum As String = Nothing, Optional _
  ByVal parTableFlag As Boolean = False, Optional ByVal PayDetailTmpTableName As String = Nothing, Optional _
  ByRef Conn As SqlClient.SqlConnection = Nothing, Optional ByVal parGetSqlFlag As Boolean = False, Optional ByVal parSQLTxt As String = Nothing) As String

        '按國－簽證單位分年度及計畫別之實支及暫付數明細表 v2 (tb.acp)

        '計畫
        Dim tSQL As String = "" ' 計畫年度所用之SQL
        ' acvTempPay adds acvMoney where acvPrePayFlag is '1' (a null flag counts as '0'),
        ' acvMoney_Kind is at least 11, and the voucher year equals acpPayYear1, or acpPayYear
        ' when acpPayYear1 is null. acvRealPay uses the same test with the flag not '1'. On a
        ' rolled-up row, L4PlanName becomes a total label when the account kind is rolled up, or
        ' the account kind name when the plan is rolled up. Either label gets a "(year)" prefix if
        ' the outlay year is below the group's highest voucher year.
        tSQL = _
" Select  " & vbCrLf & _
"           EV.acvOutlayYear, acvAccKind  " & vbCrLf & _
"       , (Case When IsNull(acvAccKind,'')='' Then Null Else Max(K.accKindName) End) As accKindName   " & vbCrLf & _
"        , PN.plnPlanCode As L4PlanCode  " & vbCrLf & _
"       , (Case When Grouping(EV.acvAccKind) =1 Then  " & vbCrLf & _
"                       (Case When EV.acvOutlayYear < Max(EV.acmYear) " & vbCrLf & _
"                               Then '(' + LTrim(EV.acvOutlayYear) + ')' " & vbCrLf & _
"                               Else '' " & vbCrLf & _
"                       End) + '總計' " & vbCrLf & _
"               When Grouping(PN.plnPlanCode)=1 Then " & vbCrLf & _
"                       (Case When EV.acvOutlayYear < Max(EV.acmYear) " & vbCrLf & _
"                               Then '(' + LTrim(EV.acvOutlayYear) + ')' " & vbCrLf & _
"                               Else '' " & vbCrLf & _
"                       End) + Max(accKindName) " & vbCrLf & _
"               Else" & vbCrLf & _
"               Max(PN.plnPlanName)" & vbCrLf & _
"               End ) As L4PlanName " & vbCrLf & _
"           , PE.plnPlanCode As L5PlanCode  " & vbCrLf & _
"           , (Case When  Grouping(PN.plnPlanCode)=1 Then Null Else IsNull(Max(PE.plnAliasNo1),'') + Max(PE.plnPlanName) End) As L5PlanName " & vbCrLf & _
"        , O.oulOutlayCode As L1OulCode , (Case When  Grouping(PN.plnPlanCode )=1 Then Null Else  Max(O.oulOutlayName) End) As L1OulName  " & vbCrLf & _
"        , Null As acpBgtUnitNo, '合計'  As BgtDepName,  Null As acpMarkDate, '截至本月止GBC分支計畫實支及暫付數總計' As acvMemo  " & vbCrLf & _
"        , Null AS acmWordNum  " & vbCrLf & _
"        , SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END)) AS acvTempPay  " & vbCrLf & _
"        , SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END)) AS acvRealPay   " & vbCrLf & _
"        , Null acmNo1, Null AS acpPayNo " & vbCrLf & _
"        ,  IsNull(SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END)),0) + IsNull(SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END)),0) AS acvTotalMoney  " & vbCrLf & _
"       , Grouping(EV.acvOutlayYear) As g1, Grouping(EV.acvAccKind) As g2, Grouping(PN.plnPlanCode) As g3  " & vbCrLf & _
"       , Grouping(PE.plnPlanCode) As g4, Grouping(O.oulOutlayCode) As g5 , 1 As g6 " & vbCrLf & _
"   From ( " & vbCrLf & _
"           Select  " & vbCrLf & _
"                 ISNULL(ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo),'') AS acmBgtUnitNo,ISNULL(ISNULL(M.acmWorkUnitNo,M.acmBgtUnitNo),'') AS acmWorkUnitNo  " & vbCrLf & _
"               , ISNULL(acvPlanCode,'') AS acvPlanCode,ISNULL(acvOutlayYear,0) AS acvOutlayYear,ISNULL(acvOutlayCode,'') AS acvOutlayCode   " & vbCrLf & _
"               , ISNULL(acvBgtSourceCode,'') AS acvBgtSourceCode,ISNULL(acvAccKind,'') AS acvAccKind,ISNULL(acvBizCode,'') AS acvBizCode   " & vbCrLf & _
"               , acvPrePayFlag,acvMoney,acvMoney_Kind,acvMoney_ResFlag,EV.acmYear,EV.acmNo,EV.acvNo2,EV.acpPayYear, EV.acpPayYear1    " & vbCrLf & _
"               , EV.acvNo,acvSubNo, EV.acvAdjustMoney    " & vbCrLf & _
"           FROM " & vbCrLf

        ' In Visual Basic, comparing a string to Nothing treats an empty string as equal, so an
        ' empty PayDetailTmpTableName falls through to the built subquery, just as Nothing does.
        ' The table name is inserted as written.
        If parTableFlag Then
            tSQL &= " ActPayAllDetail " & vbCrLf
        Else
            If PayDetailTmpTableName <> Nothing Then
                tSQL &= PayDetailTmpTableName & vbCrLf
            Else
                ' The helper's SQL is wrapped in parentheses so it can serve as the derived table
                ' that the alias EV, added next, refers to.
                tSQL &= " ( " & GetPayDetailSQL(Nothing, Nothing, acmYear, Nothing, Nothing) & "  ) " & vbCrLf
            End If
        End If

        ' This inner join keeps only detail rows of voucher year @acmYear that have a matching
        ' ActMain row. Because it is an inner join, the optional conditions appended to its ON
        ' clause filter the rows just as a WHERE clause would.
        tSQL &= _
     "  EV     " & vbCrLf & _
    "                  JOIN  ActMain M ON EV.acmYear=@acmYear And M.acmYear=EV.acmYear AND M.acmNo=EV.acmNo    " & vbCrLf & _
    "             "

        ' Zero, the default, or any negative year adds no outlay-year condition.
        If acvOutlayYear > 0 Then
            tSQL &= " AND EV.acvOutlayYear =@acvOutlayYear  " & vbCrLf
        End If

        If acvAccKind <> Nothing Then
            tSQL &= " AND EV.acvAccKind = @acvAccKind  " & vbCrLf
        End If

        ' The pattern comes from the caller, who supplies any wildcards. It is matched against the
        ' budget unit, falling back to the work unit, which is the same fallback the derived
        ' acmBgtUnitNo column uses.
        If acmBgtUnitNo <> Nothing Then
            tSQL &= " AND IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) Like @acmBgtUnitNo  " & vbCrLf
        End If

        If plnPlanCode <> Nothing Then
            tSQL &= " AND EV.acvPlanCode Like @plnPlanCode  " & vbCrLf
        End If

        If oulOutlayCode <> Nothing Then
            tSQL &= " AND EV.acvOutlayCode Like @oulOutlayCode  " & vbCrLf
        End If

        ' O joins the level-1 outlay code that prefixes the detail code, in the code version for
        ' that outlay year. PE joins the exact plan code, and PN joins the ancestor or same code
        ' whose level range covers level 4. The WHERE clause keeps only rows whose outlay year
        ' equals the voucher year.
        tSQL &= _
" ) EV " & vbCrLf & _
"       Left Join codOutlayCode O On O.codCodeVer=EV.acvOutlayYear " & vbCrLf & _
"                           And  EV.acvOutlayCode like  O.ouloutlayCode +'%' and o.oullevel=1 " & vbCrLf & _
"       Left Join codPlanCode PE On PE.codCodeVer = EV.acvOutlayYear And EV.acvPlanCode  =  PE.plnPlanCode   " & vbCrLf & _
"       Left Join codPlanCode PN On PN.codCodeVer = EV.acvOutlayYear And EV.acvPlanCode  Like PN.plnPlanCode +'%'  and pn.plnlevel<=4    and pn.plnlevelend >=4 " & vbCrLf & _
"       Left Join codAccKindName K On K.accKind=ev.acvAccKind " & vbCrLf & _
"       Where EV.acvOutlayYear =@acmYear   " & vbCrLf & _
"     Group By  EV.acvOutlayYear, EV.acvAccKind,  PN.plnPlanCode, PE.plnPlanCode, O.oulOutlayCode  " & vbCrLf

        ' ROLLUP over the five grouping columns produces every prefix subtotal, and HAVING removes
        ' most of them. Example: one year with account kinds A and B yields the detail rows, one
        ' subtotal for A and one for B (g3=1), and one year total (g2=1). The plan-level and
        ' level-5 partial subtotals and the cross-year grand total (g1=1) are dropped.
        tSQL &= _
" With RollUp " & vbCrLf & _
"         Having ((Grouping(PE.plnPlanCode) = 0 And Grouping(O.oulOutlayCode) = 0) Or Grouping(PN.plnPlanCode) = 1) And Grouping(EV.acvOutlayYear)=0       "

        ' Only the SQL string is returned; executing it and binding its parameters are left to the
        ' caller.
        GetVisaMoneyDT = tSQL

    End Function

    Public Shared Function GetVisaMoneyDTV1(Optional ByVal acmYear As Integer = 0, Optional _
 ByVal acmTeaCode As String = Nothing, Optional ByVal acvOutlayYear As Integer = 0, Optional _
 ByVal acvBgtSourceCode As String = Nothing, Optional ByVal acvAccKind As String = Nothing, Optional _
 ByVal acmBgtUnitNo As String = Nothing, Optional ByVal acmWorkUnitNo As String = Nothing, Optional _
 ByVal acvBizCode As String = Nothing, Optional ByVal plnPlanCode As String = Nothing, Optional _
 ByVal oulOutlayCode As String = Nothing, Optional ByVal acmWordNum As String = Nothing, Optional _
 ByVal parTableFlag As Boolean = False, Optional ByVal PayDetailTmpTableName As String = Nothing, Optional _
 ByRef Conn As SqlClient.SqlConnection = Nothing, Optional ByVal parGetSqlFlag As Boolean = False, Optional ByVal parSQLTxt As String = Nothing, Optional ByVal parEDate As String = Nothing, Optional ByVal parAcmBgtKind As String = Nothing, Optional ByVal parPassMode As String = Nothing) As String
        ' 依國科會計畫之支用部門按年度及計畫別統計實支及暫付數查核表 v1 (tb.acq) (for 總覽)

        '計畫
        Dim tSQL As String = "" ' 計畫年度所用之SQL
        ' There is no ROLLUP here, so every row is a detail row. The grouping flags are fixed at 0
        ' and the extra constant columns give each row a fixed shape. L3 names come from the
        ' level-3 plan and L4 names from the level-4 plan.
        tSQL = _
" Select  " & vbCrLf & _
"           EV.acvOutlayYear, acvacckind, Max(K.accKindName ) AS accKindName  " & vbCrLf & _
"        , PN.plnPlanCode As L3PlanCode, Max(PN.plnPlanName) As L3PlanName    " & vbCrLf & _
"        , PE.plnPlanCode As L4PlanCode, IsNull(Max(PE.plnAliasNo1),'') + Max(PE.plnPlanName) As L4PlanName   " & vbCrLf & _
"        , O.oulOutlayCode As L1OulCode , Max(O.oulOutlayName) As L1OulName " & vbCrLf & _
"        , Null As acpBgtUnitNo, '合計'  As BgtDepName,  Null As acpMarkDate, '截至本月止GBC分支計畫實支及暫付數總計' As acvMemo  " & vbCrLf & _
"        , Null AS acmWordNum  " & vbCrLf & _
"        , SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END)) AS acvTempPay  " & vbCrLf & _
"        , SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END)) AS acvRealPay   " & vbCrLf & _
"        , Null acmNo1, Null AS acpPayNo " & vbCrLf & _
"        ,  IsNull(SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END)),0) + IsNull(SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END)),0) AS acvTotalMoney  " & vbCrLf & _
"        , 0 As g1, 0 as g2,  0 as g3,  0 as g4, 0 as g5, 1 as g6  " & vbCrLf & _
"        , Null As acpPayNo1, Null As acvAdjustMoney, 3 As DataSortNo  " & vbCrLf & _
"   From ( " & vbCrLf & _
"           Select  " & vbCrLf & _
"                 ISNULL(ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo),'') AS acmBgtUnitNo,ISNULL(ISNULL(M.acmWorkUnitNo,M.acmBgtUnitNo),'') AS acmWorkUnitNo  " & vbCrLf & _
"               , ISNULL(acvPlanCode,'') AS acvPlanCode,ISNULL(acvOutlayYear,0) AS acvOutlayYear,ISNULL(acvOutlayCode,'') AS acvOutlayCode   " & vbCrLf & _
"               , ISNULL(acvBgtSourceCode,'') AS acvBgtSourceCode,ISNULL(acvAccKind,'') AS acvAccKind,ISNULL(acvBizCode,'') AS acvBizCode   " & vbCrLf & _
"               , acvPrePayFlag,acvMoney,acvMoney_Kind,acvMoney_ResFlag,EV.acmYear,EV.acmNo,EV.acvNo2,EV.acpPayYear, EV.acpPayYear1    " & vbCrLf & _
"               , EV.acvNo,acvSubNo, EV.acvAdjustMoney    " & vbCrLf & _
"           FROM " & vbCrLf

        If parTableFlag Then
            tSQL &= " ActPayAllDetail " & vbCrLf
        Else
            ' As above, an empty string counts as Nothing, so only a non-empty table name replaces
            ' the subquery.
            If PayDetailTmpTableName <> Nothing Then
                tSQL &= PayDetailTmpTableName & vbCrLf
            Else
                ' The helper receives the end date, the voucher year and the pass mode, along with
                ' fixed arguments, and its SQL becomes the derived table EV.
                tSQL &= " ( " & DB.LSBAct.DAT.ReportFun.GetPayDetailSQL(parEDate, Nothing, acmYear, 0, True, True, True, True, True, parPassMode, 5, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) & "  ) " & vbCrLf
            End If
        End If

        ' No trailing padding follows here, but each later fragment starts with a space, so
        ' clauses appended after the ON condition stay separated.
        tSQL &= _
     "  EV     " & vbCrLf & _
    "                  JOIN  ActMain M ON EV.acmYear=@acmYear And M.acmYear=EV.acmYear AND M.acmNo=EV.acmNo    " & vbCrLf

        ' A null acmBgtKind counts as '0'. The value is embedded as a string literal with its
        ' single quotes doubled, so O'B becomes 'O''B'.
        If parAcmBgtKind <> Nothing Then
            tSQL &= " And IsNull(M.acmBgtKind,'0') = '" & Replace(parAcmBgtKind, "'", "''") & "'"
        End If

        If acvOutlayYear > 0 Then
            tSQL &= " AND EV.acvOutlayYear =@acvOutlayYear  " & vbCrLf
        End If

        If acvAccKind <> Nothing Then
            tSQL &= " AND EV.acvAccKind = @acvAccKind  " & vbCrLf
        End If

        If acmBgtUnitNo <> Nothing Then
            tSQL &= " AND IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) Like @acmBgtUnitNo  " & vbCrLf
        End If

        If plnPlanCode <> Nothing Then
            tSQL &= " AND EV.acvPlanCode Like @plnPlanCode  " & vbCrLf
        End If

        If oulOutlayCode <> Nothing Then
            tSQL &= " AND EV.acvOutlayCode Like @oulOutlayCode  " & vbCrLf
        End If

        ' Both plan joins here use prefix matching. PE finds the code whose level range covers 4
        ' and PN the one covering 3, giving two levels of the plan tree for each detail row.
        tSQL &= _
" ) EV " & vbCrLf & _
"       Left Join codOutlayCode O On O.codCodeVer=EV.acvOutlayYear " & vbCrLf & _
"                           And  EV.acvOutlayCode like  O.ouloutlayCode +'%' and o.oullevel=1 " & vbCrLf & _
"       Left Join codPlanCode PE On PE.codCodeVer = EV.acvOutlayYear And EV.acvPlanCode  Like PE.plnPlanCode +'%'  and PE.plnlevel<=4    and PE.plnlevelend >=4 " & vbCrLf & _
"       Left Join codPlanCode PN On PN.codCodeVer = EV.acvOutlayYear And EV.acvPlanCode  Like PN.plnPlanCode +'%'  and pn.plnlevel<=3    and pn.plnlevelend >=3 " & vbCrLf & _
"       Left Join codAccKindName K On K.accKind=ev.acvAccKind " & vbCrLf

        ' Example: if parAcmBgtKind is "1", no WHERE is written and outlay years other than
        ' @acmYear stay in the result. If it is "0" or absent, only outlay year @acmYear is kept.
        If parAcmBgtKind <> Nothing Then
            If parAcmBgtKind = "0" Then
                tSQL &= _
"       Where EV.acvOutlayYear =@acmYear   " & vbCrLf
            End If
        Else
            tSQL &= _
"       Where EV.acvOutlayYear =@acmYear   " & vbCrLf
        End If

        ' Without ROLLUP, each distinct combination of year, account kind, level-3 plan, level-4
        ' plan and level-1 outlay code gives exactly one row.
        tSQL &= _
"     Group By  EV.acvOutlayYear, EV.acvAccKind,  PN.plnPlanCode, PE.plnPlanCode, O.oulOutlayCode  " & vbCrLf

        ' As in GetVisaMoneyDT, the text is returned unexecuted, and @acmYear must always be bound
        ' by the caller.
        GetVisaMoneyDTV1 = tSQL

    End Function

End Class
