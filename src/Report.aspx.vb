' Builds the SQL text for one report in two stages, and neither method runs a query.
' GetReport34BaseSqlV2 returns a detail query with one row per base record, joined to its optional
' second- and third-level records; it sums payments and adjustments in correlated subqueries and
' keeps only rows that still have a positive balance. GetReport34Sql returns a WITH ROLLUP
' aggregate over a table whose name the caller passes in, and it reads the column names the base
' query outputs. Both reference @-named parameters that the caller must bind, and each optional
' one appears only when its matching argument is non-empty.
Imports System.Data.SqlClient
Imports DBAccess

Partial Public Class ReportClass

    Private Shared Function GetReport34BaseSqlV2(ByVal parBDate As String, ByVal parEDate As String, ByVal parAcmYear As Integer, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parWorkDepCode As String = Nothing, _
           Optional ByVal parOulYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, _
           Optional ByVal parWorkUserName As String = Nothing, Optional ByVal parAcpPayName As String = Nothing, Optional ByVal parBizCode As String = Nothing, Optional ByVal parAcvAccKind As String = Nothing, _
           Optional ByVal parAcvMemo As String = Nothing, Optional ByVal parAcvBgtSourceCode As String = Nothing, _
           Optional ByVal parExchNoFlag As String = Nothing, Optional ByVal parAcvExchNo As String = Nothing, Optional ByVal parMoneyKind As String = Nothing, _
           Optional ByVal parGroupFalg As Boolean = False, _
           Optional ByVal parBMoney As Double = 0, Optional ByVal parEMoney As Double = 0) As String
        Dim StrSql As String
        ' Amounts are derived from DS columns, with IsNull turning any empty subquery sum into 0.
        ' Example: 簽證數 100, 實付數 30, 實付數1 10, 暫付數 20, 報支調整 5, 轉正調整 0 gives output 實付數 40, 暫付數
        ' 20-10-0 = 10, 簽證餘額 100-30-20-5 = 45 and 簽證實支餘額 100-30-10-5-0 = 55. 再簽剩餘數 is non-zero
        ' only for rows that matched an actVisa1 record (acmNo1 > 0).
        StrSql = " Select Top 100 Percent 簽證日期,摘要, 動支編號 As 動支編號 , 經費單位, acmBgtUnitNo, 執行單位, acmWorkUnitNo " & vbCrLf & _
        "        , acvOutlayYear, acvPlanCode, 計畫名稱, acvOutlayCode, 用途別名稱, 簽證數 " & vbCrLf & _
        "        , 原簽證數 " & vbCrLf & _
        "        , (Case When IsNull(AcmNo1,0) >0 Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End ) As 再簽剩餘數  " & vbCrLf & _
        "        , IsNull(實付數,0) + IsNull(實付數1,0) As 實付數 " & vbCrLf & _
        "        , IsNull(暫付數,0) - IsNull(實付數1,0) - IsNull(轉正調整,0) As 暫付數 " & vbCrLf & _
        "        , IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0)    As 簽證餘額   " & vbCrLf & _
        "        , IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0)  - IsNull(報支調整, 0) - IsNull(轉正調整,0)  As 簽證實支餘額  " & vbCrLf & _
        "       , 0 As 報支剩餘數 " & vbCrLf & _
        "       --, (Case When IsNull(AcmNo1,0) >0 Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End )  + (IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0))  As 合計 " & vbCrLf & _
        "          , 0 As 合計 " & vbCrLf & _
        "       , acmYear, IsNull(acmNo1,0) As acmNo1, DS.acvNo, DS.acvNo1, acmPayName " & vbCrLf

        ' In DS, V/M is restricted to @parAcmYear and to main dates inside the window. Each date
        ' is built as text from the stored year plus 1911, with month and day padded to two digits
        ' (year 112, month 3, day 5 gives "2023/03/05"). It is compared as a string, so @parBDate
        ' and @parEDate must use that same shape. V1/M1 carries the same window inside its join
        ' group, so an out-of-window V1 drops away and the row falls back to V's values.
        StrSql += "   From ( " & vbCrLf & _
                  " Select Top 100 percent IsNull(M1.acmMarkDate, M.acmMarkDate) As 簽證日期 " & vbCrLf
        ' With the flag set, memo and payee come only from the base main record, so every level
        ' under one 動支編號 shows the same text.
        If parGroupFalg Then
            StrSql += "       ,   M.acmMemo  As 摘要, M.acmPayName " & vbCrLf
        Else
            ' Without the flag, the deepest level's memo and payee win: M1 over M for the memo,
            ' and M2 over M1 over M for the payee.
            StrSql += "       , IsNull(M1.acmMemo, M.acmMemo) As 摘要, IsNull(IsNull(M2.acmPayName, M1.acmPayName), M.acmPayName) As acmPayName " & vbCrLf
        End If
        ' The budget unit falls back to the work unit when both budget columns are null. 再簽總數 and
        ' 再簽調整總數 sum all actVisa1 rows of the base key, with no date window. 決標調整數 sums the
        ' actVisa2 adjustments of the current V1 level, or of level 0 when there is none. The pay
        ' subqueries match the deepest level's key with missing levels as 0. A null acvPrePayFlag
        ' counts as '0' (實付), and '1' goes to 暫付. 報支調整 and 轉正調整 take every flag. Only the
        ' actPayVisa sums require acpPayYear to equal the base year. Each V1 and V2 match adds a
        ' DS row.
        StrSql += "       , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) As 動支編號 " & vbCrLf & _
                  "       , IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo,  M.acmWorkUnitNo)) As acmBgtUnitNo, BD.dptName  As 經費單位 " & vbCrLf & _
                  "       , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo, WD.dptName As 執行單位 " & vbCrLf & _
                  "       , PE.plnPlanCode As acvPlanCode, PE.plnPlanName As 計畫名稱 " & vbCrLf & _
                  "       , IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) As acvOutlayYear " & vbCrLf & _
                  "       , O.oulOutlayCode As acvOutlayCode,  O.oulOutlayName As 用途別名稱 " & vbCrLf & _
                  "       , IsNull(IsNull(V2.acvMoney, V1.acvMoney), V.acvMoney) As 簽證數 " & vbCrLf & _
                  "       , V.acvMoney As 原簽證數, IsNull(V1.acmYear, V.acmYear) As acmYear " & vbCrLf & _
                  "         , IsNull(V1.acmNo1,0) As acmNo1 " & vbCrLf & _
                  "         , IsNull(V1.acvNo, V.acvNo) As acvNo, IsNull(V1.acvNo1,0) As acvNo1 " & vbCrLf & _
                  "          , ( Select Sum(acvMoney) From actVisa1 V1D Where V1D.acmYear=  V.acmYear " & vbCrLf & _
                  "                                   And V1D.acmNo= V.acmNo And V1D.acvNo= V.acvNo " & vbCrLf & _
                  "            ) As  再簽總數 " & vbCrLf & _
                  "          , ( Select Sum(acvAdjustMoney) From actVisa1 V1D Where V1D.acmYear=  V.acmYear " & vbCrLf & _
                  "                                   And V1D.acmNo= V.acmNo And V1D.acvNo= V.acvNo " & vbCrLf & _
                  "            ) As  再簽調整總數 " & vbCrLf & _
                  "          , ( Select Sum(acvAdjustMoney) From actVisa2 V2D Where V2D.acmYear=  V.acmYear " & vbCrLf & _
                  "                         And V2D.acmNo= V.acmNo And V2D.acvNo= V.acvNo  And V2D.acmNo1=IsNull(V1.acmNo1, 0) And V2D.acvNo1=IsNull(V1.acvNo1,0) " & vbCrLf & _
                   "         ) As  決標調整數  " & vbCrLf & _
                  "       , ( Select Sum(acvMoney) From actPayVisa PVD Where PVD.acmYear= IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf & _
                  "                       And PVD.acmNo= IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf & _
                  "                       And PVD.acvNo= IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
                  "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
                  "                       And PVD.acvNo1= IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
                  "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0)  " & vbCrLf & _
                  "                       And PVD.acvNo2= IsNull(V2.acvNo2, 0)  " & vbCrLf & _
                  "                       And PVD.acpPayYear=V.acmYear " & vbCrLf & _
                  "                       And IsNull(PVD.acvPrePayFlag,'0')='0' " & vbCrLf & _
                  "           ) As  實付數 " & vbCrLf & _
                 "       , ( Select Sum(acvMoney) From actPayVisa PVD Where PVD.acmYear= IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf & _
                  "                       And PVD.acmNo= IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf & _
                  "                       And PVD.acvNo= IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
                  "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
                  "                       And PVD.acvNo1= IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
                  "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0)  " & vbCrLf & _
                  "                       And PVD.acvNo2= IsNull(V2.acvNo2, 0)  " & vbCrLf & _
                  "                       And PVD.acpPayYear=V.acmYear " & vbCrLf & _
                  "                       And IsNull(PVD.acvPrePayFlag,'0')='1' " & vbCrLf & _
                  "           ) As  暫付數 " & vbCrLf & _
                  "       , ( Select Sum(acvAdjustMoney) From actPayVisa PVD Where PVD.acmYear= IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf & _
                  "                       And PVD.acmNo= IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf & _
                  "                       And PVD.acvNo= IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
                  "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
                  "                       And PVD.acvNo1= IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
                  "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0)  " & vbCrLf & _
                  "                       And PVD.acvNo2= IsNull(V2.acvNo2, 0)  " & vbCrLf & _
                  "                       And PVD.acpPayYear=V.acmYear " & vbCrLf & _
                  "           ) As  報支調整 " & vbCrLf & _
                  "       , ( Select Sum(acvMoney) From actPayVisa1 PVD Where PVD.acmYear= IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf & _
                  "                       And PVD.acmNo= IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf & _
                  "                       And PVD.acvNo= IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
                  "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
                  "                       And PVD.acvNo1= IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
                  "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0)  " & vbCrLf & _
                  "                       And PVD.acvNo2= IsNull(V2.acvNo2, 0)  " & vbCrLf & _
                  "                       And IsNull(PVD.acvPrePayFlag,'0')='0' " & vbCrLf & _
                  "           ) As  實付數1 " & vbCrLf & _
                 "       , ( Select Sum(acvMoney) From actPayVisa1 PVD Where PVD.acmYear= IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf & _
                  "                       And PVD.acmNo= IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf & _
                  "                       And PVD.acvNo= IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
                  "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
                  "                       And PVD.acvNo1= IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
                  "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0)  " & vbCrLf & _
                  "                       And PVD.acvNo2= IsNull(V2.acvNo2, 0)  " & vbCrLf & _
                  "                       And IsNull(PVD.acvPrePayFlag,'0')='1' " & vbCrLf & _
                  "           ) As  暫付數1 " & vbCrLf & _
                   "       , ( Select Sum(acvAdjustMoney) From actPayVisa1 PVD Where PVD.acmYear= IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf & _
                  "                       And PVD.acmNo= IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf & _
                  "                       And PVD.acvNo= IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
                  "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
                  "                       And PVD.acvNo1= IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
                  "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0)  " & vbCrLf & _
                  "                       And PVD.acvNo2= IsNull(V2.acvNo2, 0)  " & vbCrLf & _
                  "           ) As  轉正調整 " & vbCrLf & _
                  "           From (actVisa V Join actMain M On V.acmYear=@parAcmYear And V.acmYear=M.acmYear And V.acmNo=M.acmNo " & vbCrLf & _
                  "                           And (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(M.acmDay),2))>=@parBDate " & vbCrLf & _
                  "                           And (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(M.acmDay),2))<=@parEDate " & vbCrLf & _
                  "                 )  " & vbCrLf & _
                  "               Left Join ( " & vbCrLf & _
                  "                       actVisa1 V1 Join actMain1 M1 On V1.acmYear=@parAcmYear And M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo) And M1.acmNo1=V1.acmNo1 " & vbCrLf & _
                  "                           And (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(M1.acmDay),2))>=@parBDate " & vbCrLf & _
                  "                           And (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(M1.acmDay),2))<=@parEDate " & vbCrLf & _
                  "                       ) " & vbCrLf & _
                  "                       ON V.acmYear = V1.acmYear And V.acmNo = V1.acmNo And V.acvNo = V1.acvNo  " & vbCrLf & _
                  "               Left Join ( actVisa2 V2 " & vbCrLf & _
                  "                                   Join actMain2 M2 On  V2.acmYear=@parAcmYear and m2.acmYear=@parAcmYear and M2.acmYear=V2.acmYear And M2.acmno=Isnull(V2.acmnoPrv, v2.acmno) And M2.acmNo1=v2.acmNo1 and M2.acmNo2=V2.acmNo2 " & vbCrLf & _
                  "                           ) " & vbCrLf & _
                  "                       ON V2.acmYear = IsNull(V1.acmYear, V.acmYear) And V2.acmNo= IsNull(V1.acmNo, V.acmNo) And V2.acvNo=IsNull(V1.acvNo, V.acvNo) And V2.acmNo1 = IsNull(V1.acmNo1, 0) And V2.acvNo1=IsNull(V1.acvNo1,0)  " & vbCrLf & _
                  "       Left Join codPlanCode PE On PE.codCodeVer = IsNull(V1.acvOutlayYear, V.acvOutlayYear) And IsNull(V1.acvPlanCode, V.acvPlanCode)  =  PE.plnPlanCode   " & vbCrLf & _
                  "       Left Join codPlanCode PN On PN.codCodeVer = IsNull(V1.acvOutlayYear, V.acvOutlayYear) And IsNull(V1.acvPlanCode, V.acvPlanCode)  Like PN.plnPlanCode +'%' And PN.plnLevel=3 " & vbCrLf & _
                  "       Left Join codOutlayCode O On O.codCodeVer = IsNull(V1.acvOutlayYear, V.acvOutlayYear) And IsNull(V1.acvOutlayCode, V.acvOutlayCode)  Like  O.oulOutlayCode +'%' And O.oulLevel=1 " & vbCrLf & _
                  "       Left Join codDepartName BD On BD.dptCode=IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) " & vbCrLf & _
                  "       Left Join codDepartName WD On WD.dptCode=IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) " & vbCrLf & _
                  "       Left Join codAccKindName K On IsNull(V1.acvAccKind, V.acvAccKind) = K.accKind " & vbCrLf & _
                  "       Left Join codBgtOrigin BO On orgCode = IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) " & vbCrLf & _
                  "       Left Join codBizName BZ On IsNull(V1.acvOutlayYear, V.acvOutlayYear)=BZ.codCodeVer And IsNull(V1.acvBizCode, V.acvBizCode)=BZ.BizCode " & vbCrLf

        ' 1=1 lets every optional filter below start with "And" whether or not an earlier one was
        ' added.
        StrSql += " Where 1=1 " & vbCrLf

        ' In VB an empty string compares equal to Nothing, so both Nothing and "" skip a filter.
        ' Each filter repeats the fallback expression from the select list, so it tests the value
        ' the row displays.
        If parBgtDepCode <> Nothing Then
            StrSql += " And IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo,  M.acmWorkUnitNo))=@parBgtDepCode " & vbCrLf
        End If
        If parWorkDepCode <> Nothing Then
            StrSql += " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = @parWorkDepCode " & vbCrLf
        End If
        ' Zero or a negative year leaves the outlay year unfiltered.
        If parOulYear > 0 Then
            StrSql += " And IsNull(V1.acvOutlayYear,V.acvOutlayYear) = @parOulYear  " & vbCrLf
        End If
        ' This filter and the plan-code filter use Like without adding wildcards, so the caller
        ' supplies any pattern. For example, "21%" keeps codes that begin with 21, while a plain
        ' code matches only itself.
        If parOulCode <> Nothing Then
            StrSql += " And  ISNULL(V1.acvOutlayCode, V.acvOutlayCode) Like @parOulCode  " & vbCrLf
        End If
        If parPlanCode <> Nothing Then
            StrSql += " And ISNULL( V1.acvPlanCode, V.acvPlanCode)  Like @parPlanCode  " & vbCrLf
        End If
        If parAcmWordNum <> Nothing Then
            ' The number is looked up among main records of the report year and only acmNo is matched against it.
            StrSql += " And  IsNull( V1.acmNo,  V.acmNo) in (Select acmNo From actMain M Where M.acmYear=@parAcmYear And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum ) "
        End If
        ' The value is compared with acmWorkUserNo, taken from M1 when present and otherwise from
        ' M.
        If parWorkUserName <> Nothing Then
            StrSql += " And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo)=@parWorkUserName "
        End If
        If parAcpPayName <> Nothing Then
            ' The payee filter always uses the M2, M1, M fallback, even when parGroupFalg makes
            ' the select list show only M's payee.
            StrSql += " And IsNull(IsNull(M2.acmPayName, M1.acmPayName), M.acmPayName) Like @parAcpPayName "
        End If
        If parBizCode <> Nothing Then
            StrSql += " And ISNULL(V1.acvBizCode, V.acvBizCode)  = @parBizCode  " & vbCrLf
        End If
        If parAcvAccKind <> Nothing Then
            StrSql += " And ISNULL( V1.acvAccKind, V.acvAccKind)  = @parAcvAccKind  " & vbCrLf
        End If
        If parAcvMemo <> Nothing Then
            ' The memo falls back in this order: V1 line memo, M1 memo, V line memo, M memo.
            StrSql += " And IsNull(IsNull( V1.acvMemo, M1.acmMemo), IsNull(V.acvMemo, M.acmMemo)) Like @parAcvMemo "
        End If
        If parAcvBgtSourceCode <> Nothing Then
            StrSql += " And ISNULL(V1.acvBgtSourceCode, V.acvBgtSourceCode)  = @parAcvBgtSourceCode  " & vbCrLf
        End If


        ' After DS closes, a row is kept when either balance is positive. The first is the signed
        ' amount minus both payment kinds and both adjustments. The second is the original amount
        ' minus payments, advances, the re-sign and award adjustments, and 報支調整. For example, 簽證數
        ' 100 fully paid gives 0 on the first test, and the row then survives only through the
        ' second.
        StrSql += " ) DS " & vbCrLf
        StrSql += " Where  ( IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0) - IsNull(報支調整, 0) - IsNull( 轉正調整 ,0) > 0  " & vbCrLf & _
                                  "    Or IsNull(原簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) -IsNull(再簽調整總數,0) -IsNull(決標調整數,0) - IsNull(報支調整, 0) > 0 ) " & vbCrLf
        ' "0" keeps rows with some actual payment and "1" keeps rows with a positive remaining
        ' advance; any other value adds no condition.
        If parMoneyKind <> Nothing Then
            Select Case parMoneyKind
                Case "0"
                    StrSql += " And IsNull(實付數,0) + IsNull(實付數1,0)  >0 " & vbCrLf
                Case "1"
                    StrSql += " And IsNull(暫付數,0) - IsNull(實付數1,0) - IsNull(轉正調整,0)  >0 " & vbCrLf
            End Select
        End If


        ' A bound of 0 means that side is open, so a range cannot start or end at exactly 0. When
        ' either bound is set, a row passes if any one of the seven amount groups below falls in
        ' the range. For example, parBMoney 1000 with parEMoney 0 turns each group into "x >=
        ' 1000".
        If parBMoney <> 0 OrElse parEMoney <> 0 Then
            StrSql += " And ( " & vbCrLf
            ' Each group has the same shape: the lower test, "And" only when both bounds exist,
            ' then the upper test, all inside its own parentheses and joined to the others by Or.
            StrSql += "  ("
            If parBMoney <> 0 Then
                StrSql += " 簽證數 >= " & parBMoney
                If parEMoney <> 0 Then
                    StrSql += " And "
                End If
            End If
            If parEMoney <> 0 Then
                StrSql += " 簽證數 <= " & parEMoney
            End If
            StrSql += ") " & vbCrLf

            StrSql += " Or ("
            If parBMoney <> 0 Then
                StrSql += " 原簽證數 >= " & parBMoney
                If parEMoney <> 0 Then
                    StrSql += " And "
                End If
            End If
            If parEMoney <> 0 Then
                StrSql += " 原簽證數 <= " & parEMoney
            End If
            StrSql += ") " & vbCrLf

            StrSql += " Or ("
            If parBMoney <> 0 Then
                ' The CASE expression repeats the outer select's 再簽剩餘數 formula because a WHERE
                ' clause cannot refer to an alias defined in the same select.
                StrSql += " (Case When IsNull(AcmNo1,0) >0 Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End ) >= " & parBMoney
                If parEMoney <> 0 Then
                    StrSql += " And "
                End If
            End If
            If parEMoney <> 0 Then
                StrSql += " (Case When IsNull(AcmNo1,0) >0 Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End ) <= " & parEMoney
            End If
            StrSql += ") " & vbCrLf

            StrSql += " Or ("
            If parBMoney <> 0 Then
                ' This group and the ones after it repeat, in order, the outer formulas for 實付數,
                ' 暫付數, 簽證餘額 and 簽證實支餘額.
                StrSql += " IsNull(實付數,0) + IsNull(實付數1,0)  >= " & parBMoney
                If parEMoney <> 0 Then
                    StrSql += " And "
                End If
            End If
            If parEMoney <> 0 Then
                StrSql += " IsNull(實付數,0) + IsNull(實付數1,0)  <= " & parEMoney
            End If
            StrSql += ") " & vbCrLf

            StrSql += " Or ("
            If parBMoney <> 0 Then
                StrSql += " IsNull(暫付數,0) - IsNull(實付數1,0) - IsNull(轉正調整,0)  >= " & parBMoney
                If parEMoney <> 0 Then
                    StrSql += " And "
                End If
            End If
            If parEMoney <> 0 Then
                StrSql += " IsNull(暫付數,0) - IsNull(實付數1,0) - IsNull(轉正調整,0)  <= " & parEMoney
            End If
            StrSql += ") " & vbCrLf

            StrSql += " Or ("
            If parBMoney <> 0 Then
                StrSql += " IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0) >= " & parBMoney
                If parEMoney <> 0 Then
                    StrSql += " And "
                End If
            End If
            If parEMoney <> 0 Then
                StrSql += " IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0) <= " & parEMoney
            End If
            StrSql += ") " & vbCrLf

            StrSql += " Or ("
            If parBMoney <> 0 Then
                StrSql += " IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0)  - IsNull(報支調整, 0) - IsNull(轉正調整,0) >= " & parBMoney
                If parEMoney <> 0 Then
                    StrSql += " And "
                End If
            End If
            If parEMoney <> 0 Then
                StrSql += " IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0)  - IsNull(報支調整, 0) - IsNull(轉正調整,0) <= " & parEMoney
            End If
            StrSql += ") " & vbCrLf


            ' The closing parenthesis keeps the whole Or chain as a single term ANDed with the
            ' balance and money-kind conditions.
            StrSql += " ) " & vbCrLf
        End If

        ' The sort puts the levels of one 動支編號 together, in acmNo1 order, within each plan and
        ' outlay code.
        StrSql += " Order By   acvPlanCode, acvOutlayCode, 動支編號, acmNo1  "
        Return StrSql
    End Function


    Public Shared Function GetReport34Sql(ByVal parBDate As String, ByVal parEDate As String, ByVal parAcmYear As Integer, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parWorkDepCode As String = Nothing, _
       Optional ByVal parOulYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, _
       Optional ByVal parWorkUserName As String = Nothing, Optional ByVal parAcpPayName As String = Nothing, Optional ByVal parBizCode As String = Nothing, Optional ByVal parAcvAccKind As String = Nothing, _
       Optional ByVal parAcvMemo As String = Nothing, Optional ByVal parAcvBgtSourceCode As String = Nothing, _
       Optional ByVal parExchNoFlag As String = Nothing, Optional ByVal parAcvExchNo As String = Nothing, Optional ByVal parMoneyKind As String = Nothing, _
       Optional ByVal parGroupFlag As Boolean = False, _
       Optional ByVal parTempTableName As String = Nothing, Optional ByVal parAcmBgtKind As String = Nothing)
        Dim StrSql As String

        ' Subtotal rows get a null date. 摘要 becomes '合計' for the grand total, or the outlay name
        ' plus '合計' for a subtotal; detail rows keep their own memo.
        StrSql = " Select " & vbCrLf & _
        "       (Case When Grouping(動支編號)=1 Then Null  Else Max(簽證日期) End) As 簽證日期 " & vbCrLf & _
        "       ,  (Case When Grouping(acvPlanCode)=1 Then '合計'  When Grouping(acvOutlayCode)=1 Then Max(用途別名稱) +'合計' When  Grouping(動支編號)=1 Then IsNull(Max(用途別名稱),'') + '合計'  Else Max(摘要) End ) As 摘要 " & vbCrLf
        If parGroupFlag Then
            StrSql += "       , 動支編號 " & vbCrLf
        Else
            ' Ungrouped rows show the number with its level appended, so "X" at acmNo1 2 becomes
            ' "X-2". On rollup rows 動支編號 is null, so the concatenation is also null.
            StrSql += "       , 動支編號 + '-' + Ltrim(IsNull(AcmNo1,'0')) As 動支編號 " & vbCrLf
        End If
        ' 合計 adds the largest single 再簽剩餘數 to the summed 簽證餘額. For example, rows with 30 and 50
        ' remaining and balances 10 and 20 give 50 + 30 = 80, not 110.
        StrSql += "       , (Case When Grouping(動支編號)=1 Then Null  Else Max(經費單位) End) As 經費單位, Max(acmBgtUnitNo) As acmBgtUnitNo, (Case When Grouping(動支編號)=1 Then Null  Else Max(執行單位) End) As 執行單位 " & vbCrLf & _
                    "       , Max(acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf & _
                    "       , Max(acvPlanCode) As acvPlanCode, Max(計畫名稱) As 計畫名稱 " & vbCrLf & _
                    "       , Max(acvOutlayCode) As acvOutlayCode, Max(用途別名稱) As 用途別名稱 " & vbCrLf & _
                    "       , Sum(簽證數) As 簽證數 " & vbCrLf & _
                    "       , Sum(原簽證數) As 原簽證數 " & vbCrLf & _
                    "       , Sum(再簽剩餘數) As 再簽剩餘數  " & vbCrLf & _
                    "       , Sum(實付數) As 實付數 " & vbCrLf & _
                    "       , Sum(暫付數) As 暫付數 " & vbCrLf & _
                    "       , Sum(簽證餘額) As 簽證餘額   " & vbCrLf & _
                    "       , Sum(簽證實支餘額) As 簽證實支餘額  " & vbCrLf & _
                    "       , 0 As 報支剩餘數 " & vbCrLf & _
                    "       , IsNull(Max(再簽剩餘數),0) + IsNull(Sum(簽證餘額),0) As 合計  " & vbCrLf & _
                    "       , Max(acvOutlayYear) As acvOutlayYear, Max(acmYear) As acmYear " & vbCrLf & _
                    "       , (Case When Grouping(動支編號)=1 Then Null  Else Max(acmPayName) End) As acmPayName " & vbCrLf

        ' The name is inserted into the text as given and aliased DS, so it must be a table
        ' reference that the executing connection can see.
        StrSql += "   From   " & parTempTableName & " DS Where 1=1" & vbCrLf

        ' The base query already applies these three filters, and here they are applied again to
        ' the stored rows.
        If parOulYear > 0 Then
            StrSql += " And DS.acvOutlayYear = @parOulYear  " & vbCrLf
        End If
        If parOulCode <> Nothing Then
            StrSql += " And  DS.acvOutlayCode Like @parOulCode  " & vbCrLf
        End If
        If parPlanCode <> Nothing Then
            StrSql += " And DS.acvPlanCode  Like @parPlanCode  " & vbCrLf
        End If

        If parGroupFlag Then
            ' The rollup yields detail, outlay, plan and grand-total levels.
            StrSql += " Group By acvPlanCode, acvOutlayCode, 動支編號 " & vbCrLf
            StrSql += " With Rollup " & vbCrLf
            ' The HAVING clause keeps the grand total, where both plan and outlay are grouped,
            ' along with detail and outlay-subtotal rows; it drops plan subtotals.
            StrSql += " having ( Grouping(acvPlanCode) =1  and Grouping(acvOutlayCode)=1)  Or (Grouping(acvOutlayCode)=0) " & vbCrLf
            ' Each Grouping() term sorts ahead of its column, so a subtotal follows its detail
            ' rows and the grand total comes last.
            StrSql += " Order By   Grouping(acvPlanCode), acvPlanCode, Grouping(acvOutlayCode), acvOutlayCode, Grouping(動支編號), 動支編號 "
        Else
            StrSql += " Group By acvPlanCode, acvOutlayCode, 動支編號, acmNo1 " & vbCrLf
            StrSql += " With Rollup " & vbCrLf
            ' Only detail rows, where acmNo1 is not grouped, and outlay subtotals survive, so this
            ' branch emits no 動支編號, plan or grand totals.
            StrSql += " Having ( Grouping(acmNo1)=0 Or (Grouping(acvOutlayCode) =0 And  Grouping(動支編號)=1 And Grouping(acmNo1)=1  )) " & vbCrLf
            ' Ordering matches the grouped branch, with acmNo1 as the last key so the levels of
            ' one number stay in sequence.
            StrSql += " Order By  Grouping(acvPlanCode), acvPlanCode, Grouping(acvOutlayCode), acvOutlayCode, Grouping(動支編號), 動支編號 , acmNo1 "
        End If

        Return StrSql
    End Function


End Class
