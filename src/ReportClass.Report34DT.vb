' Reports the signed amounts in actVisa/actMain records and their optional follow-on levels
' (actVisa1/actMain1, actVisa2/actMain2), subtracting payments and adjustments to leave remaining
' balances, either per row or grouped. GetReport34DT picks or opens a connection and has
' CreateReprt34TmpDT build a working object from the "##TJ" argument. It then gets the query text
' from GetReport34Sql, binds the filter parameters, runs the query through GetDbTable, and
' releases the working object in Finally. GetReport34SqlV1 only assembles text: it emits an
' optional filter clause with an @-placeholder under the same empty or zero tests the caller uses
' to decide whether to bind that parameter, so the two must be kept in step.
Imports System.Data.SqlClient

Partial Public Class ReportClass

    ''' <summary>
    ''' Returns whatever GetDbTable yields for the built query. Every step (working object, query
    ''' and cleanup) runs on one connection, so the name created at the start stays valid until the
    ''' Finally block releases it.
    ''' </summary>
    Public Shared Function GetReport34DT(ByVal parBDate As String, ByVal parEDate As String, ByVal parAcmYear As Integer _
                                    , Optional ByVal parBgtDepCode As String = Nothing _
                                    , Optional ByVal parWorkDepCode As String = Nothing _
                                    , Optional ByVal parOulYear As Integer = Nothing _
                                    , Optional ByVal parOulCode As String = Nothing _
                                    , Optional ByVal parPlanCode As String = Nothing _
                                    , Optional ByVal parAcmWordNum As String = Nothing _
                                    , Optional ByVal parWorkUserName As String = Nothing _
                                    , Optional ByVal parAcpPayName As String = Nothing _
                                    , Optional ByVal parBizCode As String = Nothing _
                                    , Optional ByVal parAcvAccKind As String = Nothing _
                                    , Optional ByVal parAcvMemo As String = Nothing _
                                    , Optional ByVal parAcvBgtSourceCode As String = Nothing _
                                    , Optional ByVal parExchNoFlag As String = Nothing _
                                    , Optional ByVal parAcvExchNo As String = Nothing _
                                    , Optional ByVal parMoneyKind As String = Nothing _
                                    , Optional ByVal parGroupFlag As Boolean = Nothing _
                                    , Optional ByVal parBMoney As Double = Nothing _
                                    , Optional ByVal parEMoney As Double = Nothing _
                                    , Optional ByRef parCn As SqlConnection = Nothing _
                                    , Optional ByVal parAcmBgtKind As String = Nothing _
                                      ) As Object

        Dim staCn As SqlConnection

        ' When no connection is passed, one is created here, and only that one is closed in
        ' Finally. A caller's connection that arrives closed is opened below and is left open on
        ' return.
        If parCn Is Nothing Then
            staCn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        Else
            staCn = parCn
        End If
        If staCn.State = ConnectionState.Closed Then staCn.Open()

        ' The returned name is used twice: it is written into the query text, and it is later
        ' passed to DelPayDetailTmpDT. parBMoney and parEMoney reach the result only through this
        ' call, since the text builder below does not receive them.
        Dim bPayDetailName As String = CreateReprt34TmpDT(parBDate, parEDate, parAcmYear, parBgtDepCode, parWorkDepCode, parOulYear, parOulCode, parPlanCode, parAcmWordNum, parWorkUserName, parAcpPayName,
                                                      parBizCode, parAcvAccKind, parAcvMemo, parAcvBgtSourceCode, parExchNoFlag, parAcvExchNo, parMoneyKind, parGroupFlag,
                                                      "##TJ", parBMoney, parEMoney, staCn, parAcmBgtKind)

        Dim WorkDt As DataTable
        Dim staCmdTmp As New SqlCommand

        With staCmdTmp
            ' parExchNoFlag, parAcvExchNo, parMoneyKind and parGroupFlag are not bound as
            ' parameters below. They affect the result only through the text produced here and the
            ' working object built above.
            .CommandText = GetReport34Sql(parBDate, parEDate, parAcmYear, parBgtDepCode, parWorkDepCode, parOulYear, parOulCode, parPlanCode, parAcmWordNum, parWorkUserName, parAcpPayName,
                                                      parBizCode, parAcvAccKind, parAcvMemo, parAcvBgtSourceCode, parExchNoFlag, parAcvExchNo, parMoneyKind, parGroupFlag, bPayDetailName, parAcmBgtKind)
            .CommandType = CommandType.Text
            .Connection = staCn

            ' Each Add below is guarded by the same test the text builder uses to emit the
            ' matching placeholder. A placeholder left in the text with no bound value fails when
            ' the command runs.
            Dim cmPar As SqlParameterCollection = .Parameters
            Dim WorkStr As String

            ' The date is bound only if StrToDate returns something non-empty. In V1's text,
            ' @parBDate and @parEDate appear unconditionally in the join conditions.
            WorkStr = ToolsFun.WebDateFun.StrToDate(parBDate, 0) : If WorkStr <> Nothing Then cmPar.Add(New SqlParameter("@parBDate", WorkStr))
            WorkStr = ToolsFun.WebDateFun.StrToDate(parEDate, 0) : If WorkStr <> Nothing Then cmPar.Add(New SqlParameter("@parEDate", WorkStr))
            ' The year is always bound because the joins filter every level by @parAcmYear.
            cmPar.Add(New SqlParameter("@parAcmYear", parAcmYear))

            ' In VB, a String compared with Nothing treats Nothing as "", so both an omitted
            ' argument and an empty string skip the filter.
            If parBgtDepCode <> Nothing Then cmPar.Add(New SqlParameter("@parBgtDepCode", parBgtDepCode))
            If parWorkDepCode <> Nothing Then cmPar.Add(New SqlParameter("@parWorkDepCode", parWorkDepCode))
            ' An Optional Integer defaulted to Nothing is 0, so an omitted year, 0 or a negative
            ' value adds no filter.
            If parOulYear > 0 Then cmPar.Add(New SqlParameter("@parOulYear", parOulYear))
            ' The trailing % turns the Like clause into a prefix match: "21" is bound as "21%" and
            ' matches "2101" or "21".
            If parOulCode <> Nothing Then cmPar.Add(New SqlParameter("@parOulCode", parOulCode & "%"))
            If parPlanCode <> Nothing Then cmPar.Add(New SqlParameter("@parPlanCode", parPlanCode & "%"))
            If parAcmWordNum <> Nothing Then cmPar.Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
            If parWorkUserName <> Nothing Then cmPar.Add(New SqlParameter("@parWorkUserName", parWorkUserName))
            ' The payee name is also matched by prefix, so "AB" matches every payee whose name
            ' starts with "AB".
            If parAcpPayName <> Nothing Then cmPar.Add(New SqlParameter("@parAcpPayName", parAcpPayName & "%"))
            If parBizCode <> Nothing Then cmPar.Add(New SqlParameter("@parBizCode", parBizCode))
            If parAcvAccKind <> Nothing Then cmPar.Add(New SqlParameter("@parAcvAccKind", parAcvAccKind))
            ' The memo is wrapped on both sides, so the text can match anywhere inside the memo.
            If parAcvMemo <> Nothing Then cmPar.Add(New SqlParameter("@parAcvMemo", "%" + parAcvMemo + "%"))
            If parAcvBgtSourceCode <> Nothing Then cmPar.Add(New SqlParameter("@parAcvBgtSourceCode", parAcvBgtSourceCode))
        End With

        Try
            Return ToolsFun.MsDbFun.GetDbTable(staCmdTmp, Nothing, Nothing, -1)
        Catch ex As Exception
            Throw ex
        Finally
            ' Finally runs whether the query succeeds or throws, so the working object is always
            ' released. This happens before the connection is closed because the release needs
            ' that connection.
            DelPayDetailTmpDT(bPayDetailName, staCn)
            If parCn Is Nothing Then staCn.Close()
        End Try

    End Function


    Public Shared Function GetReport34SqlV1(ByVal parBDate As String, ByVal parEDate As String, ByVal parAcmYear As Integer,
                                               Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parWorkDepCode As String = Nothing,
                                               Optional ByVal parOulYear As Integer = Nothing, Optional ByVal parOulCode As String = Nothing,
                                               Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing,
                                               Optional ByVal parWorkUserName As String = Nothing, Optional ByVal parAcpPayName As String = Nothing,
                                               Optional ByVal parBizCode As String = Nothing, Optional ByVal parAcvAccKind As String = Nothing,
                                               Optional ByVal parAcvMemo As String = Nothing, Optional ByVal parAcvBgtSourceCode As String = Nothing,
                                               Optional ByVal parExchNoFlag As String = Nothing, Optional ByVal parAcvExchNo As String = Nothing,
                                               Optional ByVal parMoneyKind As String = Nothing, Optional ByVal parGroupFalg As Boolean = False) As Object

        Dim staStr As String

        ' Grouped form: one row per acvPlanCode, acvOutlayCode, 動支編號 and acmNo1. Descriptive
        ' columns are taken with Max, money columns are summed, and 簽證數 shows Max(原簽證數) rather
        ' than the deepest-level amount.
        If parGroupFalg = True Then
            staStr = " Select " & vbCrLf _
                   & "       Max(簽證日期) As 簽證日期, Max(摘要) As 摘要, 動支編號 " & vbCrLf _
                   & "       , Max(經費單位) As 經費單位, Max(acmBgtUnitNo) As acmBgtUnitNo, Max(執行單位) As 執行單位 " & vbCrLf _
                   & "       , Max(acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf _
                   & "       , Max(acvPlanCode) As acvPlanCode, Max(計畫名稱) As 計畫名稱 " & vbCrLf _
                   & "       , Max(acvOutlayCode) As acvOutlayCode, Max(用途別名稱) As 用途別名稱, Max(原簽證數) As 簽證數 " & vbCrLf _
                   & "       , Max(原簽證數) As 原簽證數 " & vbCrLf _
                   & "       , (Case When Isnull(Max(AcmNo1),0) >0 Then Max(原簽證數) - IsNull(Max( 再簽總數),0) - IsNull(Max(再簽調整總數), 0) Else 0 End ) As 再簽剩餘數  " & vbCrLf _
                   & "       , Sum(IsNull(實付數,0) + IsNull(實付數1,0)) As 實付數 " & vbCrLf _
                   & "       , Sum(IsNull(暫付數,0) - IsNull(實付數1,0)) As 暫付數 " & vbCrLf _
                   & "       , Sum(IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0)) As 簽證餘額   " & vbCrLf _
                   & "       , Sum(IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0)  - IsNull(報支調整, 0) - IsNull(轉正調整,0))  As 簽證實支餘額  " & vbCrLf _
                   & "       , 0 As 報支剩餘數 " & vbCrLf _
                   & "       , (Case When Isnull(Max(AcmNo1),0) >0 Then Max(原簽證數) - IsNull(Max(再簽總數),0) - IsNull(Max(再簽調整總數), 0) Else 0 End ) + Sum(IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0))   As 合計 " & vbCrLf
        Else
            ' Detail form: 動支編號 has acmNo1 appended as text, so 'X12' with acmNo1 2 shows as
            ' 'X122' and one without a V1 row shows as 'X120'. Names in these expressions refer to
            ' DS columns, not to aliases in this list. So 簽證餘額 uses DS's raw 實付數 and 暫付數: with 簽證數
            ' 1000, 實付數 300, 暫付數 200 and 報支調整 50 it is 450. With acmNo1 > 0, 原簽證數 1000, 再簽總數 600
            ' and no adjustment, 再簽剩餘數 is 400 and 合計 is 850.
            staStr = " Select 簽證日期,摘要, 動支編號 + Ltrim(IsNull(acmNo1,0)) As 動支編號 , 經費單位, acmBgtUnitNo, 執行單位, acmWorkUnitNo " & vbCrLf _
                   & "        , acvPlanCode, 計畫名稱, acvOutlayCode, 用途別名稱, 簽證數 " & vbCrLf _
                   & "        , 原簽證數 " & vbCrLf _
                   & "        , (Case When IsNull(AcmNo1,0) >0 Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End ) As 再簽剩餘數  " & vbCrLf _
                   & "        , IsNull(實付數,0) + IsNull(實付數1,0) As 實付數 " & vbCrLf _
                   & "        , IsNull(暫付數,0) - IsNull(實付數1,0) As 暫付數 " & vbCrLf _
                   & "        , IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0)    As 簽證餘額   " & vbCrLf _
                   & "        , IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0)  - IsNull(報支調整, 0) - IsNull(轉正調整,0)  As 簽證實支餘額  " & vbCrLf _
                   & "       , 0 As 報支剩餘數 " & vbCrLf _
                   & "       , (Case When IsNull(AcmNo1,0) >0 Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End )  + (IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0))  As 合計 " & vbCrLf
        End If

        ' DS holds one row per actVisa line joined to its actMain header. Optional V1/M1 and V2/M2
        ' rows are left-joined, and IsNull(V2, V1, V) picks the deepest level present for the
        ' amount and keys.
        staStr += "   From ( " & vbCrLf _
               & " Select Top 100 percent IsNull(M1.acmMarkDate, M.acmMarkDate) As 簽證日期 " & vbCrLf

        ' Grouped rows take the memo from the base header only, so every row folded into one group
        ' carries the same 摘要. Detail rows prefer the M1 memo.
        If parGroupFalg Then
            staStr += "       ,   M.acmMemo  As 摘要 " & vbCrLf
        Else
            staStr += "       , IsNull(M1.acmMemo, M.acmMemo) As 摘要 " & vbCrLf
        End If

        ' The payment sums match actPayVisa and actPayVisa1 on the deepest level's keys, using 0
        ' for missing level-1 and level-2 numbers. A NULL acvPrePayFlag counts as '0', so it goes
        ' to 實付數, not 暫付數. Only the actPayVisa sums are limited to acpPayYear = V.acmYear. Header
        ' dates are built as text, for example year 113, month 3, day 5 → '2024/03/05', and
        ' compared to the date parameters as strings. The parameters must therefore use the same
        ' zero-padded form for the range test to hold.
        staStr += "       , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) As 動支編號 " & vbCrLf _
               & "       , IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo,  M.acmWorkUnitNo)) As acmBgtUnitNo, BD.dptName  As 經費單位 " & vbCrLf _
               & "       , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo, WD.dptName As 執行單位 " & vbCrLf _
               & "       , PE.plnPlanCode As acvPlanCode, PE.plnPlanName As 計畫名稱 " & vbCrLf _
               & "       , O.oulOutlayCode As acvOutlayCode,  O.oulOutlayName As 用途別名稱 " & vbCrLf _
               & "       , IsNull(IsNull(V2.acvMoney, V1.acvMoney), V.acvMoney) As 簽證數 " & vbCrLf _
               & "       , V.acvMoney As 原簽證數, IsNull(V1.acmNo1,0) As acmNo1 " & vbCrLf _
               & "          , ( Select Sum(acvMoney) From actVisa1 V1D Where V1D.acmYear=  V.acmYear " & vbCrLf _
               & "                                   And V1D.acmNo= V.acmNo And V1D.acvNo= V.acvNo " & vbCrLf _
               & "            ) As  再簽總數 " & vbCrLf _
               & "          , ( Select Sum(acvAdjustMoney) From actVisa1 V1D Where V1D.acmYear=  V.acmYear " & vbCrLf _
               & "                                   And V1D.acmNo= V.acmNo And V1D.acvNo= V.acvNo " & vbCrLf _
               & "            ) As  再簽調整總數 " & vbCrLf _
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


        ' Code tables are keyed by the row's outlay year as codCodeVer. The outlay name comes from
        ' a level-1 code that is a prefix of the row's code. 經費單位 is looked up from the base
        ' header's unit (falling back to its work unit), while 執行單位 prefers the M1 work unit.
        staStr += "       Left Join codPlanCode PE On PE.codCodeVer = IsNull(V1.acvOutlayYear, V.acvOutlayYear) And IsNull(V1.acvPlanCode, V.acvPlanCode)  =  PE.plnPlanCode   " & vbCrLf _
                   & "       Left Join codPlanCode PN On PN.codCodeVer = IsNull(V1.acvOutlayYear, V.acvOutlayYear) And IsNull(V1.acvPlanCode, V.acvPlanCode)  Like PN.plnPlanCode +'%' And PN.plnLevel=3 " & vbCrLf _
                   & "       Left Join codOutlayCode O On O.codCodeVer = IsNull(V1.acvOutlayYear, V.acvOutlayYear) And IsNull(V1.acvOutlayCode, V.acvOutlayCode)  Like  O.oulOutlayCode +'%' And O.oulLevel=1 " & vbCrLf _
                   & "       Left Join codDepartName BD On BD.dptCode=IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) " & vbCrLf _
                   & "       Left Join codDepartName WD On WD.dptCode=IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) " & vbCrLf _
                   & "       Left Join codAccKindName K On IsNull(V1.acvAccKind, V.acvAccKind) = K.accKind " & vbCrLf _
                   & "       Left Join codBgtOrigin BO On orgCode = IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) " & vbCrLf _
                   & "       Left Join codBizName BZ On IsNull(V1.acvOutlayYear, V.acvOutlayYear)=BZ.codCodeVer And IsNull(V1.acvBizCode, V.acvBizCode)=BZ.BizCode " & vbCrLf

        ' 1=1 lets every optional filter below begin with And, whichever of them are emitted.
        staStr += " Where 1=1 " & vbCrLf
        ' Each filter uses the same V1-then-V or M1-then-M fallback as the matching DS column, so
        ' it tests the value that is displayed.
        If parBgtDepCode <> Nothing Then staStr += " And IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo,  M.acmWorkUnitNo))=@parBgtDepCode " & vbCrLf
        If parWorkDepCode <> Nothing Then staStr += " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = @parWorkDepCode " & vbCrLf
        If parOulYear > 0 Then staStr += " And IsNull(V1.acvOutlayYear,V.acvOutlayYear) = @parOulYear  " & vbCrLf
        If parOulCode <> Nothing Then staStr += " And  ISNULL(V1.acvOutlayCode, V.acvOutlayCode) Like @parOulCode  " & vbCrLf
        If parPlanCode <> Nothing Then staStr += " And ISNULL( V1.acvPlanCode, V.acvPlanCode)  Like @parPlanCode  " & vbCrLf
        ' The word-number filter keeps rows whose acmNo belongs to any actMain header whose top,
        ' source or own word number, taken in that order, equals the parameter.
        If parAcmWordNum <> Nothing Then staStr += " And  IsNull( V1.acmNo,  V.acmNo) in (Select acmNo From actMain M Where IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum ) "

        ' Each of these clauses starts with a space, so adding no line break still leaves the SQL
        ' tokens separated.
        If parWorkUserName <> Nothing Then staStr += " And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo)=@parWorkUserName "   '承辦人員
        ' M2 is null when no V2 row exists, so the payee falls back to M1 and then to M.
        If parAcpPayName <> Nothing Then staStr += " And IsNull(IsNull(M2.acmPayName, M1.acmPayName), M.acmPayName) Like @parAcpPayName "  '實支賣方
        If parBizCode <> Nothing Then staStr += " And ISNULL(V1.acvBizCode, V.acvBizCode)  = @parBizCode  " & vbCrLf
        If parAcvAccKind <> Nothing Then staStr += " And ISNULL( V1.acvAccKind, V.acvAccKind)  = @parAcvAccKind  " & vbCrLf
        ' The memo is taken from V1, then M1, then V, then M, so a line memo takes precedence over
        ' its header memo at the same level.
        If parAcvMemo <> Nothing Then staStr += " And IsNull(IsNull( V1.acvMemo, M1.acmMemo), IsNull(V.acvMemo, M.acmMemo)) Like @parAcvMemo "
        If parAcvBgtSourceCode <> Nothing Then staStr += " And ISNULL(V1.acvBgtSourceCode, V.acvBgtSourceCode)  = @parAcvBgtSourceCode  " & vbCrLf

        ' Remaining-amount tests are applied outside DS because they use DS's computed sums, which
        ' cannot be referenced in DS's own Where.
        staStr += " ) DS " & vbCrLf

        If parGroupFalg = True Then
            ' Keeps only groups whose summed amount minus payments, actPayVisa1 payments and
            ' adjustments is above zero. Groups that are fully paid or overpaid drop out.
            staStr += " Group By acvPlanCode, acvOutlayCode, 動支編號, acmNo1 " & vbCrLf _
                   & " Having Sum(IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0) - IsNull(報支調整, 0)) >0  " & vbCrLf

            ' parMoneyKind clauses start with And, so they extend the Having clause just written.
            ' Any value other than "0" or "1" adds nothing.
            If parMoneyKind <> Nothing Then
                Select Case parMoneyKind
                    ' "0" keeps groups with some actual payment, counting both actPayVisa and
                    ' actPayVisa1.
                    Case "0" : staStr += " And Sum(IsNull(實付數,0) + IsNull(實付數1,0))  >0 " & vbCrLf
                    ' "1" keeps groups whose prepaid amount, net of actPayVisa1 payments, is still
                    ' positive.
                    Case "1" : staStr += " And Sum(IsNull(暫付數,0) - IsNull(實付數1,0))  >0 " & vbCrLf
                End Select
            End If
        Else
            ' The detail form applies the same remaining-amount rule per row. The optional clauses
            ' below continue this Where.
            staStr += " Where  IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0) - IsNull(報支調整, 0)>0  " & vbCrLf
            If parMoneyKind <> Nothing Then
                Select Case parMoneyKind
                    Case "0" : staStr += " And IsNull(實付數,0) + IsNull(實付數1,0)  >0 " & vbCrLf
                    Case "1" : staStr += " And IsNull(暫付數,0) - IsNull(實付數1,0)  >0 " & vbCrLf
                End Select
            End If
        End If

        ' Sorting by plan, outlay, 動支編號 and then acmNo1 places a record's follow-on levels
        ' directly after one another.
        staStr += " Order By   acvPlanCode, acvOutlayCode, 動支編號, acmNo1  " '2014/4/26 增加 最後 acmNo1
        Return staStr
    End Function

End Class
