' Builds and runs a grouped SQL report over payment detail rows, returning one row per document
' word number, vendor and summary, with summed actual, advance and reserved amounts and the visa
' money left. CreatePayDetailTmpDT returns text that is spliced after From and aliased EV. An
' inner DISTINCT select joins EV to the main, sub-main, payment, department, product, group word
' number and Report6 rows, and optional filters add WHERE conditions. The outer select then groups
' the rows and drops groups whose totals are all zero. Each optional filter adds its SQL condition
' and its parameter under the same test, so the two blocks must change together.
Imports System.Data
Imports System.Data.SqlClient
Imports ToolsFun
Imports DB.LSBAct.DatFun
Imports ToolsFun.WebDateFun
Imports DB.SystemData.DatFun.WordFun
Imports DB.LSBAct.DAT.ReportFun

Partial Public Class ReportClass
    '計畫卡
    Private Shared Function GetRpt06DT(Optional ByVal EDateStr As String = Nothing _
            , Optional ByVal SDateStr As String = Nothing _
            , Optional ByVal acmYear As Integer = 0 _
            , Optional ByVal acvOutlayYear As Integer = 0 _
            , Optional ByVal acmBgtUnitNo As String = Nothing _
            , Optional ByVal acmWorkUnitNo As String = Nothing _
            , Optional ByVal plnPlanCode As String = Nothing _
            , Optional ByVal oulOutlayCode As String = Nothing _
            , Optional ByVal parAcmWordNum As String = Nothing _
            , Optional ByVal SelectField As String = Nothing _
            , Optional ByRef SQL As String = Nothing _
            , Optional ByRef Params As IDataParameterCollection = Nothing _
            , Optional ByVal EMonth As Integer = -1 _
            , Optional ByVal SMonth As Integer = -1 _
            , Optional ByVal Filter As String = Nothing _
            , Optional ByVal parCn As SqlConnection = Nothing _
            , Optional ByVal parPayName As String = Nothing) As DataTable
        ' Cn is used only to build the payment detail table below; the report command runs on the
        ' caller's parCn, and Cn is disposed in Finally on success or failure.
        Dim Cn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        ' StrToDate turns both date strings into the form used to build the detail table, and
        ' @SDate and @EDate are added later only when the result is not empty.
        Dim tmpSDate As String = StrToDate(SDateStr, 0)
        Dim tmpEDate As String = StrToDate(EDateStr, 0)
        Dim FilterStr As String = "" '轉出ytd部份
        ' The returned text is inserted directly after From and aliased EV, so every EV column
        ' used below must exist in what it produces.
        Dim PayDetailTmpDT As String = CreatePayDetailTmpDT(tmpEDate, tmpSDate, 5, StrFun.atoi(acmYear), True, True, True, True, True, "##_TA", Cn, False, FilterStr)
        Dim rtnDT As DataTable
        Dim tmpSQL As String

        ' Outer query: Max picks one descriptive value per group, while Sum totals the money
        ' columns over the distinct rows in MyDS.
        tmpSQL += " Select " & vbCrLf
        tmpSQL += "      Max( MyDS.acmBgtYear)  As acmBgtYear  " & vbCrLf
        tmpSQL += "      , Max( 廠商) As 廠商, Max( 摘要) As 摘要, IsNull(Max(決標金額),0) As 決標金額 " & vbCrLf
        tmpSQL += "      , Max(工作計畫) As 工作計畫, Sum(實支金額) As 實支金額 " & vbCrLf
        tmpSQL += "      , Sum(暫付金額 ) As 暫付金額 " & vbCrLf
        tmpSQL += "      , Sum(保留金額) As 保留金額" & vbCrLf
        tmpSQL += "      , Max(MyDS.acmYear) As acmYear, Max(acvPlanCode) as acvPlanCode" & vbCrLf
        tmpSQL += "      , Max( acvOutlayYear) As acvOutlayYear, Max(acvOutlaycode) As acvOutlaycode " & vbCrLf
        tmpSQL += "      , Max(acvPlanCode) As acvPlanCode, Max(acmProdCaseVDate) as acmProdCaseVDate" & vbCrLf
        tmpSQL += "      , Max( acmProdCaseEDate) As acmProdCaseEDate " & vbCrLf
        ' Composite number, where each missing part becomes 0; for example word number A with
        ' acmNo1 3, no acmNo2, acpPayNo 7 and no acpPayNo1 gives "A-3-0-7-0".
        tmpSQL += "      , acmWordNum + '-' + LTrim(IsNull(Max(MyDS.acmno1),0)) +'-' +LTrim(IsNull(Max(MyDS.acmno2),0)) +'-' + LTrim(IsNull(Max(MyDS.acpPayNo),0)) "
        tmpSQL += "+'-' +LTrim(IsNull( Max(MyDS.acppayNo1),0)) As acmWordNum " & vbCrLf
        tmpSQL += "      , Max(MyDS.acmNo1) As acmNo1, Max(IsNull(MyDs.acmNo2,0)) As acmNo2 " & vbCrLf
        tmpSQL += "      , Max(WorkDepName) as WorkDepName, Sum(acvAdjustMoney) As acvAdjustMoney " & vbCrLf
        ' Prefers V1Money over VMoney. For example, VMoney 1000 with actual 600, adjustment 50 and
        ' advance 100 leaves 250. If every row's actual or advance is NULL, that sum counts as 0.
        tmpSQL += "      , IsNull(Max(V1Money), Max(VMoney)) " _
            & " - ( IsNull(Sum(實支金額 ),0) +  sum(acvAdjustMoney) + IsNull(SUM(暫付金額),0) ) As VisaMoneyLeft " & vbCrLf
        ' The mark date prefers acpMarkDateP1 and falls back to acpMarkDateP only when every P1
        ' value in the group is NULL.
        tmpSQL += "      , IsNull(Max(acpMarkDateP1), Max(acpMarkDateP)) AS acpMarkDate " & vbCrLf
        tmpSQL += "      , Max(ContractEDate) As ContractEDate " & vbCrLf
        tmpSQL += "      , Max(ContractBDate) As ContractBDate  " & vbCrLf
        ' NullIF turns blank flags into NULL so that blank and NULL flags fall into one group;
        ' these expressions must stay identical to the Group By list, or SQL Server rejects the
        ' select.
        tmpSQL += "      , NullIF(gov_y,'') As gov_y, NullIF(gov_n, '') As gov_n " & vbCrLf
        tmpSQL += "      , NullIF(auth_a,'') As auth_a , NullIF(auth_s,'') As auth_s, NullIF(auth_o,'') As auth_o  " & vbCrLf
        tmpSQL += "      , NullIF(report_y,'') As report_y, NullIF(report_n,'')  As report_n " & vbCrLf
        tmpSQL += "      , NullIF(judge_y,'') As judge_y, NullIF(judge_n,'') As judge_n " & vbCrLf
        tmpSQL += "      , NullIF(proc_s,'') As proc_s, NullIF(proc_p,'') As proc_p, NullIF(proc_o, '') As proc_o " & vbCrLf
        tmpSQL += "      , NullIF(check_y,'') As check_y ,  NullIF(check_n, '') As check_n " & vbCrLf
        ' Keeps only the last 10 characters of the largest memo1 in the group.
        tmpSQL += "      , Right(max(memo1),10) As memo1  " & vbCrLf
        tmpSQL += "      ,  MAX(FootMemo) As FootMemo " & vbCrLf
        tmpSQL += "  From ( " & vbCrLf
        ' DISTINCT drops duplicate rows that the one-to-many joins below can produce, before the
        ' outer Sum totals them.
        tmpSQL += " Select Distinct  " & vbCrLf
        tmpSQL += "      M.acmBgtYear, EV.AcmYear, "
        ' The vendor comes from the most specific level that has one: the payment row, then
        ' actMain2, then actMain1, then actMain.
        tmpSQL += "IsNull(P.acpPayName, IsNull(M2.acmPayName, IsNull(M1.acmPayName, M.acmPayName ))) as 廠商 " & vbCrLf
        tmpSQL += "       , IsNull(IsNull(IsNull( IsNull(R.acmMemo, EV.acvMemo) , M2.acmMemo) , M1.acmMemo), M.acmMemo)  as 摘要, EV.V2Money  " & vbCrLf
        ' The plan name is taken from the level 3 plan code that is a prefix of acvPlanCode in the
        ' same code version; as a scalar subquery it must match at most one row.
        tmpSQL += "      ,( Select plnPlanName From codPlanCode PND Where PND.codCodeVer = EV.acvOutlayYear " & vbCrLf
        tmpSQL += " And EV.acvPlanCode Like PND.plnPlanCode +'%'  " & vbCrLf
        tmpSQL += " AND (3 BETWEEN plnLevel AND ISNULL(plnLevelEnd, plnLevel))  " & vbCrLf
        tmpSQL += " ) As 工作計畫  " & vbCrLf
        ' The actual amount counts only non-advance rows with kind 11 or more whose year equals
        ' the pay year. Kind 12 or more uses PV1Money, otherwise PVMoney; other rows give NULL,
        ' which Sum ignores.
        tmpSQL += "      , (CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>= 11 AND " _
            & " IsNull(M1.acmYear, M.acmYear)=IsNull(EV.acpPayYear1, EV.acpPayYear) THEN (CASE WHEN EV.acvMoney_Kind>=12 THEN EV.PV1Money ELSE EV.PVMoney END) END) AS 實支金額 " & vbCrLf
        ' The advance amount needs prepay flag '1', kind 11 or more, and the year compared with
        ' acpPayYear only, not acpPayYear1.
        tmpSQL += "      , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind >= 11 AND " _
            & " IsNull(M1.acmYear, M.acmYear)=EV.acpPayYear THEN acvMoney END) AS 暫付金額 " & vbCrLf
        ' The reserved amount takes acvMoney for kinds below 10 and 0 otherwise, so kind 10 adds
        ' to none of the three totals.
        tmpSQL += "      , (CASE WHEN  acvMoney_Kind <10 THEN EV.acvMoney Else 0 END) AS 保留金額 " _
             & " " & vbCrLf
        ' The word number prefers the group word number, then the top, then the source word
        ' number, then the main one; NULLIF lets blank values fall through. The parAcmWordNum
        ' filter repeats this exact expression.
        tmpSQL += "      , IsNull(GW.grpWordNum, ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum))  As acmWordNum " & vbCrLf
        tmpSQL += "      , EV.acvPlanCode, Ev.acvOutlayYear , acvOutlaycode  " & vbCrLf
        tmpSQL += "      , M2.acmProdCaseVDate, M2.acmProdCaseEDate, EV.acmNo1   " & vbCrLf
        tmpSQL += "      , EV.acmNo, EV.acvNo, EV.acvNo1, EV.acmNo2, EV.acvNo2" & vbCrLf
        tmpSQL += "      , EV.acpPayYear, EV.acpPayNo, EV.acvSubNo, EV.acpPayNo1, EV.acvSubNo1 " & vbCrLf
        tmpSQL += "      , WD.dptName As WorkDepName, MP.acmProdCaseKind, EV.acvAdjustMoney, EV.VMoney, EV.V1Money " & vbCrLf
        tmpSQL += "      , EV.acpMarkDateP, EV.acpMarkDateP1 " & vbCrLf
        tmpSQL += "      , R.acmMemo As acmMemoR, R.ContractBDate, R.ContractEDate " & vbCrLf
        tmpSQL += "                , NullIF(gov_y,'') As gov_y, NullIF(gov_n, '') As gov_n " & vbCrLf
        tmpSQL += "                , NullIF(auth_a,'') As auth_a , NullIF(auth_s,'') As auth_s, NullIF(auth_o,'') As auth_o " & vbCrLf
        tmpSQL += "                , NullIF(report_y,'') As report_y, NullIF(report_n,'')  As report_n " & vbCrLf
        tmpSQL += "                , NullIF(judge_y,'') As judge_y, NullIF(judge_n,'') As judge_n  " & vbCrLf
        tmpSQL += "                , NullIF(proc_s,'') As proc_s, NullIF(proc_p,'') As proc_p, NullIF(proc_o, '') As proc_o  " & vbCrLf
        tmpSQL += "                , NullIF(check_y,'') As check_y ,  NullIF(check_n, '') As check_n  " & vbCrLf
        tmpSQL += "                , memo1   " & vbCrLf
        ' The footnote memo is the report memo for the row's year under report code '06'.
        tmpSQL += "                , (Select rptmemo From codReportMemo Where rptYear=EV.acmYear and rptcode='06' ) As FootMemo  " & vbCrLf
        ' The award amount prefers the Report6 value over the detail row's V2Money.
        tmpSQL += "          ,  IsNull(R.V2Money, ev.V2Money) As 決標金額 " & vbCrLf
        tmpSQL += "  From " & vbCrLf
        tmpSQL += PayDetailTmpDT & vbCrLf
        ' Every join to the main tables uses acmNoPrv when present, otherwise acmNo.
        tmpSQL += " EV Left Join actMain M On EV.acmYear= M.acmYear And " _
            & " M.acmNo = IsNull(EV.acmNoPrv, EV.acmNo)  " & vbCrLf
        tmpSQL += " Left Join actMain1 M1 On M1.acmYear = EV.acmYear And " _
            & "M1.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)  And M1.acmNo1=EV.acmNo1  " & vbCrLf
        tmpSQL += " Left Join actMain2 M2 On M2.acmYear = EV.acmYear And " _
            & "M2.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)  And M2.acmNo1=IsNull(EV.acmNo1,0) And M2.acmNo2=EV.acmNo2  " & vbCrLf
        tmpSQL += " Left Join actPay P On P.acmYear = EV.acmYear And " _
            & "P.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)   And EV.acpPayYear=P.acpPayYear And EV.acpPayNo=P.acpPayNo  " & vbCrLf
        tmpSQL += " Left Join codDepartName WD On IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode   " & vbCrLf
        tmpSQL += " Left Join actMainProd MP On MP.acmYear= IsNull(M1.acmYear, M.acmYear)" _
            & " And MP.acmNo=IsNull(M1.acmNo, M.acmNo) And MP.acmNo1=IsNull(M1.acmNo1,0) " & vbCrLf
        tmpSQL += " Left Join rptGroupWordNum GW On GW.acmYear=M.acmYear And GW.acmWordNum=M.acmWordNum " & vbCrLf
        ' EV keys are wrapped in IsNull(...,0) while R keys are not, so a missing EV sub-number
        ' matches a Report6 row stored with 0.
        tmpSQL += " Left Join Report6 R ON " & vbCrLf
        tmpSQL += "      EV.acmYear = R.acmYear " _
            & "And IsNull(EV.acmNoPrv, EV.acmNo) = ISNULL(R.acmNoPrv, R.acmNo) " _
            & "And ISNULL(EV.acvNo, 0) = R.acvNo" & vbCrLf _
            & "        And IsNull(EV.acmNo1,0) = R.acmNo1 And  " _
            & "ISNULL(EV.acvNo1,0)= R.acvNo1 " & vbCrLf _
            & "        And IsNull(EV.acmNo2,0) = R.acmNo2 " _
            & "AND ISNULL(EV.acvNo2,0)= R.acvNo2 " & vbCrLf _
            & "        And IsNull(EV.acpPayYear,0) = R.acpPayYear " _
            & "And IsNull(EV.acpPayNo, 0) = R.acpPayNo " _
            & "And  IsNull(EV.acvSubNo,0)=R.acvSubNo " & vbCrLf _
            & "        And IsNull(EV.acpPayNo1,0)  = R.acpPayNo1 " _
            & "And  Isnull(EV.acvSubNo1,0) = R.acvSubNo1 " & vbCrLf
        ' The year filter is always applied, and @AcmYear is always added below.
        tmpSQL += " Where EV.acmYear=@AcmYear "
        ' In VB a String compared with Nothing is treated as empty, so both Nothing and "" skip
        ' this filter; the same holds for the other string filters.
        If parAcmWordNum <> Nothing Then
            tmpSQL += _
                " And IsNull(GW.grpWordNum, ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum)) =@parAcmWordNum "
        End If
        ' The parameter gets a trailing % below, which makes this a prefix match on the outlay
        ' code.
        If oulOutlayCode <> Nothing Then
            tmpSQL += " And EV.acvOutlayCode like @parOulCode "
        End If
        ' Only a positive outlay year filters; the default 0 includes all years.
        If acvOutlayYear > 0 Then
            tmpSQL += " And EV.acvOutlayYear =@parOulYear "
        End If
        If plnPlanCode <> Nothing Then
            tmpSQL += " And EV.acvPlanCode Like @parPlanCode"
        End If
        If acmBgtUnitNo <> Nothing Then
            tmpSQL += _
                " And IsNull(IsNull(P.acpBgtUnitNo, M1.acmBgtUnitNo), M.acmBgtUnitNo) = @parAcmBgtUnitNo "
        End If
        If acmWorkUnitNo <> Nothing Then
            tmpSQL += " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)   =@parAcmWorkUnitNo " & vbCrLf
        End If
        ' The parameter is wrapped in % on both sides below, so any vendor whose name contains the
        ' text matches.
        If parPayName <> Nothing Then
            tmpSQL += " And  IsNull(P.acpPayName, IsNull(M2.acmPayName, IsNull(M1.acmPayName, M.acmPayName )))" _
            & " Like @parPayName " & vbCrLf
        End If
        ' Closes the inner select so the outer query can group its distinct rows.
        tmpSQL += ")MyDS"
        tmpSQL += " Group By acmWordNum, 廠商, 摘要    " & vbCrLf
        tmpSQL += "   , NullIF(gov_y,''), NullIF(gov_n, '') " & vbCrLf
        tmpSQL += "   , NullIF(auth_a,''), NullIF(auth_s,''), NullIF(auth_o,'')  " & vbCrLf
        tmpSQL += "   , NullIF(report_y,''), NullIF(report_n,'')  " & vbCrLf
        tmpSQL += "   , NullIF(judge_y,''), NullIF(judge_n,'') " & vbCrLf
        tmpSQL += "   , NullIF(proc_s,''), NullIF(proc_p,''), NullIF(proc_o, '') " & vbCrLf
        tmpSQL += "   , NullIF(check_y,''),  NullIF(check_n, '') " & vbCrLf
        ' A group is kept when any total is nonzero. A Sum over only NULLs is NULL and fails its
        ' test, so such groups depend on the reserved total, which is never NULL.
        tmpSQL += " Having  Sum(保留金額) <>0 Or  Sum(實支金額) <>0 OR SUM(暫付金額) <> 0" & vbCrLf
        ' Rows are ordered by budget year, then plan code.
        tmpSQL += " Order  By  Max(acmBgtYear), Max(acvPlanCode) "

        Dim Cmd As New SqlCommand
        With Cmd
            .CommandText = tmpSQL
            .CommandType = CommandType.Text
            ' The command uses the caller's connection, not Cn.
            .Connection = parCn

            With .Parameters
                If tmpSDate <> Nothing Then
                    .Add(New SqlParameter("@SDate", SqlDbType.DateTime))
                    Cmd.Parameters("@SDate").Value = tmpSDate
                End If
                If tmpEDate <> Nothing Then
                    .Add(New SqlParameter("@EDate", SqlDbType.DateTime))
                    Cmd.Parameters("@EDate").Value = tmpEDate
                End If
                ' @AcmYear is sent as SmallInt, so acmYear must fit its range.
                .Add(New SqlParameter("@AcmYear", SqlDbType.SmallInt))
                Cmd.Parameters("@AcmYear").Value = acmYear
                If parAcmWordNum <> Nothing Then
                    .Add(New SqlParameter("@parAcmWordNum", SqlDbType.VarChar))
                    Cmd.Parameters("@parAcmWordNum").Value = parAcmWordNum
                End If
                If acvOutlayYear > 0 Then
                    .Add(New SqlParameter("@parOulYear", SqlDbType.SmallInt))
                    Cmd.Parameters("@parOulYear").Value = acvOutlayYear
                End If

                If oulOutlayCode <> Nothing Then
                    .Add(New SqlParameter("@parOulCode", SqlDbType.VarChar))
                    Cmd.Parameters("@parOulCode").Value = oulOutlayCode & "%"
                End If

                If plnPlanCode <> Nothing Then
                    .Add(New SqlParameter("@parPlanCode", SqlDbType.VarChar))
                    Cmd.Parameters("@parPlanCode").Value = plnPlanCode & "%"
                End If

                If acmBgtUnitNo <> Nothing Then
                    .Add(New SqlParameter("@parAcmBgtUnitNo", SqlDbType.VarChar))
                    Cmd.Parameters("@parAcmBgtUnitNo").Value = acmBgtUnitNo
                End If

                If acmWorkUnitNo <> Nothing Then
                    .Add(New SqlParameter("@parAcmWorkUnitNo", SqlDbType.VarChar))
                    Cmd.Parameters("@parAcmWorkUnitNo").Value = acmWorkUnitNo
                End If
                If parPayName <> Nothing Then
                    .Add(New SqlParameter("@parPayName", SqlDbType.VarChar))
                    Cmd.Parameters("@parPayName").Value = "%" & parPayName & "%"
                End If
            End With
        End With

        ' If the query fails, the message goes to WebMsgFun.Show and the function returns rtnDT
        ' still unassigned, that is Nothing, so callers must handle a Nothing table.
        Try
            rtnDT = MsDbFun.GetDbTable(Cmd)
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
            Return rtnDT
        Finally
            Cn.Dispose()
        End Try

        Return rtnDT
    End Function

End Class
