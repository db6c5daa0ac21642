Imports ToolsFun.SyneFen
Imports ToolsFun

Partial Public Class ReportClass


    Private Shared Function GetReport34BaseSqlV1( _
                              parBDate As String, _
                             parEDate As String, _
                             parAcmYear As Integer, _
                            Optional ByVal parBgtDepCode As String = Nothing, _
                             Optional ByVal parWorkDepCode As String = Nothing, _
                            Optional ByVal parOulYear As Integer = 0, _
                            Optional ByVal parOulCode As String = Nothing, _
                            Optional ByVal parPlanCode As String = Nothing, _
                            Optional ByVal parAcmWordNum As String = Nothing, _
                            Optional ByVal parWorkUserName As String = Nothing, _
                            Optional ByVal parAcpPayName As String = Nothing, _
                            Optional ByVal parBizCode As String = Nothing, _
                            Optional ByVal parAcvAccKind As String = Nothing, _
                            Optional ByVal parAcvMemo As String = Nothing, _
                            Optional ByVal parAcvBgtSourceCode As String = Nothing, _
                            Optional ByVal parExchNoFlag As String = Nothing, _
                            Optional ByVal parAcvExchNo As String = Nothing _
                            , Optional ByVal parMoneyKind As String = Nothing _
                            , Optional ByVal parGroupFalg As Boolean = False _
                            , Optional parBMoney As Double = 0.0 _
                            , Optional parEMoney As Double = 0.0 _
                             ) As String
        ' The text is assembled in a fixed order: the outer select list, the opening of DS and its
        ' select list, the joins, the optional DS filters, the closing of DS, the outer filters
        ' and then Order By. Each fragment starts with a space or ends with vbCrLf, so tokens stay
        ' apart even where a fragment has no trailing line break.
        Dim resultSql As String = ""


        ' Outer query over DS. Columns are derived from the inner sums, with nulls treated as
        ' 0. For example, 簽證數 1000, 實付數 300, 實付數1 200, 暫付數 400, 報支調整 50 and 轉正調整 0 give: 實付數
        ' 500, 暫付數 200, 簽證餘額 250 and 簽證實支餘額 450.
        resultSql = " Select Top 100 Percent 簽證日期,摘要, 動支編號 As 動支編號 , 經費單位, acmBgtUnitNo, 執行單位, acmWorkUnitNo " & vbCrLf _
                    & "        , acvOutlayYear, acvPlanCode, 計畫名稱, acvOutlayCode, 用途別名稱, 簽證數 " & vbCrLf _
                    & "        , 原簽證數 " & vbCrLf _
                    & "        , (Case When IsNull(AcmNo1,0) >0 Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End ) As 再簽剩餘數  " & vbCrLf _
                    & "        , IsNull(實付數,0) + IsNull(實付數1,0) As 實付數 " & vbCrLf _
                    & "        , IsNull(暫付數,0) - IsNull(實付數1,0) - IsNull(轉正調整,0) As 暫付數 " & vbCrLf _
                    & "        , IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0)    As 簽證餘額   " & vbCrLf _
                    & "        , IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0)  - IsNull(報支調整, 0) - IsNull(轉正調整,0)  As 簽證實支餘額  " & vbCrLf _
                    & "       , 0 As 報支剩餘數 " & vbCrLf _
                    & "       --, (Case When IsNull(AcmNo1,0) >0 Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End )  + (IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0))  As 合計 " & vbCrLf _
                    & "          , 0 As 合計 " & vbCrLf _
                    & "       , acmYear, IsNull(acmNo1,0) As acmNo1, DS.acvNo, DS.acvNo1, acmPayName " & vbCrLf
        ' Opens DS. Its rows come from V joined to M, with V1/M1 and V2/M2 left-joined on top. A
        ' base line therefore yields one row per matching V1 and V2 row, or a single row when
        ' nothing matches. Header dates are compared as text built as (acmYear+1911)/MM/DD with
        ' the month and day zero-padded. For example, year 100, month 3, day 7 gives 2011/03/07,
        ' so @parBDate and @parEDate need that same padded layout. Unlike M and M1, the V2/M2 join
        ' has no date test.
        resultSql &= "   From ( " & vbCrLf _
                    & " Select Top 100 percent IsNull(M1.acmMarkDate, M.acmMarkDate) As 簽證日期 " & vbCrLf

        ' In grouped mode, memo and payee come from the base header only. Otherwise the latest
        ' layer wins: M1 over M for the memo, and M2 over M1 over M for the payee.
        If parGroupFalg Then
            ' Only the base header supplies these two columns here. The payee filter further down
            ' still tests the M2/M1/M value, so a row can match on a name other than the one
            ' shown.
            resultSql &= "       ,   M.acmMemo  As 摘要, M.acmPayName " & vbCrLf
        Else
            ' Neither column reads V1.acvMemo or V.acvMemo, although the memo filter below does.
            resultSql &= "       , IsNull(M1.acmMemo, M.acmMemo) As 摘要, IsNull(IsNull(M2.acmPayName, M1.acmPayName), M.acmPayName) As acmPayName " & vbCrLf
        End If
        ' The displayed number prefers acmTopWordNum, then acmSourWordNum, then acmWordNum.
        ' The number filter below uses the same order.
        resultSql &= "       , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) As 動支編號 " & vbCrLf _
                    & "       , IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo,  M.acmWorkUnitNo)) As acmBgtUnitNo, BD.dptName  As 經費單位 " & vbCrLf _
                    & "       , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo, WD.dptName As 執行單位 " & vbCrLf _
                    & "       , PE.plnPlanCode As acvPlanCode, PE.plnPlanName As 計畫名稱 " & vbCrLf _
                    & "       , IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) As acvOutlayYear " & vbCrLf _
                    & "       , O.oulOutlayCode As acvOutlayCode,  O.oulOutlayName As 用途別名稱 " & vbCrLf _
                    & "       , IsNull(IsNull(V2.acvMoney, V1.acvMoney), V.acvMoney) As 簽證數 " & vbCrLf _
                    & "       , V.acvMoney As 原簽證數, IsNull(V1.acmYear, V.acmYear) As acmYear " & vbCrLf _
                    & "         , IsNull(V1.acmNo1,0) As acmNo1 " & vbCrLf _
                    & "         , IsNull(V1.acvNo, V.acvNo) As acvNo, IsNull(V1.acvNo1,0) As acvNo1 " & vbCrLf _
                    & "          , ( Select Sum(acvMoney) From actVisa1 V1D Where V1D.acmYear=  V.acmYear " & vbCrLf _
                    & "                                   And V1D.acmNo= V.acmNo And V1D.acvNo= V.acvNo " & vbCrLf _
                    & "            ) As  再簽總數 " & vbCrLf _
                    & "          , ( Select Sum(acvAdjustMoney) From actVisa1 V1D Where V1D.acmYear=  V.acmYear " & vbCrLf _
                    & "                                   And V1D.acmNo= V.acmNo And V1D.acvNo= V.acvNo " & vbCrLf _
                    & "            ) As  再簽調整總數 " & vbCrLf _
                    & "          , ( Select Sum(acvAdjustMoney) From actVisa2 V2D Where V2D.acmYear=  V.acmYear " & vbCrLf _
                    & "                         And V2D.acmNo= V.acmNo And V2D.acvNo= V.acvNo  And V2D.acmNo1=IsNull(V1.acmNo1, 0) And V2D.acvNo1=IsNull(V1.acvNo1,0) " & vbCrLf _
                    & "         ) As  決標調整數  " & vbCrLf _
                    & "       , ( Select Sum(acvMoney) From actPayVisa PVD Where PVD.acmYear= IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf _
                    & "                       And PVD.acmNo= IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf _
                    & "                       And PVD.acvNo= IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf _
                    & "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf _
                    & "                       And PVD.acvNo1= IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf _
                    & "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0)  " & vbCrLf _
                    & "                       And PVD.acvNo2= IsNull(V2.acvNo2, 0)  " & vbCrLf _
                    & "                       And PVD.acpPayYear=V.acmYear " & vbCrLf _
                    & "                       And IsNull(PVD.acvPrePayFlag,'0')='0' " & vbCrLf _
                    & "           ) As  實付數 " & vbCrLf _
                    & "       , ( Select Sum(acvMoney) From actPayVisa PVD Where PVD.acmYear= IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf _
                    & "                       And PVD.acmNo= IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf _
                    & "                       And PVD.acvNo= IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf _
                    & "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf _
                    & "                       And PVD.acvNo1= IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf _
                    & "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0)  " & vbCrLf _
                    & "                       And PVD.acvNo2= IsNull(V2.acvNo2, 0)  " & vbCrLf _
                    & "                       And PVD.acpPayYear=V.acmYear " & vbCrLf _
                    & "                       And IsNull(PVD.acvPrePayFlag,'0')='1' " & vbCrLf _
                    & "           ) As  暫付數 " & vbCrLf _
                    & "       , ( Select Sum(acvAdjustMoney) From actPayVisa PVD Where PVD.acmYear= IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf _
                    & "                       And PVD.acmNo= IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf _
                    & "                       And PVD.acvNo= IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf _
                    & "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf _
                    & "                       And PVD.acvNo1= IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf _
                    & "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0)  " & vbCrLf _
                    & "                       And PVD.acvNo2= IsNull(V2.acvNo2, 0)  " & vbCrLf _
                    & "                       And PVD.acpPayYear=V.acmYear " & vbCrLf _
                    & "           ) As  報支調整 " & vbCrLf _
                    & "       , ( Select Sum(acvMoney) From actPayVisa1 PVD Where PVD.acmYear= IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf _
                    & "                       And PVD.acmNo= IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf _
                    & "                       And PVD.acvNo= IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf _
                    & "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf _
                    & "                       And PVD.acvNo1= IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf _
                    & "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0)  " & vbCrLf _
                    & "                       And PVD.acvNo2= IsNull(V2.acvNo2, 0)  " & vbCrLf _
                    & "                       And IsNull(PVD.acvPrePayFlag,'0')='0' " & vbCrLf _
                    & "           ) As  實付數1 " & vbCrLf _
                    & "       , ( Select Sum(acvMoney) From actPayVisa1 PVD Where PVD.acmYear= IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf _
                    & "                       And PVD.acmNo= IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf _
                    & "                       And PVD.acvNo= IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf _
                    & "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf _
                    & "                       And PVD.acvNo1= IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf _
                    & "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0)  " & vbCrLf _
                    & "                       And PVD.acvNo2= IsNull(V2.acvNo2, 0)  " & vbCrLf _
                    & "                       And IsNull(PVD.acvPrePayFlag,'0')='1' " & vbCrLf _
                    & "           ) As  暫付數1 " & vbCrLf _
                    & "       , ( Select Sum(acvAdjustMoney) From actPayVisa1 PVD Where PVD.acmYear= IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf _
                    & "                       And PVD.acmNo= IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf _
                    & "                       And PVD.acvNo= IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf _
                    & "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf _
                    & "                       And PVD.acvNo1= IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf _
                    & "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0)  " & vbCrLf _
                    & "                       And PVD.acvNo2= IsNull(V2.acvNo2, 0)  " & vbCrLf _
                    & "           ) As  轉正調整 " & vbCrLf _
                    & "           From (actVisa V Join actMain M On V.acmYear=@parAcmYear And V.acmYear=M.acmYear And V.acmNo=M.acmNo " & vbCrLf _
                    & "                           And (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(M.acmDay),2))>=@parBDate " & vbCrLf _
                    & "                           And (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(M.acmDay),2))<=@parEDate " & vbCrLf _
                    & "                 )  " & vbCrLf _
                    & "               Left Join ( " & vbCrLf _
                    & "                       actVisa1 V1 Join actMain1 M1 On V1.acmYear=@parAcmYear And M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo) And M1.acmNo1=V1.acmNo1 " & vbCrLf _
                    & "                           And (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(M1.acmDay),2))>=@parBDate " & vbCrLf _
                    & "                           And (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(M1.acmDay),2))<=@parEDate " & vbCrLf _
                    & "                       ) " & vbCrLf _
                    & "                       ON V.acmYear = V1.acmYear And V.acmNo = V1.acmNo And V.acvNo = V1.acvNo  " & vbCrLf _
                    & "               Left Join ( actVisa2 V2 " & vbCrLf _
                    & "                                   Join actMain2 M2 On  V2.acmYear=@parAcmYear and m2.acmYear=@parAcmYear and M2.acmYear=V2.acmYear And M2.acmno=Isnull(V2.acmnoPrv, v2.acmno) And M2.acmNo1=v2.acmNo1 and M2.acmNo2=V2.acmNo2 " & vbCrLf _
                    & "                           ) " & vbCrLf _
                    & "                       ON V2.acmYear = IsNull(V1.acmYear, V.acmYear) And V2.acmNo= IsNull(V1.acmNo, V.acmNo) And V2.acvNo=IsNull(V1.acvNo, V.acvNo) And V2.acmNo1 = IsNull(V1.acmNo1, 0) And V2.acvNo1=IsNull(V1.acvNo1,0)  " & vbCrLf
        ' The code tables are keyed by the layered outlay year through codCodeVer. PE needs an
        ' exact plan code, so acvPlanCode and 計畫名稱 come out null when no such row exists. O
        ' matches any level-1 outlay code that is a prefix of the line's code, so each matching
        ' prefix row yields its own DS row. BD uses the same fallback as the acmBgtUnitNo column,
        ' which keeps the name and the code in step.
        resultSql &= "       Left Join codPlanCode PE On PE.codCodeVer = IsNull(V1.acvOutlayYear, V.acvOutlayYear) And IsNull(V1.acvPlanCode, V.acvPlanCode)  =  PE.plnPlanCode   " & vbCrLf _
                    & "       Left Join codPlanCode PN On PN.codCodeVer = IsNull(V1.acvOutlayYear, V.acvOutlayYear) And IsNull(V1.acvPlanCode, V.acvPlanCode)  Like PN.plnPlanCode +'%' And PN.plnLevel=3 " & vbCrLf _
                    & "       Left Join codOutlayCode O On O.codCodeVer = IsNull(V1.acvOutlayYear, V.acvOutlayYear) And IsNull(V1.acvOutlayCode, V.acvOutlayCode)  Like  O.oulOutlayCode +'%' And O.oulLevel=1 " & vbCrLf _
                    & "       Left Join codDepartName BD On BD.dptCode=IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) " & vbCrLf _
                    & "       Left Join codDepartName WD On WD.dptCode=IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) " & vbCrLf _
                    & "       Left Join codAccKindName K On IsNull(V1.acvAccKind, V.acvAccKind) = K.accKind " & vbCrLf _
                    & "       Left Join codBgtOrigin BO On orgCode = IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) " & vbCrLf _
                    & "       Left Join codBizName BZ On IsNull(V1.acvOutlayYear, V.acvOutlayYear)=BZ.codCodeVer And IsNull(V1.acvBizCode, V.acvBizCode)=BZ.BizCode " & vbCrLf _
                    & " Where 1=1 " & vbCrLf

        ' Each filter below tests the same layered value that the row reports, so it must stay
        ' inside DS where the V, V1, M and M1 aliases exist.
        If parBgtDepCode <> Nothing Then
            ' Example: with M1 absent, M.acmBgtUnitNo null and M.acmWorkUnitNo "A1", the
            ' expression gives "A1", so the row passes when @parBgtDepCode is "A1".
            resultSql &= " And IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo,  M.acmWorkUnitNo))=@parBgtDepCode " & vbCrLf
        End If
        If parWorkDepCode <> Nothing Then
            ' Uses an exact comparison, falling back to the base header when no re-commit header
            ' is joined.
            resultSql &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = @parWorkDepCode " & vbCrLf
        End If
        ' A year of 0 or below means no year filter.
        If parOulYear > 0 Then
            ' @parOulYear is compared with the layered outlay year, the same value that picks the
            ' code-table versions above.
            resultSql &= " And IsNull(V1.acvOutlayYear,V.acvOutlayYear) = @parOulYear  " & vbCrLf
        End If
        ' The code, plan, payee and memo filters use Like. The caller supplies any wildcards.
        ' Without them, the filter is an exact match.
        If parOulCode <> Nothing Then
            ' The re-commit line's outlay code takes precedence over the base line's.
            resultSql &= " And  ISNULL(V1.acvOutlayCode, V.acvOutlayCode) Like @parOulCode  " & vbCrLf
        End If
        If parPlanCode <> Nothing Then
            ' Tested against the raw layered plan code rather than PE.plnPlanCode, so rows without
            ' a plan-table match can still pass.
            resultSql &= " And ISNULL( V1.acvPlanCode, V.acvPlanCode)  Like @parPlanCode  " & vbCrLf
        End If
        ' The number is looked up in actMain rows of the report year. The result is then matched on
        ' acmNo only.
        If parAcmWordNum <> Nothing Then
            ' The V1 join requires V1.acmNo = V.acmNo, so the tested value is always the base
            ' acmNo. Only headers of the report year are searched, so a number that exists only in
            ' another year matches nothing.
            resultSql &= " And  IsNull( V1.acmNo,  V.acmNo) in (Select acmNo From actMain M Where M.acmYear=@parAcmYear And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum ) "
        End If

        If parWorkUserName <> Nothing Then
            ' The stored acmWorkUserNo is compared for equality with @parWorkUserName.
            resultSql &= " And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo)=@parWorkUserName "
        End If
        If parAcpPayName <> Nothing Then
            ' Uses the same three-level payee fallback as the non-grouped display. M2 is in scope
            ' because the V2/M2 join sits in the same From clause.
            resultSql &= " And IsNull(IsNull(M2.acmPayName, M1.acmPayName), M.acmPayName) Like @parAcpPayName "
        End If

        If parBizCode <> Nothing Then
            ' Exact comparison on the layered business code.
            resultSql &= " And ISNULL(V1.acvBizCode, V.acvBizCode)  = @parBizCode  " & vbCrLf
        End If
        If parAcvAccKind <> Nothing Then
            ' Exact comparison on the layered account kind.
            resultSql &= " And ISNULL( V1.acvAccKind, V.acvAccKind)  = @parAcvAccKind  " & vbCrLf
        End If
        ' Memo matching prefers the re-commit line memo, then the re-commit header memo, then
        ' the base line memo, then the base header memo.
        If parAcvMemo <> Nothing Then
            ' A line-level memo wins over any header memo. For example, a null V1.acvMemo with a
            ' non-null M1.acmMemo tests M1.acmMemo before either base value.
            resultSql &= " And IsNull(IsNull( V1.acvMemo, M1.acmMemo), IsNull(V.acvMemo, M.acmMemo)) Like @parAcvMemo "
        End If
        If parAcvBgtSourceCode <> Nothing Then
            ' Exact comparison on the layered budget source code.
            resultSql &= " And ISNULL(V1.acvBgtSourceCode, V.acvBgtSourceCode)  = @parAcvBgtSourceCode  " & vbCrLf
        End If

        ' Closes DS. From here on, only the column aliases selected inside DS can be
        ' referenced.
        resultSql &= " ) DS " & vbCrLf
        ' Keeps rows with a positive actual-payment balance, or a positive balance on the
        ' original amount after advances and adjustments.
        resultSql &= " Where ( IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0) - IsNull(報支調整, 0) - IsNull( 轉正調整 ,0) > 0  " & vbCrLf _
                  & "    Or IsNull(原簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) -IsNull(再簽調整總數,0) -IsNull(決標調整數,0) - IsNull(報支調整, 0) > 0 ) " & vbCrLf

        ' "0" adds a condition for rows with actual payments, and "1" adds one for rows with
        ' advances net of 實付數1. Any other value adds nothing.
        If parMoneyKind <> Nothing Then
            ' The comparison is exact, so "0 " or "00" fall through without adding a condition.
            ' 再簽總數 and 決標調整數 are not in the outer select list, yet these outer conditions and the
            ' Where above can still use them because they are DS columns.
            Select Case parMoneyKind
                Case "0"
                    ' Same expression as the outer 實付數 column, rewritten because the raw DS 實付數 is
                    ' in scope at this point.
                    resultSql &= " And IsNull(實付數,0) + IsNull(實付數1,0)  >0 " & vbCrLf
                Case "1"
                    ' Same expression as the outer 暫付數 column. Example: 暫付數 400, 實付數1 200 and 轉正調整
                    ' 0 give 200, so the row stays.
                    resultSql &= " And IsNull(暫付數,0) - IsNull(實付數1,0) - IsNull(轉正調整,0)  >0 " & vbCrLf
            End Select
        End If

        ' 0 on either bound means that side is open. For example, parBMoney 1000 with
        ' parEMoney 0 produces ">= 1000" alone in every group. A row qualifies when any one of
        ' the six amounts falls in range.
        If Not parBMoney = 0.0 OrElse Not parEMoney = 0.0 Then
            ' Opens a bracket of OR-ed groups, so the amount range adds just one AND term to the
            ' outer Where.
            resultSql &= " And ( " & vbCrLf
            ' Each group below follows the same pattern: a lower bound, " And " only when both
            ' bounds are set, then an upper bound. This pattern keeps every group non-empty,
            ' because at least one bound is non-zero here.
            resultSql &= "  ("
            ' Zero counts as unset, but a negative bound still counts as set and is applied.
            If Not parBMoney = 0.0 Then
                ' The Double is concatenated straight into the text, so no placeholder is needed
                ' for it.
                resultSql &= " 簽證數 >= " & parBMoney
                If Not parEMoney = 0.0 Then
                    resultSql &= " And "
                End If
            End If
            ' With both bounds set, the first group reads "( 簽證數 >= 1000 And  簽證數 <= 5000)" for
            ' 1000 and 5000.
            If Not parEMoney = 0.0 Then
                resultSql &= " 簽證數 <= " & parEMoney
            End If
            ' Closes the current group. Each later group opens with " Or (", which places it under
            ' the bracket opened above.
            resultSql &= ") " & vbCrLf
            ' Tests the base line amount, before any re-commit amount replaces it.
            resultSql &= " Or ("
            If Not parBMoney = 0.0 Then
                resultSql &= " 原簽證數 >= " & parBMoney
                If Not parEMoney = 0.0 Then
                    resultSql &= " And "
                End If
            End If
            If Not parEMoney = 0.0 Then
                resultSql &= " 原簽證數 <= " & parEMoney
            End If
            resultSql &= ") " & vbCrLf
            resultSql &= " Or ("
            ' Example: AcmNo1 2, 原簽證數 1000, 再簽總數 600 and 再簽調整總數 100 give 300. A base row has
            ' AcmNo1 0 and gives 0, so with a positive parBMoney it never qualifies through this
            ' group.
            If Not parBMoney = 0.0 Then
                ' Same expression as the 再簽剩餘數 column, repeated because this condition is
                ' written against DS columns.
                resultSql &= " (Case When IsNull(AcmNo1,0) >0 Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End ) >= " & parBMoney
                If Not parEMoney = 0.0 Then
                    resultSql &= " And "
                End If
            End If
            If Not parEMoney = 0.0 Then
                resultSql &= " (Case When IsNull(AcmNo1,0) >0 Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End ) <= " & parEMoney
            End If
            resultSql &= ") " & vbCrLf
            ' Combined actual payments from both payment tables, as in the outer 實付數 column.
            resultSql &= " Or ("
            If Not parBMoney = 0.0 Then
                resultSql &= " IsNull(實付數,0) + IsNull(實付數1,0)  >= " & parBMoney
                If Not parEMoney = 0.0 Then
                    resultSql &= " And "
                End If
            End If
            If Not parEMoney = 0.0 Then
                resultSql &= " IsNull(實付數,0) + IsNull(實付數1,0)  <= " & parEMoney
            End If
            resultSql &= ") " & vbCrLf
            ' Advance balance group, for advances not yet offset by 實付數1 or 轉正調整.
            resultSql &= " Or ("
            If Not parBMoney = 0.0 Then
                ' Same expression as the outer 暫付數 column. This is needed because DS.暫付數 here
                ' still holds the raw sum.
                resultSql &= " IsNull(暫付數,0) - IsNull(實付數1,0) - IsNull(轉正調整,0)  >= " & parBMoney
                If Not parEMoney = 0.0 Then
                    resultSql &= " And "
                End If
            End If
            If Not parEMoney = 0.0 Then
                resultSql &= " IsNull(暫付數,0) - IsNull(實付數1,0) - IsNull(轉正調整,0)  <= " & parEMoney
            End If
            resultSql &= ") " & vbCrLf
            ' Visa balance group, which subtracts advances as well as actual payments.
            resultSql &= " Or ("
            If Not parBMoney = 0.0 Then
                ' Uses the raw DS 實付數 and 暫付數, matching how the outer 簽證餘額 is computed.
                resultSql &= " IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0) >= " & parBMoney
                If Not parEMoney = 0.0 Then
                    resultSql &= " And "
                End If
            End If
            If Not parEMoney = 0.0 Then
                resultSql &= " IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0) <= " & parEMoney
            End If
            resultSql &= ") " & vbCrLf
            ' Actual-payment balance group, which ignores advances and uses 實付數1 and 轉正調整 instead.
            ' Example: 1000 - 300 - 200 - 50 - 0 = 450.
            resultSql &= " Or ("
            If Not parBMoney = 0.0 Then
                resultSql &= " IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0)  - IsNull(報支調整, 0) - IsNull(轉正調整,0) >= " & parBMoney
                If Not parEMoney = 0.0 Then
                    resultSql &= " And "
                End If
            End If
            If Not parEMoney = 0.0 Then
                resultSql &= " IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0)  - IsNull(報支調整, 0) - IsNull(轉正調整,0) <= " & parEMoney
            End If
            resultSql &= ") " & vbCrLf
            ' Closes the bracket opened before the first group.
            resultSql &= " ) " & vbCrLf
        End If


        ' Sorting by acmNo1 puts the base row (0) before its re-commit layers within each
        ' commitment number.
        resultSql &= " Order By   acvPlanCode, acvOutlayCode, 動支編號, acmNo1  "

        ' The returned string still holds @ placeholders. The caller has to supply every one of
        ' them on the command that runs it.
        Return resultSql
    End Function

End Class
