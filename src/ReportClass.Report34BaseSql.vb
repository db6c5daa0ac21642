Imports System.Data.SqlClient
Imports ToolsFun.WebDateFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.DataGridFun
Imports ToolsFun.FunFormat

Partial Public Class ReportClass
    ''' <summary>
    ''' Builds the report query from the filters, copies its rows into a new table named from
    ''' TmpTableName, and returns that name. The command runs on the caller's connection.
    ''' </summary>
    Public Shared Function CreatePayDetailTmpDT1(ByVal parEDate As String _
                                , ByVal parAcmYear As Integer _
                                , Optional ByVal parBDate As String = Nothing _
                                , Optional ByVal parBgtDepCode As String = Nothing _
                                , Optional ByVal parWorkDepCode As String = Nothing _
                                , Optional ByVal parOulYear As Integer = 0 _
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
                                , Optional ByVal parGroupTxt As String = Nothing _
                                , Optional ByVal TmpTableName As String = Nothing _
                                , Optional ByVal parPassFlag As String = Nothing _
                                , Optional ByRef Conn As SqlConnection = Nothing _
                                ) As String
        '臨時檔檔名
        CreatePayDetailTmpDT1 = Nothing

        Dim strSQL As String
        Dim strTmpTableName As String
        Dim sqlCmd As New SqlCommand

        ' The base text comes from GetReport33BaseSql. The parameters added below must cover every
        ' @ name that text uses, since SQL Server rejects an undeclared variable and the failure
        ' then ends in the Nothing result.
        strSQL = GetReport33BaseSql(parEDate, parAcmYear, parBDate, parBgtDepCode, parWorkDepCode _
                                   , parOulYear, parOulCode, parPlanCode, parAcmWordNum, parWorkUserName _
                                   , parAcpPayName, parBizCode, parAcvAccKind, parAcvMemo, parAcvBgtSourceCode _
                                   , parExchNoFlag, parAcvExchNo, parPassFlag)

        ' The command is set up before its final text exists. CommandText is assigned only once
        ' the SELECT INTO wrapper is built.
        With sqlCmd
            .CommandType = CommandType.Text
            ' No code here opens or closes Conn, so it must already be usable when GetDbVal runs.
            .Connection = Conn
            With .Parameters
                ' StrToDate's result, not parBDate itself, decides whether @parBDate is added and
                ' what value it carries.
                Dim strDate As String = StrToDate(parBDate, 0)
                ' A String compared with Nothing in VB treats Nothing as "", so a null or empty
                ' value leaves the parameter out. The same rule covers the filters below.
                If strDate <> Nothing Then
                    .Add(New SqlParameter("@parBDate", strDate))
                End If
                ' strDate is reused for the end date under the same rule.
                strDate = StrToDate(parEDate, 0)
                If strDate <> Nothing Then
                    .Add(New SqlParameter("@parEDate", strDate))
                End If
                ' The year goes in under two names; the SQL text may use either one.
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@AcmYear", parAcmYear))
                ' Department codes are passed unchanged, with no wildcard added.
                If parBgtDepCode <> Nothing Then
                    .Add(New SqlParameter("@parBgtDepCode", parBgtDepCode))
                End If
                If parWorkDepCode <> Nothing Then
                    .Add(New SqlParameter("@parWorkDepCode", parWorkDepCode))
                End If
                ' Zero or a negative year means no outlay-year filter.
                If parOulYear > 0 Then
                    .Add(New SqlParameter("@parOulYear", parOulYear))
                End If
                If parOulCode <> Nothing Then
                    ' A trailing % gives a prefix match. The payee and memo filters below are
                    ' wrapped in % on both sides to match any part of the text.
                    .Add(New SqlParameter("@parOulCode", parOulCode & "%"))
                End If
                If parPlanCode <> Nothing Then
                    .Add(New SqlParameter("@parPlanCode", parPlanCode & "%"))
                End If
                ' The word number, user name, business code, account kind and budget-source values
                ' go in unchanged, without wildcards.
                If parAcmWordNum <> Nothing Then
                    .Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
                End If
                If parWorkUserName <> Nothing Then
                    .Add(New SqlParameter("@parWorkUserName", parWorkUserName))
                End If
                If parAcpPayName <> Nothing Then
                    .Add(New SqlParameter("@parAcpPayName", "%" & parAcpPayName & "%"))
                End If
                If parBizCode <> Nothing Then
                    .Add(New SqlParameter("@parBizCode", parBizCode))
                End If
                If parAcvAccKind <> Nothing Then
                    .Add(New SqlParameter("@parAcvAccKind", parAcvAccKind))
                End If
                If parAcvMemo <> Nothing Then
                    .Add(New SqlParameter("@parAcvMemo", "%" & parAcvMemo & "%"))
                End If
                If parAcvBgtSourceCode <> Nothing Then
                    .Add(New SqlParameter("@parAcvBgtSourceCode", parAcvBgtSourceCode))
                End If
                ' @parAcvExchNo is added unchanged when given.
                If parAcvExchNo <> Nothing Then
                    .Add(New SqlParameter("@parAcvExchNo", parAcvExchNo))
                End If

            End With
        End With

        ' The suffix adds 20 characters in this order: fraction of a second to seven digits, then
        ' seconds, minutes, hours, month and year. A "#Rpt" prefix becomes 24 characters long.
        ' Calls at different ticks get different names.
        strTmpTableName = TmpTableName & Format(Date.Now, "_fffffffssmmHHMMyyyy")
        ' SQL Server limits temporary table names to 116 characters; this covers "##" names too.
        ' Cutting from the end means a long prefix can lose part of the time suffix. TmpTableName
        ' must be given, because StartsWith runs before the Try.
        If TmpTableName.StartsWith("#") AndAlso strTmpTableName.Length > 116 Then strTmpTableName = Left(strTmpTableName, 116)

        ' SELECT INTO needs every column of the base query to carry a distinct name. The derived
        ' table needs the EV alias.
        strSQL = "SELECT * INTO " & strTmpTableName & " FROM (" & strSQL & ") EV "
        ' The wrapped text is the command's only text. The parameters added above stay on sqlCmd
        ' and serve it.
        sqlCmd.CommandText = strSQL

        ' Any exception returns Nothing in place of a table name, so callers must check for
        ' Nothing before they use the result.
        Try
            ' The value GetDbVal returns is discarded. Reaching the next line without an exception
            ' is what counts as success.
            GetDbVal(sqlCmd, Nothing, Nothing, -1)
            ' Callers get the full name with its time suffix and need it to read the new table.
            Return strTmpTableName
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds the SQL text of a pay-detail query in two levels: an inner derived table DS that
    ''' lines up each visa row V with its optional follow-on layers V1/M1 and V2/M2 and sums the
    ''' related payment and adjustment rows through correlated subqueries, and an outer select that
    ''' turns those sums into the report's balance columns. A filter gets a condition only when its
    ''' argument is non-empty. Its value travels as an @ parameter that the caller must add, while
    ''' the money bounds are written into the text as numbers.
    ''' </summary>
    Private Shared Function GetReport34BaseSql(ByVal parBDate As String _
                                , ByVal parEDate As String _
                                , ByVal parAcmYear As Integer _
                                , Optional ByVal parBgtDepCode As String = Nothing _
                                , Optional ByVal parWorkDepCode As String = Nothing _
                                , Optional ByVal parOulYear As Integer = 0 _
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
                                , Optional ByVal parGroupFalg As Boolean = False _
                                , Optional ByVal parBMoney As Double = 0 _
                                , Optional ByVal parEMoney As Double = 0 _
                                , Optional ByVal parAcmBgtKind As String = Nothing _
                                ) As String

        ' The outer select list built next reads DS columns, not its own aliases, so 簽證餘額
        ' subtracts the raw DS 暫付數 rather than the adjusted one shown. Example: DS 簽證數 1000, 實付數
        ' 300, 實付數1 100, 暫付數 400, 轉正調整 50 and 報支調整 0 give an output 實付數 of 400, 暫付數 250, 簽證餘額 300
        ' and 簽證實支餘額 550. 再簽剩餘數, 報支剩餘數 and 合計 are constant 0 columns.
        Dim strTmp As String
        '可用參數名稱：parBDate(起日),parEDate(迄日),parBgtDepCode(分行代號),parWorkDepCode(業務科)

        strTmp = " Select Top 100 Percent 簽證日期,摘要, 動支編號 As 動支編號 , 經費單位, acmBgtUnitNo, 執行單位, acmWorkUnitNo " & vbCrLf &
        "        , acvOutlayYear, acvPlanCode, 計畫名稱, acvOutlayCode, 用途別名稱, 簽證數 " & vbCrLf &
        "        , 原簽證數 " & vbCrLf &
        "        --, (Case When IsNull(AcmNo1,0) >0 Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End ) As 再簽剩餘數  " & vbCrLf &
        "        , 0 As 再簽剩餘數  " & vbCrLf &
        "        , IsNull(實付數,0) + IsNull(實付數1,0) As 實付數 " & vbCrLf &
        "        , IsNull(暫付數,0) - IsNull(實付數1,0) - IsNull(轉正調整,0) As 暫付數 " & vbCrLf &
        "        , IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0)    As 簽證餘額   " & vbCrLf &
        "        , IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0)  - IsNull(報支調整, 0) - IsNull(轉正調整,0)  As 簽證實支餘額  " & vbCrLf &
        "       , 0 As 報支剩餘數 " & vbCrLf &
        "       --, (Case When IsNull(AcmNo1,0) >0 Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End )  + (IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0))  As 合計 " & vbCrLf &
        "      , 0 As 合計 " & vbCrLf &
        "      , IsNull(原簽證數,0)- IsNull(再簽總數,0)- IsNull(再簽調整總數,0)-IsNull(決標調整數,0) -IsNull(報支調整,0) As 合計1 " & vbCrLf &
        "       , acmYear, IsNull(acmNo1,0) As acmNo1, DS.acvNo, DS.acvNo1, acmPayName " & vbCrLf


        ' Everything appended up to ') DS' forms the derived table DS. V and M must match
        ' @parAcmYear and have a mark date from @parBDate to @parEDate, so the command must always
        ' define those three parameters. V1/M1 and V2/M2 are left-joined, so a row with no
        ' follow-on layer keeps nulls there. The date is rebuilt as text: the year plus 1911, then
        ' month and day padded to two digits. For example, acmYear 100, month 3 and day 7 become
        ' "2011/03/07". The comparison is by string, so it keeps date order only when the
        ' parameters use that same padded form.
        strTmp = strTmp & "   From ( " & vbCrLf & " Select Top 100 percent IsNull(M1.acmMarkDate, M.acmMarkDate) As 簽證日期 " & vbCrLf

        ' With the flag set, memo and payee come from the original record only. Otherwise the
        ' latest layer that has a value wins.
        If parGroupFalg Then
            ' Only M is read here, so follow-on layers never change these two columns.
            strTmp = strTmp & "       ,   M.acmMemo  As 摘要, M.acmPayName " & vbCrLf
        Else
            ' The payee takes the latest layer. With M2 null, M1 "A" and M "B", the result is "A".
            ' The memo skips M2 and looks only at M1, then M. Both branches must yield columns
            ' named 摘要 and acmPayName, because the outer select reads them by those names.
            strTmp = strTmp & "       , IsNull(M1.acmMemo, M.acmMemo) As 摘要, IsNull(IsNull(M2.acmPayName, M1.acmPayName), M.acmPayName) As acmPayName " & vbCrLf
        End If

        ' Uses the top word number, then the source one, then the record's own. The filter on
        ' parAcmWordNum uses the same order, so it matches the value shown.
        strTmp = strTmp & "       , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) As 動支編號 " & vbCrLf &
             "       , IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo,  M.acmWorkUnitNo)) As acmBgtUnitNo, BD.dptName  As 經費單位 " & vbCrLf &
             "       , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo, WD.dptName As 執行單位 " & vbCrLf &
             "       , PE.plnPlanCode As acvPlanCode, PE.plnPlanName As 計畫名稱 " & vbCrLf &
             "       , IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) As acvOutlayYear " & vbCrLf &
             "       , O.oulOutlayCode As acvOutlayCode,  O.oulOutlayName As 用途別名稱 " & vbCrLf &
             "       , IsNull(IsNull(V2.acvMoney, V1.acvMoney), V.acvMoney) As 簽證數 " & vbCrLf &
             "       , V.acvMoney As 原簽證數, IsNull(V1.acmYear, V.acmYear) As acmYear " & vbCrLf &
             "         , IsNull(V1.acmNo1,0) As acmNo1 " & vbCrLf &
             "         , IsNull(V1.acvNo, V.acvNo) As acvNo, IsNull(V1.acvNo1,0) As acvNo1 " & vbCrLf &
             "          , ( Select Sum(acvMoney) From actVisa1 V1D Where V1D.acmYear=  V.acmYear " & vbCrLf &
             "                                   And V1D.acmNo= V.acmNo And V1D.acvNo= V.acvNo " & vbCrLf &
             "            ) As  再簽總數 " & vbCrLf &
             "          , ( Select Sum(acvAdjustMoney) From actVisa1 V1D Where V1D.acmYear=  V.acmYear " & vbCrLf &
             "                                   And V1D.acmNo= V.acmNo And V1D.acvNo= V.acvNo " & vbCrLf &
             "            ) As  再簽調整總數 " & vbCrLf &
             "          , ( Select Sum(acvAdjustMoney) From actVisa2 V2D Where V2D.acmYear=  V.acmYear " & vbCrLf &
             "                         And V2D.acmNo= V.acmNo And V2D.acvNo= V.acvNo  And V2D.acmNo1=IsNull(V1.acmNo1, 0) And V2D.acvNo1=IsNull(V1.acvNo1,0) " & vbCrLf &
             "         ) As  決標調整數  " & vbCrLf &
             "       , ( Select Sum(acvMoney) From actPayVisa PVD Where PVD.acmYear= IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf &
             "                       And PVD.acmNo= IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf &
             "                       And PVD.acvNo= IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf &
             "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf &
             "                       And PVD.acvNo1= IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf &
             "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0)  " & vbCrLf &
             "                       And PVD.acvNo2= IsNull(V2.acvNo2, 0)  " & vbCrLf &
             "                       And PVD.acpPayYear=V.acmYear " & vbCrLf &
             "                       And IsNull(PVD.acvPrePayFlag,'0')='0' " & vbCrLf &
             "           ) As  實付數 " & vbCrLf &
             "       , ( Select Sum(acvMoney) From actPayVisa PVD Where PVD.acmYear= IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf &
             "                       And PVD.acmNo= IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf &
             "                       And PVD.acvNo= IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf &
             "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf &
             "                       And PVD.acvNo1= IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf &
             "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0)  " & vbCrLf &
             "                       And PVD.acvNo2= IsNull(V2.acvNo2, 0)  " & vbCrLf &
             "                       And PVD.acpPayYear=V.acmYear " & vbCrLf &
             "                       And IsNull(PVD.acvPrePayFlag,'0')='1' " & vbCrLf &
             "           ) As  暫付數 " & vbCrLf &
             "       , ( Select Sum(acvAdjustMoney) From actPayVisa PVD Where PVD.acmYear= IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf &
             "                       And PVD.acmNo= IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf &
             "                       And PVD.acvNo= IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf &
             "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf &
             "                       And PVD.acvNo1= IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf &
             "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0)  " & vbCrLf &
             "                       And PVD.acvNo2= IsNull(V2.acvNo2, 0)  " & vbCrLf &
             "                       And PVD.acpPayYear=V.acmYear " & vbCrLf &
             "           ) As  報支調整 " & vbCrLf &
             "       , ( Select Sum(acvMoney) From actPayVisa1 PVD Where PVD.acmYear= IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf &
             "                       And PVD.acmNo= IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf &
             "                       And PVD.acvNo= IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf &
             "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf &
             "                       And PVD.acvNo1= IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf &
             "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0)  " & vbCrLf &
             "                       And PVD.acvNo2= IsNull(V2.acvNo2, 0)  " & vbCrLf &
             "                       And IsNull(PVD.acvPrePayFlag,'0')='0' " & vbCrLf &
             "           ) As  實付數1 " & vbCrLf &
             "       , ( Select Sum(acvMoney) From actPayVisa1 PVD Where PVD.acmYear= IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf &
             "                       And PVD.acmNo= IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf &
             "                       And PVD.acvNo= IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf &
             "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf &
             "                       And PVD.acvNo1= IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf &
             "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0)  " & vbCrLf &
             "                       And PVD.acvNo2= IsNull(V2.acvNo2, 0)  " & vbCrLf &
             "                       And IsNull(PVD.acvPrePayFlag,'0')='1' " & vbCrLf &
             "           ) As  暫付數1 " & vbCrLf &
             "       , ( Select Sum(acvAdjustMoney) From actPayVisa1 PVD Where PVD.acmYear= IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf &
             "                       And PVD.acmNo= IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf &
             "                       And PVD.acvNo= IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf &
             "                       And PVD.acmNo1= IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf &
             "                       And PVD.acvNo1= IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf &
             "                       And PVD.acmNo2= IsNull(V2.acmNo2, 0)  " & vbCrLf &
             "                       And PVD.acvNo2= IsNull(V2.acvNo2, 0)  " & vbCrLf &
             "           ) As  轉正調整 " & vbCrLf &
             "           From (actVisa V Join actMain M On V.acmYear=@parAcmYear And V.acmYear=M.acmYear And V.acmNo=M.acmNo " & vbCrLf &
             "                           And (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(M.acmDay),2))>=@parBDate " & vbCrLf &
             "                           And (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(M.acmDay),2))<=@parEDate " & vbCrLf &
             "                 )  " & vbCrLf &
             "               Left Join ( " & vbCrLf &
             "                       actVisa1 V1 Join actMain1 M1 On V1.acmYear=@parAcmYear And M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo) And M1.acmNo1=V1.acmNo1 " & vbCrLf &
             "                           And (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(M1.acmDay),2))>=@parBDate " & vbCrLf &
             "                           And (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(M1.acmDay),2))<=@parEDate " & vbCrLf &
             "                       ) " & vbCrLf &
             "                       ON V.acmYear = V1.acmYear And V.acmNo = V1.acmNo And V.acvNo = V1.acvNo  " & vbCrLf &
             "               Left Join ( actVisa2 V2 " & vbCrLf &
             "                                   Join actMain2 M2 On  V2.acmYear=@parAcmYear and m2.acmYear=@parAcmYear and M2.acmYear=V2.acmYear And M2.acmno=Isnull(V2.acmnoPrv, v2.acmno) And M2.acmNo1=v2.acmNo1 and M2.acmNo2=V2.acmNo2 " & vbCrLf &
             "                           ) " & vbCrLf &
             "                       ON V2.acmYear = IsNull(V1.acmYear, V.acmYear) And V2.acmNo= IsNull(V1.acmNo, V.acmNo) And V2.acvNo=IsNull(V1.acvNo, V.acvNo) And V2.acmNo1 = IsNull(V1.acmNo1, 0) And V2.acvNo1=IsNull(V1.acvNo1,0)  " & vbCrLf

        ' The payment subqueries appended just before key on the deepest layer that joined (V2,
        ' then V1, then V), with missing level numbers taken as 0. A row with only V therefore
        ' sums payments whose acmNo1, acvNo1, acmNo2 and acvNo2 are all 0. Rows in actPayVisa must
        ' also have acpPayYear equal to V.acmYear; rows in actPayVisa1 need not. A null
        ' acvPrePayFlag counts as '0'. The lookups below prefer V1's year and codes over V's. The
        ' outlay lookup takes the level-1 code that is a prefix of the visa's code, so "2101"
        ' matches "21".
        strTmp = strTmp &
             "       Left Join codPlanCode PE On PE.codCodeVer = IsNull(V1.acvOutlayYear, V.acvOutlayYear) And IsNull(V1.acvPlanCode, V.acvPlanCode)  =  PE.plnPlanCode   " & vbCrLf &
             "       Left Join codPlanCode PN On PN.codCodeVer = IsNull(V1.acvOutlayYear, V.acvOutlayYear) And IsNull(V1.acvPlanCode, V.acvPlanCode)  Like PN.plnPlanCode +'%' And PN.plnLevel=3 " & vbCrLf &
             "       Left Join codOutlayCode O On O.codCodeVer = IsNull(V1.acvOutlayYear, V.acvOutlayYear) And IsNull(V1.acvOutlayCode, V.acvOutlayCode)  Like  O.oulOutlayCode +'%' And O.oulLevel=1 " & vbCrLf &
             "       Left Join codDepartName BD On BD.dptCode=IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo,  M.acmWorkUnitNo)) " & vbCrLf &
             "       Left Join codDepartName WD On WD.dptCode=IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) " & vbCrLf &
             "       Left Join codAccKindName K On IsNull(V1.acvAccKind, V.acvAccKind) = K.accKind " & vbCrLf &
             "       Left Join codBgtOrigin BO On orgCode = IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) " & vbCrLf &
             "       Left Join codBizName BZ On IsNull(V1.acvOutlayYear, V.acvOutlayYear)=BZ.codCodeVer And IsNull(V1.acvBizCode, V.acvBizCode)=BZ.BizCode " & vbCrLf

        ' With 1=1 in place, each optional filter can start with And.
        strTmp = strTmp & " Where 1=1 " & vbCrLf
        ' Each filter below is appended only for a non-empty argument, so the caller must add the
        ' matching parameter exactly when it passes that argument.
        If parBgtDepCode <> Nothing Then
            ' Same fallback as the acmBgtUnitNo column, so the filter checks the value the report
            ' shows.
            strTmp = strTmp & " And IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo,  M.acmWorkUnitNo))=@parBgtDepCode " & vbCrLf
        End If
        ' Filters on the same work unit that the 執行單位 column is looked up by: M1's when present,
        ' else M's.
        If parWorkDepCode <> Nothing Then
            strTmp = strTmp & " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = @parWorkDepCode " & vbCrLf
        End If
        ' Compares the outlay year after the V1-over-V fallback. Zero or a negative year adds no
        ' condition.
        If parOulYear > 0 Then
            strTmp = strTmp & " And IsNull(V1.acvOutlayYear,V.acvOutlayYear) = @parOulYear  " & vbCrLf
        End If
        ' The budget kind is read from M only, never from M1 or M2.
        If parAcmBgtKind <> Nothing Then
            ' A null budget kind counts as '0'.
            strTmp = strTmp & " And IsNull(M.acmBgtKind,'0')= @parAcmBgtKind " & vbCrLf
        End If
        ' Matches by record number rather than by a joined column. A visa row passes when its V1
        ' number, or V's if V1 is absent, belongs to an actMain record of @parAcmYear with that
        ' word number. The subquery's alias M hides the outer M inside it.
        If parAcmWordNum <> Nothing Then
            strTmp = strTmp & " And  IsNull( V1.acmNo,  V.acmNo) in (Select acmNo From actMain M Where M.acmYear=@parAcmYear And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum ) "
        End If
        ' Compared by equality with acmWorkUserNo from M1, falling back to M.
        If parWorkUserName <> Nothing Then
            strTmp = strTmp & " And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo)=@parWorkUserName "
        End If
        ' The pattern comes in ready-made, so any wildcards must already be in @parAcpPayName. The
        ' payee checked here includes M2 whichever way parGroupFalg is set.
        If parAcpPayName <> Nothing Then
            strTmp = strTmp & " And IsNull(IsNull(M2.acmPayName, M1.acmPayName), M.acmPayName) Like @parAcpPayName "
        End If
        ' V1's code wins over V's, as in the lookups joined above.
        If parBizCode <> Nothing Then
            strTmp = strTmp & " And ISNULL(V1.acvBizCode, V.acvBizCode)  = @parBizCode  " & vbCrLf
        End If
        ' Same V1-over-V fallback as the account-kind lookup above.
        If parAcvAccKind <> Nothing Then
            strTmp = strTmp & " And ISNULL( V1.acvAccKind, V.acvAccKind)  = @parAcvAccKind  " & vbCrLf
        End If
        ' The memo falls back through four sources: V1's visa memo, M1's memo, V's visa memo, then
        ' M's memo. The first non-null one is matched with Like.
        If parAcvMemo <> Nothing Then
            strTmp = strTmp & " And IsNull(IsNull( V1.acvMemo, M1.acmMemo), IsNull(V.acvMemo, M.acmMemo)) Like @parAcvMemo "
        End If
        ' Same V1-over-V fallback as the budget-origin lookup above.
        If parAcvBgtSourceCode <> Nothing Then
            strTmp = strTmp & " And ISNULL(V1.acvBgtSourceCode, V.acvBgtSourceCode)  = @parAcvBgtSourceCode  " & vbCrLf
        End If

        ' DS closes here, so the outer list and WHERE see its columns. 再簽總數 and 再簽調整總數 sum every
        ' actVisa1 row under V's year, acmNo and acvNo, whichever V1 joined. 決標調整數 counts only
        ' actVisa2 rows under the joined V1, or under level 0. 合計1 subtracts all of these and 報支調整
        ' from 原簽證數: 10000 less 2000, 500, 300 and 200 leaves 7000.
        strTmp = strTmp & " ) DS " & vbCrLf
        ' Keeps only rows that still have an amount open after actual payments, conversions and
        ' adjustments. Example: 簽證數 5000 with 實付數 3000, 實付數1 1500 and 報支調整 500 leaves 0, so the
        ' row is dropped. Aliases are not visible in a WHERE clause, so the sum is written out
        ' again.
        strTmp = strTmp & " Where  IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0) - IsNull(報支調整, 0) - IsNull( 轉正調整 ,0) > 0  " & vbCrLf & "  " & vbCrLf
        ' These conditions join the outer WHERE with And, after the open-balance test.
        If parMoneyKind <> Nothing Then
            ' "0" keeps rows with an actual payment, and "1" keeps rows with advance still open.
            ' Any other value adds no condition.
            Select Case parMoneyKind
                ' Same sum as the output 實付數. Example: 實付數 0 and 實付數1 200 give 200, so the row
                ' stays.
                Case "0"
                    strTmp = strTmp & " And IsNull(實付數,0) + IsNull(實付數1,0)  >0 " & vbCrLf
                    '暫付款(已報支實付):acvPrePayFlag=0
                Case "1"
                    ' Same adjusted advance as the output 暫付數: 400 less 100 and 50 leaves 250,
                    ' which passes.
                    strTmp = strTmp & " And IsNull(暫付數,0) - IsNull(實付數1,0) - IsNull(轉正調整,0)  >0 " & vbCrLf
                    '暫付款(未報支實付):acvPrePayFlag=1
            End Select
        End If
        ' A row passes when any one of the seven amounts falls in the range, since the groups are
        ' joined by Or. A bound of 0 means no bound, so only one side may be set, and a limit of
        ' exactly 0 cannot be asked for. The bounds are put into the text as numbers, not as
        ' parameters.
        If parBMoney <> 0 OrElse parEMoney <> 0 Then
            ' One bracket wraps all the Or groups, so together they form a single And term with
            ' the earlier conditions.
            strTmp = strTmp & " And ( " & vbCrLf
            strTmp = strTmp & "  ("
            ' With parBMoney 1000 and parEMoney 0, this group becomes "( 簽證數 >= 1000)". With 1000
            ' and 5000 it becomes "( 簽證數 >= 1000 And  簽證數 <= 5000)".
            If parBMoney <> 0 Then
                strTmp = strTmp & " 簽證數 >= " & parBMoney
                ' The And is written only when an upper bound follows, so a one-sided range leaves
                ' no dangling And.
                If parEMoney <> 0 Then
                    strTmp = strTmp & " And "
                End If
            End If
            If parEMoney <> 0 Then
                strTmp = strTmp & " 簽證數 <= " & parEMoney
            End If
            strTmp = strTmp & ") " & vbCrLf
            ' The second group tests V's own amount, before any follow-on layer.
            strTmp = strTmp & " Or ("
            If parBMoney <> 0 Then
                strTmp = strTmp & " 原簽證數 >= " & parBMoney
                If parEMoney <> 0 Then
                    strTmp = strTmp & " And "
                End If
            End If
            If parEMoney <> 0 Then
                strTmp = strTmp & " 原簽證數 <= " & parEMoney
            End If
            strTmp = strTmp & ") " & vbCrLf
            ' The third group tests the re-sign remainder. When acmNo1 is above 0, it is 原簽證數 less
            ' 再簽總數 and 再簽調整總數; otherwise it is 0. Example: 8000, 3000 and 1000 give 4000, while a
            ' row with acmNo1 0 gives 0, which a positive lower bound never passes.
            strTmp = strTmp & " Or ("
            If parBMoney <> 0 Then
                strTmp = strTmp & " (Case When IsNull(AcmNo1,0) >0 Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End ) >= " & parBMoney
                If parEMoney <> 0 Then
                    strTmp = strTmp & " And "
                End If
            End If
            If parEMoney <> 0 Then
                strTmp = strTmp & " (Case When IsNull(AcmNo1,0) >0 Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End ) <= " & parEMoney
            End If
            strTmp = strTmp & ") " & vbCrLf
            ' The fourth group tests the total actual payment, as in the output 實付數.
            strTmp = strTmp & " Or ("
            If parBMoney <> 0 Then
                strTmp = strTmp & " IsNull(實付數,0) + IsNull(實付數1,0)  >= " & parBMoney
                If parEMoney <> 0 Then
                    strTmp = strTmp & " And "
                End If
            End If
            If parEMoney <> 0 Then
                strTmp = strTmp & " IsNull(實付數,0) + IsNull(實付數1,0)  <= " & parEMoney
            End If
            strTmp = strTmp & ") " & vbCrLf
            ' The fifth group tests the adjusted advance, as in the output 暫付數.
            strTmp = strTmp & " Or ("
            If parBMoney <> 0 Then
                strTmp = strTmp & " IsNull(暫付數,0) - IsNull(實付數1,0) - IsNull(轉正調整,0)  >= " & parBMoney
                If parEMoney <> 0 Then
                    strTmp = strTmp & " And "
                End If
            End If
            If parEMoney <> 0 Then
                strTmp = strTmp & " IsNull(暫付數,0) - IsNull(實付數1,0) - IsNull(轉正調整,0)  <= " & parEMoney
            End If
            strTmp = strTmp & ") " & vbCrLf
            ' The sixth group uses the 簽證餘額 formula, which subtracts the raw DS 暫付數.
            strTmp = strTmp & " Or ("
            If parBMoney <> 0 Then
                strTmp = strTmp & " IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0) >= " & parBMoney
                If parEMoney <> 0 Then
                    strTmp = strTmp & " And "
                End If
            End If
            If parEMoney <> 0 Then
                strTmp = strTmp & " IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0) <= " & parEMoney
            End If
            strTmp = strTmp & ") " & vbCrLf

            ' The seventh group uses the same sum the outer WHERE requires to be above 0, so a
            ' negative upper bound can never be met by this group.
            strTmp = strTmp & " Or ("
            If parBMoney <> 0 Then
                strTmp = strTmp & " IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0)  - IsNull(報支調整, 0) - IsNull(轉正調整,0) >= " & parBMoney
                If parEMoney <> 0 Then
                    strTmp = strTmp & " And "
                End If
            End If
            If parEMoney <> 0 Then
                strTmp = strTmp & " IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0)  - IsNull(報支調整, 0) - IsNull(轉正調整,0) <= " & parEMoney
            End If
            strTmp = strTmp & ") " & vbCrLf

            ' Closes the bracket opened before the first group.
            strTmp = strTmp & " ) " & vbCrLf
        End If

        ' The text has no ORDER BY, so row order is left to the server.
        Return strTmp

    End Function

End Class
