' Builds and runs one grouped SQL query that summarizes payment detail per case number for report
' 06. A payment-detail table is first filled by CreatePayDetailTmpDT for the given dates and year.
' Its returned name is placed in the FROM clause of an inner query. That query joins the main,
' sub, pay, department, product, group-word and case-level Report6 records and applies the
' optional filters. An outer query then joins Report6 again at line level, groups and totals the
' rows. Each filter appended to the SQL text has a matching parameter added later under the same
' test, so the two blocks must change together.
Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun.MsgFlag
Imports DB.LSBAct.DAT.ReportFun
Imports ToolsFun
Partial Public Class ReportClass

  Private Shared Function GetRpt06DT_V1(Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing, _
          Optional ByVal acmYear As Integer = 0, _
          Optional ByVal acvOutlayYear As Integer = 0, Optional ByVal acmBgtUnitNo As String = Nothing, _
          Optional ByVal acmWorkUnitNo As String = Nothing, Optional ByVal plnPlanCode As String = Nothing, Optional ByVal oulOutlayCode As String = Nothing, _
          Optional ByVal parAcmWordNum As String = Nothing, _
          Optional ByVal SelectField As String = Nothing, Optional ByRef SQL As String = Nothing, Optional ByRef Params As IDataParameterCollection = Nothing, _
          Optional ByVal EMonth As Integer = -1, Optional ByVal SMonth As Integer = -1, Optional ByVal Filter As String = Nothing, _
          Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parPayName As String = Nothing) As DataTable

    Dim MyDT As DataTable
    Dim MyCn As SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn()
    ' MyS and MyE are later compared with Nothing; in VB an empty string also equals Nothing, so a
    ' blank date leaves its parameter unbound.
    Dim MyS As String = ToolsFun.WebDateFun.StrToDate(SDateStr)
    Dim MyE As String = ToolsFun.WebDateFun.StrToDate(EDateStr)
    ' The end date is passed before the start date, the year goes through atoi, and MyCn is the
    ' connection used to build the detail table; MyCn is disposed only after the query has run.
    Dim MyName = DB.LSBAct.DAT.ReportFun.CreatePayDetailTmpDT(MyE, MyS, _
     REPORT_KIND_FILTER.獨立預算, ToolsFun.StrFun.atoi(acmYear), True, True, True, True, True, "##_TA", MyCn)

    ' For each group, acmBgtYear prefers the outlay year, then the budget year, then the case
    ' year. 摘要 prefers a non-empty Report6 memo and is cut to 30 characters. The composite
    ' acmWordNum turns missing parts into 0, e.g. word A, acmNo1 3, acmNo2 NULL, pay 5, pay1 NULL
    ' gives A-3-0-5-0. VisaMoneyLeft is V1Money (or VMoney) minus paid plus adjustments, e.g. 1000
    ' - 600 + 50 = 450.
    Dim MySQL As String = " Select   IsNull(IsNull(Max(MyDS.acvOutlayYear),Max(acmBgtYear)), Max( MyDS.acmYear)) As acmBgtYear, " _
          & " Max( 廠商) As  廠商 , Left(IsNull(Max(NullIF(acmMemoR,'')), Max( 摘要)),30)  As  摘要 " & vbCrLf _
          & " , IsNull(Convert(varchar, Max(R.V2Money))" & vbCrLf _
          & " , (Case When Max(IsNull(acmProdCaseKind,'0'))='0' Then Convert(varchar, Max(MyDS.V2Money)) Else Convert(varchar, Max(MyDS.V2Money)) End ) ) as 決標金額" & vbCrLf _
          & " , Max(工作計畫) As 工作計畫 " & vbCrLf _
          & " , Sum(實支金額 ) as 實支金額" _
          & ", Sum(暫付金額 ) As 暫付金額 " _
          & ", Sum( 保留金額) As 保留金額" _
          & ", Max(MyDS.acmYear) As acmYear " & vbCrLf _
          & " , Max(acvPlanCode) as acvPlanCode " & vbCrLf _
          & " , Max( acvOutlayYear) As acvOutlayYear " _
          & ", Max(acvOutlaycode) As acvOutlaycode , Max(acvPlanCode)  As acvPlanCode " & vbCrLf _
          & " , IsNull(Max(R.ContractDate), Max(acmProdCaseVDate)) as acmProdCaseVDate" _
          & " , Max( acmProdCaseEDate) As acmProdCaseEDate  " & vbCrLf _
          & " , acmWordNum + '-' + LTrim(IsNull(Max(MyDS.acmno1),0)) +'-' +LTrim(IsNull(Max(MyDS.acmno2),0)) +'-' + LTrim(IsNull(Max(MyDS.acpPayNo),0)) +'-' +LTrim(IsNull( Max(MyDS.acppayNo1),0)) As acmWordNum " & vbCrLf _
          & " , Max(MyDS.acmNo1) As acmNo1, Max(IsNull(MyDs.acmNo2,0)) As acmNo2  " & vbCrLf _
          & " , Max(WorkDepName) as WorkDepName, Sum(acvAdjustMoney) As acvAdjustMoney " & vbCrLf _
          & " , IsNull(Max(V1Money), Max(VMoney))  - Sum(實支金額 ) +  sum(acvAdjustMoney) As VisaMoneyLeft " & vbCrLf _
          & " , IsNull(Max(acpMarkDateP1), Max(acpMarkDateP)) AS acpMarkDate " & vbCrLf _
          & " , Max(R.ContractEDate) As ContractEDate " & vbCrLf _
          & " , Max(R.ContractBDate) As ContractBDate  " _
          & vbCrLf

    ' Empty flag strings become NULL. The Group By repeats these exact expressions, so each
    ' distinct flag combination forms its own row. FootMemo is looked up per group year with
    ' report code 06.
    MySQL &= "  , NullIF(gov_y,'') As gov_y, NullIF(gov_n, '') As gov_n " & vbCrLf _
          & "   , NullIF(auth_a,'') As auth_a , NullIF(auth_s,'') As auth_s, NullIF(auth_o,'') As auth_o  " & vbCrLf _
          & "   , NullIF(report_y,'') As report_y, NullIF(report_n,'')  As report_n " & vbCrLf _
          & "   , NullIF(judge_y,'') As judge_y, NullIF(judge_n,'') As judge_n " & vbCrLf _
          & "   , NullIF(proc_s,'') As proc_s, NullIF(proc_p,'') As proc_p, NullIF(proc_o, '') As proc_o " & vbCrLf _
          & "   , NullIF(check_y,'') As check_y ,  NullIF(check_n, '') As check_n " & vbCrLf _
          & "   , Right(max(memo1),10) As memo1  " & vbCrLf _
          & "   , (Select rptmemo From codReportMemo Where rptYear=Max(MyDS.acmYear) and rptcode='06' ) As FootMemo " & vbCrLf

    MySQL &= "  From ( "
    ' The payee and summary take the most specific value available: pay record, then M2, then M1,
    ' then the main record.
    MySQL &= " Select M.acmBgtYear, EV.AcmYear, IsNull(P.acpPayName, IsNull(M2.acmPayName, IsNull(M1.acmPayName, M.acmPayName ))) as 廠商, IsNull(IsNull(IsNull( EV.acvMemo , M2.acmMemo) , M1.acmMemo), M.acmMemo)  as 摘要, EV.V2Money "
    ' The plan name comes from the code row whose plan code is a prefix of acvPlanCode and whose
    ' level range includes level 3.
    MySQL &= ",( Select plnPlanName From codPlanCode PND Where PND.codCodeVer = EV.acvOutlayYear  And EV.acvPlanCode Like PND.plnPlanCode +'%'  AND (3 BETWEEN plnLevel AND ISNULL(plnLevelEnd, plnLevel))  ) As 工作計畫 "
    ' Only non-prepaid lines of kind 11 or above paid in the case year count as actual spending.
    ' Kind 12 and up uses PV1Money, and kind 11 uses PVMoney. Any other line yields NULL, which
    ' Sum ignores.
    MySQL &= " , (CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>= 11 AND  IsNull(M1.acmYear, M.acmYear)=EV.acpPayYear THEN (CASE WHEN EV.acvMoney_Kind>=12 THEN EV.PV1Money ELSE EV.PVMoney END) END) AS 實支金額 " & vbCrLf
    ' Prepaid lines (flag 1) of kind 11 or above paid in the case year report their full acvMoney
    ' as 暫付金額.
    MySQL &= " , (CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind >= 11 AND  IsNull(M1.acmYear, M.acmYear)=EV.acpPayYear THEN acvMoney END) AS 暫付金額 " & vbCrLf
    ' Kinds below 10 are reserved money; every other kind contributes 0 rather than NULL.
    MySQL &= " ,(CASE WHEN  acvMoney_Kind <10 THEN EV.acvMoney Else 0 END) AS 保留金額 "
    ' Word number priority: group word, then non-empty top word, then non-empty source word, then
    ' the case's own word. The parAcmWordNum filter repeats this expression and must stay
    ' identical to it.
    MySQL &= "  , IsNull(GW.grpWordNum, ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum))  As acmWordNum"
    MySQL &= " ,  EV.acvPlanCode, Ev.acvOutlayYear , acvOutlaycode  "
    MySQL &= " ,  M2.acmProdCaseVDate, M2.acmProdCaseEDate, EV.acmNo1   " & vbCrLf _
       & ", EV.acmNo, EV.acvNo, EV.acvNo1, EV.acmNo2, EV.acvNo2, EV.acpPayYear, EV.acpPayNo, EV.acvSubNo, EV.acpPayNo1, EV.acvSubNo1 " & vbCrLf
    MySQL &= " , WD.dptName As WorkDepName, MP.acmProdCaseKind, EV.acvAdjustMoney, EV.VMoney, EV.V1Money " & vbCrLf _
        & " , EV.acpMarkDateP, EV.acpMarkDateP1 " & vbCrLf _
        & "   , R.acmMemo As acmMemoR, R.ContractEDate " & vbCrLf
    MySQL &= " From " & vbCrLf
    MySQL &= MyName & vbCrLf
    ' Every case-level join uses acmNoPrv when present, so a line carried from a previous case
    ' number attaches to that earlier case.
    MySQL &= " EV Left Join actMain M On EV.acmYear= M.acmYear And  M.acmNo = IsNull(EV.acmNoPrv, EV.acmNo)  " & vbCrLf
    MySQL &= " Left Join actMain1 M1 On M1.acmYear = EV.acmYear And M1.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)  And M1.acmNo1=EV.acmNo1  " & vbCrLf
    MySQL &= " Left Join actMain2 M2 On M2.acmYear = EV.acmYear And M2.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)  And M2.acmNo1=EV.acmNo1 And M2.acmNo2=EV.acmNo2  " & vbCrLf
    MySQL &= " Left Join actPay P On P.acmYear = EV.acmYear And P.acmNo=IsNull(EV.acmNoPrv, EV.acmNo)   And EV.acpPayYear=P.acpPayYear And EV.acpPayNo=P.acpPayNo  " & vbCrLf
    MySQL &= " Left Join codDepartName WD On IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode   " & vbCrLf
    ' Without an M1 row the product join falls back to sub-number 0 of the main case.
    MySQL &= " Left Join actMainProd MP On MP.acmYear= IsNull(M1.acmYear, M.acmYear) And MP.acmNo=IsNull(M1.acmNo, M.acmNo) And MP.acmNo1=IsNull(M1.acmNo1,0) " & vbCrLf
    MySQL &= " Left Join rptGroupWordNum GW On GW.acmYear=M.acmYear And GW.acmWordNum=M.acmWordNum " & vbCrLf
    ' This Report6 join only takes case-level rows, where every line and sub key is 0. A zero key
    ' part in R acts as a wildcard: with R.acmNo1 = 0 and EV.acmNo1 = 4, NullIF gives NULL, IsNull
    ' yields 4, and the row matches.
    MySQL &= "Left Join Report6 R On EV.acmYear =R.acmYear And IsNull(EV.acmNoPrv, EV.acmNo) = R.acmNo And  R.acvNo =0 " & vbCrLf
    MySQL &= "           And IsNull(EV.acmNo1,0) = IsNull(NullIF(R.acmNo1,0), IsNull(EV.acmNo1,0)) And R.acvNo1 =0 " & vbCrLf _
         & "           And IsNull(EV.acmNo2,0) = IsNull(NullIF(R.acmNo2,0), IsNull(EV.acmNo2,0)) And R.acvNo2 =0 " & vbCrLf _
         & "           And IsNull(EV.acpPayYear,0) = IsNull(NullIF(R.acpPayYear,0), IsNull(EV.acpPayYear,0)) And IsNull(EV.acpPayNo, 0) = IsNull(NullIF(R.acpPayNo,0), IsNull(EV.acpPayNo,0)) And  R.acvSubNo =0 " & vbCrLf _
         & "           And IsNull(EV.acpPayNo1,0)  = IsNull(NullIF(R.acpPayNo1,0), IsNull(EV.acpPayNo1,0)) And  R.acvSubNo1 =0 " & vbCrLf
    ' Only the year condition is fixed; each optional filter below is added only when its argument
    ' is non-empty.
    MySQL &= " Where EV.acmYear=@AcmYear "

    If parAcmWordNum <> Nothing Then
      MySQL &= " And IsNull(GW.grpWordNum, ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum)) =@parAcmWordNum "
    End If
    ' LIKE with a trailing % added at bind time makes this a prefix match on the outlay code.
    If oulOutlayCode <> Nothing Then MySQL &= " And EV.acvOutlayCode like @parOulCode "

    If acvOutlayYear > 0 Then MySQL &= " And EV.acvOutlayYear =@parOulYear "
    If plnPlanCode <> Nothing Then MySQL &= " And EV.acvPlanCode Like @parPlanCode"

    ' The budget unit is taken from the pay record first, then M1, then the main record.
    If acmBgtUnitNo <> Nothing Then MySQL &= " And IsNull(IsNull(P.acpBgtUnitNo, M1.acmBgtUnitNo), M.acmBgtUnitNo) = @parAcmBgtUnitNo "
    If acmWorkUnitNo <> Nothing Then MySQL &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)   =@parAcmWorkUnitNo " & vbCrLf

    If parPayName <> Nothing Then MySQL &= " And  IsNull(P.acpPayName, IsNull(M2.acmPayName, IsNull(M1.acmPayName, M.acmPayName ))) Like @parPayName " & vbCrLf

    MySQL &= " ) MyDS " & vbCrLf

    ' The second Report6 join works at line level: acvNo must match and be above 0. A zero on
    ' either side of the other key parts is treated as a wildcard, so a Report6 row that leaves a
    ' sub-number at 0 applies to every sub-number.
    MySQL &= " Left Join Report6 R On MyDS.acmYear =R.acmYear And MyDS.acmNo = R.acmNo And MyDS.acvNo=R.acvNo And R.acvNo> 0" & vbCrLf _
          & "           And IsNull(NullIF(MyDS.acmNo1,0), R.acmNo1) = IsNull(NullIF(R.acmNo1,0), IsNull(MyDS.acmNo1,0)) And IsNull(NullIF(MyDS.acvNo1, 0), R.acvNo1) = IsNull(NullIF(R.acvNo1, 0), IsNull(MyDS.acvNo1,0))  " & vbCrLf _
          & "           And IsNull(NullIF(MyDS.acmNo2, 0), R.acmNo2) =IsNull(NullIF(R.acmNo2, 0), IsNull(MyDS.acmNo2,0)) And IsNull(NullIF(MyDS.acvNo2, 0), R.acvNo2) = IsNull(NullIF(R.acvNo2, 0), IsNull(MyDS.acvNo2,0))  " & vbCrLf _
          & "           And IsNull(NullIF(MyDS.acpPayYear,0),R.acpPayYear) = IsNull(NullIF(R.acpPayYear,0), IsNull(MyDS.acpPayYear,0))  And IsNull(NullIF(MyDS.acpPayNo,0), R.acpPayNo) = IsNull(NullIF(R.acpPayNo,0), IsNull(MyDS.acpPayNo,0))   And IsNull(NullIF(MyDS.acvSubNo,0), R.acvSubNo) = IsNull(NullIF(R.acvSubNo,0), IsNull(MyDS.acvSubNo,0)) " & vbCrLf _
          & "           And IsNull(NullIF(MyDS.acpPayNo1,0),R.acpPayNo1) = IsNull(NullIF(R.acpPayNo1,0), IsNull(MyDS.acpPayNo1,0)) And IsNull(NullIF(MyDS.acvSubNo1,0), IsNull(R.acvSubNo1,0)) = IsNull(NullIF( R.acvSubNo1,0), IsNull(MyDS.acvSubNo1,0))   " & vbCrLf

    ' Rows sharing word number, payee, memo and all flags collapse into one line; the other
    ' columns are taken with Max or Sum.
    MySQL &= " Group By acmWordNum, 廠商,ISNULL(acmMemoR,摘要)   " & vbCrLf
    MySQL &= "   , NullIF(gov_y,''), NullIF(gov_n, '') " & vbCrLf _
        & "   , NullIF(auth_a,''), NullIF(auth_s,''), NullIF(auth_o,'')  " & vbCrLf _
        & "   , NullIF(report_y,''), NullIF(report_n,'')  " & vbCrLf _
        & "   , NullIF(judge_y,''), NullIF(judge_n,'') " & vbCrLf _
        & "   , NullIF(proc_s,''), NullIF(proc_p,''), NullIF(proc_o, '') " & vbCrLf _
        & "   , NullIF(check_y,''),  NullIF(check_n, '') " & vbCrLf
    ' Groups with nothing reserved and nothing spent are dropped. A group holding only prepaid
    ' lines has a 保留金額 sum of 0 and a 實支金額 sum of NULL, so it fails both tests.
    MySQL &= " Having  Sum(保留金額) <>0 Or  Sum(實支金額) <>0 " & vbCrLf
    MySQL &= " Order  By  Max(acmBgtYear), Max(acvPlanCode) "

    Dim MyCmd As New System.Data.SqlClient.SqlCommand
    With MyCmd
      .CommandText = MySQL : .CommandType = CommandType.Text : .Connection = parCn
      With .Parameters
        ' The date parameters are bound only when the matching date string was parsed to a
        ' non-empty value.
        If MyS <> Nothing Then .Add(New SqlParameter("@SDate", SqlDbType.DateTime)) : MyCmd.Parameters("@SDate").Value = MyS
        If MyE <> Nothing Then .Add(New SqlParameter("@EDate", SqlDbType.DateTime)) : MyCmd.Parameters("@EDate").Value = MyE
        .Add(New SqlParameter("@AcmYear", SqlDbType.SmallInt)) : MyCmd.Parameters("@AcmYear").Value = acmYear

        If parAcmWordNum <> Nothing Then .Add(New SqlParameter("@parAcmWordNum", SqlDbType.VarChar)) : MyCmd.Parameters("@parAcmWordNum").Value = parAcmWordNum
        If acvOutlayYear > 0 Then .Add(New SqlParameter("@parOulYear", SqlDbType.SmallInt)) : MyCmd.Parameters("@parOulYear").Value = acvOutlayYear

        ' % is appended so the outlay and plan codes match as prefixes.
        If oulOutlayCode <> Nothing Then .Add(New SqlParameter("@parOulCode", SqlDbType.VarChar)) : MyCmd.Parameters("@parOulCode").Value = oulOutlayCode & "%"
        If plnPlanCode <> Nothing Then .Add(New SqlParameter("@parPlanCode", SqlDbType.VarChar)) : MyCmd.Parameters("@parPlanCode").Value = plnPlanCode & "%"
        If acmBgtUnitNo <> Nothing Then .Add(New SqlParameter("@parAcmBgtUnitNo", SqlDbType.VarChar)) : MyCmd.Parameters("@parAcmBgtUnitNo").Value = acmBgtUnitNo
        If acmWorkUnitNo <> Nothing Then .Add(New SqlParameter("@parAcmWorkUnitNo", SqlDbType.VarChar)) : MyCmd.Parameters("@parAcmWorkUnitNo").Value = acmWorkUnitNo

        ' The payee name is wrapped in % on both sides, so any name containing the text matches.
        If parPayName <> Nothing Then .Add(New SqlParameter("@parPayName", SqlDbType.VarChar)) : MyCmd.Parameters("@parPayName").Value = "%" & parPayName & "%"
      End With
    End With
    ' On any exception the message is shown through WebMsgFun and the function returns Nothing.
    Try
      MyDT = MsDbFun.GetDbTable(MyCmd)

    Catch ex As Exception
      WebMsgFun.Show(ex.Message)

    Finally
      ' MyCn is disposed whether or not the query succeeded; parCn is left open for the caller.
      MyCn.Dispose()
    End Try
    Return MyDT

  End Function


End Class
