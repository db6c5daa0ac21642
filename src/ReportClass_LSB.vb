' Builds SQL text for a detail-ledger report over payment records, returning strings that still
' hold named @ parameters for the caller to bind. GetReport33BaseSql produces a UNION ALL of
' ActPayVisa rows joined to ActPay and ActPayVisa1 rows joined to ActPay1, kept only when the
' header's acpPassFlag is '1'. Each branch is narrowed by optional filters and both branches
' project one shared column list with temporary and real payment amounts. GetReport33Sql wraps
' that text, or a named table with the same columns, as DS, joins it to actMain, actMain1 and code
' tables for names, and can aggregate with ROLLUP under a HAVING clause that keeps detail rows and
' per-group totals. In the base text only parPassFlag is spliced in as a literal, and
' GetReport33Sql also splices in the grouping expressions and the table name.
Imports System.Data.SqlClient
Imports DB.LSBAct.DAT
Imports DB.LSBAct.BIZ
Imports DB.BasicData.DAT
Imports DB.BasicData.BIZ

Partial Public Class ReportClass

    '-- 明細帳報表
    Public Shared Function GetReport33BaseSql(ByVal parEDate As String, ByVal parAcmYear As Integer, Optional ByVal parBDate As String = Nothing _
                   , Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parOulYear As Integer = 0 _
                   , Optional ByVal parOulCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing _
                   , Optional ByVal parWorkUserName As String = Nothing, Optional ByVal parAcpPayName As String = Nothing, Optional ByVal parBizCode As String = Nothing _
                   , Optional ByVal parAcvAccKind As String = Nothing, Optional ByVal parAcvMemo As String = Nothing, Optional ByVal parAcvBgtSourceCode As String = Nothing _
                   , Optional ByVal parExchNoFlag As String = Nothing, Optional ByVal parAcvExchNo As String = Nothing, Optional ByVal parPassFlag As String = Nothing) As String

        ' Each optional String filter is tested with <> Nothing, which in VB is also false for an
        ' empty string, so Nothing and "" both leave the filter out. An Integer filter is left out
        ' when it is 0 or negative. This first branch fixes the column names and their positional
        ' order, which the second branch must match under UNION ALL.
        Dim sqlTxt As String = " Select " & vbCrLf
        sqlTxt &= "      PV.acmYear, PV.acmNo, PV.acvNo " & vbCrLf
        sqlTxt &= "    , PV.acmNo1,  PV.acvNo1 " & vbCrLf
        sqlTxt &= "    , PV.acmNo2,  PV.acvNo2 " & vbCrLf
        sqlTxt &= "    , PV.acpPayYear,  PV.acpPayNo, PV.acvSubNo " & vbCrLf
        ' Rows from this branch carry 0 in acpPayNo1 and acvSubNo1, so their pay key in the outer
        ' query ends in -0-0.
        sqlTxt &= "    , 0 As acpPayNo1, 0 As acvSubNo1 " & vbCrLf
        ' acmNoPrv falls back to acmNo. ActPay is matched through the same fallback below, and the
        ' outer query joins this column to the actMain record number.
        sqlTxt &= "    , IsNull(PV.acmNoPrv,  PV.acmNo) As acmNoPrv " & vbCrLf
        sqlTxt &= "    , PV.acvPlanCode,  PV.acvOutlayYear  " & vbCrLf
        sqlTxt &= "    , PV.acvOutlayCode " & vbCrLf
        sqlTxt &= "    , PV.acvBgtSourceCode,  PV.acvAccKind " & vbCrLf
        sqlTxt &= "    , PV.acvBizCode " & vbCrLf
        sqlTxt &= "    , PV.acvPrePayFlag, PV.acvMoney " & vbCrLf
        sqlTxt &= "    , PV.acvMemo " & vbCrLf
        ' Adjustment money and exchange numbers are split into PV and PV1 columns, with Null in
        ' the slots this branch does not fill, so the outer query can sum or pick each source
        ' separately.
        sqlTxt &= "    , PV.acvAdjustMoney As acvAdjustMoneyPV, Null As acvAdjustMoneyPV1 " & vbCrLf
        sqlTxt &= "    , PV.acvExchNo As acvExchNoPV, Null As acvExchNoPV1, Null As acvExchNo1PV1 " & vbCrLf
        ' TempPay is non-null only for prepaid lines (flag '1'). It is the line's money minus the
        ' summed money plus adjustment of its matching ActPayVisa1 rows whose ActPay1 header
        ' passes the same pass-flag and date window. Example: acvMoney 1000 with follow-ups of 300
        ' and 200 and no adjustment gives 500; with no follow-up the IsNull makes the sum 0 and
        ' TempPay stays 1000.
        sqlTxt &= "    , (Case When IsNull(PV.acvPrePayFlag,'0') ='1' Then IsNull(PV.acvMoney ,0) End) " & vbCrLf
        sqlTxt &= "      - IsNull( " & vbCrLf
        sqlTxt &= "               (Select Sum(isNull(acvMoney, 0)+ isnull(acvAdjustMoney,0)) " & vbCrLf
        sqlTxt &= "                   From  actPayVisa1 PV1D " & vbCrLf
        sqlTxt &= "                      Join actPay1 P1D On PV1D.acmYear=P1D.acmYear And P1D.acmNo=IsNull(PV1D.acmNoPrv, PV1D.acmNo)" & vbCrLf
        sqlTxt &= "                          And PV1D.acpPayYear= P1D.acpPayYear And PV1D.acpPayNo=P1D.acpPayNo And PV1D.acpPayNo1=P1D.acpPayNo1 " & vbCrLf
        ' Single quotes in parPassFlag are doubled before it is spliced in. With flag "1" the date
        ' window applies to the pass date, falling back to the mark date; otherwise it applies to
        ' a date string built from the pay year, month and day.
        If parPassFlag <> Nothing Then
            sqlTxt &= "                          And IsNull(P1D.acpPassFlag,'0')='" & Replace(parPassFlag, "'", "''") & "'" & vbCrLf
            If If(parPassFlag, "") = "1" Then
                If parBDate <> Nothing Then
                    sqlTxt &= "      AND IsNull(P1D.acpPassDate, P1D.acpMarkDate) >=@parBDate " & vbCrLf
                End If

                If parEDate <> Nothing Then
                    sqlTxt &= "      AND IsNull(P1D.acpPassDate, P1D.acpMarkDate) <=@parEDate " & vbCrLf
                End If
            Else
                If parBDate <> Nothing Then
                    ' The built string is the year plus 1911, then month and day each padded to
                    ' two digits by RIGHT('0'+x,2), so month 3 gives '03' and 12 stays '12';
                    ' acpPayYear1 is preferred over acpPayYear. The comparison is textual, so
                    ' @parBDate and @parEDate must use the same slash-separated, zero-padded
                    ' year/month/day form for the order to hold.
                    sqlTxt &= "      AND (LTRIM(IsNull(P1D.acpPayYear1, P1D.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1D.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1D.acpPayDay),2))>=@parBDate " & vbCrLf
                End If

                If parEDate <> Nothing Then
                    sqlTxt &= "      AND (LTRIM(IsNull(P1D.acpPayYear1, P1D.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1D.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1D.acpPayDay),2))<=@parEDate " & vbCrLf
                End If
            End If
        Else
            If parBDate <> Nothing Then
                sqlTxt &= "      AND (LTRIM(IsNull(P1D.acpPayYear1, P1D.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1D.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1D.acpPayDay),2))>=@parBDate " & vbCrLf
            End If

            If parEDate <> Nothing Then
                sqlTxt &= "      AND (LTRIM(IsNull(P1D.acpPayYear1, P1D.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1D.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1D.acpPayDay),2))<=@parEDate " & vbCrLf
            End If
        End If
        ' The subquery is correlated on the full visa key (year, three levels of main and visa
        ' numbers, pay year, pay number and sub number), so only follow-ups of this exact line are
        ' subtracted.
        sqlTxt &= "                      Where PV1D.acmYear=PV.acmYear and PV1D.acmno=pv.acmno And PV1D.acvno=pv.acvno " & vbCrLf
        sqlTxt &= "                          And PV1D.acmNo1=PV.acmNo1 and PV1D.acvno1=pv.acvNo1 and PV1D.acmNo2=pv.acmno2 and PV1D.acvno2 =pv.acvno2 " & vbCrLf
        sqlTxt &= "                          And PV1D.acpPayYear =PV.acpPayYear and PV1D.acpPayNo=PV.acpPayNo And PV1D.acvsubno=pv.acvsubno " & vbCrLf
        sqlTxt &= "                ),0) " & vbCrLf
        sqlTxt &= "       As TempPay  " & vbCrLf
        ' RealPay is the line's money only when the flag is '0' or null, and prepaid lines leave
        ' it null. An outer SUM therefore counts each line in at most one of the two columns.
        sqlTxt &= "    , (Case When IsNull(PV.acvPrePayFlag,'0') ='0' Then IsNull(PV.acvMoney, 0) End)  As RealPay " & vbCrLf
        ' The date column is always named acpMarkDate, but it carries the pass date when
        ' parPassFlag is "1", so the outer Max(acpMarkDate) follows the date the filter used.
        sqlTxt &= "    , P.acpMemo, " & IIf(If(parPassFlag, "") = "1", "P.acpPassDate", "P.acpMarkDate") & " As acpMarkDate, P.acpPayName " & vbCrLf
        sqlTxt &= " From ActPayVisa PV " & vbCrLf
        sqlTxt &= " Join ActPay P ON "
        ' The year test is placed in the join condition and repeated in the Where clause. It
        ' references @parAcmYear only when the year is positive.
        If parAcmYear > 0 Then
            sqlTxt &= " PV.acmYear=@parAcmYear AND " & vbCrLf
        End If
        ' ActPay is matched through acmNoPrv when it is present, the same fallback as the acmNoPrv
        ' column above.
        sqlTxt &= "      P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
        If If(parPassFlag, "") = "1" Then
            If parBDate <> Nothing Then
                sqlTxt &= "      AND IsNull(P.acpPassDate, P.acpMarkDate) >=@parBDate " & vbCrLf
            End If

            If parEDate <> Nothing Then
                sqlTxt &= "      AND IsNull(P.acpPassDate, P.acpMarkDate) <=@parEDate " & vbCrLf
            End If
        Else
            If parBDate <> Nothing Then
                sqlTxt &= "      AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@parBDate " & vbCrLf
            End If

            If parEDate <> Nothing Then
                sqlTxt &= "      AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@parEDate " & vbCrLf
            End If
        End If

        '-- 只需已確定者
        sqlTxt &= " Where 1=1 And IsNull(P.acpPassFlag,'0')='1' " & vbCrLf


        If parAcmYear > 0 Then
            sqlTxt &= " And PV.acmYear=@parAcmYear  " & vbCrLf
        End If

        ' A null outlay year is compared as 0 here, so such lines never match a positive
        ' @parOulYear.
        If parOulYear > 0 Then
            sqlTxt &= " And  ISNULL(PV.acvOutlayYear,0) = @parOulYear  " & vbCrLf
        End If

        ' Outlay code, plan code and memo filters use LIKE, so the bound value must carry any
        ' wildcards. Biz code, account kind and budget source use equality.
        If parOulCode <> Nothing Then
            sqlTxt &= " And  PV.acvOutlayCode Like @parOulCode  " & vbCrLf
        End If

        If parPlanCode <> Nothing Then
            sqlTxt &= " And PV.acvPlanCode  Like @parPlanCode  " & vbCrLf
        End If

        If parBizCode <> Nothing Then
            sqlTxt &= " And PV.acvBizCode = @parBizCode  " & vbCrLf
        End If

        If parAcvAccKind <> Nothing Then
            sqlTxt &= " And PV.acvAccKind  = @parAcvAccKind  " & vbCrLf
        End If

        ' The memo filter falls back to the header memo when the line memo is null. This fragment
        ' has no trailing line break; the next fragment starts with a space, so the text still
        ' parses.
        If parAcvMemo <> Nothing Then
            sqlTxt &= " And IsNull(PV.acvMemo, P.acpMemo) Like @parAcvMemo "
        End If

        If parAcvBgtSourceCode <> Nothing Then
            sqlTxt &= " And  PV.acvBgtSourceCode   = @parAcvBgtSourceCode  " & vbCrLf
        End If

        ' parExchNoFlag "0" keeps lines without an exchange number and "1" keeps lines with one;
        ' null and empty count the same. Nothing or any other value adds no test.
        Select Case If(parExchNoFlag, "")
            Case "0"
                sqlTxt &= " And IsNull(PV.acvExchNo ,'') ='' " & vbCrLf

            Case "1"
                sqlTxt &= " And IsNull(PV.acvExchNo,'') <> ''  " & vbCrLf

        End Select

        ' A main record's word number is the first non-null of acmTopWordNum, acmSourWordNum and
        ' acmWordNum. The line is kept when its acmNo in the same year has that value.
        If parAcmWordNum <> Nothing Then
            sqlTxt &= " And  PV.acmNo  in (Select acmNo From actMain M Where M.acmYear=PV.acmYear And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum ) "
        End If

        If parAcvExchNo <> Nothing Then
            sqlTxt &= " And IsNull(PV.acvExchNo,'')=@parAcvExchNo  " & vbCrLf
        End If

        ' UNION ALL keeps duplicates, so the same visa line can appear once as the parent row and
        ' again under each of its follow-ups.
        sqlTxt &= vbCrLf & " Union All " & vbCrLf

        sqlTxt &= " Select " & vbCrLf
        ' Each column prefers the ActPayVisa1 value and falls back to the parent ActPayVisa row
        ' from the left join below. That parent is found only when the full key matches.
        sqlTxt &= "       IsNull(PV1.acmYear, PV.acmYear) As acmYear, IsNull(PV1.acmNo, PV.acmNo) As acmNo, IsNull(PV1.acvNo,   PV.acvNo ) As acvNo " & vbCrLf
        sqlTxt &= "    , IsNull(PV1.acmNo1, PV. acmNo1) As acmNo1,  IsNull(PV1.acvNo1,  PV.acvNo1) As acvNo1 " & vbCrLf
        sqlTxt &= "    , IsNull(PV1.acmNo2,  PV.acmNo2) As acmNo2,  IsNull(PV1.acvNo2, PV.acvNo2 ) As acvNo2 " & vbCrLf

        sqlTxt &= "    , IsNull(PV1.acpPayYear, PV.acpPayYear) As acpPayYear,  IsNull(PV1.acpPayNo,  PV.acpPayNo) As acpPayNo, IsNull(PV1.acvSubNo,  PV.acvSubNo ) As acvSubNo " & vbCrLf
        sqlTxt &= "    , IsNull(PV1.acpPayNo1,0) As acpPayNo1, IsNull(PV1.acvSubNo1,0) as acvSubNo1 " & vbCrLf

        sqlTxt &= "    , IsNull(IsNull(PV1.acmNoPrv, PV1.acmNo), IsNull(PV.acmNoPrv,  PV.acmNo)) As acmNoPrv " & vbCrLf
        sqlTxt &= "    , IsNull(PV1.acvPlanCode, PV.acvPlanCode) As acvPlanCode, IsNull(PV1.acvOutlayYear,  PV.acvOutlayYear) As acvOutlayYear " & vbCrLf
        sqlTxt &= "    , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode ) As acvOutlayCode " & vbCrLf
        sqlTxt &= "    , IsNull(PV1.acvBgtSourceCode,  PV.acvBgtSourceCode) As acvBgtSourceCode,  IsNull(PV1.acvAccKind,   PV.acvAccKind) As acvAccKind" & vbCrLf
        sqlTxt &= "    , IsNull(PV1.acvBizCode, PV.acvBizCode ) As acvBizCode " & vbCrLf

        sqlTxt &= "    , IsNull(PV1.acvPrePayFlag, PV.acvPrePayFlag ) As acvPrePayFlag , IsNull( PV1.acvMoney , PV.acvMoney ) As acvMoney  " & vbCrLf
        sqlTxt &= "    , IsNull(PV1.acvMemo, PV.acvMemo) As  acvMemo " & vbCrLf

        ' Here the PV columns are Null and the PV1 columns carry the follow-up's adjustment and
        ' both of its exchange numbers, the reverse of the first branch.
        sqlTxt &= "    , Null As acvAdjustMoneyPV, PV1.acvAdjustMoney As acvAdjustMoneyPV1 " & vbCrLf
        sqlTxt &= "    , Null As acvExchNoPv, PV1.acvExchNo As acvExchNoPV1, PV1.acvExchNo1 As acvExchNo1PV1 " & vbCrLf
        ' TempPay and RealPay come straight from the follow-up's own money and flag, with no
        ' subtraction. acpPayName is Null in this branch, so the outer payee filter falls back to
        ' actMain1 or actMain for these rows.
        sqlTxt &= "    , ( Case When IsNull(PV1.acvPrePayFlag,'0') ='1' Then  IsNull( PV1.acvMoney ,0 ) end )  As TempPay  " & vbCrLf
        sqlTxt &= "    , ( Case When IsNull(PV1.acvPrePayFlag,'0') ='0' Then  IsNull( PV1.acvMoney ,0 ) end )  As RealPay " & vbCrLf
        sqlTxt &= "    , P1.acpMemo, " & IIf(If(parPassFlag, "") = "1", "P1.acpPassDate", "P1.acpMarkDate") & " As acpMarkDate, Null As acpPayName " & vbCrLf

        sqlTxt &= " From ActPayVisa1 PV1 " & vbCrLf

        ' ActPay1 is inner-joined, so a follow-up whose header falls outside the date window drops
        ' out. The date rules match those in the first branch's subquery.
        sqlTxt &= "              Join ActPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo ) " & vbCrLf
        sqlTxt &= "                              AND P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo AND P1.acpPayNo1=PV1.acpPayNo1" & vbCrLf
        If If(parPassFlag, "") = "1" Then
            If parBDate <> Nothing Then
                sqlTxt &= "                              And IsNull(P1.acpPassDate, P1.acpMarkDate)>=@parBDate " & vbCrLf
            End If

            If parEDate <> Nothing Then
                sqlTxt &= "                              And IsNull(P1.acpPassDate, P1.acpMarkDate)<=@parEDate " & vbCrLf
            End If
        Else
            If parBDate <> Nothing Then
                sqlTxt &= "                              AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))>=@parBDate " & vbCrLf
            End If

            If parEDate <> Nothing Then
                sqlTxt &= "                              AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<=@parEDate " & vbCrLf
            End If
        End If

        ' The left join on the full visa key supplies the parent values used by the fallbacks and
        ' filters. A follow-up without a parent keeps only its own values.
        sqlTxt &= " Left Join ActPayVisa PV On "
        sqlTxt &= "   PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo  " & vbCrLf
        sqlTxt &= "          And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1 " & vbCrLf
        sqlTxt &= "          And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2 " & vbCrLf
        sqlTxt &= "          And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo " & vbCrLf

        sqlTxt &= "  Where 1=1 " & vbCrLf

        ' Only follow-ups whose ActPay1 header has pass flag '1' are kept, and the year test
        ' checks PV1 only.
        sqlTxt &= " And IsNull(P1.acpPassFlag, '0')='1' "
        If parAcmYear > 0 Then sqlTxt &= " And PV1.acmYear=@parAcmYear " & vbCrLf

        ' Unlike the first branch, a null outlay year here falls back to the parent's year instead
        ' of 0.
        If parOulYear > 0 Then
            sqlTxt &= " And  ISNULL(PV1.acvOutlayYear,PV.acvOutlayYear) = @parOulYear  " & vbCrLf
        End If

        If parOulCode <> Nothing Then
            sqlTxt &= " And  ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode) Like @parOulCode  " & vbCrLf
        End If

        If parPlanCode <> Nothing Then
            sqlTxt &= " And ISNULL(PV1.acvPlanCode,PV.acvPlanCode)  Like @parPlanCode  " & vbCrLf
        End If

        If parBizCode <> Nothing Then
            sqlTxt &= " And ISNULL(PV1.acvBizCode,PV.acvBizCode)  = @parBizCode  " & vbCrLf
        End If

        If parAcvAccKind <> Nothing Then
            sqlTxt &= " And ISNULL(PV1.acvAccKind,PV.acvAccKind)  = @parAcvAccKind  " & vbCrLf
        End If

        If parAcvMemo <> Nothing Then
            sqlTxt &= " And IsNull(PV1.acvMemo, P1.acpMemo) Like @parAcvMemo "
        End If

        If parAcvBgtSourceCode <> Nothing Then
            sqlTxt &= " And ISNULL(PV1.acvBgtSourceCode,PV.acvBgtSourceCode)  = @parAcvBgtSourceCode  " & vbCrLf
        End If

        ' Both exchange numbers of the follow-up are checked. With "0" a row is kept if its money
        ' is positive and acvExchNo is empty, or its adjustment is positive and acvExchNo1 is
        ' empty. With "1" it is kept if acvExchNo is set, or a positive adjustment has acvExchNo1
        ' set.
        Select Case If(parExchNoFlag, "")
            Case "0"
                sqlTxt &= " And (( IsNull(PV1.acvMoney,0) >0 And  IsNull(PV1.acvExchNo,'')='') Or (IsNull(PV1.acvAdjustMoney,0) >0 And IsNull(PV1.acvExchNo1,'') ='' ) )  " & vbCrLf

            Case "1"
                sqlTxt &= " And (IsNull(PV1.acvExchNo,'') <> '' Or (IsNull(PV1.acvAdjustMoney,0) >0 And IsNull(PV1.acvExchNo1,'') <> '' ) )  " & vbCrLf

        End Select

        If parAcmWordNum <> Nothing Then
            sqlTxt &= " And  PV1.acmNo in (Select acmNo From actMain M Where M.acmYear=PV1.acmYear And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum ) "
        End If

        If parAcvExchNo <> Nothing Then
            ' The requested exchange number may match either acvExchNo or acvExchNo1.
            sqlTxt &= " And (IsNull(PV1.acvExchNo,'')=@parAcvExchNo Or IsNull(PV1.acvExchNo1,'')=@parAcvExchNo ) " & vbCrLf
        End If

        ' The returned text has no Order By and still holds its @ placeholders.
        Return sqlTxt
    End Function


    Public Shared Function GetReport33Sql(ByVal parBDate As String, ByVal parEDate As String, ByVal parAcmYear As Integer, Optional ByVal parBgtDepCode As String = Nothing _
                                                    , Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parOulYear As Integer = 0 _
                                                    , Optional ByVal parOulCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing _
                                                    , Optional ByVal parWorkUserName As String = Nothing, Optional ByVal parAcpPayName As String = Nothing, Optional ByVal parBizCode As String = Nothing _
                                                    , Optional ByVal parAcvAccKind As String = Nothing, Optional ByVal parAcvMemo As String = Nothing, Optional ByVal parAcvBgtSourceCode As String = Nothing _
                                                    , Optional ByVal parExchNoFlag As String = Nothing, Optional ByVal parAcvExchNo As String = Nothing _
                                                    , Optional ByVal parGroupTxt As String = Nothing, Optional ByVal parTempTableName As String = Nothing, Optional ByVal parPassFlag As String = Nothing) As String

        Dim sqlTxt, parGroup, parGroupMemo, parGroupOrder, parGroupValue As String

        parGroup = GetGroupSelectStr(parGroupTxt)
        parGroupValue = GetGroupStr(parGroupTxt)

        Dim sArry() As String

        If parGroupValue <> "" Then
            sArry = parGroupValue.Split(CChar(","))
            parGroupMemo = " (Case When Grouping(" & sArry(0) & ")=1 Then '本月合計數' Else Max(IsNull(acvMemo, acpMemo)) End )"
            parGroupOrder = " (Case When Grouping(" & sArry(0) & ")=1 Then '2' Else 0 End )"
        Else
            parGroupMemo = " Max(IsNull(acvMemo, acpMemo))"
            parGroupOrder = " 0 "
        End If

        sqlTxt = " Select " & vbCrLf

        sqlTxt &= "        Max(acpMarkDate) As acpMarkDate"

        ' A row whose acmWordNum is rolled up is a total row: its memo becomes the label '本月合計數'
        ' and its exchange numbers are Null. On detail rows the memo prefers the line memo over
        ' the header memo.
        sqlTxt &= ", " & " (Case When Grouping(acmWordNum)=1 Then '本月合計數' Else Max(IsNull(acvMemo, acpMemo)) End " & ")  As acpMemo, M.acmWordNum " & vbCrLf
        sqlTxt &= "       , (Case When Grouping(acmWordNum)=1 Then Null Else Max(IsNull(acvExchNoPV1, acvExchNoPV)) End) As acvExchNo " & vbCrLf
        sqlTxt &= "       , (Case When Grouping(acmWordNum)=1 Then Null Else  Max(acvExchNo1PV1) End ) As acvExchNo1 " & vbCrLf
        ' Amounts are summed, so a total row holds the sum of its detail rows. A detail row sums
        ' every DS row that shares its group values, word number and pay key.
        sqlTxt &= "       , Sum(TempPay) As TempPay, Sum(RealPay) As RealPay " & vbCrLf
        sqlTxt &= "       , Sum(acvAdjustMoneyPV) As acvAdjustMoneyPV , SuM(acvAdjustMoneyPV1) As acvAdjustMoneyPV1 " & vbCrLf
        sqlTxt &= "       , Max(DS.acvOutlayYear) As acvOutlayYear  " & vbCrLf

        sqlTxt &= parGroup & vbCrLf
        ' OrderFlag is 2 on total rows and 0 on detail rows, which gives a column to sort totals
        ' after their details.
        sqlTxt &= "       , (Case When Grouping(acmWordNum)=1 Then 2 Else 0 End ) As OrderFlag " & vbCrLf

        sqlTxt &= "       , Max(PN.plnPlanName) As plnPlanName , Max(O.oulOutlayName) As oulOutlayName " & vbCrLf

        sqlTxt &= "   From  " & vbCrLf

        ' parTempTableName is appended verbatim as the source. Without it the base SQL is built
        ' inline with the same filters and wrapped in parentheses; either way it is aliased DS.
        If parTempTableName <> Nothing Then
            sqlTxt &= parTempTableName
        Else
            sqlTxt &= "(" & vbCrLf
            sqlTxt &= GetReport33BaseSql(parEDate, parAcmYear, parBDate, parBgtDepCode, parWorkDepCode, parOulYear _
                   , parOulCode, parPlanCode, parAcmWordNum, parWorkUserName, parAcpPayName, parBizCode _
                   , parAcvAccKind, parAcvMemo, parAcvBgtSourceCode, parExchNoFlag, parAcvExchNo, parPassFlag) & vbCrLf
            sqlTxt &= " )"
        End If

        sqlTxt &= "  DS " & vbCrLf
        sqlTxt &= " Left Join " & vbCrLf
        ' actMain1 rows join their actMain row by year and number. When @parAcmYear is positive,
        ' both must also be in that year; otherwise the @parAcmYear<=0 branch drops the year test.
        sqlTxt &= "       (actMain M Left Join actMain1 M1 On (@parAcmYear<=0 Or (M.acmYear=@parAcmYear and M1.acmYear =@parAcmYear)) And M.acmYear=M1.acmYear And M.acmNo=M1.acmNo)" & vbCrLf
        ' DS matches the actMain1 row when one joined, otherwise the actMain row. acmNoPrv is
        ' compared with the record number, and a null acmNo1 is treated as 0 on both sides.
        sqlTxt &= "   On DS.acmYear=IsNull(M1.acmYear , M.acmYear)  And DS.acmNoPrv = IsNull(M1.acmNo, M.acmNo) And IsNull(DS.acmNo1,0)=IsNull(M1.acmNo1 ,0) " & vbCrLf

        ' Plan and outlay names come from code rows whose code is a prefix of the line's code, at
        ' level 4 and level 1 respectively, in the code version equal to the outlay year. If
        ' several rows match, the Max in the select picks one name.
        sqlTxt &= "       Left Join codPlanCode PN On PN.codCodeVer =  DS.acvOutlayYear And  DS.acvPlanCode Like PN.plnPlanCode +'%' And PN.plnLevel=4 " & vbCrLf
        sqlTxt &= "       Left Join codOutlayCode O On O.codCodeVer = DS.acvOutlayYear  And DS.acvOutlayCode Like  O.oulOutlayCode +'%' And O.oulLevel=1 " & vbCrLf

        sqlTxt &= "      Where 1=1 " & vbCrLf

        ' Unit and worker filters prefer actMain1 values and fall back to actMain; the budget unit
        ' falls back further to the work unit.
        If parBgtDepCode <> Nothing Then
            sqlTxt &= " And IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) = @parBgtDepCode " & vbCrLf
        End If
        If parWorkDepCode <> Nothing Then
            sqlTxt &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = @parWorkDepCode " & vbCrLf
        End If

        If parWorkUserName <> Nothing Then
            sqlTxt &= " And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo)=@parWorkUserName "
        End If
        ' The payee filter uses LIKE and prefers the ActPay name from DS, which is Null for
        ' follow-up rows.
        If parAcpPayName <> Nothing Then
            sqlTxt &= " And IsNull(IsNull(DS.acpPayName, M1.acmPayName), M.acmPayName) Like @parAcpPayName "
        End If

        If parGroupValue <> "" Then
            ' Group By lists the requested group columns first, then the word number, then one
            ' text key per payment line built from the five pay-key parts with nulls as 0. For
            ' example, parts 112, 5, 3, 0 and 0 give '112-5-3-0-0'. WITH ROLLUP adds a subtotal
            ' row for each prefix of this list, dropping columns from the right.
            sqlTxt &= " Group By " & parGroupValue & ", M.acmWordNum, Ltrim(IsNull(DS.acpPayYear,0)) +'-'+ Ltrim(IsNull(DS.acpPayNo,0)) +'-'+ Ltrim(IsNull(DS.acvSubNo,0)) +'-'+ Ltrim(IsNull(DS.acpPayNo1,0)) +'-'+ Ltrim(IsNull(DS.acvSubNo1,0))  " & vbCrLf
            sqlTxt &= " With RollUp " & vbCrLf
            '-- 有單位小計
            '-- 說明:  預算單位 計劃編號 科目 用途 業務 財源 表頭彙總, 也包含當月合計數
            Dim sGroup, sGroup1 As String
            ' Mid is 1-based, so the loop reads parGroupTxt one character at a time. Each
            ' character matching one of the seven recognized characters appends Grouping(expr)=0
            ' for its expression to sGroup, joined by And, and other characters are ignored.
            ' sGroup starts as Nothing, which VB treats as equal to "", so no And comes before the
            ' first condition. For example, "計用" gives Grouping(plnPlanCode)=0 And
            ' Grouping(oulOutlayCode)=0.
            For i = 1 To parGroupTxt.Length
                Dim vTxt As String
                vTxt = Mid(parGroupTxt, i, 1)
                If vTxt = "預" Then
                    If sGroup <> "" Then
                        sGroup &= " And "
                    End If
                    If sGroup1 <> "" Then
                        sGroup1 &= " And "
                    End If
                    sGroup &= " Grouping(IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)))=0 " & vbCrLf
                    sGroup1 &= " Grouping(IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)))=1 " & vbCrLf
                End If
                If vTxt = "申" Then
                    If sGroup <> "" Then
                        sGroup &= " And "
                    End If
                    If sGroup1 <> "" Then
                        sGroup1 &= " And "
                    End If
                    sGroup &= " Grouping(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo))=0 " & vbCrLf
                    sGroup1 &= " Grouping(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo))=1 " & vbCrLf
                End If
                If vTxt = "計" Then
                    If sGroup <> "" Then
                        sGroup &= " And "
                    End If
                    If sGroup1 <> "" Then
                        sGroup1 &= " And "
                    End If
                    sGroup &= " Grouping(plnPlanCode)=0 " & vbCrLf
                    sGroup1 &= " Grouping(plnPlanCode)=1 " & vbCrLf
                End If
                If vTxt = "門" Then
                    If sGroup <> "" Then
                        sGroup &= " And "
                    End If
                    If sGroup1 <> "" Then
                        sGroup1 &= " And "
                    End If
                    sGroup &= " Grouping(acvAccKind)=0 " & vbCrLf
                    sGroup1 &= " Grouping(acvAccKind)=1 " & vbCrLf
                End If
                If vTxt = "用" Then
                    If sGroup <> "" Then
                        sGroup &= " And "
                    End If
                    If sGroup1 <> "" Then
                        sGroup1 &= " And "
                    End If
                    sGroup &= " Grouping(oulOutlayCode)=0 " & vbCrLf
                    sGroup1 &= " Grouping(oulOutlayCode)=1 " & vbCrLf
                End If
                If vTxt = "承" Then
                    If sGroup <> "" Then
                        sGroup &= " And "
                    End If
                    If sGroup1 <> "" Then
                        sGroup1 &= " And "
                    End If
                    sGroup &= " Grouping(acvBizCode)=0 " & vbCrLf
                    sGroup1 &= " Grouping(acvBizCode)=1 " & vbCrLf
                End If
                If vTxt = "來" Then
                    If sGroup <> "" Then
                        sGroup &= " And "
                    End If
                    If sGroup1 <> "" Then
                        sGroup1 &= " And "
                    End If
                    sGroup &= " Grouping(acvBgtSourceCode)=0 " & vbCrLf
                    sGroup1 &= " Grouping(acvBgtSourceCode)=1 " & vbCrLf
                End If
            Next
            ' The total-row condition keeps every chosen group column present while both the word
            ' number and the pay key are rolled up. That is the subtotal row ROLLUP produces for
            ' each group.
            sGroup1 = sGroup & vbCrLf & " And Grouping(acmWordNum)=1 And Grouping(Ltrim(IsNull(DS.acpPayYear,0)) +'-'+ Ltrim(IsNull(DS.acpPayNo,0)) +'-'+ Ltrim(IsNull(DS.acvSubNo,0)) +'-'+ Ltrim(IsNull(DS.acpPayNo1,0)) +'-'+ Ltrim(IsNull(DS.acvSubNo1,0)))=1 " & vbCrLf

            ' The detail condition also requires the word number and pay key to be present, so it
            ' matches the rows at the finest grouping level.
            sGroup &= " And Grouping(acmWordNum)=0 And Grouping(Ltrim(IsNull(DS.acpPayYear,0)) +'-'+ Ltrim(IsNull(DS.acpPayNo,0)) +'-'+ Ltrim(IsNull(DS.acvSubNo,0)) +'-'+ Ltrim(IsNull(DS.acpPayNo1,0)) +'-'+ Ltrim(IsNull(DS.acvSubNo1,0)))=0 " & vbCrLf
            ' HAVING keeps only those two kinds of rows. It discards other ROLLUP levels, such as
            ' the one that keeps the word number but rolls up the pay key.
            sqlTxt &= " Having ((" & sGroup & ") Or (" & sGroup1 & " )) "
        End If

        ' The returned text has no Order By.
        Return sqlTxt
    End Function  '// end of GetReport33Sql

End Class
