' Builds, without running it, one T-SQL statement that lists visa amounts across the levels
' ActVisa, ActVisa1, ActVisa2, ActPayVisa and ActPayVisa1, returning 31 columns in the same order
' from five UNION ALL branches. The first branch pairs each visa chain with its payment rows and
' reports the amount of the deepest level present. Each of the other four branches takes one
' level, subtracts what its child rows consume, and reports only a nonzero remainder.
' acvMoney_Kind names the level a row's amount belongs to: 1, 2, 3, 11 and 12 for the five tables
' in that order. The caller must bind @acmYear, @parAcmWordNum and @parOulCode exactly when the
' matching argument makes the text mention them.
Imports System.Data.SqlClient
Imports Component
Imports Common
Imports Common.SessionInfo

Imports DB.LSBAct.DAT.actFunClass
Imports DB.LSBAct.DAT.ActBizClass


Partial Public Class ReportClass


    ''' <summary>
    ''' 支付: 未存摘要以及支付金額 或是整個轉呆帳支付金額 SQL 字串
    ''' </summary>
    Public Shared Function GetPayDetailSQL(Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing, _
                                 Optional ByVal acmYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, _
                                 Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parPassFlag As String = Nothing, _
                                 Optional ByVal parAcmBgtDepCode As String = Nothing, Optional ByVal parAcmWorkDepCode As String = Nothing) As String

        ' Left as Nothing on purpose: VB string concatenation treats Nothing as an empty string,
        ' so the first += produces just the appended text.
        Dim strSQL As String
        Dim boolWHERE As Boolean = False

        '計算 acvMoney 的 SQL , 利用 Visa 與 Visa1 與 Visa2 之間的關聯性 來找出當初造成已存摘要的未付金額 acvMoney
        strSQL += "SELECT    " & vbCrLf
        ' Branch 1. Because of the FULL OUTER JOIN below, a row may carry only payment-side
        ' columns, so the visa keys fall back to the ActPayVisa values.
        strSQL += "        ISNULL(V.acmYear,PV.acmYear) AS acmYear, ISNULL(V.acmNo,PV.acmNo) as acmNo, ISNULL(V.acvNo,PV.acvNo) as acvNo " & vbCrLf
        ' Attribute chains look from the deepest level upward: PV1, PV, V2, V1, then V. For
        ' acmNoPrv the last fallback is V.acmNo, so a chain in which no level stores acmNoPrv
        ' reports the main number itself.
        strSQL += "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acmNoPrv,PV.acmNoPrv),V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv" & vbCrLf
        ' Missing intermediate levels come out as 0, the same key value that ActVisa2 and
        ' ActPayVisa rows carry when they hang directly on a higher level (see the joins below).
        strSQL += "      , ISNULL(V1.acmNo1, 0) as acmNo1, ISNULL(V1.acvNo1,0) as acvNo1 " & vbCrLf
        strSQL += "      , ISNULL(V2.acmNo2, 0) as acmNo2, ISNULL(V2.acvNo2,0) as acvNo2 " & vbCrLf
        strSQL += "      , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo " & vbCrLf
        ' acpPayYear1 is read from actPay1 only when an ActPayVisa1 row matched; otherwise the
        ' CASE yields NULL. This is a scalar subquery, so it must find at most one actPay1 row for
        ' the five key columns, or SQL Server raises an error.
        strSQL += "     , (CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN (Select acpPayYear1 From actPay1 PD1 " & _
                          "                                                   Where  PD1.acpPayYear=PV1.acpPayYear And PD1.acmYear=PV1.acmYear " & vbCrLf & _
                          "                                                      And PD1.acmNo=PV1.acmNo And PD1.acpPayNo=PV1.acpPayNo " & vbCrLf & _
                          "                                                      And PD1.acpPayNo1=PV1.acpPayNo1 ) " & vbCrLf & _
                        "         End ) As acpPayYear1 " & vbCrLf
        strSQL += "      , PV1.acpPayNo1, PV1.acvSubNo1 " & vbCrLf
        ' Example: if PV1 is absent, PV.acvPlanCode is 'A' and V.acvPlanCode is 'B', the row shows
        ' 'A'. A NULL at every level gives NULL.
        strSQL += "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPlanCode,PV.acvPlanCode),V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode  " & vbCrLf
        strSQL += "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayYear,PV.acvOutlayYear),V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
        strSQL += "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        strSQL += "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBgtSourceCode,PV.acvBgtSourceCode),V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        strSQL += "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvAccKind,PV.acvAccKind),V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind" & vbCrLf
        strSQL += "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBizCode,PV.acvBizCode),V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode" & vbCrLf
        strSQL += "      , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPrePayFlag,PV.acvPrePayFlag),V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag " & vbCrLf
        ' The amount follows the same deepest-first order, but each WHEN tests that level's key
        ' column rather than its amount. A present level with a NULL amount therefore yields 0
        ' instead of falling through to a higher level.
        strSQL += "      , ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvMoney WHEN PV.acvSubNo IS NOT NULL THEN PV.acvMoney" & vbCrLf & _
                          "                   WHEN V2.acvNo2 IS NOT NULL THEN V2.acvMoney WHEN V1.acvNo1 IS NOT NULL THEN V1.acvMoney ELSE V.acvMoney END),0) AS acvMoney" & vbCrLf
        ' Uses the same tests as acvMoney, so the kind always names the table whose amount was
        ' chosen: 12 ActPayVisa1, 11 ActPayVisa, 3 ActVisa2, 2 ActVisa1, 1 ActVisa.
        strSQL += "      ,(CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN 12 WHEN PV.acvSubNo IS NOT NULL THEN 11" & vbCrLf & _
                          "        WHEN V2.acvNo2 IS NOT NULL THEN 3 WHEN V1.acvNo1 IS NOT NULL THEN 2 ELSE 1 END) AS acvMoney_Kind  " & vbCrLf

        ' Branch 1 rows carry a fixed acvMoney_ResFlag of 1; the remainder branches below set it
        ' to the child level that consumed part of the amount.
        strSQL += "      , 1 AS acvMoney_ResFlag" & vbCrLf

        ' The adjustment comes from the deepest level below ActVisa; a chain holding only an
        ' ActVisa row gets 0.
        strSQL += "      ,ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvAdjustMoney WHEN PV.acvSubNo IS NOT NULL THEN PV.acvAdjustMoney" & vbCrLf & _
                          "        WHEN V2.acvNo2 IS NOT NULL THEN V2.acvAdjustMoney WHEN V1.acvNo1 IS NOT NULL THEN V1.acvAdjustMoney ELSE 0 END),0) AS acvAdjustMoney" & vbCrLf
        strSQL += "      ,ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),V2.acvMemo),V1.acvMemo),V.acvMemo) AS acvMemo" & vbCrLf
        ' Each level's own amount is also carried raw, NULL where that level did not match, so the
        ' report can show the whole chain beside the chosen acvMoney.
        strSQL += "      ,V.acvMoney as VMoney,V1.acvMoney as V1Money,V2.acvMoney as V2Money,PV.acvMoney as PVMoney,PV1.acvMoney as PV1Money " & vbCrLf
        strSQL += " FROM" & vbCrLf
        strSQL += " ActVisa V " & vbCrLf
        strSQL += " LEFT OUTER JOIN ActVisa1 V1 " & vbCrLf
        strSQL += " ON "
        ' With a year given, this extra ON condition restricts which ActVisa1 rows can match. It
        ' does not remove ActVisa rows, since this is an outer join.
        If acmYear > 0 Then strSQL += " V1.acmYear=@acmYear AND "
        strSQL += "V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo" & vbCrLf
        strSQL += " LEFT OUTER JOIN ActVisa2 V2 " & vbCrLf
        strSQL += " ON "
        If acmYear > 0 Then strSQL += " V2.acmYear=@acmYear AND "
        strSQL += "V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo" & vbCrLf
        ' An ActVisa2 row joins either through the matching ActVisa1 keys or, when no ActVisa1 row
        ' matched, through zeros in acmNo1/acvNo1.
        strSQL += "                                And V2.acmNo1=ISNULL(V1.acmNo1,0) And V2.acvNo1=ISNULL(V1.acvNo1,0)" & vbCrLf
        ' The FULL OUTER JOIN keeps ActPayVisa rows whose keys match no visa chain, as well as
        ' chains with no payment. The parenthesised join pairs each ActPayVisa row with its
        ' ActPayVisa1 rows first.
        strSQL += " FULL OUTER JOIN" & vbCrLf
        strSQL += " (ActPayVisa PV " & vbCrLf
        strSQL += "  LEFT OUTER JOIN" & vbCrLf
        strSQL += "  ActPayVisa1 PV1 " & vbCrLf
        strSQL += "  ON "
        If acmYear > 0 Then strSQL += " PV1.acmYear=@acmYear AND "
        strSQL += "PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo" & vbCrLf
        ' ActPayVisa1 must match every key column of its ActPayVisa row, including the payment
        ' year, number and sub-number.
        strSQL += "  And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo" & vbCrLf
        strSQL += "  And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1" & vbCrLf
        strSQL += "  And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2" & vbCrLf
        strSQL += " )" & vbCrLf
        ' A payment joins the chain at the level it names. Its acmNo1/acvNo1 and acmNo2/acvNo2
        ' pairs must equal the matched ActVisa1/ActVisa2 keys, or be 0 where that level is
        ' missing.
        strSQL += " ON PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo" & vbCrLf
        strSQL += " AND PV.acmNo1=ISNULL(V1.acmNo1,0) AND PV.acvNo1=ISNULL(V1.acvNo1,0)" & vbCrLf
        strSQL += " AND PV.acmNo2=ISNULL(V2.acmNo2,0) AND PV.acvNo2=ISNULL(V2.acvNo2,0)" & vbCrLf

        ' The year filter uses the same fallback as the acmYear output column. Without a year,
        ' WHERE 1=1 lets the optional filters start with And. An acmYear of 0 or less means no
        ' year filter anywhere in the statement.
        If acmYear > 0 Then strSQL += " WHERE ISNULL(V.acmYear,PV.acmYear)=@acmYear " Else strSQL += " WHERE 1=1 "

        ' VB compares a string with Nothing as an empty string, so both Nothing and an empty
        ' argument skip this filter. The word number tested is the first non-NULL of
        ' acmTopWordNum, acmSourWordNum and acmWordNum in actMain, matched on acmNo.
        If parAcmWordNum <> Nothing Then
            strSQL += " And  IsNull(V.acmNo, PV.acmNo) in (Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum ) "
        End If
        ' The argument is used as a LIKE pattern, so % and _ in it act as wildcards. The tested
        ' expression is the same chain as the acvOutlayCode output column.
        If parOulCode <> Nothing Then
            strSQL += " And ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) Like @parOulCode  "
        End If

        ' Branch 2 covers ActVisa rows whose amount is only partly consumed by their direct
        ' children. acvMoney is the unconsumed remainder, still of kind 1.
        strSQL += "UNION ALL" & vbCrLf
        strSQL += " Select  " & vbCrLf
        strSQL += "        acmYear, acmNo, acvNo " & vbCrLf
        strSQL += "        , acmNo AS acmNoPrv  " & vbCrLf
        strSQL += "        , Null As acmNo1, Null As acvNo1 " & vbCrLf
        strSQL += "        , Null As acmNo2, NULL AS acvNo2  " & vbCrLf
        strSQL += "        , NULL AS acpPayYear, Null As acpPayNo, Null As acvSubNo  " & vbCrLf
        strSQL += "        , NULL AS acpPayYear1, Null As acpPayNo1, Null As acvSubNo1  " & vbCrLf
        strSQL += "        , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag " & vbCrLf
        ' Example: acvMoney 1000, ActVisa1 children totalling 300, no ActVisa2 rows, and direct
        ' payments of 500. The row reports 200, with ResFlag 2.
        strSQL += "        , acvMoney-(IsNull(E.acvMoney_Out_V1,0)+IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney " & vbCrLf
        strSQL += "        , 1 AS acvMoney_Kind " & vbCrLf
        ' ResFlag names one consuming level, checked in the order ActVisa1, then ActVisa2. When
        ' neither exists, only payments consumed the amount, giving 11.
        strSQL += "        , (CASE WHEN acvMoney_Out_V1 IS NOT NULL THEN 2 WHEN acvMoney_Out_V2 IS NOT NULL THEN 3 ELSE 11 END) AS acvMoney_ResFlag" & vbCrLf
        strSQL += "      , 0 AS acvAdjustMoney , acvMemo " & vbCrLf
        strSQL += "      ,acvMoney as VMoney,NULL as V1Money,NULL as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf
        strSQL += "FROM (" & vbCrLf
        strSQL += "SELECT acmYear, acmNo, acvNo,  acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag, acvMoney , acvMemo " & vbCrLf
        ' Each consumer total is SUM(acvMoney) plus summed adjustments. With no matching child
        ' rows SUM returns NULL, which is how the outer filter tells that a level has no children.
        strSQL += " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa1 V1 " & vbCrLf
        strSQL += "  WHERE V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo" & vbCrLf
        strSQL += "  ) AS acvMoney_Out_V1" & vbCrLf
        strSQL += " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa2 V2 " & vbCrLf
        strSQL += "  WHERE V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo" & vbCrLf
        ' Only ActVisa2 rows with zero ActVisa1 keys count here; those hanging under an ActVisa1
        ' row are measured against that row in branch 3. Likewise, payments count only when both
        ' intermediate key pairs are 0.
        strSQL += "  And V2.acmNo1=0 And V2.acvNo1=0" & vbCrLf
        strSQL += "  ) AS acvMoney_Out_V2" & vbCrLf
        strSQL += " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV " & vbCrLf
        strSQL += "  WHERE PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo" & vbCrLf
        strSQL += "  AND PV.acmNo1=0 And PV.acvNo1=0" & vbCrLf
        strSQL += "  AND PV.acmNo2=0 And PV.acvNo2=0" & vbCrLf
        strSQL += "  ) AS acvMoney_Out_P" & vbCrLf
        strSQL += "FROM actVisa V " & vbCrLf
        ' The year filter sits inside the derived table, before the remainder test.
        If acmYear > 0 Then strSQL += " WHERE V.acmYear=@acmYear "
        strSQL += ") E WHERE "
        ' Drops rows that are fully consumed (remainder 0) and rows with no children at all;
        ' branch 1 already lists the latter with their whole amount. A negative remainder, where
        ' the children exceed the parent, is kept.
        strSQL += "E.acvMoney<>(ISNULL(E.acvMoney_Out_V1,0)+ISNULL(E.acvMoney_Out_V2,0)+ISNULL(E.acvMoney_Out_P,0)) AND (E.acvMoney_Out_V1 IS NOT NULL OR E.acvMoney_Out_V2 IS NOT NULL OR E.acvMoney_Out_P IS NOT NULL )" & vbCrLf
        ' Each UNION ALL branch has its own WHERE, so both optional filters are repeated per
        ' branch. A placeholder that appears several times takes one bound value.
        If parAcmWordNum <> Nothing Then
            strSQL += " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If
        If parOulCode <> Nothing Then
            strSQL += " And acvOutlayCode Like @parOulCode  "
        End If


        ' Branch 3 applies the same remainder logic one level down, measuring each ActVisa1 row
        ' against its ActVisa2 and direct ActPayVisa children.
        strSQL += "UNION ALL" & vbCrLf
        strSQL += " Select " & vbCrLf
        strSQL += "       acmYear,acmNo, acvNo " & vbCrLf
        strSQL += "       , acmNoPrv " & vbCrLf
        strSQL += "       , acmNo1, acvNo1  " & vbCrLf
        strSQL += "       , Null As acmNo2, Null AS acvNo2  " & vbCrLf
        strSQL += "       , Null AS acpPayYear, Null As acpPayNo, Null As acvSubNo " & vbCrLf
        strSQL += "       , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1  " & vbCrLf
        strSQL += "       , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag " & vbCrLf
        strSQL += "       , acvMoney-(IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney " & vbCrLf
        strSQL += "       , 2 AS acvMoney_Kind" & vbCrLf
        ' 3 when ActVisa2 children exist, otherwise 11 for payments only.
        strSQL += "       , (CASE WHEN acvMoney_Out_V2 IS NOT NULL  THEN 3 ELSE 11 END) AS acvMoney_ResFlag " & vbCrLf
        strSQL += "        , 0 AS acvAdjustMoney , acvMemo " & vbCrLf
        strSQL += "      ,VMoney,acvMoney as V1Money,NULL as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf
        strSQL += "FROM (" & vbCrLf
        strSQL += "SELECT   ISNULL(V1.acvPlanCode,V.acvPlanCode) AS acvPlanCode,ISNULL(V1.acvOutlayYear,V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
        strSQL += " ,ISNULL(V1.acvOutlayCode,V.acvOutlayCode) AS acvOutlayCode,ISNULL(V1.acvBgtSourceCode,V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        strSQL += " ,ISNULL(V1.acvAccKind,V.acvAccKind) AS acvAccKind,ISNULL(V1.acvBizCode,V.acvBizCode) AS acvBizCode" & vbCrLf
        strSQL += " ,ISNULL(V1.acvPrePayFlag,V.acvPrePayFlag) AS acvPrePayFlag " & vbCrLf
        ' Attributes prefer the ActVisa1 value and fall back to the parent ActVisa row. That
        ' parent is reached by the LEFT OUTER JOIN below, so an ActVisa1 row without a parent is
        ' still measured.
        strSQL += " ,ISNULL(V1.acmNoPrv,V.acmNo) AS acmNoPrv " & vbCrLf
        strSQL += " ,V1.acmYear,V1.acmNo, V1.acvNo, V1.acvMoney " & vbCrLf
        strSQL += ", v1.acmNo1, v1.acvNo1 " & vbCrLf
        strSQL += " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActVisa2 V2 " & vbCrLf
        strSQL += "  WHERE V2.acmYear=V1.acmYear And V2.acmNo=V1.acmNo And V2.acvNo=V1.acvNo" & vbCrLf
        ' ActVisa2 and payment children are matched on all five ActVisa1 key columns. Payments
        ' must also carry zero ActVisa2 keys, which leaves those under an ActVisa2 row to branch
        ' 4.
        strSQL += "  And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1" & vbCrLf
        strSQL += "  ) AS acvMoney_Out_v2" & vbCrLf
        strSQL += " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV " & vbCrLf
        strSQL += "  WHERE PV.acmYear=V1.acmYear And PV.acmNo=V1.acmNo And PV.acvNo=V1.acvNo" & vbCrLf
        strSQL += "  AND PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1" & vbCrLf
        strSQL += "  AND PV.acmNo2=0 And PV.acvNo2=0" & vbCrLf
        strSQL += "  ) AS acvMoney_Out_P " & vbCrLf
        strSQL += "   , IsNull(V1.acvMemo, V.acvMemo) as acvMemo " & vbCrLf
        strSQL += "      ,V.acvMoney as VMoney  " & vbCrLf
        strSQL += "FROM actVisa1 V1 " & vbCrLf
        strSQL += "     LEFT OUTER JOIN actVisa V ON V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo" & vbCrLf
        If acmYear > 0 Then strSQL += " WHERE V1.acmYear=@acmYear "
        ' Same rule as branch 2: keep rows that have at least one child total and a nonzero
        ' remainder.
        strSQL += ") E WHERE E.acvMoney<>(ISNULL(E.acvMoney_Out_V2,0)+ISNULL(E.acvMoney_Out_P,0)) AND (E.acvMoney_Out_V2 IS NOT NULL OR E.acvMoney_Out_P IS NOT NULL)" & vbCrLf
        If parAcmWordNum <> Nothing Then
            strSQL += " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If
        If parOulCode <> Nothing Then
            strSQL += " And acvOutlayCode Like @parOulCode  "
        End If

        ' Branch 4 measures each ActVisa2 row against the ActPayVisa rows that name it. The kind
        ' is 3, and ResFlag is always 11 because payments are the only consumer measured here.
        strSQL += "UNION ALL" & vbCrLf
        strSQL += " Select " & vbCrLf
        strSQL += "       acmYear, acmNo, acvNo " & vbCrLf
        strSQL += "       , acmNoPrv  " & vbCrLf
        strSQL += "       , acmNo1, acvNo1, acmNo2, acvNo2 " & vbCrLf
        strSQL += "       , NULL AS acpPayYear, Null As acpPayNo, Null AS acvSubNo " & vbCrLf
        strSQL += "       , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1 " & vbCrLf
        strSQL += "       , acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag" & vbCrLf
        ' Example: an ActVisa2 amount of 400, with payments totalling 150 and adjustments of -10,
        ' gives acvMoney_Out 140 and a reported remainder of 260.
        strSQL += "       , acvMoney-IsNull(acvMoney_Out,0) AS acvMoney, 3 AS acvMoney_Kind,11 AS acvMoney_ResFlag" & vbCrLf
        strSQL += "        , 0 AS acvAdjustMoney ,acvMemo " & vbCrLf
        strSQL += "      ,VMoney,V1Money,acvMoney as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf
        strSQL += "FROM (" & vbCrLf
        strSQL += "SELECT ISNULL(ISNULL(V2.acvPlanCode,V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode,ISNULL(ISNULL(V2.acvOutlayYear,V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
        strSQL += " ,ISNULL(ISNULL(V2.acvOutlayCode,V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode,ISNULL(ISNULL(V2.acvBgtSourceCode,V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        strSQL += " ,ISNULL(ISNULL(V2.acvAccKind,V1.acvAccKind),V.acvAccKind) AS acvAccKind,ISNULL(ISNULL(V2.acvBizCode,V1.acvBizCode),V.acvBizCode) AS acvBizCode" & vbCrLf
        strSQL += "       ,ISNULL(ISNULL(V2.acmNoPrv,V1.acmNoPrv),V.acmNo) AS acmNoPrv  " & vbCrLf
        strSQL += " ,V2.acmYear,V2.acmNo,V2.acvNo,V2.acvMoney" & vbCrLf
        strSQL += " ,V2.acmNo1,V2.acvNo1, V2.acmNo2,V2.acvNo2 " & vbCrLf
        ' acvPrePayFlag here is ActVisa2's own value, with no fallback to higher levels.
        strSQL += "  , V2.acvPrePayFlag "
        strSQL += " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa PV " & vbCrLf
        strSQL += "  WHERE  PV.acmYear=V2.acmYear And PV.acmNo=V2.acmNo And PV.acvNo=V2.acvNo" & vbCrLf
        strSQL += "  AND PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1" & vbCrLf
        strSQL += "  AND PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2" & vbCrLf
        strSQL += "  ) AS acvMoney_Out" & vbCrLf
        strSQL += " , IsNull(IsNull(V2.acvMemo, V1.acvMemo), V.acvMemo) as acvMemo " & vbCrLf
        strSQL += "      ,V.acvMoney as VMoney,V1.acvMoney as V1Money " & vbCrLf
        strSQL += "FROM actVisa2 V2 " & vbCrLf
        ' Both parents are optional. V1 columns are NULL when no ActVisa1 row has the matching
        ' keys, and the attributes then fall back to ActVisa.
        strSQL += "     LEFT OUTER JOIN actVisa1 V1 ON V2.acmYear=V1.acmYear And V2.acmNo=V1.acmNo And V2.acvNo=V1.acvNo And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1" & vbCrLf
        strSQL += "     LEFT OUTER JOIN actVisa V ON V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo" & vbCrLf
        If acmYear > 0 Then strSQL += " WHERE V2.acmYear=@acmYear "
        ' There is a single consumer total here, so a row is kept only when payments exist and
        ' their total differs from the amount.
        strSQL += ") E WHERE E.acvMoney<>ISNULL(E.acvMoney_Out,0) AND (E.acvMoney_Out IS NOT NULL) " & vbCrLf
        If parAcmWordNum <> Nothing Then
            strSQL += " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If
        If parOulCode <> Nothing Then
            strSQL += " And acvOutlayCode Like @parOulCode  "
        End If

        ' Branch 5 measures each ActPayVisa row against its ActPayVisa1 rows, with kind 11 and a
        ' fixed ResFlag of 12.
        strSQL += "UNION ALL" & vbCrLf
        strSQL += " Select " & vbCrLf
        strSQL += "       acmYear, acmNo, acvNo " & vbCrLf
        strSQL += "       , acmNoPrv " & vbCrLf
        strSQL += "       , acmNo1, acvNo1  " & vbCrLf
        strSQL += "       , acmNo2, acvNo2  " & vbCrLf
        strSQL += "       , acpPayYear, acpPayNo, acvSubNo " & vbCrLf
        strSQL += "       , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1 " & vbCrLf
        strSQL += "       , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag " & vbCrLf
        strSQL += "       , acvMoney-IsNull(acvMoney_Out,0) AS acvMoney  " & vbCrLf
        strSQL += "       , 11 AS acvMoney_Kind, 12 AS acvMoney_ResFlag " & vbCrLf
        strSQL += "        , 0 AS acvAdjustMoney,acvMemo " & vbCrLf
        strSQL += "      ,VMoney,V1Money,V2Money,acvMoney as PVMoney,NULL as PV1Money " & vbCrLf
        strSQL += "FROM (" & vbCrLf
        strSQL += "SELECT ISNULL(ISNULL(ISNULL(PV.acvPlanCode,V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode" & vbCrLf
        strSQL += " ,ISNULL(ISNULL(ISNULL(PV.acvOutlayYear,V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear" & vbCrLf
        strSQL += " ,ISNULL(ISNULL(ISNULL(PV.acvOutlayCode,V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        strSQL += " ,ISNULL(ISNULL(ISNULL(PV.acvBgtSourceCode,V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        strSQL += " ,ISNULL(ISNULL(ISNULL(PV.acvAccKind,V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind" & vbCrLf
        strSQL += " ,ISNULL(ISNULL(ISNULL(PV.acvBizCode,V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode" & vbCrLf
        strSQL += " ,ISNULL(ISNULL(ISNULL(PV.acvPrePayFlag,V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag" & vbCrLf
        ' acmNoPrv and the attributes fall back in the order PV, V2, V1, then V: branch 1's order
        ' without the ActPayVisa1 level.
        strSQL += "      ,ISNULL(ISNULL(ISNULL(PV.acmNoPrv, V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv " & vbCrLf
        strSQL += " ,PV.acmYear, PV.acmNo, PV.acvNo, PV.acpPayYear, PV.acvMoney " & vbCrLf
        strSQL += " ,PV.acmNo1,PV.acvNo1 ,PV.acmNo2,PV.acvNo2  " & vbCrLf
        strSQL += " ,PV.acpPayNo, PV.acvSubNo " & vbCrLf
        ' Children must match all seven visa key columns plus the payment year, number and
        ' sub-number. With no children the total is NULL and the row is dropped below.
        strSQL += " ,(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM ActPayVisa1 PV1 " & vbCrLf
        strSQL += "  WHERE  PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo" & vbCrLf
        strSQL += "  AND PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1" & vbCrLf
        strSQL += "  AND PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2" & vbCrLf
        strSQL += "  AND PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo" & vbCrLf
        strSQL += "  ) AS acvMoney_Out" & vbCrLf
        strSQL += " ,ISNULL(ISNULL(ISNULL(PV.acvMemo,V2.acvMemo),V1.acvMemo),V.acvMemo) AS acvMemo " & vbCrLf
        strSQL += " ,V.acvMoney as VMoney,V1.acvMoney as V1Money,V2.acvMoney as V2Money  " & vbCrLf
        strSQL += "FROM actPayVisa PV " & vbCrLf
        ' Each visa level is joined to PV separately by the keys PV stores, so a missing ActVisa2
        ' or ActVisa1 only leaves that level's columns NULL.
        strSQL += "     LEFT OUTER JOIN actVisa2 V2 ON PV.acmYear=V2.acmYear And PV.acmNo=V2.acmNo And PV.acvNo=V2.acvNo And PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1 And PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2" & vbCrLf
        strSQL += "     LEFT OUTER JOIN actVisa1 V1 ON PV.acmYear=V1.acmYear And PV.acmNo=V1.acmNo And PV.acvNo=V1.acvNo And PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1" & vbCrLf
        strSQL += "     LEFT OUTER JOIN actVisa V ON PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo" & vbCrLf
        ' The year filter here tests the payment row's own acmYear.
        If acmYear > 0 Then strSQL += " WHERE PV.acmYear=@acmYear "
        ' Same single-total rule as branch 4.
        strSQL += ") E WHERE E.acvMoney<>ISNULL(E.acvMoney_Out,0) AND (E.acvMoney_Out IS NOT NULL) " & vbCrLf
        If parAcmWordNum <> Nothing Then
            strSQL += " And  acmNo in ( Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If
        If parOulCode <> Nothing Then
            strSQL += " And acvOutlayCode Like @parOulCode  "
        End If


        ' Only the text is returned; no command or parameters are created here. The statement has
        ' no ORDER BY, so row order is left to SQL Server unless the caller orders the result.
        Return strSQL
    End Function


End Class
