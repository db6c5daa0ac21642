' Builds SQL text for a subsidy payment report; neither method runs a query. GetDataSql takes
' pay-detail rows from ReportFun.CreatePayDetailTmpDT and joins them to case, sub-case, payment,
' department, grouped word number and Report7 rows. It sorts each amount into a money bucket by
' acvMoney_Kind, then groups and filters the totals. GetDataSqlV1 groups ReportFun.GetPayDetailSQL
' rows by word number only. Optional filters reference named parameters, so the caller must bind
' each parameter whose argument was non-empty.
Imports Microsoft.VisualBasic

Imports System.Data.SqlClient
Imports ToolsFun.StrFun

Partial Public Class ReportClass
    ''' <summary>
    ''' 取得計畫印表資料來源
    ''' </summary>
    ''' <param name="parAcmYear">會計年度</param>
    ''' <param name="parSDate">起始日期</param>
    ''' <param name="parEDate">截止日期</param>
    ''' <param name="parOulCode">科目代碼</param>
    ''' <param name="parOulYear">科目版本年度</param>
    ''' <param name="parAcmWordNum">收文字號</param>
    ''' <param name="parAcmBgtDepCode">預算主管機關代碼</param>
    ''' <param name="parAcmWorkDepCode">執行單位代碼</param>
    ''' <param name="parPlanCode">計畫代碼前置碼</param>
    ''' <param name="parMoneyKind">暫付或實付選項</param>
    ''' <param name="parCn">資料連結物件</param>
    ''' <returns>查詢用的SQL字串</returns>
    Public Shared Function GetDataSql(Optional ByVal parAcmYear As Integer = Nothing _
    , Optional ByVal parSDate As String = Nothing _
    , Optional ByVal parEDate As String = Nothing _
    , Optional ByVal parOulCode As String = Nothing _
    , Optional ByVal parOulYear As Integer = Nothing _
    , Optional ByVal parAcmWordNum As String = Nothing _
    , Optional ByVal parAcmBgtDepCode As String = Nothing _
    , Optional ByVal parAcmWorkDepCode As String = Nothing _
    , Optional ByVal parPlanCode As String = Nothing _
    , Optional ByVal parMoneyKind As String = Nothing _
    , Optional ByVal parCn As SqlConnection = Nothing _
    , Optional ByVal parPayName As String = Nothing _
    ) As String
        ' tmpStr starts as Nothing; VB string concatenation treats Nothing as empty, so the first
        ' += yields just the appended text.
        Dim tmpStr As String
        ' Only this step receives parCn. Its returned text is pasted after FROM and aliased EV, so
        ' it must be usable as a row source.
        Dim strPayDetailTmpDT As String = DB.LSBAct.DAT.ReportFun.CreatePayDetailTmpDT(parEDate, Nothing, 2, atoi(parAcmYear), True, True, True, True, True, "##_TA", parCn, False, "1,2,3,6,7")

        ' The outer query aggregates the inner MyDS rows. 摘要 is cut to 30 characters here but
        ' grouped uncut, so two memos that differ only after character 30 still give two rows.
        ' FootMemo reads the codReportMemo text with code '07' for the group's year.
        tmpStr += " Select Max(acmPayName) as acmPayName, Left(摘要,30) as 摘要,  Max(acvOutlayYear) as acvOutlayYear , Max(acvOutlayCode) as acvOutlayCode  " & vbNewLine & _
                        "   , Max(acvPlanCode) as acvPlanCode, Max(工作計畫) as 工作計畫,  Sum(實支金額) as 實支金額 , Sum(暫付金額) as 暫付金額  " & vbNewLine & _
                        "   , Sum(已撥數) as 已撥數, Sum(保留金額) as 保留金額,  Sum(繳回款) as 繳回款   " & vbNewLine & _
                        "   , Max(MyDS.acmYear) as acmYear, Max(acmMarkDate) AS acmMarkDate,  acmSubsidyCode   " & vbNewLine & _
                        "   , Max(繳回日期) As 繳回日期 " & vbNewLine & _
                        "   , Max(SubCatName) as SubCatName " & vbNewLine & _
                         "   , acmWordNum + '-' + ltrim(IsNull(Max(MyDS.acmNo1),0)) +'-' +ltrim(IsNull(Max(MyDS.acmno2),0)) +'-' + ltrim(IsNull(Max(MyDS.acpPayNo),0)) +'-' +ltrim(IsNull( Max(MyDS.acppayNo1),0)) As acmWordNum " & vbNewLine & _
                         "   , OulName, PlanName, subsidy_y, subsidy_n, PayMoney " & vbNewLine & _
                         "   , KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n, Right(unfinishmemo,10) As unfinishmemo " & vbNewLine & _
                          "   , ReturnMoney, markdate, check_y, check_n, Right( Max(memo1),10) As memo1 " & vbNewLine & _
                        "   , Max(WorkDepName) As WorkDepName, subsidykind " & vbNewLine & _
                        "   , (Select rptmemo From codReportMemo Where rptYear=Max(MyDS.acmYear) and rptcode='07' ) As FootMemo " & vbNewLine & _
                        " From  ( " & vbNewLine

        ' Names resolve from the most specific record outward: payment, then sub-case M2, then M1,
        ' then main case M. Subsidy code 0602 replaces the category only for outlay 043702 flagged
        ' subsidykind '1' in Report7.
        tmpStr += " Select  " & vbNewLine & _
                         "     IsNull(IsNull(IsNull(P.acpPayName, M2.acmPayName), M1.acmPayName), M.acmPayName) as acmPayName  " & vbNewLine & _
                         "   , (Case When EV.acvOutlayCode ='043702' And IsNull(R.subsidykind,'0')='1' " & vbNewLine & _
                         "   Then '0602'  Else S.SubCatCode End) As acmSubsidyCode  " & vbNewLine & _
                         "   --, S.SubCatCode As acmSubsidyCode  " & vbNewLine & _
                         "   , IsNull(R.acmMemo, IsNull(IsNull(EV.acvMemo, M1.acmMemo), M.acmMemo)) as 摘要, EV.acvOutlayYear, EV.acvOutlayCode, EV.acvPlanCode   " & vbNewLine & _
                         "   , (Select plnPlanName From codPlanCode PND where PND.codCodeVer=EV.acvOutlayYear And EV.acvPlanCode Like PND.plnPlanCode +'%' And (3 Between PND.plnLevel and plnLevelEnd) ) as 工作計畫  " & vbNewLine & _
                         "   , (CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>= 11  THEN (CASE WHEN acvMoney_Kind>=12 THEN PV1Money ELSE PVMoney END) END) AS 實支金額 " & vbNewLine & _
                         "   , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind >= 11   THEN acvMoney END) AS 暫付金額 " & vbNewLine & _
                         "   , IsNull((CASE WHEN  acvMoney_Kind >= 11   THEN acvMoney END),0)  AS 已撥數 " & vbNewLine & _
                         "   , (CASE WHEN  acvMoney_Kind <10  THEN EV.acvMoney END) AS 保留金額  " & vbNewLine & _
                         "   , (CASE WHEN acvMoney_Kind=12 And IsNull(acvRePayNo,'')<>'' THEN EV.acvAdjustMoney ELSE 0 END) AS 繳回款 " & vbNewLine & _
                         "   , M.acmMarkDate  " & vbNewLine & _
                         "   , acvMoney_Kind, acvMoney_ResFlag , EV.acmYear  " & vbNewLine & _
                         "   ,  IsNull(GW.grpWordNum, ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum)) as acmWordNum , EV.acmNo1 " & vbNewLine & _
                         "   , (CASE WHEN acvMoney_Kind=12 AND M.acmYear=IsNull(EV.acpPayYear1, EV.acpPayYear) and IsNull(EV.acvAdjustMoney,0) >0  THEN EV.acpmarkdatep1 ELSE  Null  END) AS 繳回日期  " & vbNewLine & _
                         "   , CA.SubCatName  " & vbNewLine & _
                         "   , EV.acmNo, EV.acvNo, EV.acvNo1, EV.acmNo2 , EV.acvNo2 " & vbNewLine & _
                         "   , EV.acpPayYear, EV.acpPayNo, EV.acvSubNo, EV.acpPayNo1 , EV.acvSubNo1  " & vbNewLine & _
                         "   , WD.dptName As WorkDepName " & vbNewLine & _
                         "   , OulName, PlanName, subsidy_y, subsidy_n, PayMoney " & vbNewLine & _
                         "   , KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n, Right(unfinishmemo,10) As unfinishmemo " & vbNewLine & _
                         "   , ReturnMoney, markdate, check_y, check_n, Right(memo1,10) As memo1 " & vbNewLine & _
                         "   , (Case When EV.acvOutlayCode ='043702' Then R.subsidykind  Else '0' End) As subsidykind  " & vbNewLine
        ' Money buckets by acvMoney_Kind: kind < 10 is reserved (保留金額). Kind >= 11 is disbursed
        ' (已撥數) and is actual or prepaid by acvPrePayFlag; kind >= 12 takes PV1Money instead of
        ' PVMoney. Kind 10 falls in no bucket, so 已撥數 is 0 and 保留金額 is null.
        tmpStr += " FROM   " & vbNewLine
        ' M, M1, M2 and P match on acmNoPrv when present, else acmNo, while Report7 matches on
        ' EV.acmNo itself. The CA join repeats the 0602 override so the category name agrees with
        ' acmSubsidyCode; change both together.
        tmpStr += vbNewLine & strPayDetailTmpDT & vbNewLine & _
                 "  EV " & vbNewLine & _
                 " Join codSubsidyOutlay S On S.codCodeVer = EV.acvOutlayYear And S.OutlayCode = EV.acvOutlayCode " & vbNewLine & _
                 " Left Join actMain M On EV.acmYear= M.acmYear And  M.acmNo = IsNull(EV.acmNoPrv, EV.acmNo)   " & vbNewLine & _
                 " Left Join actMain1 M1 On M1.acmYear = EV.acmYear And M1.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)  And M1.acmNo1=EV.acmNo1  " & vbNewLine & _
                 " Left Join actMain2 M2 On M2.acmYear = EV.acmYear And M2.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)  And M2.acmNo1=IsNull(EV.acmNo1,0) And M2.acmNo2=EV.acmNo2  " & vbNewLine & _
                 " Left Join actPay P On P.acmYear = EV.acmYear And P.acmNo=IsNull(EV.acmNoPrv, EV.acmNo) And EV.acpPayYear=P.acpPayYear And EV.acpPayNo=P.acpPayNo  " & vbNewLine & _
                 " Left Join codDepartName WD On IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode   " & vbNewLine & _
                        "Left Join rptGroupWordNum GW On GW.acmYear=M.acmYear And GW.acmWordNum=M.acmWordNum " & vbNewLine & _
                      "Left Join Report7 R On EV.acmYear =R.acmYear And EV.acmNo = R.acmNo And  R.acvNo =EV.acvNo " & vbNewLine & _
                               "           And IsNull(EV.acmNo1,0) = IsNull(R.acmNo1,0) And R.acvNo1 =IsNull(EV.acvNo1,0) " & vbNewLine & _
                               "           And IsNull(EV.acmNo2,0) = IsNull(R.acmNo2,0) And R.acvNo2 =IsNull(EV.acvNo2,0) " & vbNewLine & _
                               "           And IsNull(EV.acpPayYear,0) = IsNull(R.acpPayYear,0) And IsNull(EV.acpPayNo, 0) = IsNull(R.acpPayNo,0) And  R.acvSubNo =IsNull(EV.acvSubNo,0) " & vbNewLine & _
                               "           And IsNull(EV.acpPayNo1,0)  = IsNull(R.acpPayNo1,0) And  R.acvSubNo1 = IsNull(EV.acvSubNo1,0) " & vbNewLine & _
                 " Left Join codSubsidyCatName CA On CA.codCodeVer = S.codCodeVer And CA.SubCatCode = (Case When EV.acvOutlayCode ='043702' And IsNull(R.subsidykind,'0')='1'" & vbNewLine & _
                        " Then '0602'  Else S.SubCatCode End)  " & vbNewLine & _
                 " Where  1=1    "
        ' Comparing a String with Nothing in VB treats Nothing as "", so Nothing and an empty
        ' string both skip the filter. The LIKE pattern is used as given, so the caller supplies
        ' any wildcards.
        If parOulCode <> Nothing Then
            tmpStr += " And EV.acvOutlayCode Like @parOulCode   "
        End If
        ' This matches the same expression that becomes the inner acmWordNum, before the outer
        ' query appends the hyphenated number suffix.
        If parAcmWordNum <> Nothing Then
            tmpStr += " And IsNull(GW.grpWordNum, ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum)) =@parAcmWordNum "
        End If
        ' The budget unit resolves payment first, then sub-case, then main case, the same order as
        ' the payee name.
        If parAcmBgtDepCode <> Nothing Then
            tmpStr += " And IsNull(IsNull(P.acpBgtUnitNo, M1.acmBgtUnitNo), M.acmBgtUnitNo) = @parAcmBgtDepCode "
        End If
        If parAcmWorkDepCode <> Nothing Then
            tmpStr += " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)   =@parAcmWorkDepCode "
        End If
        If parPlanCode <> Nothing Then
            tmpStr += " And EV.acvPlanCode Like @parPlanCode "
        End If
        ' This repeats the payee-name chain from the select list so the filter tests the name that
        ' is displayed.
        If parPayName <> Nothing Then
            tmpStr += " And IsNull(IsNull(IsNull(P.acpPayName, M2.acmPayName), M1.acmPayName), M.acmPayName) LIke @parPayName"
        End If
        ' The grouping key joins the subsidy code, word number, payee, full memo and the report
        ' columns. This makes one output row per distinct combination, and Max and Sum fold
        ' everything else.
        tmpStr += " ) MyDS " & vbNewLine & _
                "       Group By acmSubsidyCode, acmWordNum, acmPayName, 摘要  " & vbNewLine & _
                 "               , OulName, PlanName, subsidy_y, subsidy_n, PayMoney " & vbNewLine & _
                 "               , KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n, unfinishmemo " & vbNewLine & _
                  "               , ReturnMoney, markdate, check_y, check_n, subsidykind " & vbNewLine
        ' A group is kept only if its disbursed or reserved total is non-zero. For example,
        ' disbursed 500 and 500 with reserved null sums to 1000 and stays.
        tmpStr += " Having ( Sum(IsNull(已撥數, 0)) <> 0 Or Sum(IsNull(保留金額, 0)) <> 0 ) "
        ' The money-kind conditions start with And, so they must follow the Having clause above.
        If parMoneyKind <> Nothing Then
            ' "0" keeps groups with a positive actual-paid total, and "1" keeps groups with a
            ' positive prepaid total. Any other value adds no condition.
            Select Case parMoneyKind
                Case "0"
                    tmpStr += " And IsNull(Sum(實支金額),0) > 0 "
                Case "1"
                    tmpStr += " And IsNull(Sum(暫付金額),0) > 0 "
            End Select
        End If
        ' The sort columns name the outer aliases, with acvOutlayCode taken as the group's Max.
        tmpStr += " Order by acvoutlaycode desc, acmpayname "
        Return (tmpStr)
    End Function

    ''' <summary>
    ''' Returns SQL for one row per word number over GetPayDetailSQL rows. parOulYear defaults to 0,
    ''' which leaves out the year filter.
    ''' </summary>
    Public Shared Function GetDataSqlV1(Optional ByVal parAcmYear As Integer = Nothing _
    , Optional ByVal parSDate As String = Nothing _
    , Optional ByVal parEDate As String = Nothing _
    , Optional ByVal parOulCode As String = Nothing _
    , Optional ByVal parOulYear As Integer = Nothing _
    ) As String
        Dim tmpStr As String
        tmpStr += " Select Max(acmPayName) as acmPayName, Max(摘要) as 摘要,  Max(acvOutlayYear) as acvOutlayYear , Max(acvOutlayCode) as acvOutlayCode "
        tmpStr += " , Max(acvPlanCode) as acvPlanCode, Max(工作計畫) as 工作計畫,  Sum(實支金額) as 實支金額 , Sum(暫付金額) as 暫付金額 "
        tmpStr += " , Sum(已撥數) as 已撥數, Sum(保留金額) as 保留金額,  Sum(繳回款) as 繳回款 , Sum(暫付金額) as 暫付金額 "
        ' Every column except acmWordNum is aggregated, because the outer Group By has acmWordNum
        ' alone.
        tmpStr += " , Max(acmYear) as acmYear, Max(acmMarkDate) AS acmMarkDate, max(acmSubsidyCode) As acmSubsidyCode  "
        tmpStr += " From  ( "
        tmpStr += " Select "
        tmpStr += " IsNull(M1.acmPayName, M.acmPayName) as acmPayName "
        tmpStr += " , IsNull(M1.acmSubsidyCode, M.acmSubsidyCode) as acmSubsidyCode "
        tmpStr += " , IsNull(IsNull(EV.acvMemo, M1.acmMemo), M.acmMemo) as 摘要, EV.acvOutlayYear, EV.acvOutlayCode, EV.acvPlanCode  "
        tmpStr += " , (Select plnPlanName From codPlanCode PND where PND.codCodeVer=EV.acvOutlayYear And EV.acvPlanCode Like PND.plnPlanCode +'%' And (3 Between PND.plnLevel and plnLevelEnd) ) as 工作計畫 "
        ' Unlike GetDataSql, the actual, prepaid, disbursed and returned amounts here count only
        ' when the case year equals acpPayYear. Reserved amounts have no year check.
        tmpStr += " , (CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>= 11 AND EV.acmYear=acpPayYear THEN (CASE WHEN acvMoney_Kind>=12 THEN PV1Money ELSE PVMoney END) END) AS 實支金額 " & vbNewLine
        tmpStr += " , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind >= 11 AND EV.acmYear=acpPayYear THEN acvMoney END) AS 暫付金額 " & vbNewLine
        tmpStr += ", IsNull((CASE WHEN  acvMoney_Kind >= 11 AND EV.acmYear=acpPayYear THEN acvMoney END),0)  AS 已撥數" & vbNewLine
        tmpStr += " , (CASE WHEN  acvMoney_Kind <10  THEN EV.acvMoney END) AS 保留金額 "
        tmpStr += " , (CASE WHEN acvMoney_Kind=12 AND EV.acmYear=acpPayYear THEN EV.acvAdjustMoney ELSE 0 END) AS 繳回款 " & vbNewLine
        tmpStr += " , M.acmMarkDate "
        tmpStr += " , acvMoney_Kind, acvMoney_ResFlag , EV.acmYear "
        ' When no main-case row joined, which happens when acmNo1 is non-zero, the word number
        ' falls back to a lookup of ActMain by case number.
        tmpStr += " , ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum), (Select ISNULL(ISNULL(NULLIF(MW.acmTopWordNum,''),NULLIF(MW.acmSourWordNum,'')),MW.acmWordNum) From ActMain MW Where MW.acmYear=EV.acmYear And MW.acmNo=EV.acmNo)) as acmWordNum "
        tmpStr += " FROM ( " & vbNewLine
        ' The pay-detail SQL is wrapped in parentheses as a derived table, so it must be a
        ' complete SELECT.
        tmpStr += DB.LSBAct.DAT.ReportFun.GetPayDetailSQL(parEDate, parSDate, 3, 0, True, True, True, True, True, Nothing, 5, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        tmpStr += " ) EV " & vbNewLine
        ' M joins only for main-case rows (acmNo1 null or 0) and M1 only for sub-case rows.
        ' Usually one of them supplies the payee, subsidy code and memo.
        tmpStr += " Left JOIN ActMain M ON M.acmYear=EV.acmYear AND M.acmNo=EV.acmNo and isNull(EV.acmNo1,0)=0 " & vbNewLine
        tmpStr += " Left JOIN ActMain1 M1 ON M1.acmYear=EV.acmYear AND M1.acmNo=EV.acmNo and EV.acmNo1=M1.acmNo1  " & vbNewLine
        tmpStr += " Where  1=1  "
        If parOulCode <> Nothing Then
            ' A wildcard is appended here, so parOulCode matches as a prefix: "0437" matches
            ' "043702".
            tmpStr += " And EV.acvOutlayCode Like @parOulCode +'%'  "
        End If
        If parOulYear > 0 Then
            tmpStr += " And EV.acvOutlayYear = @parOulYear  "
        End If
        ' Grouping only by acmWordNum merges all payees and outlays under one word number, and Max
        ' picks one of each.
        tmpStr += " ) MyDS Group By acmWordNum "
        tmpStr += " Order by acvoutlaycode desc, acmpayname "
        Return (tmpStr)
    End Function

End Class
