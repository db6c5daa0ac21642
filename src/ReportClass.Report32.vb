' Builds and runs the SQL for two expense reports and returns their rows as DataTables.
' GetReport32BaseSql selects payment voucher lines from two sources joined by UNION ALL, and
' GetReport32Sql and GetReport32TotalSql each wrap that text as a derived table DS. They add plan,
' outlay, department and fund-kind lookups, detail rows for one and ROLLUP totals for the other.
' GetReport32AllSql unions these with the text from GetVisaMoneyDTV1 and fixes the display order.
' GetReport32DT first calls CreatePayDetailTmpDT on an open connection and passes its result to
' GetReport32AllSql as the temporary table name. It then binds every placeholder the composed text
' may use and reads the table.
Imports System.Data.SqlClient
Imports ToolsFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.StrFun
Imports System.Data
Imports MyToolFun.CommFun
Imports System.Web
Imports System.Text.RegularExpressions
Imports DB.LSBAct.DAT

Partial Public Class ReportClass


    ''' <summary>
    ''' Gets its SQL text from GetReport31TotalSql and binds the placeholders that text can use; the
    ''' optional arguments decide both which clauses are built and which parameters are added.
    ''' </summary>
    Public Shared Function GetReport31TotalDT(ByVal parAcmYear As Integer, Optional ByVal parEDate As String = Nothing, _
                                              Optional ByVal parPlanCode As String = Nothing, _
                                              Optional ByVal parOulCode As String = Nothing, _
                                              Optional ByVal parBgtDepCode As String = Nothing, _
                                              Optional ByVal parOrderTxt As String = Nothing, _
                                              Optional ByVal parGetGroupByFlag As String = "1") As DataTable

        ' The command owns the connection created below, and the Finally block closes that
        ' connection and disposes the command whether the read succeeds or throws.
        Dim MyComm As New SqlCommand
        Try

            With MyComm
                .Connection = MsDbFun.NewConn()
                .CommandText = GetReport31TotalSql(parAcmYear, parEDate, parPlanCode, parOulCode, parBgtDepCode, parOrderTxt, parGetGroupByFlag)
                .CommandType = CommandType.Text
                With .Parameters

                    .Add(New SqlParameter("@parAcmYear", SqlDbType.SmallInt))
                    MyComm.Parameters("@parAcmYear").Value = parAcmYear

                    ' A null or empty date adds no parameter; otherwise the text is passed through
                    ' WebDateFun.StrToDate before binding, so the SQL compares against its output
                    ' and not the raw input.
                    If parEDate <> Nothing Then
                        Dim xDate As String = WebDateFun.StrToDate(parEDate, Caccount.ZH_TW)
                        .Add(New SqlParameter("@parEDate", SqlDbType.VarChar))
                        MyComm.Parameters("@parEDate").Value = xDate
                    End If

                    If parPlanCode <> Nothing Then
                        Dim vYear, vCode As String
                        ' A colon after the first character splits "year:code", and only the code
                        ' is sent, as a prefix. With the colon at position 0 the whole string is used.
                        If parPlanCode.IndexOf(":") > 0 Then
                            vYear = parPlanCode.Split(":")(0)
                            vCode = parPlanCode.Split(":")(1)
                        Else
                            vYear = parAcmYear
                            vCode = parPlanCode
                        End If
                        .Add(New SqlParameter("@parPlanCode", SqlDbType.VarChar))
                        ' The trailing "%" makes the Like in the SQL a prefix match, so "51" also
                        ' returns plan codes such as "5101" and "510203".
                        MyComm.Parameters("@parPlanCode").Value = vCode & "%"
                    End If

                    If parOulCode <> Nothing Then
                        Dim vYear, vCode As String
                        If parOulCode.IndexOf(":") > 0 Then
                            vYear = parOulCode.Split(":")(0)
                            vCode = parOulCode.Split(":")(1)
                        Else
                            vYear = parAcmYear
                            vCode = parOulCode
                        End If
                        .Add(New SqlParameter("@parOulCode", SqlDbType.VarChar))
                        ' Unlike the plan code, this value is bound as given, with no "%" added.
                        MyComm.Parameters("@parOulCode").Value = vCode
                    End If

                End With
            End With


            ' The connection is opened only after the text and all parameters are set, so a
            ' failure while building the command never leaves an open connection behind.
            MyComm.Connection.Open()
            GetReport31TotalDT = GetDbTable(MyComm)

        Catch ex As Exception
            ' Rethrowing with Throw ex resets the exception's stack trace to this line.
            Throw ex
        Finally
            CloseConn(MyComm.Connection)
            MyComm.Dispose()
        End Try

    End Function


    'getReportData.C31_Total.aspx 報支數表帛付款憑單資料集
    Public Shared Function GetReport32BaseSql(ByVal parAcmYear As Integer, Optional ByVal parEDate As String = Nothing, _
  Optional ByVal parAccKind As String = Nothing, _
  Optional ByVal parPlanCode As String = Nothing, _
  Optional ByVal parOulCode As String = Nothing, _
  Optional ByVal parBgtDepCode As String = Nothing, _
  Optional ByVal parSelectTxt As String = Nothing, _
  Optional ByVal parOrderTxt As String = Nothing, _
  Optional ByVal parPassFlag As String = Nothing) As String

        ' The first branch reads lines from actPayVisa joined to actPay; the second branch below
        ' reads lines from actPayVisa1/actPay1. The two branches must keep the same column count
        ' and order because UNION ALL matches columns by position.
        GetReport32BaseSql = "  Select " & vbCrLf & _
        "       PV.acmYear, PV.acmNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2 " & vbCrLf & _
        "      , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo, PV.acmNoPrv, Null As acpPayNo1 " & vbCrLf & _
        "      , PV.acvAccKind, PV.acvPlanCode, PV.acvOutlayYear, PV.acvOutlayCode " & vbCrLf & _
        "      , (Case When IsNull(P.acpPassFlag,'0')='1' Then IsNull(IsNull(PV.acvPassMoney, acvMoney),0) Else IsNull(acvMoney,0) End ) As acvMoney " & vbCrLf & _
        "      , IsNull(NullIF(PV.acvMemo,''), P.acpMemo) As acvMemo " & vbCrLf & _
        "      , PV.acvExchNo,  PV.acvPassMoney " & vbCrLf & _
        "      , IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo) As acpBgtUnitNo, Null As acvExchNo1 , PV.acvPrePayFlag  " & vbCrLf & _
        "      , (Case When IsNull(PV.acvPrePayFlag, '0') ='1' Then (Case When IsNull(P.acpPassFlag,'0')='1' Then IsNull(IsNull(PV.acvPassMoney, PV.acvMoney),0) Else IsNull(PV.acvMoney,0) End ) End) As acvTempPay  " & vbCrLf & _
        "      , (Case When IsNull(PV.acvPrePayFlag, '0') ='0' Then (Case When IsNull(P.acpPassFlag,'0')='1' Then IsNull(IsNull(PV.acvPassMoney, PV.acvMoney),0) Else IsNull(PV.acvMoney,0) End ) End) As acvRealPay  " & vbCrLf & _
        "      , IsNull(P.acpPassDate, P.acpMarkDate) As acpMarkDate" & _
        " , Null As acvAdjustMoney " & vbCrLf & _
        "  From actPayVisa PV Join actPay P ON  " & vbCrLf & _
        "                  PV.acmYear= P.acmYear AND IsNull(PV.acmNoPrv, PV.acmNo) = P.acmNo  " & vbCrLf & _
        "              AND PV.acpPayYear = P.acpPayYear And PV.acpPayNo = P.acpPayNo  " & vbCrLf
        ' These conditions are appended straight after the ON clause, so the date limit becomes
        ' part of the inner join and drops lines whose payment falls after @parEDate.
        If parEDate <> Nothing Then

            If If(parPassFlag, "") = "1" Then
                GetReport32BaseSql &= "AND  IsNull(P.acpPassDate, P.acmDate) <=@parEDate " & vbCrLf

            Else
                ' The pay date is built as text by adding 1911 to acpPayYear and zero-padding
                ' month and day. Year 112, month 3, day 5 gives "2023/03/05", which is then
                ' compared as a string with @parEDate.
                GetReport32BaseSql &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@parEDate " & vbCrLf
            End If

        End If

        ' Lines whose chosen amount is 0, and lines that already have an acvExchNo, are left out.
        GetReport32BaseSql &= "      Where PV.acmYear =@parAcmYear " & vbCrLf & _
        "              And (Case When IsNull(P.acpPassFlag,'0')='1' Then IsNull(IsNull(PV.acvPassMoney, acvMoney),0) Else IsNull(acvMoney, 0) End ) <>0 And   IsNull(PV.acvExchNo, '') =''  "

        ' The pass flag is written into the text as a literal with single quotes doubled, and not
        ' bound as a parameter. The '0' default makes a null acpPassFlag match "0".
        If parPassFlag <> Nothing Then
            GetReport32BaseSql &= " And IsNull(P.acpPassFlag,'0')='" & parPassFlag.Replace("'", "''") & "' " & vbCrLf
        End If
        If parAccKind <> Nothing Then
            GetReport32BaseSql &= " And  PV.acvAccKind  =@parAccKind  "
        End If
        If parPlanCode <> Nothing Then
            GetReport32BaseSql &= " And PV.acvPlanCode Like @parPlanCode  "
        End If
        If parOulCode <> Nothing Then
            GetReport32BaseSql &= " And  PV.acvOutlayCode Like @parOulCode  "
        End If
        If parBgtDepCode <> Nothing Then
            GetReport32BaseSql &= " And IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo) =@parBgtDepCode "
        End If

        ' UNION ALL keeps duplicates, so a line present in both sources is counted twice in the
        ' later sums.
        GetReport32BaseSql &= vbCrLf & " Union All " & vbCrLf
        ' Columns from PV1 override the PV values when they are present, and the coded columns
        ' fall back to PV through IsNull.
        GetReport32BaseSql &= "  Select " & vbCrLf & _
          "       PV1.acmYear, PV.acmNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2 " & vbCrLf & _
          "      , PV1.acpPayYear, PV1.acpPayNo, PV.acvSubNo, PV.acmNoPrv, PV1.acpPayNo1 " & vbCrLf & _
          "      , IsNull(PV1.acvAccKind, PV.acvAccKind) As acvAccKind " & vbCrLf & _
          "      , IsNull(PV1.acvPlanCode, PV.acvPlanCode) As acvPlanCode " & vbCrLf & _
          "      , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) As acvOutlayYear  " & vbCrLf & _
          "      , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) As acvOutlayCode " & vbCrLf & _
          "      , PV1.acvMoney, IsNull(NullIF(PV1.acvMemo,''), P1.acpMemo) As acvMemo " & vbCrLf & _
          "      , PV1.acvExchNo, PV1.acvPassMoney " & vbCrLf & _
          "      , IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo) As acpBgtUnitNo " & vbCrLf & _
          "      , PV1.acvExchNo1,  PV1.acvPrePayFlag    " & vbCrLf & _
          "      , (Case When IsNull(PV1.acvPrePayFlag, '0') ='1' Then (Case When IsNull(P1.acpPassFlag,'0')='1' Then IsNull(IsNull(PV1.acvPassMoney, PV1.acvMoney),0) Else IsNull(PV1.acvMoney,0) End ) End) As acvTempPay  " & vbCrLf & _
          "      , (Case When IsNull(PV1.acvPrePayFlag, '0') ='0' Then (Case When IsNull(P1.acpPassFlag,'0')='1' Then IsNull(IsNull(PV1.acvPassMoney, PV1.acvMoney),0) Else IsNull(PV1.acvMoney,0) End ) End) As acvRealPay  " & vbCrLf & _
          "      , IsNull(P1.acpPassDate, P1.acpMarkDate) As acpMarkDate, PV1.acvAdjustMoney " & vbCrLf
        ' PV1 must match PV on every key column, so only lines with a counterpart in actPayVisa
        ' are returned by this branch.
        GetReport32BaseSql &= " From actPayVisa PV " & vbCrLf & _
  "   Join  actPayVisa1 PV1 ON " & vbCrLf & _
  "               PV.acmYear = PV1.acmYear And PV.acmNo = PV1.acmNo And PV.acvNo = PV1.acvNo " & vbCrLf & _
  "           And PV.acmNo1 = PV1.acmNo1 And PV.acvNo1 = PV1.acvNo1 " & vbCrLf & _
  "           And PV.acmNo2 = PV1.acmNo2 And PV.acvNo2 = PV1.acvNo2 " & vbCrLf & _
  "           And PV.acpPayYear = PV1.acpPayYear And PV.acpPayNo = PV1.acpPayNo And PV.acvSubNo = PV1.acvSubNo " & vbCrLf & _
  "   Join actPay1 P1 On PV1.acmYear=P1.acmYear And IsNull(PV1.acmNoPrv, PV1.acmNo) = P1.acmNo " & vbCrLf & _
  "                           And PV1.acpPayYear=P1.acpPayYear And PV1.acpPayNo=P1.acpPayNo And PV1.acpPayNo1=P1.acpPayNo1  " & vbCrLf

        ' As in the first branch, the date limit is added to the ON clause of the actPay1 join,
        ' here using P1's dates.
        If parEDate <> Nothing Then

            If If(parPassFlag, "") = "1" Then
                GetReport32BaseSql &= "AND IsNull(P1.acpPassDate, P1.acmDate)<=@parEDate " & vbCrLf

            Else
                GetReport32BaseSql &= "AND (LTRIM(P1.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<=@parEDate " & vbCrLf
            End If

        End If

        ' actPay is left joined here, so a missing header row only leaves acpBgtUnitNo null and
        ' does not remove the line.
        GetReport32BaseSql &= "   Left Join actPay P On P.acmYear=P1.acmYear And P.acmNo=P1.acmNo And P.acpPayYear =P1.acpPayYear And P.acpPayNo=P1.acpPayNo  " & vbCrLf & _
        "   Where  (PV1.acmYear = @parAcmYear) " & vbCrLf & _
        "       And ( ISNULL(PV1.acvMoney, 0) <> 0 AND ISNULL(PV1.acvExchNo, '') = '' OR ISNULL(PV1.acvAdjustMoney, 0) <> 0 AND ISNULL(PV1.acvExchNo1, '') = '')"

        If parPassFlag <> Nothing Then
            GetReport32BaseSql &= " And IsNull(P1.acpPassFlag,'0')='" & parPassFlag.Replace("'", "''") & "'" & vbCrLf
        End If
        ' Each filter tests the effective value after the PV fallback, which keeps it consistent
        ' with the columns the branch selects.
        If parAccKind <> Nothing Then
            GetReport32BaseSql &= " And IsNull(PV1.acvAccKind, PV.acvAccKind) =@parAccKind  "
        End If
        If parPlanCode <> Nothing Then
            GetReport32BaseSql &= " And IsNull(PV1.acvPlanCode, PV.acvPlanCode) Like @parPlanCode  "
        End If
        If parOulCode <> Nothing Then
            GetReport32BaseSql &= " And  IsNull(PV1.acvOutlayCode , PV.acvOutlayCode) Like @parOulCode  "
        End If
        If parBgtDepCode <> Nothing Then
            GetReport32BaseSql &= " And IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo) =@parBgtDepCode "
        End If

    End Function


    'getReportData.C31_Total.aspx 報支數表帛付款憑單資料集
    Public Shared Function GetReport32Sql(ByVal parAcmYear As Integer, Optional ByVal parEDate As String = Nothing, _
  Optional ByVal parAccKind As String = Nothing, _
  Optional ByVal parPlanCode As String = Nothing, _
  Optional ByVal parOulCode As String = Nothing, _
  Optional ByVal parBgtDepCode As String = Nothing, _
  Optional ByVal parSelectTxt As String = Nothing, _
  Optional ByVal parOrderTxt As String = Nothing, _
  Optional ByVal parAcmBgtKind As String = Nothing, _
  Optional ByVal parPassFlag As String = Nothing) As String


        ' Produces one detail row per base line. Zero g1 to g6 flags and DataSortNo 1 place each
        ' row ahead of the total rows that share its sort keys in GetReport32AllSql.
        GetReport32Sql = " Select  " & vbCrLf & _
        "        DS.acvOutlayYear, K.accKind, K.accKindName " & vbCrLf & _
        "       , PN.plnPlanCode As L3PlanCode, PN.plnPlanName As L3PlanName  " & vbCrLf & _
        "       , PE.plnPlanCode As L4PlanCode, IsNull(PE.plnAliasNo1,'') + PE.plnPlanName As L4PlanName  " & vbCrLf & _
        "       , O.oulOutlayCode As L1OulCode , O.oulOutlayName As L1OulName " & vbCrLf & _
        "       , acpBgtUnitNo, dptName As BgtDepName, DS.acpMarkDate, DS.acvMemo " & vbCrLf & _
        "       , M.acmWordNum, acvTempPay, acvRealPay  " & vbCrLf & _
        "       , DS.acmNo1, DS.acpPayNo, Null As acvTotalMoney " & vbCrLf & _
        "       , 0 As g1, 0 as g2,  0 as g3,  0 as g4, 0 as g5, 0 as g6 " & vbCrLf & _
        "       , DS.acpPayNo1, DS.acvAdjustMoney, 1 As DataSortNo " & vbCrLf
        GetReport32Sql &= " From ( " & vbCrLf
        GetReport32Sql &= GetReport32BaseSql(parAcmYear, parEDate, parAccKind, parPlanCode, parOulCode, parBgtDepCode, parSelectTxt, parOrderTxt, parPassFlag) & _
     vbCrLf
        ' The lookups match codes by prefix within the line's outlay year: a line with plan code
        ' "510203" joins the level-3 and level-4 plan rows whose codes begin it. If several code
        ' rows of one level match, the line appears once for each of them.
        GetReport32Sql &= vbCrLf & " ) DS " & vbCrLf & _
        "       Left Join actMain M ON DS.acmYear = M.acmYear AND  IsNull(DS.acmNoPrv, DS.acmNo) = M.acmNo " & vbCrLf & _
        "       Left Join codPlanCode PE On PE.codCodeVer = DS.acvOutlayYear And DS.acvPlanCode  Like PE.plnPlanCode +'%' And PE.plnLevel=4" & vbCrLf & _
        "       Left Join codPlanCode PN On PN.codCodeVer = DS.acvOutlayYear And DS.acvPlanCode  Like PN.plnPlanCode +'%' And PN.plnLevel=3 " & vbCrLf & _
        "       Left Join codOutlayCode O On O.codCodeVer = DS.acvOutlayYear And DS.acvOutlayCode  Like  O.oulOutlayCode +'%' And O.oulLevel=1 " & vbCrLf & _
        "       Left Join codDepartName BD On BD.dptCode = DS.acpBgtUnitNo " & vbCrLf & _
        "       Left Join codAccKindName K On K.accKind=DS.acvAccKind " & vbCrLf


        ' This filter needs the actMain join, and a voucher with no actMain row counts as kind '0'
        ' through IsNull.
        If parAcmBgtKind <> Nothing Then
            GetReport32Sql &= " Where IsNull(M.acmBgtKind,'0')=  '" & parAcmBgtKind.Replace("'", "''") & "'"

        End If

    End Function

    'getReportData.C31_Total.aspx 報支數表帛付款憑單資料集
    Public Shared Function GetReport32TotalSql(ByVal parAcmYear As Integer, Optional ByVal parEDate As String = Nothing, _
  Optional ByVal parAccKind As String = Nothing, _
  Optional ByVal parPlanCode As String = Nothing, _
  Optional ByVal parOulCode As String = Nothing, _
  Optional ByVal parBgtDepCode As String = Nothing, _
  Optional ByVal parSelectTxt As String = Nothing, _
  Optional ByVal parOrderTxt As String = Nothing, _
  Optional ByVal parAcmBgtKind As String = Nothing, _
  Optional ByVal parPassFlag As String = Nothing) As String

        ' Aggregates the same base rows with ROLLUP; each output row is a subtotal or total level,
        ' marked with DataSortNo 2.
        GetReport32TotalSql = " Select Top 100 Percent " & vbCrLf & _
        "          DS.acvOutlayYear, DS.acvAccKind As accKind " & vbCrLf & _
        "       , (Case When IsNull(acvAccKind,'')='' Then Null Else Max(K.accKindName) End) As accKindName  " & vbCrLf & _
        "       ,  PN.plnPlanCode As L3PlanCode " & vbCrLf & _
        "       , (Case When Grouping(DS.acvAccKind) =1 Then (Case When DS.acvOutlayYear < Max(DS.acmYear) Then '(' + LTrim(DS.acvOutlayYear) + ')' Else '' End) + '總計' When Grouping(PN.plnPlanCode)=1 Then (Case When DS.acvOutlayYear < Max(DS.acmYear) Then '(' + LTrim(DS.acvOutlayYear) + ')' Else '' End) + Max(accKindName) When Grouping(acpBgtUnitNo) =1 Then Max(PN.plnPlanName) Else Null End ) As L3PlanName " & vbCrLf & _
        "       , PE.plnPlanCode As L4PlanCode " & vbCrLf & _
        "       , (Case When Grouping(acpBgtUnitNo)=0 Or Grouping(PN.plnPlanCode)=1 Then Null Else IsNull(Max(PE.plnAliasNo1),'') + Max(PE.plnPlanName) End) As L4PlanName" & vbCrLf & _
        "       , O.oulOutlayCode As L1OulCode " & vbCrLf & _
        "       , (Case When Grouping(acpBgtUnitNo)=0 Or Grouping(PN.plnPlanCode )=1 Then Null Else  Max(O.oulOutlayName) End) As L1OulName " & vbCrLf & _
        "       , DS. acpBgtUnitNo   " & vbCrLf & _
        "       , (Case When Grouping(PN.plnPlanCode)=1 Then Null When Grouping(acpBgtUnitNo)=0 Then '小計' Else '合計' End) As BgtDepName " & vbCrLf & _
        "       , Null As acpMarkDate, Null As acvMemo, Null As acmWordNum, Sum(acvTempPay) As acvTempPay, Sum(acvRealPay) As acvRealPay " & vbCrLf & _
        "       , Null As acmNo1, Null As acpPayNo  " & vbCrLf & _
        "       , IsNull(Sum(acvTempPay),0) + IsNull(Sum(acvRealPay),0) As acvTotalMoney  " & vbCrLf & _
        "       , Grouping(DS.acvOutlayYear) As g1, Grouping(DS.acvAccKind) As g2, Grouping(PN.plnPlanCode) As g3 " & vbCrLf & _
        "       , Grouping(PE.plnPlanCode) As g4, Grouping(O.oulOutlayCode) As g5, Grouping(acpBgtUnitNo) As g6 " & vbCrLf & _
        "       , Null As acpPayNo1, Null As acvAdjustMoney, 2 As DataSortNo  " & vbCrLf
        GetReport32TotalSql &= " From ( " & vbCrLf
        GetReport32TotalSql &= GetReport32BaseSql(parAcmYear, parEDate, parAccKind, parPlanCode, parOulCode, parBgtDepCode, parSelectTxt, parOrderTxt, parPassFlag)
        GetReport32TotalSql &= vbCrLf & " ) DS " & vbCrLf & _
         "       Left Join actMain M  ON DS.acmYear = M.acmYear AND  IsNull(DS.acmNoPrv, DS.acmNo) = M.acmNo " & vbCrLf & _
         "       Left Join codPlanCode PE On PE.codCodeVer = DS.acvOutlayYear And DS.acvPlanCode Like PE.plnPlanCode +'%' And PE.plnLevel=4" & vbCrLf & _
         "       Left Join codPlanCode PN On PN.codCodeVer = DS.acvOutlayYear And DS.acvPlanCode Like PN.plnPlanCode +'%' And PN.plnLevel=3 " & vbCrLf & _
         "       Left Join codOutlayCode O On O.codCodeVer = DS.acvOutlayYear And DS.acvOutlayCode  Like  O.oulOutlayCode +'%' And O.oulLevel=1 " & vbCrLf & _
         "       Left Join codDepartName BD On BD.dptCode = DS.acpBgtUnitNo " & vbCrLf & _
         "       Left Join codAccKindName K On K.accKind=DS.acvAccKind " & vbCrLf
        If parAcmBgtKind <> Nothing Then
            GetReport32TotalSql &= " Where IsNull(M.acmBgtKind,'0')=  '" & parAcmBgtKind.Replace("'", "''") & "'"

        End If
        ' ROLLUP over these six columns removes them from the right one at a time, giving seven
        ' levels, from full detail up to the grand total.
        GetReport32TotalSql &= "   Group By  DS.acvOutlayYear, DS.acvAccKind, " & _
        " PN.plnPlanCode, PE.plnPlanCode, O.oulOutlayCode, acpBgtUnitNo " & vbCrLf & _
        "               With Rollup " & vbCrLf & _
        "   Having ((Grouping(PE.plnPlanCode) = 0 And Grouping(O.oulOutlayCode) = 0) Or Grouping(PN.plnPlanCode) = 1) And Grouping(DS.acvOutlayYear)=0 " & vbCrLf


    End Function


    ''' <summary>
    ''' Combines detail rows, total rows and the text from GetVisaMoneyDTV1 in one ordered query.
    ''' The union needs all three to yield the same column layout.
    ''' </summary>
    Public Shared Function GetReport32AllSql(ByVal parAcmYear As Integer, Optional ByVal parEDate As String = Nothing, _
Optional ByVal parAccKind As String = Nothing, _
Optional ByVal parPlanCode As String = Nothing, _
Optional ByVal parOulCode As String = Nothing, _
Optional ByVal parBgtDepCode As String = Nothing, _
Optional ByVal parSelectTxt As String = Nothing, _
Optional ByVal parOrderTxt As String = Nothing, _
Optional ByVal PayDetailTmpTableName As String = Nothing, _
  Optional ByVal parAcmBgtKind As String = Nothing, _
  Optional ByVal parPassFlag As String = Nothing) As String

        ' Pass flag "1" and "0" each map to a fixed list; null, empty or any other value gives an
        ' empty list.
        Dim parAcmEdtKindList As String

        'parPassFlag = "1", "0", Nothing<空>
        If parPassFlag <> Nothing Then
            If If(parPassFlag, "") = "1" Then
                parAcmEdtKindList = "1,2,3,6,7"
            ElseIf If(parPassFlag, "") = "0" Then
                parAcmEdtKindList = "10,20,30,60,70"
            Else
                parAcmEdtKindList = ""
            End If

        Else
            parAcmEdtKindList = ""

        End If

        ' Null department and null date are replaced by values that sort after real ones. A
        ' department subtotal, whose date is null, therefore follows that department's dated
        ' lines, and plan totals, whose department is null, follow every department.
        GetReport32AllSql &= " Select * , IsNull(acpBgtUnitNo, 'zzzzz') AS SortAcpBgtUnitNo , IsNull(acpMarkDate, '3000/01/01') AS SortAcpMarkDate " & vbCrLf & _
         " From ( " & vbCrLf
        GetReport32AllSql &= GetReport32Sql(parAcmYear, parEDate, parAccKind, parPlanCode, parOulCode, parBgtDepCode, parSelectTxt, parOrderTxt, parAcmBgtKind, parPassFlag)
        GetReport32AllSql &= vbCrLf & vbCrLf & vbCrLf & "  Union All " & vbCrLf & vbCrLf & vbCrLf
        GetReport32AllSql &= GetReport32TotalSql(parAcmYear, parEDate, parAccKind, parPlanCode, parOulCode, parBgtDepCode, parSelectTxt, parOrderTxt, parAcmBgtKind, parPassFlag)
        GetReport32AllSql &= vbCrLf & vbCrLf & vbCrLf & "  Union All " & vbCrLf & vbCrLf & vbCrLf
        ' Many arguments are passed as fixed Nothing, 0 or False; only the filters, date, budget
        ' kind, edit-kind list and temporary table name come from the caller.
        GetReport32AllSql &= GetVisaMoneyDTV1(parAcmYear, Nothing, 0, Nothing, parAccKind, parBgtDepCode, Nothing, Nothing, parPlanCode, parOulCode, Nothing, False, PayDetailTmpTableName, Nothing, False, Nothing, parEDate, parAcmBgtKind, parAcmEdtKindList)
        ' With SQL Server, nulls sort first in ascending order, so a fund-kind total with a null
        ' L3PlanCode comes before that fund kind's plans. Among rows with equal keys, flags of 0
        ' and DataSortNo 1 put details ahead of totals.
        GetReport32AllSql &= vbCrLf & " ) MyDS " & vbCrLf & _
        "  Order By acvOutlayYear, accKind, L3PlanCode, L4PlanCode, L1Oulcode, IsNull(acpBgtUnitNo, 'zzzzz') , IsNull(acpMarkDate, '3000/01/01'), g1, g2, g3, g4, g5, g6, DataSortNo   "


    End Function

    ''' <summary>
    ''' Opens its own connection, runs CreatePayDetailTmpDT on it and builds the full query with
    ''' that call's result as the temporary table name. It then binds parameters under every name
    ''' the composed text might use and reads the result table.
    ''' </summary>
    Public Shared Function GetReport32DT(ByVal parAcmYear As Integer, Optional ByVal parEDate As String = Nothing, _
                                         Optional ByVal parAccKind As String = Nothing, _
                                         Optional ByVal parPlanCode As String = Nothing, _
                                         Optional ByVal parOulCode As String = Nothing, _
                                         Optional ByVal parBgtDepCode As String = Nothing, _
                                         Optional ByVal parSelectTxt As String = Nothing, _
                                         Optional ByVal parOrderTxt As String = Nothing, _
                                         Optional ByVal parAcmBgtKind As String = Nothing, _
                                         Optional ByVal parPassFlag As String = Nothing) As DataTable

        Dim MyComm As New SqlCommand
        Dim MyConn As SqlConnection = MsDbFun.NewConn()

        Try

            ' The connection is opened before CreatePayDetailTmpDT, which receives MyConn, and the
            ' final query later runs on that same connection.
            With MyComm
                .Connection = MyConn
                .Connection.Open()

                ' This list repeats the mapping in GetReport32AllSql, so both calls receive the
                ' same edit kinds for a given pass flag.
                Dim parAcmEdtKindList As String

                'parPassFlag = "1", "0", Nothing<空>
                If parPassFlag <> Nothing Then
                    If If(parPassFlag, "") = "1" Then
                        parAcmEdtKindList = "1,2,3,6,7"
                    ElseIf If(parPassFlag, "") = "0" Then
                        parAcmEdtKindList = "10,20,30,60,70"
                    Else
                        parAcmEdtKindList = ""
                    End If

                Else
                    parAcmEdtKindList = ""

                End If

                Dim PayTmp As String = DB.LSBAct.DAT.ReportFun.CreatePayDetailTmpDT(parEDate, Nothing, 2, atoi(parAcmYear), True, True, True, True, True, "##_TD", MyConn, False, parAcmEdtKindList)
                .CommandText = GetReport32AllSql(parAcmYear, parEDate, parAccKind, parPlanCode, parOulCode, parBgtDepCode, parSelectTxt, parOrderTxt, PayTmp, parAcmBgtKind, parPassFlag)

                .CommandType = CommandType.Text
                With .Parameters


                    ' Each value is bound twice: the par-prefixed names match the placeholders in
                    ' GetReport32BaseSql, and the second names carry the same value for any part
                    ' of the composed text that uses those names.
                    .Add(New SqlParameter("@parAcmYear", SqlDbType.SmallInt))
                    MyComm.Parameters("@parAcmYear").Value = parAcmYear

                    .Add(New SqlParameter("@AcmYear", SqlDbType.SmallInt))
                    MyComm.Parameters("@AcmYear").Value = parAcmYear

                    If parEDate <> Nothing Then
                        Dim xDate As String = WebDateFun.StrToDate(parEDate, Caccount.ZH_TW)
                        .Add(New SqlParameter("@parEDate", SqlDbType.VarChar))
                        MyComm.Parameters("@parEDate").Value = xDate

                        .Add(New SqlParameter("@EDate", SqlDbType.VarChar))
                        MyComm.Parameters("@EDate").Value = xDate

                    End If

                    ' vPlanCode and vOulCode are declared outside the If blocks because the
                    ' bindings further down reuse them under other parameter names.
                    Dim vYear As String
                    Dim vPlanCode As String = Nothing
                    Dim vOulCode As String = Nothing

                    If parPlanCode <> Nothing Then
                        If parPlanCode.IndexOf(":") > 0 Then
                            vYear = parPlanCode.Split(":")(0)
                            vPlanCode = parPlanCode.Split(":")(1)
                        Else
                            vYear = parAcmYear
                            vPlanCode = parPlanCode
                        End If
                        .Add(New SqlParameter("@parPlanCode", SqlDbType.VarChar))
                        MyComm.Parameters("@parPlanCode").Value = vPlanCode & "%"
                    End If

                    If parOulCode <> Nothing Then
                        If parOulCode.IndexOf(":") > 0 Then
                            vYear = parOulCode.Split(":")(0)
                            vOulCode = parOulCode.Split(":")(1)
                        Else
                            vYear = parAcmYear
                            vOulCode = parOulCode
                        End If
                        .Add(New SqlParameter("@parOulCode", SqlDbType.VarChar))
                        ' Here the outlay code gets the "%" suffix, so "Like @parOulCode" becomes
                        ' a prefix match, as it does for the plan code.
                        MyComm.Parameters("@parOulCode").Value = vOulCode & "%"
                    End If

                    If parBgtDepCode <> Nothing Then
                        .Add(New SqlParameter("@parBgtDepCode", SqlDbType.VarChar))
                        MyComm.Parameters("@parBgtDepCode").Value = parBgtDepCode

                    End If

                    ' Only non-empty filters are bound, which matches the text builders adding
                    ' each clause only when the same argument is non-empty.
                    If parAccKind <> Nothing Then
                        .Add(New SqlParameter("@parAccKind", SqlDbType.VarChar))
                        MyComm.Parameters("@parAccKind").Value = parAccKind

                    End If

                    If parAccKind <> Nothing Then
                        .Add(New SqlParameter("@acvAccKind", SqlDbType.VarChar))
                        MyComm.Parameters("@acvAccKind").Value = parAccKind

                    End If

                    If parPlanCode <> Nothing Then
                        .Add(New SqlParameter("@plnPlanCode", SqlDbType.VarChar))
                        MyComm.Parameters("@plnPlanCode").Value = vPlanCode & "%"
                    End If

                    If parOulCode <> Nothing Then
                        .Add(New SqlParameter("@oulOutlayCode", SqlDbType.VarChar))
                        MyComm.Parameters("@oulOutlayCode").Value = vOulCode & "%"
                    End If

                    If parBgtDepCode <> Nothing Then
                        .Add(New SqlParameter("@acmBgtUnitNo ", SqlDbType.VarChar))
                        MyComm.Parameters("@acmBgtUnitNo ").Value = parBgtDepCode

                    End If

                End With
            End With


            ' GetDbTable runs the command on the connection opened above.
            GetReport32DT = MsDbFun.GetDbTable(MyComm)

        Catch ex As Exception
            Throw ex
        Finally
            ' The connection is closed on success and on failure; callers get either the table or
            ' the rethrown exception.
            CloseConn(MyConn)
        End Try

    End Function


End Class
