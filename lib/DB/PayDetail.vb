''' <summary>
''' The pay-detail row set (EV/DS in the reports), built on the project's own
''' ReportClass.GetPayDetailSQL (src/ReportClass.PayDetailSql.vb): the same five UNION ALL parts and the
''' same result columns. Part 1 lists every voucher chain at its deepest stage; parts 2 to 5 list
''' what is left at the ActVisa, ActVisa1, ActVisa2 and ActPayVisa stages after later stages drew
''' on them. acvMoney_Kind is 1, 2, 3 for the visa stages and 11, 12 for ActPayVisa and
''' ActPayVisa1. Added columns: acpMarkDateP and acpMarkDateP1 (the pay records' dates),
''' acvRePayNo and acvExchNo (from the pay line), acmMemo and acmPayName (document and payee).
''' Parameters the text can use: @acmYear when acmYear &gt; 0, @EDate and @SDate
''' ("yyyy/MM/dd" text) when asked for, plus those of the caller's extra conditions.
''' </summary>
Friend Module PayDetail

    ''' <summary>The ROC pay date of a pay record as "yyyy/MM/dd" text, the form the reports compare.</summary>
    Private Function PayDate(ByVal p As String) As String
        ' Adding 1911 turns the ROC year into the Western year, and RIGHT('0'+...,2) pads month
        ' and day to two digits, so the text has a fixed width and sorts like a date when compared
        ' with @EDate or @SDate; for example, year 112, month 3, day 5 gives "2023/03/05".
        Return "(LTRIM(" & p & ".acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(" & p & ".acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(" & p & ".acpPayDay),2))"
    End Function

    ''' <summary>
    ''' parts: which of the five UNION parts to include (Nothing: all). eDate: pay lines count only
    ''' when paid on or before @EDate; later ones are treated as not yet paid, so their amount
    ''' stays in the remainder of the stage they draw on. sDate: paid rows (kind 11, 12) paid
    ''' before @SDate are left out. kindList: see KindFilter. conds: further conditions of the
    ''' outer WHERE, over DS (the row set), M, M1 (actMain, actMain1), P, P1 (actPay, actPay1).
    ''' </summary>
    Friend Function Sql(ByVal acmYear As Integer, ByVal eDate As Boolean, ByVal sDate As Boolean, ByVal parts() As Boolean, _
                        ByVal kindList As String, ByVal conds As String) As String
        ' A missing or short array would make parts(4) fail below, so it means all five parts;
        ' entries past the fifth are ignored.
        If parts Is Nothing OrElse parts.Length < 5 Then parts = New Boolean() {True, True, True, True, True}
        ' When acmYear is 0 or less, no piece of text mentions @acmYear, so the caller need not
        ' supply it.
        Dim y As Boolean = acmYear > 0
        ' Each entry is one SELECT. UNION ALL matches columns by position, so every part lists the
        ' same columns in the same order, from acmYear through PV1Money.
        Dim u As New List(Of String)

        ' Part 1 joins V to V1 to V2 and full-outer-joins that chain to the pay lines. This way
        ' pay lines without a matching visa row still appear, and their keys come from PV through
        ' ISNULL.
        If parts(0) Then
            ' Money, kind and adjustment come from the deepest stage present, tested as PV1, PV,
            ' V2, V1, V; a chain with V and V1 only gives kind 2 with V1's amount. V2 and PV join
            ' on ISNULL(...,0), so they also match rows that hang straight on V when no V1 exists.
            ' The acpPayYear1 subquery must find at most one actPay1 row.
            u.Add("SELECT ISNULL(V.acmYear,PV.acmYear) AS acmYear, ISNULL(V.acmNo,PV.acmNo) AS acmNo, ISNULL(V.acvNo,PV.acvNo) AS acvNo" & vbCrLf & _
                " , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acmNoPrv,PV.acmNoPrv),V2.acmNoPrv),V1.acmNoPrv),ISNULL(V.acmNo,PV.acmNo)) AS acmNoPrv" & vbCrLf & _
                " , ISNULL(V1.acmNo1,0) AS acmNo1, ISNULL(V1.acvNo1,0) AS acvNo1, ISNULL(V2.acmNo2,0) AS acmNo2, ISNULL(V2.acvNo2,0) AS acvNo2" & vbCrLf & _
                " , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo" & vbCrLf & _
                " , (CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN (SELECT acpPayYear1 FROM actPay1 PD1 WHERE PD1.acpPayYear=PV1.acpPayYear AND PD1.acmYear=PV1.acmYear" & _
                " AND PD1.acmNo=PV1.acmNo AND PD1.acpPayNo=PV1.acpPayNo AND PD1.acpPayNo1=PV1.acpPayNo1) END) AS acpPayYear1" & vbCrLf & _
                " , PV1.acpPayNo1, PV1.acvSubNo1" & vbCrLf & _
                Deepest("acvPlanCode") & Deepest("acvOutlayYear") & Deepest("acvOutlayCode") & Deepest("acvBgtSourceCode") & _
                Deepest("acvAccKind") & Deepest("acvBizCode") & Deepest("acvPrePayFlag") & _
                " , ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvMoney WHEN PV.acvSubNo IS NOT NULL THEN PV.acvMoney" & _
                " WHEN V2.acvNo2 IS NOT NULL THEN V2.acvMoney WHEN V1.acvNo1 IS NOT NULL THEN V1.acvMoney ELSE V.acvMoney END),0) AS acvMoney" & vbCrLf & _
                " , (CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN 12 WHEN PV.acvSubNo IS NOT NULL THEN 11" & _
                " WHEN V2.acvNo2 IS NOT NULL THEN 3 WHEN V1.acvNo1 IS NOT NULL THEN 2 ELSE 1 END) AS acvMoney_Kind" & vbCrLf & _
                " , 1 AS acvMoney_ResFlag" & vbCrLf & _
                " , ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvAdjustMoney WHEN PV.acvSubNo IS NOT NULL THEN PV.acvAdjustMoney" & _
                " WHEN V2.acvNo2 IS NOT NULL THEN V2.acvAdjustMoney WHEN V1.acvNo1 IS NOT NULL THEN V1.acvAdjustMoney ELSE 0 END),0) AS acvAdjustMoney" & vbCrLf & _
                " , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),V2.acvMemo),V1.acvMemo),V.acvMemo) AS acvMemo" & vbCrLf & _
                " , V.acvMoney AS VMoney, V1.acvMoney AS V1Money, V2.acvMoney AS V2Money, PV.acvMoney AS PVMoney, PV1.acvMoney AS PV1Money" & vbCrLf & _
                " FROM actVisa V" & vbCrLf & _
                " LEFT OUTER JOIN actVisa1 V1 ON " & If(y, "V1.acmYear=@acmYear AND ", "") & "V1.acmYear=V.acmYear AND V1.acmNo=V.acmNo AND V1.acvNo=V.acvNo" & vbCrLf & _
                " LEFT OUTER JOIN actVisa2 V2 ON " & If(y, "V2.acmYear=@acmYear AND ", "") & "V2.acmYear=V.acmYear AND V2.acmNo=V.acmNo AND V2.acvNo=V.acvNo" & _
                " AND V2.acmNo1=ISNULL(V1.acmNo1,0) AND V2.acvNo1=ISNULL(V1.acvNo1,0)" & vbCrLf & _
                " FULL OUTER JOIN ({PV} PV LEFT OUTER JOIN {PV1} PV1 ON " & If(y, "PV1.acmYear=@acmYear AND ", "") & _
                "PV1.acmYear=PV.acmYear AND PV1.acmNo=PV.acmNo AND PV1.acvNo=PV.acvNo" & _
                " AND PV1.acpPayYear=PV.acpPayYear AND PV1.acpPayNo=PV.acpPayNo AND PV1.acvSubNo=PV.acvSubNo" & _
                " AND PV1.acmNo1=PV.acmNo1 AND PV1.acvNo1=PV.acvNo1 AND PV1.acmNo2=PV.acmNo2 AND PV1.acvNo2=PV.acvNo2)" & vbCrLf & _
                " ON PV.acmYear=V.acmYear AND PV.acmNo=V.acmNo AND PV.acvNo=V.acvNo" & _
                " AND PV.acmNo1=ISNULL(V1.acmNo1,0) AND PV.acvNo1=ISNULL(V1.acvNo1,0) AND PV.acmNo2=ISNULL(V2.acmNo2,0) AND PV.acvNo2=ISNULL(V2.acvNo2,0)" & vbCrLf & _
                If(y, " WHERE ISNULL(V.acmYear,PV.acmYear)=@acmYear", "") & vbCrLf)
        End If

        ' Remainders: a stage amount minus what the later stages drew from it, listed only when
        ' something drew on it and did not use all of it.
        Dim drawn As String = "(SELECT SUM(acvMoney)+ISNULL(SUM(acvAdjustMoney),0) FROM "
        ' Part 2 is the actVisa remainder. SUM over no rows is NULL, so a NULL Out_ value means
        ' nothing drew on that stage. A row is listed only when something drew on it and the total
        ' differs; for example, V 1000 with V1 lines of 300 and 200 leaves 500, with ResFlag 2.
        If parts(1) Then
            ' Out_V2 and Out_P count only lines whose intermediate keys are 0, that is, those
            ' hanging straight on V; lines under a V1 are left to part 3. ResFlag names the first
            ' drawing stage found, in the order V1, V2, pay (11).
            u.Add("SELECT acmYear, acmNo, acvNo, acmNo AS acmNoPrv, NULL AS acmNo1, NULL AS acvNo1, NULL AS acmNo2, NULL AS acvNo2" & _
                " , NULL AS acpPayYear, NULL AS acpPayNo, NULL AS acvSubNo, NULL AS acpPayYear1, NULL AS acpPayNo1, NULL AS acvSubNo1" & vbCrLf & _
                " , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag" & vbCrLf & _
                " , acvMoney-(ISNULL(E.Out_V1,0)+ISNULL(E.Out_V2,0)+ISNULL(E.Out_P,0)) AS acvMoney, 1 AS acvMoney_Kind" & vbCrLf & _
                " , (CASE WHEN Out_V1 IS NOT NULL THEN 2 WHEN Out_V2 IS NOT NULL THEN 3 ELSE 11 END) AS acvMoney_ResFlag" & vbCrLf & _
                " , 0 AS acvAdjustMoney, acvMemo, acvMoney AS VMoney, NULL AS V1Money, NULL AS V2Money, NULL AS PVMoney, NULL AS PV1Money" & vbCrLf & _
                " FROM (SELECT V.acmYear, V.acmNo, V.acvNo, V.acvPlanCode, V.acvOutlayYear, V.acvOutlayCode, V.acvBgtSourceCode, V.acvAccKind" & _
                ", V.acvBizCode, V.acvPrePayFlag, V.acvMoney, V.acvMemo" & vbCrLf & _
                " , " & drawn & "actVisa1 V1 WHERE V1.acmYear=V.acmYear AND V1.acmNo=V.acmNo AND V1.acvNo=V.acvNo) AS Out_V1" & vbCrLf & _
                " , " & drawn & "actVisa2 V2 WHERE V2.acmYear=V.acmYear AND V2.acmNo=V.acmNo AND V2.acvNo=V.acvNo AND V2.acmNo1=0 AND V2.acvNo1=0) AS Out_V2" & vbCrLf & _
                " , " & drawn & "{PV} PV WHERE PV.acmYear=V.acmYear AND PV.acmNo=V.acmNo AND PV.acvNo=V.acvNo" & _
                " AND PV.acmNo1=0 AND PV.acvNo1=0 AND PV.acmNo2=0 AND PV.acvNo2=0) AS Out_P" & vbCrLf & _
                " FROM actVisa V" & If(y, " WHERE V.acmYear=@acmYear", "") & ") E" & vbCrLf & _
                " WHERE E.acvMoney<>(ISNULL(E.Out_V1,0)+ISNULL(E.Out_V2,0)+ISNULL(E.Out_P,0)) AND (E.Out_V1 IS NOT NULL OR E.Out_V2 IS NOT NULL OR E.Out_P IS NOT NULL)" & vbCrLf)
        End If
        ' Part 3 is the actVisa1 remainder after the V2 lines on the same V1 row and the pay lines
        ' bound to it with acmNo2 and acvNo2 at 0.
        If parts(2) Then
            ' V is left-joined, so the classification columns and the memo fall back to V only
            ' where V1 has no value, and VMoney is NULL when no parent V row exists.
            u.Add("SELECT acmYear, acmNo, acvNo, acmNoPrv, acmNo1, acvNo1, NULL AS acmNo2, NULL AS acvNo2" & _
                " , NULL AS acpPayYear, NULL AS acpPayNo, NULL AS acvSubNo, NULL AS acpPayYear1, NULL AS acpPayNo1, NULL AS acvSubNo1" & vbCrLf & _
                " , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag" & vbCrLf & _
                " , acvMoney-(ISNULL(E.Out_V2,0)+ISNULL(E.Out_P,0)) AS acvMoney, 2 AS acvMoney_Kind" & vbCrLf & _
                " , (CASE WHEN Out_V2 IS NOT NULL THEN 3 ELSE 11 END) AS acvMoney_ResFlag" & vbCrLf & _
                " , 0 AS acvAdjustMoney, acvMemo, VMoney, acvMoney AS V1Money, NULL AS V2Money, NULL AS PVMoney, NULL AS PV1Money" & vbCrLf & _
                " FROM (SELECT ISNULL(V1.acvPlanCode,V.acvPlanCode) AS acvPlanCode, ISNULL(V1.acvOutlayYear,V.acvOutlayYear) AS acvOutlayYear" & _
                ", ISNULL(V1.acvOutlayCode,V.acvOutlayCode) AS acvOutlayCode, ISNULL(V1.acvBgtSourceCode,V.acvBgtSourceCode) AS acvBgtSourceCode" & _
                ", ISNULL(V1.acvAccKind,V.acvAccKind) AS acvAccKind, ISNULL(V1.acvBizCode,V.acvBizCode) AS acvBizCode" & _
                ", ISNULL(V1.acvPrePayFlag,V.acvPrePayFlag) AS acvPrePayFlag, ISNULL(V1.acmNoPrv,V.acmNo) AS acmNoPrv" & vbCrLf & _
                " , V1.acmYear, V1.acmNo, V1.acvNo, V1.acvMoney, V1.acmNo1, V1.acvNo1" & vbCrLf & _
                " , " & drawn & "actVisa2 V2 WHERE V2.acmYear=V1.acmYear AND V2.acmNo=V1.acmNo AND V2.acvNo=V1.acvNo AND V2.acmNo1=V1.acmNo1 AND V2.acvNo1=V1.acvNo1) AS Out_V2" & vbCrLf & _
                " , " & drawn & "{PV} PV WHERE PV.acmYear=V1.acmYear AND PV.acmNo=V1.acmNo AND PV.acvNo=V1.acvNo" & _
                " AND PV.acmNo1=V1.acmNo1 AND PV.acvNo1=V1.acvNo1 AND PV.acmNo2=0 AND PV.acvNo2=0) AS Out_P" & vbCrLf & _
                " , ISNULL(V1.acvMemo,V.acvMemo) AS acvMemo, V.acvMoney AS VMoney" & vbCrLf & _
                " FROM actVisa1 V1 LEFT OUTER JOIN actVisa V ON V1.acmYear=V.acmYear AND V1.acmNo=V.acmNo AND V1.acvNo=V.acvNo" & _
                If(y, " WHERE V1.acmYear=@acmYear", "") & ") E" & vbCrLf & _
                " WHERE E.acvMoney<>(ISNULL(E.Out_V2,0)+ISNULL(E.Out_P,0)) AND (E.Out_V2 IS NOT NULL OR E.Out_P IS NOT NULL)" & vbCrLf)
        End If
        ' Part 4 is the actVisa2 remainder after the pay lines bound to its full key; only pay
        ' lines can draw on it, so ResFlag is always 11.
        If parts(3) Then
            ' acvPrePayFlag comes from V2 alone, while the other classification columns fall back
            ' through V1 and V.
            u.Add("SELECT acmYear, acmNo, acvNo, acmNoPrv, acmNo1, acvNo1, acmNo2, acvNo2" & _
                " , NULL AS acpPayYear, NULL AS acpPayNo, NULL AS acvSubNo, NULL AS acpPayYear1, NULL AS acpPayNo1, NULL AS acvSubNo1" & vbCrLf & _
                " , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag" & vbCrLf & _
                " , acvMoney-ISNULL(Out_P,0) AS acvMoney, 3 AS acvMoney_Kind, 11 AS acvMoney_ResFlag" & vbCrLf & _
                " , 0 AS acvAdjustMoney, acvMemo, VMoney, V1Money, acvMoney AS V2Money, NULL AS PVMoney, NULL AS PV1Money" & vbCrLf & _
                " FROM (SELECT " & Chain("acvPlanCode", "V2", "V1", "V") & ", " & Chain("acvOutlayYear", "V2", "V1", "V") & _
                ", " & Chain("acvOutlayCode", "V2", "V1", "V") & ", " & Chain("acvBgtSourceCode", "V2", "V1", "V") & _
                ", " & Chain("acvAccKind", "V2", "V1", "V") & ", " & Chain("acvBizCode", "V2", "V1", "V") & _
                ", ISNULL(ISNULL(V2.acmNoPrv,V1.acmNoPrv),V.acmNo) AS acmNoPrv" & vbCrLf & _
                " , V2.acmYear, V2.acmNo, V2.acvNo, V2.acvMoney, V2.acmNo1, V2.acvNo1, V2.acmNo2, V2.acvNo2, V2.acvPrePayFlag" & vbCrLf & _
                " , " & drawn & "{PV} PV WHERE PV.acmYear=V2.acmYear AND PV.acmNo=V2.acmNo AND PV.acvNo=V2.acvNo" & _
                " AND PV.acmNo1=V2.acmNo1 AND PV.acvNo1=V2.acvNo1 AND PV.acmNo2=V2.acmNo2 AND PV.acvNo2=V2.acvNo2) AS Out_P" & vbCrLf & _
                " , " & Chain("acvMemo", "V2", "V1", "V") & ", V.acvMoney AS VMoney, V1.acvMoney AS V1Money" & vbCrLf & _
                " FROM actVisa2 V2" & _
                " LEFT OUTER JOIN actVisa1 V1 ON V2.acmYear=V1.acmYear AND V2.acmNo=V1.acmNo AND V2.acvNo=V1.acvNo AND V2.acmNo1=V1.acmNo1 AND V2.acvNo1=V1.acvNo1" & _
                " LEFT OUTER JOIN actVisa V ON V2.acmYear=V.acmYear AND V2.acmNo=V.acmNo AND V2.acvNo=V.acvNo" & _
                If(y, " WHERE V2.acmYear=@acmYear", "") & ") E" & vbCrLf & _
                " WHERE E.acvMoney<>ISNULL(E.Out_P,0) AND E.Out_P IS NOT NULL" & vbCrLf)
        End If
        ' Part 5 is the ActPayVisa remainder after the ActPayVisa1 lines on the same pay line,
        ' matched on the visa keys plus acpPayYear, acpPayNo and acvSubNo; it is listed with kind
        ' 11 and ResFlag 12.
        If parts(4) Then
            u.Add("SELECT acmYear, acmNo, acvNo, acmNoPrv, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo" & _
                " , NULL AS acpPayYear1, NULL AS acpPayNo1, NULL AS acvSubNo1" & vbCrLf & _
                " , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag" & vbCrLf & _
                " , acvMoney-ISNULL(Out_P1,0) AS acvMoney, 11 AS acvMoney_Kind, 12 AS acvMoney_ResFlag" & vbCrLf & _
                " , 0 AS acvAdjustMoney, acvMemo, VMoney, V1Money, V2Money, acvMoney AS PVMoney, NULL AS PV1Money" & vbCrLf & _
                " FROM (SELECT " & Chain("acvPlanCode", "PV", "V2", "V1", "V") & ", " & Chain("acvOutlayYear", "PV", "V2", "V1", "V") & _
                ", " & Chain("acvOutlayCode", "PV", "V2", "V1", "V") & ", " & Chain("acvBgtSourceCode", "PV", "V2", "V1", "V") & _
                ", " & Chain("acvAccKind", "PV", "V2", "V1", "V") & ", " & Chain("acvBizCode", "PV", "V2", "V1", "V") & _
                ", " & Chain("acvPrePayFlag", "PV", "V2", "V1", "V") & ", ISNULL(ISNULL(ISNULL(PV.acmNoPrv,V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv" & vbCrLf & _
                " , PV.acmYear, PV.acmNo, PV.acvNo, PV.acpPayYear, PV.acvMoney, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2, PV.acpPayNo, PV.acvSubNo" & vbCrLf & _
                " , " & drawn & "{PV1} PV1 WHERE PV1.acmYear=PV.acmYear AND PV1.acmNo=PV.acmNo AND PV1.acvNo=PV.acvNo" & _
                " AND PV1.acmNo1=PV.acmNo1 AND PV1.acvNo1=PV.acvNo1 AND PV1.acmNo2=PV.acmNo2 AND PV1.acvNo2=PV.acvNo2" & _
                " AND PV1.acpPayYear=PV.acpPayYear AND PV1.acpPayNo=PV.acpPayNo AND PV1.acvSubNo=PV.acvSubNo) AS Out_P1" & vbCrLf & _
                " , " & Chain("acvMemo", "PV", "V2", "V1", "V") & ", V.acvMoney AS VMoney, V1.acvMoney AS V1Money, V2.acvMoney AS V2Money" & vbCrLf & _
                " FROM {PV} PV" & _
                " LEFT OUTER JOIN actVisa2 V2 ON PV.acmYear=V2.acmYear AND PV.acmNo=V2.acmNo AND PV.acvNo=V2.acvNo AND PV.acmNo1=V2.acmNo1" & _
                " AND PV.acvNo1=V2.acvNo1 AND PV.acmNo2=V2.acmNo2 AND PV.acvNo2=V2.acvNo2" & _
                " LEFT OUTER JOIN actVisa1 V1 ON PV.acmYear=V1.acmYear AND PV.acmNo=V1.acmNo AND PV.acvNo=V1.acvNo AND PV.acmNo1=V1.acmNo1 AND PV.acvNo1=V1.acvNo1" & _
                " LEFT OUTER JOIN actVisa V ON PV.acmYear=V.acmYear AND PV.acmNo=V.acmNo AND PV.acvNo=V.acvNo" & _
                If(y, " WHERE PV.acmYear=@acmYear", "") & ") E" & vbCrLf & _
                " WHERE E.acvMoney<>ISNULL(E.Out_P1,0) AND E.Out_P1 IS NOT NULL" & vbCrLf)
        End If
        ' With no part, the text would be an empty FROM ( ) DS and so invalid SQL; the error is
        ' raised here instead.
        If u.Count = 0 Then Throw New ArgumentException("No part of the pay detail was asked for.")

        ' With a closing date, a pay line counts only when its pay record is dated on or before it.
        Dim pv As String = "actPayVisa", pv1 As String = "actPayVisa1"
        ' The filter applies to every {PV} and {PV1} in all parts. For example, when V is 1000 and
        ' its only pay line of 400 is dated after @EDate, part 1 shows 1000 as kind 1 and part 2
        ' lists nothing.
        If eDate Then
            ' The inner JOIN also drops pay lines that have no pay record, because there is no
            ' date to test them by.
            pv = "(SELECT PV.* FROM actPayVisa PV JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=ISNULL(PV.acmNoPrv,PV.acmNo)" & _
                 " AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo WHERE " & PayDate("P") & "<=@EDate)"
            ' Lines of the second pay level also match on acpPayNo1, so each is dated by its own
            ' actPay1 record.
            pv1 = "(SELECT PV1.* FROM actPayVisa1 PV1 JOIN actPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=ISNULL(PV1.acmNoPrv,PV1.acmNo)" & _
                  " AND P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo AND P1.acpPayNo1=PV1.acpPayNo1 WHERE " & PayDate("P1") & "<=@EDate)"
        End If
        ' "{PV}" is not contained in "{PV1}", and the inserted text has no braces, so the two
        ' replacements cannot disturb each other. UNION ALL keeps a stage's remainder row beside
        ' the deepest rows that drew on it.
        Dim body As String = String.Join("UNION ALL" & vbCrLf, u.ToArray()).Replace("{PV1}", pv1).Replace("{PV}", pv)

        ' Visa-only rows (parts 2 to 4) have NULL pay keys, so this equality is never true for
        ' them and PX and PX1 stay NULL.
        Dim key As String = "X.acmYear=DS.acmYear AND X.acmNo=DS.acmNo AND X.acvNo=DS.acvNo AND X.acmNo1=DS.acmNo1 AND X.acvNo1=DS.acvNo1" & _
                            " AND X.acmNo2=DS.acmNo2 AND X.acvNo2=DS.acvNo2 AND X.acpPayYear=DS.acpPayYear AND X.acpPayNo=DS.acpPayNo AND X.acvSubNo=DS.acvSubNo"
        ' The document and pay records are found by acmNoPrv when it is set, otherwise by acmNo.
        ' The payee falls back from the pay record to the document. PX1 also needs acpPayNo1 and
        ' acvSubNo1, so only kind 12 rows get acvRePayNo. WHERE 1=1 lets every later condition
        ' start with " AND".
        Dim s As String = "SELECT DS.*, P.acpMarkDate AS acpMarkDateP, P1.acpMarkDate AS acpMarkDateP1, PX1.acvRePayNo" & _
            ", ISNULL(PX1.acvExchNo, PX.acvExchNo) AS acvExchNo, M.acmMemo, ISNULL(P.acpPayName, M.acmPayName) AS acmPayName" & vbCrLf & _
            " FROM (" & vbCrLf & body & ") DS" & vbCrLf & _
            " LEFT JOIN actMain M ON M.acmYear=DS.acmYear AND M.acmNo=ISNULL(DS.acmNoPrv,DS.acmNo)" & vbCrLf & _
            " LEFT JOIN actMain1 M1 ON M1.acmYear=DS.acmYear AND M1.acmNo=ISNULL(DS.acmNoPrv,DS.acmNo) AND M1.acmNo1=DS.acmNo1" & vbCrLf & _
            " LEFT JOIN actPay P ON P.acmYear=DS.acmYear AND P.acmNo=ISNULL(DS.acmNoPrv,DS.acmNo) AND P.acpPayYear=DS.acpPayYear AND P.acpPayNo=DS.acpPayNo" & vbCrLf & _
            " LEFT JOIN actPay1 P1 ON P1.acmYear=DS.acmYear AND P1.acmNo=ISNULL(DS.acmNoPrv,DS.acmNo) AND P1.acpPayYear=DS.acpPayYear" & _
            " AND P1.acpPayNo=DS.acpPayNo AND P1.acpPayNo1=DS.acpPayNo1" & vbCrLf & _
            " LEFT JOIN actPayVisa PX ON " & key.Replace("X.", "PX.") & vbCrLf & _
            " LEFT JOIN actPayVisa1 PX1 ON " & key.Replace("X.", "PX1.") & " AND PX1.acpPayNo1=DS.acpPayNo1 AND PX1.acvSubNo1=DS.acvSubNo1" & vbCrLf & _
            " WHERE 1=1"
        ' Visa kinds (below 11) are always kept. Kind 12 is dated by its actPay1 record and kind
        ' 11 by its actPay record.
        If sDate Then
            ' With no pay record the date is NULL, the comparison is unknown, and the row is
            ' dropped. With @SDate "2023/01/01", a record dated ROC 111/12/31 gives "2022/12/31"
            ' and is left out.
            s &= " AND (DS.acvMoney_Kind<11 OR (CASE WHEN DS.acvMoney_Kind>=12 THEN " & PayDate("P1") & " ELSE " & PayDate("P") & " END)>=@SDate)"
        End If
        ' conds is appended as it stands, after the kind filter, so it must be empty or begin with
        ' " AND".
        Return s & KindFilter(kindList) & conds & vbCrLf
    End Function

    ''' <summary>
    ''' kindList: comma-separated stage codes, 1, 2, 3 for ActVisa, ActVisa1, ActVisa2 and 6, 7
    ''' for ActPayVisa, ActPayVisa1, a code times ten standing for the same stage not yet passed
    ''' (ReportClass.GetReport32DT: pass flag "1" gives "1,2,3,6,7", "0" gives "10,20,30,60,70").
    ''' Pay stages are told apart by their pay record's acpPassFlag ('1' passed); visa stages have
    ''' none. Empty: no condition.
    ''' </summary>
    Friend Function KindFilter(ByVal kindList As String) As String
        Dim ors As New List(Of String)
        ' Concatenating "" turns Nothing into "", and that splits into a single empty item.
        For Each item As String In (kindList & "").Split(","c)
            ' Val reads the leading number and gives 0 for text with none, so blank or unreadable
            ' items become stage 0, which no Case takes.
            Dim code As Integer = CInt(Val(item))
            Dim passed As Boolean = code < 10
            ' Integer division maps 60 to 6 and 20 to 2. For visa stages, 10, 20 and 30 select the
            ' same rows as 1, 2 and 3, since those stages have no pass flag.
            Dim stage As Integer = If(passed, code, code \ 10)
            Select Case stage
                Case 1, 2, 3
                    ors.Add("DS.acvMoney_Kind=" & stage)
                Case 6, 7
                    Dim p As String = If(stage = 6, "P", "P1")
                    ' stage + 5 maps 6 to kind 11 (P) and 7 to kind 12 (P1). A missing flag counts
                    ' as '0', so "60" keeps kind 11 rows whose record is unpassed or absent.
                    ors.Add("(DS.acvMoney_Kind=" & (stage + 5) & " AND ISNULL(" & p & ".acpPassFlag,'0')" & If(passed, "=", "<>") & "'1')")
            End Select
        Next
        ' When no item is recognised, the filter is left off and rows of every kind pass.
        If ors.Count = 0 Then Return ""
        Return " AND (" & String.Join(" OR ", ors.ToArray()) & ")"
    End Function

    ''' <summary>The pass-flag filter of ReportClass.GetReport32DT as a stage list: "1" passed, "0" not passed.</summary>
    Friend Function PassKinds(ByVal passFlag As String) As String
        ' Nothing becomes "" and falls to Case Else; any value other than "1" or "0" also gives
        ' the empty list, which means no kind filter.
        Select Case passFlag & ""
            Case "1" : Return "1,2,3,6,7"
            Case "0" : Return "10,20,30,60,70"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Uses part 1's alias order, deepest first, so the column takes the value of the deepest stage
    ''' present.
    ''' </summary>
    Private Function Deepest(ByVal col As String) As String
        ' The leading comma and the trailing line break let successive calls be concatenated
        ' straight into the select list.
        Return " , " & Chain(col, "PV1", "PV", "V2", "V1", "V") & vbCrLf
    End Function

    ''' <summary>ISNULL over the aliases in order: the first stage that has a value; "AS col".</summary>
    Private Function Chain(ByVal col As String, ByVal ParamArray aliases() As String) As String
        ' The last alias is the innermost fallback; at least one alias is needed, or this index is
        ' -1.
        Dim s As String = aliases(aliases.Length - 1) & "." & col
        ' Wrapping backwards makes the first alias outermost: for Chain("x","A","B","C"), s goes
        ' "C.x", then "ISNULL(B.x,C.x)", then "ISNULL(A.x,ISNULL(B.x,C.x))".
        For i As Integer = aliases.Length - 2 To 0 Step -1
            s = "ISNULL(" & aliases(i) & "." & col & "," & s & ")"
        Next
        ' With a single alias no ISNULL is added, which gives "A.x AS x".
        Return s & " AS " & col
    End Function

End Module
