Imports System.Data.SqlClient

Imports DB.Base.BIZ
Imports DB.BasicData.DAT
Imports DB.SystemData.DAT
Imports DB.DALRIVIKFun.DAT
Imports MyTool
Imports ComponentArt.Web.UI

Imports Tools
Partial Public Class ReportClass
    Private Shared Function GetPayDetailSQLV1(Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing _
        , Optional ByVal acmYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parPassFlag As String = Nothing _
        , Optional ByVal parAcmBgtDepCode As String = Nothing, Optional ByVal parAcmWorkDepCode As String = Nothing, Optional ByVal parReportTableName As String = Nothing) As String

        ' EV, the innermost block, stacks five UNION ALL branches: rows for the deepest record,
        ' then the unspent remainders of ActVisa, ActVisa1, ActVisa2 and ActPayVisa rows. Each row
        ' carries acvMoney_Kind: 1, 2 or 3 for the visa levels, and 11 or 12 for the two payment
        ' levels. MyDS sorts each row's amount into one column. A kind below 10 goes to 保留金額. A
        ' kind of 11 or more goes to 實支金額, or to 暫付金額 when the prepay flag is '1', but only when
        ' acpPayYear equals the main record's year. Otherwise both payment columns are NULL and
        ' SUM skips them.
        Dim rtnSTR As String
        ' The outer query makes one row per document number and acmNo1, split by the review flags.
        ' NullIF turns '' into NULL in both the select list and the Group By, so blank and missing
        ' flags fall into the same group.
        rtnSTR = " Select " & vbCrLf _
            & "           IsNull(Max(acmBgtYear),Max( MyDS.acmYear)) As acmBgtYear, Max(廠商) As 廠商 " & vbCrLf _
            & "       , IsNull(Max(NullIF(R.acmMemo,'')), Max( 摘要)) As 摘要 " & vbCrLf _
            & "       , Max(MyDS.V2Money) as 決標金額, Max(工作計畫) As 工作計畫 " & vbCrLf _
            & "       , Sum(實支金額) As 實支金額, Sum(暫付金額) As 暫付金額  " & vbCrLf _
            & "       , Sum( 保留金額) As 保留金額, Max(MyDS.acmYear) As acmYear  " & vbCrLf _
            & "       , Max(acvPlanCode) As acvPlanCode, Max(acvOutlayYear) As acvOutlayYear " & vbCrLf _
            & "       , Max(acvOutlaycode) As acvOutlaycode, Max(acvPlanCode) As acvPlanCode " & vbCrLf _
            & "       , Max(acmProdCaseVDate) As acmProdCaseVDate, Max( acmProdCaseEDate) As acmProdCaseEDate  " & vbCrLf _
            & "       , acmWordNum, MyDS.acmNo1, NullIF(gov_y,'') As gov_y, NullIF(gov_n, '') As gov_n " & vbCrLf _
            & "       , NullIF(auth_a,'') As auth_a , NullIF(auth_s,'') As auth_s, NullIF(auth_o,'') As auth_o  " & vbCrLf _
            & "       , NullIF(report_y,'') As report_y, NullIF(report_n,'')  As report_n  " & vbCrLf _
            & "       , NullIF(judge_y,'') As judge_y, NullIF(judge_n,'') As judge_n  " & vbCrLf _
            & "       , NullIF(proc_s,'') As proc_s, NullIF(proc_p,'') As proc_p, NullIF(proc_o, '') As proc_o  " & vbCrLf _
            & "       , NullIF(check_y,'') As check_y ,  NullIF(check_n, '') As check_n   " & vbCrLf _
            & "       , Max(memo1) As memo1  " & vbCrLf _
            & "   From (" & vbCrLf & vbCrLf _
            & "           Select M.acmBgtYear, EV.AcmYear, IsNull(M1.acmPayName, M.acmPayName) As 廠商    " & vbCrLf _
            & "                   , IsNull(IsNull(IsNull( EV.acvMemo, M2.acmMemo), M1.acmMemo), M.acmMemo) As 摘要   " & vbCrLf _
            & "                   , EV.V2Money ,(Select plnPlanName From codPlanCode PND Where PND.codCodeVer = EV.acvOutlayYear  And EV.acvPlanCode Like PND.plnPlanCode +'%'  AND (3 BETWEEN plnLevel AND ISNULL(plnLevelEnd, plnLevel))  ) As 工作計畫  " & vbCrLf _
            & "                   , (CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>= 11 AND  IsNull(M1.acmYear, M.acmYear)=EV.acpPayYear THEN (CASE WHEN EV.acvMoney_Kind>=12 THEN EV.PV1Money ELSE EV.acvMoney END) END) AS 實支金額  " & vbCrLf _
            & "                   , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind >= 11 AND  IsNull(M1.acmYear, M.acmYear)=EV.acpPayYear THEN acvMoney END) AS 暫付金額  " & vbCrLf _
            & "                   , (CASE WHEN  acvMoney_Kind <10 THEN EV.acvMoney Else 0 END) AS 保留金額   " & vbCrLf _
            & "                   , ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum) as acmWordNum  " & vbCrLf _
            & "                   , EV.acvPlanCode, Ev.acvOutlayYear, acvOutlaycode, M2.acmProdCaseVDate, M2.acmProdCaseEDate, EV.acmNo1   " & vbCrLf _
            & "                   , EV.acmNo, EV.acvNo, EV.acvNo1, EV.acmNo2, EV.acvNo2, EV.acpPayYear, EV.acpPayNo, EV.acvSubNo, EV.acpPayNo1, EV.acvSubNo1  " & vbCrLf _
            & "               From  " & vbCrLf _
            & "                   (   " & vbCrLf
        ' First branch of the union: one row per deepest existing record in the chain V → V1 → V2
        ' → PV → PV1. Each code, flag and memo comes from the deepest level that has it.
        rtnSTR &= "                       SELECT     " & vbCrLf _
        & "                                   ISNULL(V.acmYear,PV.acmYear) AS acmYear, ISNULL(V.acmNo,PV.acmNo) as acmNo " & vbCrLf _
        & "                               , ISNULL(V.acvNo,PV.acvNo) as acvNo" & vbCrLf _
        & "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acmNoPrv,PV.acmNoPrv),V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv " & vbCrLf _
        & "                               , ISNULL(V1.acmNo1, 0) as acmNo1, ISNULL(V1.acvNo1,0) as acvNo1 " & vbCrLf _
        & "                               , ISNULL(V2.acmNo2, 0) as acmNo2, ISNULL(V2.acvNo2,0) as acvNo2 " & vbCrLf _
        & "                               , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo " & vbCrLf _
        & "                               , (CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN (Select acpPayYear1 From actPay1 PD1  " & vbCrLf _
        & "                                                                                   Where  PD1.acpPayYear=PV1.acpPayYear And PD1.acmYear=PV1.acmYear   " & vbCrLf _
        & "                                                                                           And PD1.acmNo=PV1.acmNo And PD1.acpPayNo=PV1.acpPayNo " & vbCrLf _
        & "                                                                                           And PD1.acpPayNo1=PV1.acpPayNo1 ) " & vbCrLf _
        & "                                       End ) As acpPayYear1 " & vbCrLf _
        & "                               , PV1.acpPayNo1, PV1.acvSubNo1 " & vbCrLf _
        & "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPlanCode,PV.acvPlanCode),V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode " & vbCrLf _
        & "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayYear,PV.acvOutlayYear),V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear " & vbCrLf _
        & "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode " & vbCrLf _
        & "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBgtSourceCode,PV.acvBgtSourceCode),V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode  " & vbCrLf _
        & "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvAccKind,PV.acvAccKind),V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind  " & vbCrLf _
        & "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBizCode,PV.acvBizCode),V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode " & vbCrLf _
        & "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPrePayFlag,PV.acvPrePayFlag),V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag  " & vbCrLf _
        & "                               , ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvMoney " & vbCrLf _
        & "                                               WHEN PV.acvSubNo IS NOT NULL THEN PV.acvMoney  " & vbCrLf _
        & "                                               WHEN V2.acvNo2 IS NOT NULL THEN V2.acvMoney " & vbCrLf _
        & "                                               WHEN V1.acvNo1 IS NOT NULL THEN V1.acvMoney " & vbCrLf _
        & "                                               ELSE V.acvMoney END),0) AS acvMoney  " & vbCrLf _
        & "                               , (CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN 12 " & vbCrLf _
        & "                                       WHEN PV.acvSubNo IS NOT NULL THEN 11 " & vbCrLf _
        & "                                       WHEN V2.acvNo2 IS NOT NULL THEN 3 " & vbCrLf _
        & "                                       WHEN V1.acvNo1 IS NOT NULL THEN 2 " & vbCrLf _
        & "                                       ELSE 1 END) AS acvMoney_Kind " & vbCrLf _
        & "                               , 1 AS acvMoney_ResFlag   " & vbCrLf _
        & "                               , ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvAdjustMoney  " & vbCrLf _
        & "                                               WHEN PV.acvSubNo IS NOT NULL THEN PV.acvAdjustMoney   " & vbCrLf _
        & "                                               WHEN V2.acvNo2 IS NOT NULL THEN V2.acvAdjustMoney  " & vbCrLf _
        & "                                               WHEN V1.acvNo1 IS NOT NULL THEN V1.acvAdjustMoney  " & vbCrLf _
        & "                                               ELSE 0 END),0) AS acvAdjustMoney   " & vbCrLf _
        & "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),V2.acvMemo),V1.acvMemo),V.acvMemo) AS acvMemo   " & vbCrLf _
        & "                               , V.acvMoney As VMoney,V1.acvMoney As V1Money, V2.acvMoney As V2Money  " & vbCrLf _
        & "                               , PV.acvMoney As PVMoney,PV1.acvMoney As PV1Money  " & vbCrLf _
        & "                               , IsNull(IsNull(IsNull(R4.OulName, R3.OulName),  R2. OulName) ,R1.OulName) As OulName  " & vbCrLf _
        & "                               , IsNull(IsNull(IsNull(R4.acmMemo, R3.acmMemo),  R2. acmMemo) ,R1.acmMemo) As acmMemo   " & vbCrLf _
        & "                               , IsNull(IsNull(IsNull(R4.PlanName, R3.PlanName),  R2. PlanName) ,R1.PlanName) As PlanName  " & vbCrLf _
        & "                               , IsNull(IsNull(IsNull(R4.subsidy_y, R3.subsidy_y),  R2. subsidy_y) ,R1.subsidy_y) As subsidy_y  " & vbCrLf _
        & "                               , IsNull(IsNull(IsNull(R4.subsidy_n, R3.subsidy_n),  R2. subsidy_n) ,R1.subsidy_n) As subsidy_n  " & vbCrLf _
        & "                               , IsNull(IsNull(IsNull(R4.PayMoney, R3.PayMoney),  R2. PayMoney) ,R1.PayMoney) As PayMoney   " & vbCrLf _
        & "                               , IsNull(IsNull(IsNull(R4.KeepMoney, R3.KeepMoney),  R2. KeepMoney) ,R1.KeepMoney) As KeepMoney  " & vbCrLf _
        & "                               , IsNull(IsNull(IsNull(R4.TotalMoney, R3.TotalMoney),  R2. TotalMoney) ,R1.TotalMoney) As TotalMoney  " & vbCrLf _
        & "                               , IsNull(IsNull(IsNull(R4.finish_y, R3.finish_y),  R2. finish_y) ,R1.finish_y) As finish_y  " & vbCrLf _
        & "                               , IsNull(IsNull(IsNull(R4.finish_n, R3.finish_n),  R2. finish_n) ,R1.finish_n) As finish_n  " & vbCrLf _
        & "                               , IsNull(IsNull(IsNull(R4.bgt_y, R3.bgt_y),  R2. bgt_y) ,R1.bgt_y) As bgt_y  " & vbCrLf _
        & "                               , IsNull(IsNull(IsNull(R4.bgt_n, R3.bgt_n),  R2. bgt_n) ,R1.bgt_n) As bgt_n  " & vbCrLf _
        & "                               , IsNull(IsNull(IsNull(R4.unfinishmemo, R3.unfinishmemo),  R2. unfinishmemo) ,R1.unfinishmemo) As unfinishmemo  " & vbCrLf _
        & "                               , IsNull(IsNull(IsNull(R4.ReturnMoney, R3.ReturnMoney),  R2. ReturnMoney) ,R1.ReturnMoney) As ReturnMoney  " & vbCrLf _
        & "                               , IsNull(IsNull(IsNull(R4.markdate, R3.markdate),  R2. markdate) ,R1.markdate) As markdate  " & vbCrLf _
        & "                               , IsNull(IsNull(IsNull(R4.check_y, R3.check_y),  R2. check_y) ,R1.check_y) As check_y  " & vbCrLf _
        & "                               , IsNull(IsNull(IsNull(R4.check_n, R3.check_n),  R2. check_n) ,R1.check_n) As check_n  " & vbCrLf _
        & "                               , IsNull(IsNull(IsNull(R4.Memo1, R3.Memo1),  R2. Memo1) ,R1.Memo1) As Memo1   " & vbCrLf _
        & "                           FROM   " & vbCrLf _
        & "                               (ActVisa V  " & vbCrLf _
        & "                                       Left join Report7 R on  " & vbCrLf
        ' The year test sits in the ON clause, so it only narrows which report row matches. It
        ' never drops visa rows.
        If acmYear > 0 Then
            rtnSTR &= "                                                             R.acmYear=@acmYear AND "
        End If
        ' Report7 keeps one row per level. Zeros in every lower key pick the row that belongs to
        ' the ActVisa record itself.
        rtnSTR &= "                                                       V.acmyear=r.acmyear and V.acmNo =r.acmno and V.acvno=r.acvno And  r.acmno1=0 and r.acvno1=0 and r.acmno2=0 and r.acvno2=0 and r.acppayyear=0 and r.acppayno=0 and r.acvsubno=0 and r.acppayno1=0 and r.acvsubno1=0)  " & vbCrLf

        ' ActVisa1 rows are joined together with their own Report7 row (lower keys zero), then
        ' attached to their ActVisa parent.
        rtnSTR &= "                                  Left Join (ActVisa1 V1 "
        ' R1 is joined inside the parentheses before ActVisa1 is attached to V. So R1 is matched
        ' on V1's own key, and a missing Report7 row blanks only the R1 columns, not the V1 row.
        rtnSTR &= "                                                          Left Join Report7 R1 On  " & vbCrLf
        If acmYear > 0 Then
            ' Each Report7 alias follows the same pattern. The optional year test comes first and
            ' ends with AND, so the key tests can be appended after it whether or not a year was
            ' given.
            rtnSTR &= "                                                             R1.acmYear=@acmYear AND "
        End If
        ' The row for an ActVisa1 level matches on acmNo1/acvNo1 and needs zeros in every V2 and
        ' pay key. For example, a V1 with acmNo1 = 3 and acvNo1 = 1 matches only the Report7 row
        ' with 3 and 1 there and 0 in all lower columns.
        rtnSTR &= "                                                                          V1.acmyear=r1.acmyear and V1.acmNo =r1.acmNo and V1.acvno=r1.acvno And  " & vbCrLf _
        & "                                                                           V1.acmno1=r1.acmno1 and V1.acvNo1= r1.acvno1 and r1.acmno2=0 and r1.acvno2=0 and r1.acppayyear=0 and r1.acppayno=0 and r1.acvsubno=0 and r1.acppayno1=0 and r1.acvsubno1=0) "
        rtnSTR &= " ON  "
        If acmYear > 0 Then
            rtnSTR &= " V1.acmYear=@acmYear AND "
        End If
        ' V1 attaches to V on the three ActVisa keys only. A V with two ActVisa1 rows therefore
        ' yields two rows at this point, one per V1, and V's amount appears in both as VMoney.
        rtnSTR &= " V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo"

        rtnSTR &= "                                  Left Join ( ActVisa2 V2 "
        rtnSTR &= "                                                          Left Join report7 R2 On " & vbCrLf
        If acmYear > 0 Then
            rtnSTR &= "                                                          R2.acmYear=@acmYear AND "
        End If
        ' R2 must match the whole visa key path of its V2, including acmNo1/acvNo1 as well as
        ' acmNo2/acvNo2, with every pay key zero.
        rtnSTR &= "                                                                              V2.acmyear=r2.acmyear and V2.acmNo =r2.acmno and V2.acvno=r2.acvno And  V2.acmno1=r2.acmno1 and v2.acvNo1= r2.acvno1 and v2.acmNo2= r2.acmno2  and v2.acvno2=r2.acvNo2 and r2.acppayyear=0 and r2.acppayno=0 and r2.acvsubno=0 and r2.acppayno1=0 and r2.acvsubno1=0)"
        rtnSTR &= " ON  "
        If acmYear > 0 Then
            rtnSTR &= " V2.acmYear=@acmYear AND "
        End If
        ' When a row carries a V1, a V2 lands on it only if its acmNo1/acvNo1 equal that V1's. A
        ' V2 with acmNo1 = 0 attaches only to rows where V1 is missing or V1.acmNo1 is itself 0.
        rtnSTR &= "     V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo"
        ' When there is no V1, a V2 row attached directly to V has acmNo1/acvNo1 = 0, so the
        ' ISNULL to 0 lets it match.
        rtnSTR &= "                     And V2.acmNo1=ISNULL(V1.acmNo1,0) And V2.acvNo1=ISNULL(V1.acvNo1,0)"
        ' A full outer join keeps payment rows even when no ActVisa row matches. That is why the
        ' year and document filters below test ISNULL(V..., PV...).
        rtnSTR &= " FULL OUTER JOIN"
        ' The right side of the full outer join pairs each ActPayVisa with its ActPayVisa1 splits
        ' first. Only then is the result matched to the visa chain. A payment with two splits
        ' therefore meets the visa chain as two rows.
        rtnSTR &= "  ("
        rtnSTR &= " (ActPayVisa PV "
        rtnSTR &= " Left Join Report7 R3 On " & vbCrLf
        If acmYear > 0 Then
            rtnSTR &= " R3.acmYear=@acmYear AND "
        End If
        ' R3 takes the full ActPayVisa key, both the visa part and the pay part. A zero in
        ' acpPayNo1/acvSubNo1 marks the Report7 row that belongs to the payment itself rather than
        ' to one of its splits.
        rtnSTR &= "                                   PV.acmyear=r3.acmyear and pV.acmNo =r3.acmno and pV.acvno=r3.acvno And  pV.acmno1=r3.acmno1 and pv.acvNo1= r3.acvno1 and pv.acmNo2= r3.acmno2  and pv.acvno2=r3.acvNo2 and pv.acppayyear=r3.acppayyear  and pv.acppayno=  r3.acppayno  and pv.acvsubno= r3.acvsubno and r3.acppayno1=0 and r3.acvsubno1=0)"
        rtnSTR &= " LEFT OUTER JOIN"
        rtnSTR &= " (ActPayVisa1 PV1  Left join report7 R4 On " & vbCrLf
        If acmYear > 0 Then
            rtnSTR &= " R4.acmYear=@acmYear AND "
        End If
        ' R4 has no zero tests. A PV1 row matches Report7 on every key column, because ActPayVisa1
        ' is the deepest level.
        rtnSTR &= " PV1.acmyear=r4.acmyear and pV1.acmNo =r4.acmno and pV1.acvno=r4.acvno And  pV1.acmno1=r4.acmno1 and pv1.acvNo1= r4.acvno1 and pv1.acmNo2= r4.acmno2  and pv1.acvno2=r4.acvNo2 and pv1.acppayyear=r4.acppayyear  and pv1.acppayno=  r4.acppayno  and pv1.acvsubno= r4.acvsubno and  pv1.acppayno1=r4.acppayno1 and pv1.acvsubno1= r4.acvsubno1 )"
        rtnSTR &= " ON  "
        If acmYear > 0 Then
            rtnSTR &= " PV1.acmYear=@acmYear AND "
        End If
        ' PV1 must match its PV on every key, pay keys included, so a secondary payment is never
        ' attached to a sibling payment.
        rtnSTR &= "   PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo"
        rtnSTR &= " And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo"
        rtnSTR &= "  And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1"
        rtnSTR &= "   And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2"
        rtnSTR &= " )"
        ' PV is tied to V by the three ActVisa keys plus the V1 and V2 keys that follow. Because
        ' this is a full outer join, a PV that matches no visa row still comes through with every
        ' V, V1 and V2 column NULL. The coalesced columns in the select list then take the PV's
        ' own values.
        rtnSTR &= " ON PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo"
        ' Payments are tied to the deepest visa level present. When a level is missing, its key
        ' compares against 0.
        rtnSTR &= " AND PV.acmNo1=ISNULL(V1.acmNo1,0) AND PV.acvNo1=ISNULL(V1.acvNo1,0)"
        ' For example, a payment straight under V carries 0 in acmNo1, acvNo1, acmNo2 and acvNo2,
        ' so it matches a row with neither V1 nor V2. A payment under V1 (3, 1) but under no V2
        ' carries 3, 1, 0, 0 and matches the row of that V1 that has no V2.
        rtnSTR &= " AND PV.acmNo2=ISNULL(V2.acmNo2,0) AND PV.acvNo2=ISNULL(V2.acvNo2,0)"
        ' The year test uses the coalesced year because either side of the full outer join may be
        ' NULL.
        If acmYear > 0 Then
            rtnSTR &= " WHERE ISNULL(V.acmYear,PV.acmYear)=@acmYear "
        Else
            ' WHERE 1=1 gives the optional filters that follow a clause they can always begin with
            ' And.
            rtnSTR &= " WHERE 1=1 "
        End If
        If parAcmWordNum <> Nothing Then
            ' The document filter keeps rows whose acmNo belongs to an actMain record whose word
            ' number equals @parAcmWordNum. It tries the top number first, then the source number,
            ' then the record's own number. The subquery matches on acmNo only, not on year.
            rtnSTR &= " And  IsNull(V.acmNo, PV.acmNo) in (Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum ) "
        End If
        ' Like is used so the caller can pass a prefix pattern for the expense code.
        If parOulCode <> Nothing Then
            ' A pattern such as '12%' keeps every row whose deepest available outlay code starts
            ' with 12. A pattern without a wildcard acts as an equality test. The test is applied
            ' to the coalesced code, so a payment without its own code is judged by its parent's
            ' code.
            rtnSTR &= " And ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) Like @parOulCode  "
        End If
        ' Every union branch must give the same columns in the same order. A new column has to be
        ' added to all five branches.
        rtnSTR &= "         UNION ALL"
        ' Worked example: an ActVisa of 1000 with one direct ActPayVisa of 600 and no lower visa
        ' levels. The first branch yields one kind-11 row of 600, and this branch yields a kind-1
        ' row of 1000 − 600 = 400. The 600 row has acmNo1 = 0 and this row has acmNo1 NULL. The
        ' outer Group By therefore puts them in separate output rows: one with 600 paid, if not
        ' prepaid and the years agree, and one with 400 reserved.
        rtnSTR &= " Select  "
        rtnSTR &= "      E.acmYear, E.acmNo, E.acvNo"
        ' The remainder branches have no parent above their own level, so each row is its own
        ' previous document.
        rtnSTR &= "      , E.acmNo AS acmNoPrv  "
        ' Because these lower keys are NULL, the later joins to actMain1, actMain2 and Report6
        ' never match this row, since they compare with =. The row therefore takes its payee, memo
        ' and dates from actMain only, and its review flags are NULL.
        rtnSTR &= "       , Null As acmNo1, Null As acvNo1 "
        rtnSTR &= "        , Null As acmNo2, NULL AS acvNo2  "
        rtnSTR &= "         , NULL AS acpPayYear, Null As acpPayNo, Null As acvSubNo  "
        rtnSTR &= "        , NULL AS acpPayYear1, Null As acpPayNo1, Null As acvSubNo1  "
        ' These codes are the ActVisa row's own values and have no fallback, because E reads
        ' actVisa alone.
        rtnSTR &= "       , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag "
        ' The ActVisa remainder is its amount minus everything moved into V1, into V2 directly and
        ' into PV directly. For example, 1000 − (300 + 0 + 500) = 200 is left as reserved.
        rtnSTR &= "        , acvMoney-(IsNull(E.acvMoney_Out_V1,0)+IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney "
        rtnSTR &= "       , 1 AS acvMoney_Kind "
        ' ResFlag records which lower level took the money: V1 first, then V2, else payment.
        rtnSTR &= "      , (CASE WHEN acvMoney_Out_V1 IS NOT NULL THEN 2 WHEN acvMoney_Out_V2 IS NOT NULL THEN 3 ELSE 11 END) AS acvMoney_ResFlag"
        ' Remainder rows carry no adjustment of their own. The children's adjustments are already
        ' inside the Out totals subtracted above.
        rtnSTR &= "      , 0 AS acvAdjustMoney , acvMemo "
        ' VMoney keeps the ActVisa amount before subtraction. In the example above the row holds
        ' both the original 1000 and the remainder 400.
        rtnSTR &= "       ,acvMoney as VMoney,NULL as V1Money,NULL as V2Money,NULL as PVMoney,NULL as PV1Money "
        rtnSTR &= " , OulName, acmMemo, PlanName, subsidy_y, subsidy_n, PayMoney, "
        rtnSTR &= "                    KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n, unfinishmemo, "
        rtnSTR &= " ReturnMoney, markdate, check_y, check_n, Memo1"
        rtnSTR &= " FROM ("
        ' E reads every ActVisa row, or one year's rows, together with its three child totals.
        ' Rows are dropped only by the remainder test after the Report7 join.
        rtnSTR &= " SELECT acmYear, acmNo, acvNo,  acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag, acvMoney , acvMemo "
        ' SUM over no rows is NULL, so a visa with no children gives NULL here, not 0. The WHERE
        ' below depends on that.
        rtnSTR &= " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa1 V1 "
        ' The subtracted totals include the children's adjustments. Two ActVisa1 rows of 300 and
        ' 200 with adjustments 0 and −50 give 300 + 200 − 50 = 450. When no child has an
        ' adjustment, the ISNULL adds 0.
        rtnSTR &= "       WHERE(V1.acmYear = V.acmYear And V1.acmNo = V.acmNo And V1.acvNo = V.acvNo)"
        rtnSTR &= "  ) AS acvMoney_Out_V1"
        rtnSTR &= " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa2 V2 "
        rtnSTR &= "        WHERE(V2.acmYear = V.acmYear And V2.acmNo = V.acmNo And V2.acvNo = V.acvNo)"
        ' Only V2 rows hanging directly off V (acmNo1 = 0) are counted here. V2 rows under a V1
        ' are already inside that V1's total.
        rtnSTR &= "  And V2.acmNo1=0 And V2.acvNo1=0"
        rtnSTR &= "  ) AS acvMoney_Out_V2"
        rtnSTR &= "  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV "
        ' Together the three totals divide the children by where they hang: ActVisa1 rows,
        ' ActVisa2 rows with zero V1 keys, and payments with zero V1 and V2 keys. A V2 under a V1,
        ' or a payment under a V2, is therefore never subtracted from V a second time.
        rtnSTR &= "        WHERE(PV.acmYear = V.acmYear And PV.acmNo = V.acmNo And PV.acvNo = V.acvNo)"
        ' Only payments attached straight to V are counted. Payments under V1 or V2 are covered
        ' through those levels.
        rtnSTR &= "   AND PV.acmNo1=0 And PV.acvNo1=0"
        rtnSTR &= "   AND PV.acmNo2=0 And PV.acvNo2=0"
        rtnSTR &= "   ) AS acvMoney_Out_P"
        rtnSTR &= " FROM actVisa V "
        If acmYear > 0 Then
            ' The year filter sits inside E, so visas of other years never get child totals
            ' computed for them.
            rtnSTR &= " WHERE V.acmYear=@acmYear "
        End If
        rtnSTR &= "  ) E "
        rtnSTR &= " Left join report7 R On " & vbCrLf
        If acmYear > 0 Then
            rtnSTR &= " R.acmYear=@acmYear And "
        End If
        ' The remainder takes its Report7 columns from the ActVisa-level row. That is the same
        ' all-zero lower-key test used for R in the first branch.
        rtnSTR &= " E.acmyear=r.acmyear and E.acmNo =r.acmno and E.acvno=r.acvno And  r.acmno1=0 and r.acvno1=0 and r.acmno2=0 and r.acvno2=0 and r.acppayyear=0 and r.acppayno=0 and r.acvsubno=0 and r.acppayno1=0 and r.acvsubno1=0"
        ' A remainder row is emitted only when the visa has at least one child and the children do
        ' not use up the whole amount. A visa with no children already appears in the first branch
        ' with its full amount.
        rtnSTR &= "    WHERE(E.acvMoney <> (ISNULL(E.acvMoney_Out_V1, 0) + ISNULL(E.acvMoney_Out_V2, 0) + ISNULL(E.acvMoney_Out_P, 0)) And (E.acvMoney_Out_V1 Is Not NULL Or E.acvMoney_Out_V2 Is Not NULL Or E.acvMoney_Out_P Is Not NULL))"
        ' These filters run after the remainder test. They check E's own acmNo and the ActVisa's
        ' own outlay code.
        If parAcmWordNum <> Nothing Then
            rtnSTR &= " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If
        If parOulCode <> Nothing Then
            rtnSTR &= " And acvOutlayCode Like @parOulCode  "
        End If
        ' The ActVisa1 remainder keeps real acmNo1/acvNo1 values. So unlike the ActVisa remainder,
        ' it falls into the same outer group as the other rows of that V1.
        rtnSTR &= " UNION ALL "
        rtnSTR &= " Select "
        rtnSTR &= " E.acmYear, E.acmNo, E.acvNo"
        ' acmNoPrv is the V1's own acmNoPrv when set, otherwise the parent ActVisa's acmNo, as
        ' computed inside E.
        rtnSTR &= " ,  E.acmNoPrv "
        rtnSTR &= " ,  E.acmNo1,  E.acvNo1  "
        rtnSTR &= " , Null As acmNo2, Null AS acvNo2  "
        rtnSTR &= " , Null AS acpPayYear, Null As acpPayNo, Null As acvSubNo "
        rtnSTR &= " , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1  "
        rtnSTR &= " , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag "
        ' The ActVisa1 remainder is its amount minus the V2 rows and direct payments under this
        ' same V1. For example, 300 − (100 + 150) = 50.
        rtnSTR &= "  , acvMoney-(IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney "
        rtnSTR &= "  , 2 AS acvMoney_Kind"
        ' A V1 that has both ActVisa2 children and direct payments still gets ResFlag 3. The value
        ' 11 is left only for a V1 whose children are all payments.
        rtnSTR &= "    , (CASE WHEN acvMoney_Out_V2 IS NOT NULL  THEN 3 ELSE 11 END) AS acvMoney_ResFlag "
        rtnSTR &= "     , 0 AS acvAdjustMoney , acvMemo "
        ' VMoney carries the parent ActVisa amount, and V1Money carries this row's full amount
        ' before the subtraction.
        rtnSTR &= "   ,VMoney,acvMoney as V1Money,NULL as V2Money,NULL as PVMoney,NULL as PV1Money "
        rtnSTR &= " , OulName, acmMemo, PlanName, subsidy_y, subsidy_n, PayMoney, "
        rtnSTR &= "                 KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n, unfinishmemo, "
        rtnSTR &= "  ReturnMoney, markdate, check_y, check_n, Memo1"
        rtnSTR &= " FROM ("
        ' Each code falls back from V1 to the parent ActVisa one column at a time. A V1 with a
        ' NULL outlay code reports V's code, and the parOulCode filter tests that fallback value.
        rtnSTR &= " SELECT   ISNULL(V1.acvPlanCode,V.acvPlanCode) AS acvPlanCode,ISNULL(V1.acvOutlayYear,V.acvOutlayYear) AS acvOutlayYear"
        rtnSTR &= "   ,ISNULL(V1.acvOutlayCode,V.acvOutlayCode) AS acvOutlayCode,ISNULL(V1.acvBgtSourceCode,V.acvBgtSourceCode) AS acvBgtSourceCode"
        rtnSTR &= "  ,ISNULL(V1.acvAccKind,V.acvAccKind) AS acvAccKind,ISNULL(V1.acvBizCode,V.acvBizCode) AS acvBizCode"
        rtnSTR &= "  ,ISNULL(V1.acvPrePayFlag,V.acvPrePayFlag) AS acvPrePayFlag "
        rtnSTR &= "  ,ISNULL(V1.acmNoPrv,V.acmNo) AS acmNoPrv "
        rtnSTR &= "  ,V1.acmYear,V1.acmNo, V1.acvNo, V1.acvMoney "
        rtnSTR &= "  , v1.acmNo1, v1.acvNo1 "
        rtnSTR &= "  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa2 V2 "
        rtnSTR &= "         WHERE(V2.acmYear = V1.acmYear And V2.acmNo = V1.acmNo And V2.acvNo = V1.acvNo)"
        ' The V2 total is limited to rows under this specific V1 by matching acmNo1/acvNo1.
        rtnSTR &= "    And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1"
        rtnSTR &= "  ) AS acvMoney_Out_v2"
        rtnSTR &= "  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV "
        rtnSTR &= "         WHERE(PV.acmYear = V1.acmYear And PV.acmNo = V1.acmNo And PV.acvNo = V1.acvNo)"
        ' A payment counts against this V1 only when its acmNo1/acvNo1 equal the V1's. Payments of
        ' sibling V1 rows under the same ActVisa are not included.
        rtnSTR &= "   AND PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1"
        ' Payments that sit under a V2 are excluded here. They reduce that V2's remainder instead.
        rtnSTR &= "   AND PV.acmNo2=0 And PV.acvNo2=0"
        rtnSTR &= "  ) AS acvMoney_Out_P "
        ' The memo falls back to the parent ActVisa's memo when the V1 has none. It is NULL when
        ' neither exists.
        rtnSTR &= "    , IsNull(V1.acvMemo, V.acvMemo) as acvMemo "
        rtnSTR &= "       ,V.acvMoney as VMoney  "
        rtnSTR &= "  FROM actVisa1 V1 "
        ' The left join only supplies parent defaults. A V1 with no ActVisa parent still produces
        ' a row.
        rtnSTR &= "       LEFT OUTER JOIN actVisa V ON V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo"
        If acmYear > 0 Then
            ' The year test is on V1's own year, so V1 rows of that year are read even when no
            ' parent ActVisa is found.
            rtnSTR &= " WHERE V1.acmYear=@acmYear "
        End If
        rtnSTR &= "    ) E "
        rtnSTR &= "  Left join report7 R On " & vbCrLf
        If acmYear > 0 Then
            rtnSTR &= " R.acmYear=@acmYear And "
        End If
        ' The Report7 row for this level matches its own acmNo1/acvNo1 with zeros below.
        rtnSTR &= " E.acmyear=r.acmyear and E.acmNo =r.acmno and E.acvno=r.acvno And  r.acmno1=e.acmno1  and r.acvno1=e.acvno1  and r.acmno2=0 and r.acvno2=0 and r.acppayyear=0 and r.acppayno=0 and r.acvsubno=0 and r.acppayno1=0 and r.acvsubno1=0"
        ' Same rule as the ActVisa branch: there must be some child, and the remainder must be
        ' non-zero.
        rtnSTR &= "        WHERE(E.acvMoney <> (ISNULL(E.acvMoney_Out_V2, 0) + ISNULL(E.acvMoney_Out_P, 0)) And (E.acvMoney_Out_V2 Is Not NULL Or E.acvMoney_Out_P Is Not NULL))"
        If parAcmWordNum <> Nothing Then
            rtnSTR &= " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If
        If parOulCode <> Nothing Then
            rtnSTR &= " And acvOutlayCode Like @parOulCode  "
        End If
        ' The ActVisa2 remainder branch joins upward to ActVisa1 and ActVisa only to borrow codes,
        ' memos and parent amounts. Both joins are left joins, so a V2 without parents still
        ' produces a row.
        rtnSTR &= "         UNION ALL"
        rtnSTR &= "  Select "
        rtnSTR &= "  E.acmYear, E.acmNo, E.acvNo"
        rtnSTR &= "         , E.acmNoPrv  "
        rtnSTR &= "  , E.acmNo1, E.acvNo1,E.acmNo2, E.acvNo2 "
        rtnSTR &= "         , NULL AS acpPayYear, Null As acpPayNo, Null AS acvSubNo "
        rtnSTR &= "         , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1 "
        rtnSTR &= "         , acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag"
        ' The ActVisa2 remainder is its amount minus the payments under it. ResFlag is always 11
        ' because only payments sit below V2.
        rtnSTR &= "         , acvMoney-IsNull(acvMoney_Out,0) AS acvMoney, 3 AS acvMoney_Kind,11 AS acvMoney_ResFlag"
        rtnSTR &= "          , 0 AS acvAdjustMoney ,acvMemo "
        ' V1Money is NULL when no ActVisa1 row carries the V2's acmNo1/acvNo1. VMoney is NULL when
        ' the ActVisa parent is missing.
        rtnSTR &= "        ,VMoney,V1Money,acvMoney as V2Money,NULL as PVMoney,NULL as PV1Money "
        rtnSTR &= "  ,        OulName, acmMemo, PlanName, subsidy_y, subsidy_n, PayMoney, "
        rtnSTR &= "                           KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n, unfinishmemo, "
        rtnSTR &= "        ReturnMoney, markdate, check_y, check_n, Memo1"
        rtnSTR &= "  FROM ("
        rtnSTR &= "   SELECT ISNULL(ISNULL(V2.acvPlanCode,V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode,ISNULL(ISNULL(V2.acvOutlayYear,V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear"
        rtnSTR &= "  ,ISNULL(ISNULL(V2.acvOutlayCode,V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode,ISNULL(ISNULL(V2.acvBgtSourceCode,V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode"
        rtnSTR &= "  ,ISNULL(ISNULL(V2.acvAccKind,V1.acvAccKind),V.acvAccKind) AS acvAccKind,ISNULL(ISNULL(V2.acvBizCode,V1.acvBizCode),V.acvBizCode) AS acvBizCode"
        ' acmNoPrv is the V2's own value, else the V1's, else the ActVisa document number.
        rtnSTR &= "        ,ISNULL(ISNULL(V2.acmNoPrv,V1.acmNoPrv),V.acmNo) AS acmNoPrv  "
        rtnSTR &= "  ,V2.acmYear,V2.acmNo,V2.acvNo,V2.acvMoney"
        rtnSTR &= "  ,V2.acmNo1,V2.acvNo1, V2.acmNo2,V2.acvNo2 "
        ' Only payments whose full visa key path matches this V2 are counted.
        rtnSTR &= "   , V2.acvPrePayFlag  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV "
        rtnSTR &= "         WHERE(PV.acmYear = V2.acmYear And PV.acmNo = V2.acmNo And PV.acvNo = V2.acvNo)"
        rtnSTR &= "  AND PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1"
        rtnSTR &= "  AND PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2"
        rtnSTR &= "   ) AS acvMoney_Out"
        rtnSTR &= "  , IsNull(IsNull(V2.acvMemo, V1.acvMemo), V.acvMemo) as acvMemo "
        rtnSTR &= "       ,V.acvMoney as VMoney,V1.acvMoney as V1Money "
        rtnSTR &= "  FROM actVisa2 V2 "
        rtnSTR &= "       LEFT OUTER JOIN actVisa1 V1 ON V2.acmYear=V1.acmYear And V2.acmNo=V1.acmNo And V2.acvNo=V1.acvNo And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1"
        ' V is joined straight from V2 rather than through V1. V's values still fill in when the
        ' V1 is missing.
        rtnSTR &= "       LEFT OUTER JOIN actVisa V ON V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo"
        If acmYear > 0 Then
            ' With a year given, only ActVisa2 rows of that year enter E.
            rtnSTR &= " WHERE V2.acmYear=@acmYear "
        End If
        rtnSTR &= ") E    "
        rtnSTR &= "   Left join report7 R On " & vbCrLf
        If acmYear > 0 Then
            rtnSTR &= "   R.acmYear=@acmYear And "
        End If
        ' The Report7 row for V2 matches all visa keys with zero pay keys.
        rtnSTR &= " E.acmyear=r.acmyear and E.acmNo =r.acmno and E.acvno=r.acvno And  r.acmno1=e.acmno1  and r.acvno1=e.acvno1  and r.acmno2=E.acmno2 and r.acvno2=e.acvno2 and r.acppayyear=0 and r.acppayno=0 and r.acvsubno=0 and r.acppayno1=0 and r.acvsubno1=0"
        ' A V2 row with no payments is skipped here because the first branch already carries it.
        rtnSTR &= "  WHERE E.acvMoney<>ISNULL(E.acvMoney_Out,0) AND (E.acvMoney_Out IS NOT NULL) " & vbCrLf
        If parAcmWordNum <> Nothing Then
            rtnSTR &= " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If
        If parOulCode <> Nothing Then
            rtnSTR &= " And acvOutlayCode Like @parOulCode  "
        End If
        ' Worked example: a payment of 800 split into ActPayVisa1 rows of 500 and 200 leaves 100
        ' here as a kind-11 row. MyDS books the 100 as 實支金額 or 暫付金額 according to the prepay flag.
        ' The 500 and 200 come from the first branch as kind-12 rows, whose paid amount MyDS reads
        ' from PV1Money.
        rtnSTR &= "       UNION ALL"
        rtnSTR &= "   Select "
        ' These columns come straight from E, which already holds the payment's own keys.
        rtnSTR &= "  acmYear, acmNo, acvNo"
        rtnSTR &= "        , acmNoPrv "
        rtnSTR &= "        , acmNo1, acvNo1  "
        rtnSTR &= "        , acmNo2, acvNo2  "
        rtnSTR &= "       , acpPayYear, acpPayNo, acvSubNo "
        ' The split keys stay NULL here, so the Report6 join, which compares them with =, finds no
        ' row for this remainder. Its review flags are therefore NULL.
        rtnSTR &= "      , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1 "
        rtnSTR &= "       , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag "
        rtnSTR &= "       , acvMoney-IsNull(acvMoney_Out,0) AS acvMoney  "
        ' The ActPayVisa remainder is the payment amount minus its ActPayVisa1 splits. PVMoney
        ' keeps the full payment amount.
        rtnSTR &= "        , 11 AS acvMoney_Kind, 12 AS acvMoney_ResFlag "
        rtnSTR &= "        , 0 AS acvAdjustMoney,acvMemo "
        rtnSTR &= "      ,VMoney,V1Money,V2Money,acvMoney as PVMoney,NULL as PV1Money "
        rtnSTR &= "   ,        OulName, acmMemo, PlanName, subsidy_y, subsidy_n, PayMoney, "
        rtnSTR &= "                         KeepMoney, TotalMoney, finish_y, finish_n, bgt_y, bgt_n, unfinishmemo, "
        rtnSTR &= "      ReturnMoney, markdate, check_y, check_n, Memo1"
        rtnSTR &= "  FROM ("
        ' Codes fall back from PV to V2, then V1, then V. Each parent is located by the payment's
        ' own visa keys in the joins below.
        rtnSTR &= "  SELECT ISNULL(ISNULL(ISNULL(PV.acvPlanCode,V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode"
        rtnSTR &= "   ,ISNULL(ISNULL(ISNULL(PV.acvOutlayYear,V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear"
        rtnSTR &= "  ,ISNULL(ISNULL(ISNULL(PV.acvOutlayCode,V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode"
        rtnSTR &= "  ,ISNULL(ISNULL(ISNULL(PV.acvBgtSourceCode,V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode"
        rtnSTR &= "  ,ISNULL(ISNULL(ISNULL(PV.acvAccKind,V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind"
        rtnSTR &= "  ,ISNULL(ISNULL(ISNULL(PV.acvBizCode,V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode"
        rtnSTR &= "  ,ISNULL(ISNULL(ISNULL(PV.acvPrePayFlag,V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag"
        rtnSTR &= "  ,ISNULL(ISNULL(ISNULL(PV.acmNoPrv, V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv "
        rtnSTR &= "  ,PV.acmYear, PV.acmNo, PV.acvNo, PV.acpPayYear, PV.acvMoney "
        rtnSTR &= "  ,PV.acmNo1,PV.acvNo1 ,PV.acmNo2,PV.acvNo2  "
        rtnSTR &= "  ,PV.acpPayNo, PV.acvSubNo "
        ' The splits are matched on the full visa and pay key.
        rtnSTR &= "  ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa1 PV1 "
        rtnSTR &= "  WHERE(PV1.acmYear = PV.acmYear And PV1.acmNo = PV.acmNo And PV1.acvNo = PV.acvNo)"
        rtnSTR &= "  AND PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1"
        rtnSTR &= "  AND PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2"
        rtnSTR &= "  AND PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo"
        rtnSTR &= "  ) AS acvMoney_Out"
        rtnSTR &= "  ,ISNULL(ISNULL(ISNULL(PV.acvMemo,V2.acvMemo),V1.acvMemo),V.acvMemo) AS acvMemo "
        rtnSTR &= "  ,V.acvMoney as VMoney,V1.acvMoney as V1Money,V2.acvMoney as V2Money  "
        ' Report columns are taken from the pay-level row first, then from V2 and V1.
        rtnSTR &= "  , IsNull(IsNull( R3.OulName,  R2.OulName) ,R1.OulName) As OulName "
        rtnSTR &= "  , IsNull(IsNull( R3.acmMemo,  R2.acmMemo) ,R1.acmMemo) As acmMemo"
        rtnSTR &= "  , IsNull(IsNull( R3.PlanName,  R2.PlanName) ,R1.PlanName) As PlanName "
        rtnSTR &= "  , IsNull(IsNull( R3.subsidy_y,  R2.subsidy_y) ,R1.subsidy_y) As subsidy_y"
        rtnSTR &= "  , IsNull(IsNull( R3.subsidy_n,  R2.subsidy_n) ,R1.subsidy_n) As subsidy_n"
        rtnSTR &= "  , IsNull(IsNull( R3.PayMoney,  R2.PayMoney) ,R1.PayMoney) As PayMoney"
        rtnSTR &= "   , IsNull(IsNull( R3.KeepMoney,  R2.KeepMoney) ,R1.KeepMoney) As KeepMoney"
        rtnSTR &= "   , IsNull(IsNull( R3.TotalMoney,  R2.TotalMoney) ,R1.TotalMoney) As TotalMoney"
        rtnSTR &= "   , IsNull(IsNull( R3.finish_y,  R2.finish_y) ,R1.finish_y) As finish_y"
        rtnSTR &= "  , IsNull(IsNull( R3.finish_n,  R2.finish_n) ,R1.finish_n) As finish_n"
        rtnSTR &= "   , IsNull(IsNull( R3.bgt_y,  R2.bgt_y) ,R1.bgt_y) As bgt_y"
        rtnSTR &= "   , IsNull(IsNull( R3.bgt_n,  R2.bgt_n) ,R1.bgt_n) As bgt_n"
        rtnSTR &= "  , IsNull(IsNull( R3.unfinishmemo, R2.unfinishmemo) ,R1.unfinishmemo) As unfinishmemo"
        rtnSTR &= "  , IsNull(IsNull( R3.ReturnMoney,  R2.ReturnMoney) ,R1.ReturnMoney) As ReturnMoney"
        rtnSTR &= "  , IsNull(IsNull(R3.markdate, R2.markdate) ,R1.markdate) As markdate"
        rtnSTR &= "  , IsNull(IsNull(R3.check_y,  R2.check_y) ,R1.check_y) As check_y"
        rtnSTR &= "  , IsNull(IsNull( R3.check_n,  R2.check_n) ,R1.check_n) As check_n"
        rtnSTR &= "  , IsNull(IsNull(  R3.Memo1 ,  R2.Memo1) ,R1.Memo1) As Memo1"
        rtnSTR &= "      FROM "
        ' Each parent level is joined with its own Report7 row. The year test in the ON clause
        ' only narrows the match.
        rtnSTR &= "  (ActPayVisa PV Left Join Report7 R3 On " & vbCrLf
        If acmYear > 0 Then
            rtnSTR &= "   R3.acmYear=@acmYear And "
        End If
        rtnSTR &= " PV.acmyear=r3.acmyear and pV.acmNo =r3.acmno and pV.acvno=r3.acvno And  pV.acmno1=r3.acmno1 and pv.acvNo1= r3.acvno1 and pv.acmNo2= r3.acmno2  and pv.acvno2=r3.acvNo2 and pv.acppayyear=r3.acppayyear  and pv.acppayno=  r3.acppayno  and pv.acvsubno= r3.acvsubno and r3.acppayno1=0 and r3.acvsubno1=0)"
        rtnSTR &= "  LEFT OUTER JOIN"
        ' V2 columns stay NULL when no ActVisa2 row has the payment's exact
        ' acmNo1/acvNo1/acmNo2/acvNo2.
        rtnSTR &= "  ( ActVisa2 V2 "
        rtnSTR &= "  Left join report7 R2 on " & vbCrLf
        If acmYear > 0 Then
            rtnSTR &= "   R2.acmYear=@acmYear And "
        End If
        rtnSTR &= " V2.acmyear=r2.acmyear and V2.acmNo =r2.acmno and V2.acvno=r2.acvno And  V2.acmno1=r2.acmno1 and v2.acvNo1= r2.acvno1 and v2.acmNo2= r2.acmno2  and v2.acvno2=r2.acvNo2 and r2.acppayyear=0 and r2.acppayno=0 and r2.acvsubno=0 and r2.acppayno1=0 and r2.acvsubno1=0)"
        rtnSTR &= "  ON " & vbCrLf
        If acmYear > 0 Then
            rtnSTR &= "   V2.acmYear=@acmYear And "
        End If
        rtnSTR &= " PV.acmYear=V2.acmYear And PV.acmNo=V2.acmNo And PV.acvNo=V2.acvNo And PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1 And PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2"
        rtnSTR &= "   LEFT OUTER JOIN "
        rtnSTR &= "  ( ActVisa1 V1 "
        rtnSTR &= "  Left join report7 R1 on " & vbCrLf
        If acmYear > 0 Then
            rtnSTR &= "   R1.acmYear=@acmYear And "
        End If
        rtnSTR &= " V1.acmyear=r1.acmyear and V1.acmNo =r1.acmno and V1.acvno=r1.acvno And  V1.acmno1=r1.acmno1 and V1.acvNo1= r1.acvno1 and r1.acmno2=0 and r1.acvno2=0 and r1.acppayyear=0 and r1.acppayno=0 and r1.acvsubno=0 and r1.acppayno1=0 and r1.acvsubno1=0)"
        rtnSTR &= "  ON " & vbCrLf
        If acmYear > 0 Then
            rtnSTR &= "   V1.acmYear=@acmYear And "
        End If
        ' V1 is matched on acmNo1/acvNo1 only. It is found both for payments directly under a V1
        ' and for payments under a V2 beneath that V1.
        rtnSTR &= "    PV.acmYear=V1.acmYear And PV.acmNo=V1.acmNo And PV.acvNo=V1.acvNo And PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1"
        rtnSTR &= "  LEFT OUTER JOIN "
        rtnSTR &= "  (ActVisa V "
        rtnSTR &= "  Left join report7 R on " & vbCrLf
        If acmYear > 0 Then
            rtnSTR &= "   R.acmYear=@acmYear And "
        End If
        rtnSTR &= "  V.acmyear=r.acmyear and V.acmNo =r.acmno and V.acvno=r.acvno And  r.acmno1=0 and r.acvno1=0 and r.acmno2=0 and r.acvno2=0 and r.acppayyear=0 and r.acppayno=0 and r.acvsubno=0 and r.acppayno1=0 and r.acvsubno1=0)"
        rtnSTR &= "  ON  " & vbCrLf
        If acmYear > 0 Then
            rtnSTR &= "   V.acmYear=@acmYear And "
        End If
        ' V matches on the three ActVisa keys, whatever the payment's lower keys are. So every
        ' payment of the document can borrow V's codes and memo.
        rtnSTR &= " PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo"
        If acmYear > 0 Then
            ' With a year given, only payments of that year are read into E.
            rtnSTR &= " WHERE PV.acmYear=@acmYear   "
        End If
        rtnSTR &= "  ) E"
        ' A payment with no ActPayVisa1 split is skipped here because the first branch already
        ' carries it.
        rtnSTR &= "     WHERE(E.acvMoney <> ISNULL(E.acvMoney_Out, 0) And (E.acvMoney_Out Is Not NULL))"
        If parAcmWordNum <> Nothing Then
            rtnSTR &= " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If
        If parOulCode <> Nothing Then
            rtnSTR &= " And acvOutlayCode Like @parOulCode  "
        End If
        ' Once EV is closed, MyDS looks up 工作計畫 for each row. It takes the codPlanCode row whose
        ' version is acvOutlayYear, whose plnPlanCode is a prefix of acvPlanCode, and whose level
        ' range includes 3. The range is plnLevel to plnLevelEnd, or plnLevel alone when
        ' plnLevelEnd is NULL. If no plan matches, the name is NULL.
        rtnSTR &= "  ) "
        ' Main-record details are joined per level. M1 and M2 match only when the row carries
        ' those sub numbers, so otherwise the IsNull chains above fall back to M.
        rtnSTR &= "  EV Left Join actMain M On EV.acmYear= M.acmYear And EV.acmNo=M.acmNo   "
        ' M1 matches on acmNo1 only, so every row under the same main sub-record shares its payee
        ' and year. The year is used when MyDS compares against acpPayYear.
        rtnSTR &= "  Left Join actMain1 M1 On M1.acmYear = EV.acmYear And M1.acmNo=EV.acmNo And M1.acmNo1=EV.acmNo1  "
        ' M2 is the only source of acmProdCaseVDate and acmProdCaseEDate. Those output columns are
        ' NULL wherever no actMain2 row matches.
        rtnSTR &= "  Left Join actMain2 M2 On M2.acmYear = EV.acmYear And M2.acmNo=EV.acmNo And M2.acmNo1=EV.acmNo1 And M2.acmNo2=EV.acmNo2  "
        If acmYear > 0 Then
            rtnSTR &= "  Where EV.acmYear=@acmYear "
        End If
        rtnSTR &= "  ) MyDS "
        ' Review remarks and flags come from Report6, matched on the full level key of the row.
        rtnSTR &= "   Left Join Report6 R On MyDS.acmYear =R.acmYear And MyDS.acmNo = R.acmNo And MyDS.acvNo=R.acvNo "
        rtnSTR &= "         And MyDS.acmNo1 = R.acmNo1 And MyDS.acvNo1 = R.acvNo1 "
        rtnSTR &= "            And MyDS.acmNo2 = R.acmNo2 And MyDS.acvNo2 = R.acvNo2 "
        rtnSTR &= "           And MyDS.acpPayYear = R.acpPayYear And MyDS.acpPayNo = R.acpPayNo And MyDS.acvSubNo = R.acvSubNo "
        rtnSTR &= "           And MyDS.acpPayNo1 = R.acpPayNo1 And MyDS.acvSubNo1 = R.acvSubNo1 "
        ' Grouping uses the word number computed in MyDS and acmNo1. GROUP BY puts all NULL acmNo1
        ' values into one group, separate from 0. Within one word number, each distinct
        ' combination of the review flags below gives its own output row. For example, a row with
        ' check_y set and another with it NULL come out as two rows.
        rtnSTR &= "  Group By acmWordNum , MyDS.acmNo1   "
        ' The flags are grouping keys, so the select list shows them without aggregates. Money
        ' columns are summed. Other columns use Max, which picks the largest value when rows of a
        ' group differ, not the value of a particular level. 摘要 prefers the Report6 memo, and
        ' acmBgtYear falls back to the row year.
        rtnSTR &= "   , NullIF(gov_y,''), NullIF(gov_n, '') "
        rtnSTR &= "   , NullIF(auth_a,''), NullIF(auth_s,''), NullIF(auth_o,'')  "
        rtnSTR &= "   , NullIF(report_y,''), NullIF(report_n,'')  "
        rtnSTR &= "   , NullIF(judge_y,''), NullIF(judge_n,'') "
        rtnSTR &= "    , NullIF(proc_s,''), NullIF(proc_p,''), NullIF(proc_o, '') "
        rtnSTR &= "    , NullIF(check_y,''),  NullIF(check_n, '') "
        ' Only groups with a positive reserved or paid total are kept, so fully settled groups and
        ' groups that net to zero or below drop out.
        rtnSTR &= "        Having(Sum(保留金額) > 0 Or Sum(實支金額) > 0)"
        ' The returned text contains no literal argument values. Each argument reaches SQL only
        ' through an @ placeholder or by deciding which fragments are appended.
        Return rtnSTR
    End Function


End Class
