' Builds SQL text for payment-detail reports and returns it without running it; the caller
' executes it and must bind each @-parameter the text names. GetPayDetailSQLNew wraps the rowset
' from BaseFun.NewBaseSQL as EV and joins the main and pay tables to pick names and memos. It
' sorts each row's money into columns by money kind, then groups by document number and keeps
' groups with positive reserved or actual amounts. GetReport33BaseSqlV1 reads payment visa rows at
' two levels, taking second-level values where a matching row exists and first-level values
' otherwise. Both functions append a filter only for arguments that are given.
Imports ComponentArt.Web.UI
Imports System.Data.SqlClient
Imports System.Web
Imports DB.DALRIVIKFun.DAT

Partial Public Class ReportClass


    '//取得金額 基本SQLSTR
    Private Shared Function GetPayDetailSQLNew(Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing, Optional ByVal acmYear As Integer = 0, _
                                    Optional ByVal parOulCode As String = Nothing, Optional parAcmWordNum As String = Nothing, Optional ByVal parPassFlag As String = Nothing, Optional ByVal parAcmBgtDepCode As String = Nothing, _
                                               Optional ByVal parAcmWorkDepCode As String = Nothing, Optional ByVal parReportTableNo As String = Nothing) As String


        ' Starts as Nothing; VB string concatenation treats Nothing as an empty string, so the
        ' first += yields just the appended text.
        Dim MySQL As String


        ' Report table "7" produces an outer aggregating query over an inner per-row query, plus
        ' the subsidy category join and extra group columns further down; every other value takes
        ' the Else shape.
        If parReportTableNo = "7" Then
            ' Outer level of report 7: descriptive columns collapse with Max, while the
            ' provisional, disbursed, reserved and refund amounts are summed across the inner rows
            ' sharing a group key.
            MySQL += " Select Max(acmPayName) as acmPayName, Max(摘要) as 摘要, " &
                    "  Max(acvOutlayYear) as acvOutlayYear , Max(acvOutlayCode) as acvOutlayCode  " & vbCrLf &
                    "   , Max(acvPlanCode) as acvPlanCode, Max(工作計畫) as 工作計畫, " &
                    "  Max(實支金額) as 實支金額 , Sum(暫付金額) as 暫付金額  " & vbCrLf &
                    "   , Sum(已撥數) as 已撥數, Sum(保留金額) as 保留金額, " &
                    "  Sum(繳回款) as 繳回款   " & vbCrLf &
                    "   , Max(acmYear) as acmYear, Max(acmMarkDate) AS acmMarkDate, max(acmSubsidyCode) As acmSubsidyCode   " & vbCrLf &
                    "   , Max(繳回日期) As 繳回日期 " & vbCrLf &
                    "   , Max(SubCatName) as SubCatName, acmWordNum   " & vbCrLf &
                    " From  ( "

            ' Names and memos come from the most detailed record present; the memo tries P1, P,
            ' M2, M1, then M. The document number is the first non-empty of top, source and own
            ' word number, with NULLIF turning '' into NULL. Money is split by acvMoney_Kind: with
            ' kind 11 and acmYear equal to acpPayYear, a NULL or '0' prepay flag gives 實支金額 =
            ' PVMoney, kind 12 gives PV1Money, and flag '1' gives 暫付金額. Kind below 10 becomes
            ' 保留金額, and refund amount and date need kind 12. The plan name is the codPlanCode
            ' entry whose code prefixes acvPlanCode and whose level range covers 3.
            MySQL += " Select  " & vbCrLf &
                     "     IsNull(IsNull(P.acpPayName, M1.acmPayName), M.acmPayName) as acmPayName  " & vbCrLf &
                     "   , IsNull(M1.acmSubsidyCode, M.acmSubsidyCode) as acmSubsidyCode  " & vbCrLf &
                     "   , IsNull(IsNull(IsNull(IsNull(P1.acpMemo, P.acpMemo), M2.acmMemo), M1.acmMemo), M.acmMemo) as 摘要" &
                     ", EV.acvOutlayYear, EV.acvOutlayCode, EV.acvPlanCode   " & vbCrLf &
                     "   , (Select plnPlanName From codPlanCode PND where PND.codCodeVer=EV.acvOutlayYear And EV.acvPlanCode Like PND.plnPlanCode +'%' And (3 Between PND.plnLevel and plnLevelEnd) ) as 工作計畫  " & vbCrLf &
                     "   , (CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>= 11 AND M.acmYear=EV.acpPayYear THEN (CASE WHEN acvMoney_Kind>=12 THEN PV1Money ELSE PVMoney END) END) AS 實支金額 " & vbCrLf &
                     "   , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind >= 11 AND M.acmYear=EV.acpPayYear THEN acvMoney END) AS 暫付金額 " & vbCrLf &
                     "   , IsNull((CASE WHEN  acvMoney_Kind >= 11 AND M.acmYear=EV.acpPayYear THEN acvMoney END),0) " &
                     " AS 已撥數 " & vbCrLf &
                     "   , (CASE WHEN  acvMoney_Kind <10  THEN EV.acvMoney END) AS 保留金額  " & vbCrLf &
                     "   , (CASE WHEN acvMoney_Kind=12 AND M.acmYear=EV.acpPayYear THEN EV.acvAdjustMoney ELSE 0 END) AS 繳回款 " & vbCrLf &
                     "   , M.acmMarkDate  " & vbCrLf &
                     "   , acvMoney_Kind, acvMoney_ResFlag , EV.acmYear  " & vbCrLf &
                     " , ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum) as acmWordNum" &
                     " , EV.acmNo1 " & vbCrLf &
                     " , (CASE WHEN acvMoney_Kind=12 AND M.acmYear=EV.acpPayYear and IsNull(EV.acvAdjustMoney,0) >0  THEN EV.acpmarkdatep1 ELSE  Null  END) AS 繳回日期  " & vbCrLf &
                     "   , SC.SubCatName  " & vbCrLf
            ' These columns pass through ungrouped from the inner rows so that report 7's outer
            ' query can group on them below.
            MySQL += "   , OulName, EV.acmMemo, PlanName, subsidy_y, subsidy_n " & vbCrLf &
                     "   , PayMoney, KeepMoney, TotalMoney " & vbCrLf &
                     "   , finish_y, finish_n, bgt_y, bgt_n " & vbCrLf &
                     "   , unfinishmemo, ReturnMoney, Markdate  " & vbCrLf &
                     "   , check_y, check_n, Memo1  " & vbCrLf
        Else
            ' Non-7 shape: one aggregating Select over the MyDS rowset, with the budget year
            ' falling back to the largest acmYear when no acmBgtYear is present and the memo
            ' preferring a non-empty acmMemo over 摘要.
            MySQL += " Select " & vbCrLf &
                     "           IsNull(Max(acmBgtYear),Max( MyDS.acmYear)) As acmBgtYear, Max(廠商) As 廠商 " & vbCrLf &
                     "       , IsNull(Max(NullIF(R.acmMemo,'')) As acmMemo, Max( 摘要)) As 摘要 " & vbCrLf &
                     "       , Max(MyDS.V2Money) as 決標金額, Max(工作計畫) As 工作計畫 " & vbCrLf &
                     "       , Sum(實支金額) As 實支金額, Sum(暫付金額) As 暫付金額  " & vbCrLf &
                     "       , Sum( 保留金額) As 保留金額, Max(MyDS.acmYear) As acmYear  " & vbCrLf &
                     "       , Max(acvPlanCode) As acvPlanCode, Max(acvOutlayYear) As acvOutlayYear " & vbCrLf &
                     "       , Max(acvOutlaycode) As acvOutlaycode, Max(acvPlanCode) As acvPlanCode " & vbCrLf &
                     "       , Max(acmProdCaseVDate) As acmProdCaseVDate, Max( acmProdCaseEDate) As acmProdCaseEDate  " & vbCrLf &
                     "       , acmWordNum, MyDS.acmNo1 " & vbCrLf &
                     "       , OulName, EV.acmMemo, PlanName, subsidy_y, subsidy_n " & vbCrLf &
                     "       , PayMoney, KeepMoney, TotalMoney " & vbCrLf &
                     "       , finish_y, finish_n, bgt_y, bgt_n " & vbCrLf &
                     "       , unfinishmemo, ReturnMoney, Markdate  " & vbCrLf &
                     "       , check_y, check_n, Memo1  " & vbCrLf
        End If

        ' EV is the base rowset from BaseFun.NewBaseSQL, given the same filter arguments. Every
        ' join is a Left Join, so an EV row survives without matching master or pay records. Each
        ' join key uses IsNull(EV.acmNoPrv, EV.acmNo), matching on the previous number when EV
        ' carries one.
        MySQL += "               From  " _
                 & vbCrLf & "                   (   " &
                 vbCrLf & "                       " & BaseFun.NewBaseSQL(EDate, SDate, acmYear, parOulCode, parAcmWordNum, parPassFlag, parAcmBgtDepCode, parAcmWorkDepCode,
                                                                         parReportTableNo, Nothing) &
                 vbCrLf & "                   ) EV  " &
                 vbCrLf & "                       Left Join actMain M On M.acmYear = EV.acmYear And  M.acmNo   =IsNull(EV.acmNoPrv, EV.acmNo)  " &
                 vbCrLf & "                       Left Join actMain1 M1 On M1.acmYear = EV.acmYear And M1.acmNo=IsNull(EV.acmNoPrv, EV.acmNo) And M1.acmNo1=EV.acmNo1     " &
                 vbCrLf & "                       Left Join actMain2 M2 On M2.acmYear = EV.acmYear And M2.acmNo=IsNull(EV.acmNoPrv, EV.acmNo) And M2.acmNo1=EV.acmNo1 And M2.acmNo2=EV.acmNo2   " &
                 vbCrLf & "                       Left Join actPay P On P.acmYear=EV.acmYear And P.acmNo=IsNull(EV.acmNoPrv, EV.acmNo) And P.acpPayYear=EV.acpPayYear And P.acpPayNo=EV.acpPayNo   " &
                 vbCrLf & "                       Left Join actPay1 P1 On P1.acmYear=EV.acmYear And P1.acmNo=IsNull(EV.acmNoPrv, EV.acmNo) And P1.acpPayYear=EV.acpPayYear And P1.acpPayNo=EV.acpPayNo And P1.acpPayNo1=EV.acpPayNo1   " &
                 vbCrLf

        ' Only report 7 selects SC.SubCatName, so only it needs the outlay-to-subsidy-category
        ' lookup, matched with the outlay year as code version.
        If parReportTableNo = "7" Then MySQL += "   Left Join codSubsidyOutlay SO On  EV.acvOutlayYear=SO.codCodeVer And EV.acvOutlayCode = SO.OutlayCode " & vbCrLf &
                                                "   Left Join codSubsidyCatName SC On SC.codCodeVer=SO.codCodeVer And SC.SubCatCode =SO.SubCatCode "

        ' The constant-true Where lets each optional condition below start with And, whichever
        ' ones get appended.
        MySQL += "                       Where 1=1 " & vbCrLf

        ' An acmYear of 0 means no year filter; a positive value requires the caller to bind
        ' @acmYear.
        If acmYear > 0 Then
            MySQL += "                         And EV.acmYear=@acmYear   " & vbCrLf
        End If
        ' For a String, <> Nothing is false for both Nothing and "", so an empty code also skips
        ' the filter; otherwise @parOulCode is used with Like, so it may carry wildcards.
        If parOulCode <> Nothing Then
            MySQL += "                        And EV.acvOutlayCode Like @parOulCode  " & vbCrLf
        End If

        ' Closes the inner query as MyDS; rows are then grouped per document number, detail number
        ' and payee name.
        MySQL += "  ) MyDS "
        MySQL += "  Group By acmWordNum , MyDS.acmNo1, MyDS.acmPayName    "

        If parReportTableNo = "7" Then
            MySQL += "   , OulName, acmMemo, PlanName, subsidy_y, subsidy_n " & vbCrLf &
                     "   , PayMoney, KeepMoney, TotalMoney " & vbCrLf &
                     "   , finish_y, finish_n, bgt_y, bgt_n " & vbCrLf &
                     "   , unfinishmemo, ReturnMoney, Markdate  " & vbCrLf &
                     "   , check_y, check_n, Memo1  " & vbCrLf
        Else
        End If

        ' Drops groups whose reserved and actual sums are both zero, negative or NULL, e.g. a
        ' document whose only rows are provisional payments.
        MySQL += "        Having(Sum(保留金額) > 0 Or Sum(實支金額) > 0)"

        Return MySQL
    End Function

    ''' <summary>
    ''' Returns the base query for report 33: one row per first-level payment visa, overlaid with
    ''' its matching second-level visa when one exists. It selects no aggregates, and the caller
    ''' must bind every @-name it appends.
    ''' </summary>
    Public Shared Function GetReport33BaseSqlV1(ByVal parEDate As String,
                                                ByVal parAcmYear As Integer,
                                                Optional ByVal parBDate As String = Nothing,
                                                Optional ByVal parBgtDepCode As String = Nothing,
                                                Optional ByVal parWorkDepCode As String = Nothing,
                                                Optional ByVal parOulYear As Integer = 0,
                                                Optional ByVal parOulCode As String = Nothing,
                                                Optional ByVal parPlanCode As String = Nothing,
                                                Optional ByVal parAcmWordNum As String = Nothing,
                                                Optional ByVal parWorkUserName As String = Nothing,
                                                Optional ByVal parAcpPayName As String = Nothing,
                                                Optional ByVal parBizCode As String = Nothing,
                                                Optional ByVal parAcvAccKind As String = Nothing,
                                                Optional ByVal parAcvMemo As String = Nothing,
                                                Optional ByVal parAcvBgtSourceCode As String = Nothing,
                                                Optional ByVal parExchNoFlag As String = Nothing,
                                                Optional ByVal parAcvExchNo As String = Nothing) As String
        ' Each key and attribute prefers PV1 and falls back to PV, so a visa without a
        ' second-level match reports its own values, with acpPayNo1 and acvSubNo1 set to 0.
        ' Adjustment money and exchange numbers stay separate per level. TempPay and RealPay split
        ' the effective amount by the effective prepay flag; a flag NULL on both levels counts as
        ' '0', and any other value fills neither column.
        Dim mySql As String = " Select " & vbCrLf &
                              "       IsNull(PV1.acmYear, PV.acmYear) As acmYear, IsNull(PV1.acmNo, PV.acmNo) As acmNo, IsNull(PV.acvNo,   PV.acvNo ) As acvNo " & vbCrLf &
                              "    , IsNull(PV1.acmNo1, PV. acmNo1) As acmNo1,  IsNull(PV.acvNo1,  PV.acvNo1) As acvNo1 " & vbCrLf &
                              "    , IsNull(PV.acmNo2,  PV.acmNo2) As acmNo2,  IsNull(PV1.acvNo2, PV.acvNo2 ) As acvNo2 " & vbCrLf &
                              "    , IsNull(PV1.acpPayYear, PV.acpPayYear) As acpPayYear,  IsNull(PV1.acpPayNo,  PV.acpPayNo) As acpPayNo, IsNull(PV1.acvSubNo,  PV.acvSubNo ) As acvSubNo " & vbCrLf &
                              "    , IsNull(PV1.acpPayNo1,0) As acpPayNo1, IsNull(PV1.acvSubNo1,0) as acvSubNo1 " & vbCrLf &
                              "    , IsNull(IsNull(PV1.acmNoPrv, PV1.acmNo), IsNull(PV.acmNoPrv,  PV.acmNo)) As acmNoPrv " & vbCrLf &
                              "    , IsNull(PV1.acvPlanCode, PV.acvPlanCode) As acvPlanCode, IsNull(PV1.acvOutlayYear,  PV. acvOutlayYear) As acvOutlayYear " & vbCrLf &
                              "    , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode ) As acvOutlayCode " & vbCrLf &
                              "    , IsNull(PV1.acvBgtSourceCode,  PV.acvBgtSourceCode) As acvBgtSourceCode,  IsNull(PV1.acvAccKind,   PV.acvAccKind) As acvAccKind" & vbCrLf &
                              "    ,  IsNull(PV1.acvBizCode, PV.acvBizCode ) As acvBizCode " & vbCrLf &
                              "    , IsNull(PV1.acvPrePayFlag, PV.acvPrePayFlag ) As acvPrePayFlag , IsNull( PV1.acvMoney , PV.acvMoney ) As acvMoney  " & vbCrLf &
                              "    , IsNull(PV1.acvMemo, PV.acvMemo) As  acvMemo " & vbCrLf &
                              "    , PV.acvAdjustMoney As acvAdjustMoneyPV, PV1.acvAdjustMoney As acvAdjustMoneyPV1 " & vbCrLf &
                              "    , PV.acvExchNo As acvExchNoPv, PV1.acvExchNo As acvExchNoPV1, PV1.acvExchNo1 As acvExchNo1PV1 " & vbCrLf &
                              "    , ( Case When IsNull(PV1.acvPrePayFlag, IsNull(PV.acvPrePayFlag,'0'))='1' Then  IsNull( PV1.acvMoney , PV.acvMoney ) end )  As TempPay  " & vbCrLf &
                              "    , ( Case When IsNull(PV1.acvPrePayFlag, IsNull(PV.acvPrePayFlag,'0'))='0' Then  IsNull( PV1.acvMoney , PV.acvMoney ) end )  As RealPay " & vbCrLf &
                              "    , IsNull(P1.acpMemo, P.acpMemo) As acpMemo, IsNull(P1.acpMarkDate, P.acpMarkDate) As acpMarkDate " & vbCrLf

        mySql += " From ActPayVisa PV " & vbCrLf
        ' An inner join: visas without a matching pay record, or outside the year and date bounds
        ' placed in this ON clause, are excluded.
        mySql += " Join ActPay P ON "
        ' The year test is written ahead of the key conditions so that its trailing AND links to
        ' them; with 0 it is left out.
        If parAcmYear > 0 Then mySql += " PV.acmYear=@parAcmYear AND " & vbCrLf
        mySql += "      P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
        ' Dates are compared as text. The pay year plus 1911 and the zero-padded month and day
        ' form 'YYYY/MM/DD', e.g. year 112, month 3, day 5 gives '2023/03/05'. @parBDate and
        ' @parEDate must use the same padded form to compare correctly.
        If parBDate <> Nothing Then mySql += "      AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@parBDate " & vbCrLf
        If parEDate <> Nothing Then mySql += "      AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@parEDate " & vbCrLf

        mySql += " Left Join "
        ' PV1 and P1 are inner-joined inside parentheses and the pair is left-joined as one unit,
        ' so a second-level visa counts only when its pay record exists.
        mySql += " ( ActPayVisa1 PV1 " & vbCrLf &
                                               "              Join ActPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo ) " & vbCrLf &
                                               "                              AND P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo AND P1.acpPayNo1=PV1.acpPayNo1" & vbCrLf
        ' These bounds sit inside the nested join, so a second-level payment outside the range
        ' only removes the PV1 match and the row falls back to PV values instead of disappearing.
        ' The year here prefers acpPayYear1 when it is set.
        If parBDate <> Nothing Then mySql += "                              AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))>=@parBDate " & vbCrLf
        If parEDate <> Nothing Then mySql += "                              AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<=@parEDate " & vbCrLf

        mySql += " ) " & vbCrLf &
                 "  ON  "
        ' Every visa key must match; the optional year test again comes first with a trailing AND.
        If parAcmYear > 0 Then mySql += " PV1.acmYear=@parAcmYear AND " & vbCrLf
        mySql += "   PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo  " & vbCrLf &
                 "          And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1 " & vbCrLf &
                 "          And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2 " & vbCrLf &
                 "          And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo " & vbCrLf &
                 "  Where 1=1 " & vbCrLf

        ' Filters test the effective value, PV1's when present, else PV's; code filters use Like,
        ' the others equality.
        If parOulYear > 0 Then mySql += " And  ISNULL(PV1.acvOutlayYear,PV.acvOutlayYear) = @parOulYear  " & vbCrLf
        If parOulCode <> Nothing Then mySql += " And  ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode) Like @parOulCode  " & vbCrLf
        If parPlanCode <> Nothing Then mySql += " And ISNULL(PV1.acvPlanCode,PV.acvPlanCode)  Like @parPlanCode  " & vbCrLf
        If parBizCode <> Nothing Then mySql += " And ISNULL(PV1.acvBizCode,PV.acvBizCode)  = @parBizCode  " & vbCrLf
        If parAcvAccKind <> Nothing Then mySql += " And ISNULL(PV1.acvAccKind,PV.acvAccKind)  = @parAcvAccKind  " & vbCrLf
        ' The memo match takes the second-level visa memo, then its pay memo, then the first-level
        ' visa memo, then its pay memo.
        If parAcvMemo <> Nothing Then
            mySql += " And ( IsNull(IsNull(PV1.acvMemo, P1.acpMemo), IsNull(PV.acvMemo, P.acpMemo)) Like @parAcvMemo ) "
        End If
        If parAcvBgtSourceCode <> Nothing Then mySql += " And ISNULL(PV1.acvBgtSourceCode,PV.acvBgtSourceCode)  = @parAcvBgtSourceCode  " & vbCrLf

        ' If maps Nothing to "", so only "0" or "1" add a filter. "0" keeps rows whose effective
        ' exchange number is empty, or whose PV1 has positive adjustment money and no acvExchNo1.
        ' "1" keeps rows with a non-empty effective exchange number, or with positive PV1
        ' adjustment money and a non-empty acvExchNo1.
        Select Case If(parExchNoFlag, "")
            Case "0"
                mySql += " And (IsNull(IsNull(PV1.acvExchNo, PV.acvExchNo),'')='' Or (IsNull(PV1.acvAdjustMoney,0) >0 And IsNull(PV1.acvExchNo1,'') ='' ) )   " & vbCrLf
            Case "1"
                mySql += " And (IsNull(IsNull(PV1.acvExchNo, PV.acvExchNo),'') <> '' Or (IsNull(PV1.acvAdjustMoney,0) >0 And IsNull(PV1.acvExchNo1,'') <> '' ) )   " & vbCrLf
            Case Else
        End Select

        ' Matches the document number with the same precedence used for acmWordNum in
        ' GetPayDetailSQLNew: top, then source, then own word number, skipping blanks.
        If parAcmWordNum <> Nothing Then
            mySql += " And  IsNull(PV1.acmNo, PV.acmNo) in (Select acmNo From actMain M Where IsNull(IsNull(NullIf(M.acmTopWordNum,''), NullIf(M.acmSourWordNum,'')), M.acmWordNum) =@parAcmWordNum ) "
        End If

        ' A row qualifies when any of its three exchange numbers equals the value; NULL numbers
        ' compare as ''.
        If parAcvExchNo <> Nothing Then
            mySql += " And ( IsNull(PV.acvExchNo,'')=@parAcvExchNo Or IsNull(PV1.acvExchNo,'')=@parAcvExchNo Or IsNull(PV1.acvExchNo1,'')=@parAcvExchNo ) " & vbCrLf
        End If

        Return mySql
    End Function

End Class
