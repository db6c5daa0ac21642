Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports TDO = DB.SystemData.DAT
Imports ToolsFun
Imports MyToolFun
Imports System.web
Imports DB.Base.Web.C1
Imports DB.Base.DatFun
Imports WebDateFun = ToolsFun.WebDateFun
Imports MsDbFun = ToolsFun.MsDbFun
Imports System.Data.SqlDbType

Partial Public Class ReportClass

#Region "Report31"
    ''' <summary>
    ''' Builds the SQL for a report over actPayVisa rows that also have an actPayVisaGBA row, giving
    ''' each row two sets of plan and outlay codes: the GBC set from the visa row itself and the GBA
    ''' set from the GBA row, falling back to the visa row. GetReport31BaseSql produces the inner
    ''' row set. GetReport31Sql and GetAllReport31Sql wrap it and keep only amounts not yet covered
    ''' by actPayVisa1; the second also appends ROLLUP subtotal rows. The two DT methods run that
    ''' text after binding each @ parameter under the same conditions that put it in the text, so
    ''' the two must stay in step. GetReport31TotalSql repeats the inner query inline and returns
    ''' only the rolled-up sums.
    ''' </summary>
    Public Shared Function GetReport31BaseSql(parAcmYear As Integer, Optional parEDate As String = Nothing, Optional parPlanCode As String = Nothing, Optional parOulCode As String = Nothing, Optional parBgtDepCode As String = Nothing, Optional parSelectTxt As String = Nothing, Optional parOrderTxt As String = Nothing)
        Dim strSql As String

        strSql &= "           SELECT Top 100 Percent   " & vbCrLf
        strSql &= "           PN.plnPlanCode As GBCL4PlanCode, PN.plnPlanName As  GBCL4PlanName " & vbCrLf
        ' GBCL5PlanCode is the row's own plan code, and its name comes from an exact code match in
        ' PE; IsNull on the alias keeps a missing alias from turning the whole name to null.
        strSql &= "       , PV.acvPlanCode As GBCL5PlanCode , IsNull(PE.plnAliasNo1,'' )+  PE.plnPlanName As GBCL5PlanName " & vbCrLf
        strSql &= "       , PV.acvOutlayCode,O.oulOutlayCode As GBCOulCode, O.oulOutlayName As GBCOulName " & vbCrLf
        strSql &= "       , IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo) As acpBgtUnitNo " & vbCrLf
        strSql &= "       , BD.dptName As BgtDepName , P.acpMarkDate, IsNull(PV.acvMemo, P.acpMemo) As acvMemo " & vbCrLf
        strSql &= "       , M.acmWordNum , PV.acmNo1, PV.acvMoney, PV.acvExchNo " & vbCrLf
        ' The GBA columns come from PGN, PGE and PGO, whose joins use the GBA row's codes when
        ' present and the visa row's codes otherwise.
        strSql &= "       , PGN.plnPlanCode As GBAL4PlanCode, PGN.plnPlanName AS GBAL4PlanName, "
        strSql &= " PGE.plnPlanCode AS GBAL5PlanCode ,IsNull(PGE.plnAliasNo1,'') +  PGE.plnPlanName AS GBAL5PlanName , "
        strSql &= " PGO.oulOutlayCode AS GBAOulCode, PGO.oulOutlayName As GBAOulName " & vbCrLf
        strSql &= "       , ( " & vbCrLf
        ' Counts actPayVisa1 rows matching on all nine key columns. Because these are plain
        ' equalities, a null key column on either side never matches, so such a row counts 0.
        strSql &= "               Select Count(*) From actPayVisa1 PV1  " & vbCrLf
        strSql &= "                       Where  PV.acmYear = PV1.acmYear And PV.acmNo = PV1.acmNo And PV.acvNo = PV1.acvNo " & vbCrLf
        strSql &= "                           AND PV.acmNo1 = PV1.acmNo1 AND PV.acvNo1 = PV1.acvNo1  " & vbCrLf
        strSql &= "                           AND PV.acmNo2 = PV1.acmNo2 AND PV.acvNo2 = PV1.acvNo2 " & vbCrLf
        strSql &= "                           AND PV.acpPayYear = PV1.acpPayYear AND  PV.acpPayNo = PV1.acpPayNo AND PV.acvSubNo = PV1.acvSubNo " & vbCrLf
        strSql &= "           ) as PV1Flag " & vbCrLf
        strSql &= "       , ( " & vbCrLf
        ' Each part is null-guarded before adding, but Sum over no matching rows is still null.
        ' The outer filter turns that null into 0.
        strSql &= "               Select Sum( IsNull(PV1.acvMoney,0)  + IsNull(PV1.acvAdjustMoney,0) )  From actPayVisa1 PV1  " & vbCrLf
        strSql &= "                       Where  PV.acmYear = PV1.acmYear And PV.acmNo = PV1.acmNo And PV.acvNo = PV1.acvNo " & vbCrLf
        strSql &= "                           AND PV.acmNo1 = PV1.acmNo1 AND PV.acvNo1 = PV1.acvNo1  " & vbCrLf
        strSql &= "                           AND PV.acmNo2 = PV1.acmNo2 AND PV.acvNo2 = PV1.acvNo2 " & vbCrLf
        strSql &= "                           AND PV.acpPayYear = PV1.acpPayYear AND  PV.acpPayNo = PV1.acpPayNo AND PV.acvSubNo = PV1.acvSubNo " & vbCrLf
        strSql &= "           ) as PV1TotalMoney " & vbCrLf
        ' A null flag on either side counts as '0', so the text appears only when the visa row is
        ' explicitly not prepaid and the GBA row is explicitly prepaid.
        strSql &= "       ,( Case When IsNull(PV.acvPrePayFlag,'0')='0' And IsNull(PVG.acvPrePayFlag,'0')='1'  Then 'GBC實支，GBA暫付'  Else ''   End ) As acmDesc" & vbCrLf
        strSql &= "   FROM " & vbCrLf
        ' The year is applied to both tables in the join itself, and being an inner join, visa
        ' rows without an actPay row are dropped.
        strSql &= "       actPayVisa PV Join actPay P ON P.acmYear=@parAcmYear And PV.acmYear=@parAcmYear " & vbCrLf
        strSql &= "                   And PV.acmYear = P.acmYear AND PV.acmNo = P.acmNo " & vbCrLf
        strSql &= "                   And PV.acpPayYear = P.acpPayYear AND   PV.acpPayNo = P.acpPayNo  " & vbCrLf
        If parEDate <> Nothing Then
            ' Adds 1911 to the pay year and zero-pads month and day, so year 100, month 3, day 7
            ' becomes '2011/03/07'. The comparison is textual, so it orders correctly only when
            ' @parEDate uses the same form.
            strSql &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@parEDate " & vbCrLf
        End If
        ' This is a left join, but the Where clause below requires a GBA row, so visa rows without
        ' a GBA counterpart do not reach the result.
        strSql &= "      Left Join actPayVisaGBA PVG ON PV.acmYear = PVG.acmYear AND   PV.acmNo = PVG.acmNo  AND PV.acvNo = PVG.acvNo " & vbCrLf
        strSql &= "                       AND  PV.acmNo1 = PVG.acmNo1 AND PV.acvNo1 = PVG.acvNo1  " & vbCrLf
        strSql &= "                       AND  PV.acmNo2 = PVG.acmNo2 AND PV.acvNo2 = PVG.acvNo2  " & vbCrLf
        strSql &= "                       AND PV.acpPayYear = PVG.acpPayYear AND PV.acpPayNo = PVG.acpPayNo  AND   PV.acvSubNo = PVG.acvSubNo " & vbCrLf
        ' A row with acmNoPrv takes its document number from that earlier document instead of its
        ' own acmNo.
        strSql &= "       Left Join actMain M  ON PV.acmYear = M.acmYear AND  IsNull(PV.acmNoPrv, PV.acmNo) = M.acmNo " & vbCrLf
        strSql &= "       Left Join codPlanCode PE On PE.codCodeVer = PV.acvOutlayYear And PV.acvPlanCode  =  PE.plnPlanCode   " & vbCrLf
        ' Level-4 plan codes are matched as prefixes of the row's plan code. If more than one
        ' level-4 code is a prefix, the visa row appears once for each.
        strSql &= "       Left Join codPlanCode PN On PN.codCodeVer = PV.acvOutlayYear And PV.acvPlanCode  Like PN.plnPlanCode +'%' And PN.plnLevel=4 " & vbCrLf
        ' Outlay codes are matched the same way, as level-1 prefixes of the row's outlay code.
        strSql &= "       Left Join codOutlayCode O On O.codCodeVer = PV.acvOutlayYear And PV.acvOutlayCode  Like  O.oulOutlayCode +'%' And O.oulLevel=1 " & vbCrLf
        ' Uses the same fallback as the acpBgtUnitNo column and the department filter, so the name
        ' always belongs to the code shown.
        strSql &= "       Left Join codDepartName BD On BD.dptCode=IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo) " & vbCrLf
        ' Where the GBA row leaves year, plan or outlay null, the visa row's value is used, so the
        ' GBA columns are filled even when the GBA row copies nothing.
        strSql &= "       Left Join codPlanCode PGE On PGE.codCodeVer = IsNull(PVG.acvOutlayYear, PV.acvOutlayYear) And  IsNull( PVG.acvPlanCode, PV.acvPlanCode)   =  PGE.plnPlanCode  " & vbCrLf
        strSql &= "       Left Join codPlanCode PGN On PGN.codCodeVer = IsNull(PVG.acvOutlayYear, PV.acvOutlayYear) And IsNull( PVG.acvPlanCode, PV.acvPlanCode)  Like PGN.plnPlanCode +'%' And PGN.plnLevel=4 " & vbCrLf
        strSql &= "       Left Join codOutlayCode PGO On PGO.codCodeVer = IsNull(PVG.acvOutlayYear, PV.acvOutlayYear) And IsNull(PVG.acvOutlayCode, PV.acvOutlayCode)  Like  PGO.oulOutlayCode +'%' And PGO.oulLevel=1" & vbCrLf
        ' ISNULL(PVG.acmYear,0) > 0 holds only when a GBA row was joined with a positive year.
        strSql &= "   Where (PV.acmYear = @parAcmYear) And (ISNULL(PVG.acmYear, 0) > 0)"
        If parPlanCode = "A" OrElse parPlanCode = "B" Then ' 全部(本年度) / 全部(以前年度): budget kind 0 / 1, as Report32 maps them
            ' @parAcmBgtKind is bound by the DT methods only for "A" or "B". A document with no
            ' budget kind counts as '0'.
            strSql &= " And IsNull(M.acmBgtKind,'0') = @parAcmBgtKind "
        ElseIf parPlanCode <> Nothing Then
            ' A row passes if, on either the GBC or the GBA side, both the level-4 code and the
            ' row's own plan code match. The DT methods bind the value with a trailing '%', so it
            ' is a prefix match.
            strSql &= " And ( (PN.plnPlanCode Like @parPlanCode And PV.acvPlanCode Like @parPlanCode ) Or  (PGN.plnPlanCode Like @parPlanCode And PVG.acvPlanCode Like @parPlanCode ) ) "
        End If
        If parOulCode <> Nothing Then
            ' Either side's level-1 outlay code may match, so one row can pass through its GBA
            ' code alone.
            strSql &= " And  ( O.oulOutlayCode Like @parOulCode Or PGO.oulOutlayCode Like @parOulCode ) "
        End If
        If parBgtDepCode <> Nothing Then
            ' Same unit fallback as the column and the BD join: the marking unit stands in when no
            ' budget unit is set.
            strSql &= " And IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo) =@parBgtDepCode "
        End If

        Return strSql
    End Function


    Public Shared Function GetReport31Sql(parAcmYear As Integer, Optional parEDate As String = Nothing, Optional parPlanCode As String = Nothing, Optional parOulCode As String = Nothing, Optional parBgtDepCode As String = Nothing, Optional parSelectTxt As String = Nothing, Optional parOrderTxt As String = Nothing)
        Dim strSql As String
        ' A caller's select text replaces "Select *" and may name only columns of DS.
        If parSelectTxt <> Nothing Then
            strSql = parSelectTxt & vbCrLf
        Else
            strSql = " Select *  " & vbCrLf
        End If
        strSql &= "   From ( " & vbCrLf

        ' Nothing is passed for the select and order texts, so this call builds only the inner row
        ' set.
        strSql &= GetReport31BaseSql(parAcmYear, parEDate, parPlanCode, parOulCode, parBgtDepCode, Nothing, Nothing)

        ' Keeps rows whose visa amount is not yet covered by actPayVisa1. For example, acvMoney
        ' 1000 with 400 covered leaves 600 and is kept, while 1000 covered leaves 0 and is
        ' dropped.
        strSql &= " ) DS Where IsNull(acvMoney,0) -IsNull(PV1TotalMoney,0)  >0 "


        strSql &= " Order By "
        If parOrderTxt <> Nothing Then
            ' The caller's order text is appended as given after Order By, so it must name DS
            ' columns or aliases of the select text.
            strSql &= (parOrderTxt)
        Else
            ' By default rows run by level-4 plan, level-5 plan, outlay, unit, mark date, document
            ' number and sub-number.
            strSql &= "  GBCL4PlanCode, GBCL5PlanCode, GBCOulCode, acpBgtUnitNo,  acpMarkDate,   acmWordNum, acmNo1 "
        End If

        Return strSql
    End Function

    ''' <summary>
    ''' Builds the text with GetReport31Sql, binds its parameters, opens the connection and returns
    ''' the rows as a DataTable. The Finally block closes the connection and disposes the command
    ''' whether or not the read succeeds.
    ''' </summary>
    Public Shared Function GetReport31DT(parAcmYear As Integer, Optional parEDate As String = Nothing, Optional parPlanCode As String = Nothing, Optional parOulCode As String = Nothing, Optional parBgtDepCode As String = Nothing, Optional parSelectTxt As String = Nothing, Optional parOrderTxt As String = Nothing) As DataTable
        Dim dbCmp As New SqlCommand
        Try
            With dbCmp
                .Connection = MsDbFun.NewConn()
                .CommandText = GetReport31Sql(parAcmYear, parEDate, parPlanCode, parOulCode, parBgtDepCode, parSelectTxt, parOrderTxt)
                .CommandType = CommandType.Text
                With .Parameters
                    ' @parAcmYear is always bound, because the base text uses it in the join and
                    ' in the Where clause.
                    .Add(New SqlParameter("@parAcmYear", SqlDbType.SmallInt))
                    dbCmp.Parameters("@parAcmYear").Value = parAcmYear
                    If parEDate <> Nothing Then
                        ' The caller's date is converted by WebDateFun.StrToDate before binding.
                        ' The SQL compares it as text against the padded date it builds.
                        Dim tmpEDate As String = WebDateFun.StrToDate(parEDate)
                        .Add(New SqlParameter("@parEDate", VarChar))
                        dbCmp.Parameters("@parEDate").Value = tmpEDate
                    End If

                    If parPlanCode <> Nothing Then
                        Dim tmpPlanYear, tmpPlanCode As String
                        ' A value such as "105:0101" is split at the colon into a year part and
                        ' the code "0101". IndexOf must be above 0, so ":0101" takes the Else
                        ' branch and is bound whole.
                        If parPlanCode.IndexOf(":") > 0 Then
                            tmpPlanYear = parPlanCode.Split(":")(0)
                            tmpPlanCode = parPlanCode.Split(":")(1)
                        Else
                            tmpPlanYear = parAcmYear
                            tmpPlanCode = parPlanCode
                        End If
                        .Add(New SqlParameter("@parPlanCode", VarChar))
                        ' The appended '%' turns the Like tests in the base text into prefix
                        ' matches. For example, "0101" matches "010105".
                        dbCmp.Parameters("@parPlanCode").Value = tmpPlanCode & "%"
                    End If
                    ' For "A" or "B" the block above still binds @parPlanCode (as "A%" or "B%"),
                    ' but the text built for these two values refers only to @parAcmBgtKind.
                    If parPlanCode = "A" OrElse parPlanCode = "B" Then
                        ' "A" maps to budget kind "0" and "B" to "1", the values the base text
                        ' compares with IsNull(M.acmBgtKind,'0').
                        .Add(New SqlParameter("@parAcmBgtKind", VarChar)).Value = IIf(parPlanCode = "A", "0", "1")
                    End If
                    If parOulCode <> Nothing Then
                        Dim tmpOulYear, tmpOulCode As String
                        ' The outlay code follows the same "year:code" split as the plan code
                        ' above.
                        If parOulCode.IndexOf(":") > 0 Then
                            tmpOulYear = parOulCode.Split(":")(0)
                            tmpOulCode = parOulCode.Split(":")(1)
                        Else
                            tmpOulYear = parAcmYear
                            tmpOulCode = parOulCode
                        End If
                        .Add(New SqlParameter("@parOulCode", VarChar))
                        ' The outlay code also gets '%', so it matches as a prefix of the level-1
                        ' outlay codes.
                        dbCmp.Parameters("@parOulCode").Value = tmpOulCode & "%"
                    End If
                    If parBgtDepCode <> Nothing Then
                        .Add(New SqlParameter("@parBgtDepCode", VarChar))
                        dbCmp.Parameters("@parBgtDepCode").Value = parBgtDepCode
                    End If

                End With
                ' The connection is opened just before the read and closed only in Finally, so
                ' every exit path releases it.
                .Connection.Open()
                Return MsDbFun.GetDbTable(dbCmp)
            End With
        Catch ex As Exception
            Throw ex
        Finally
            MsDbFun.CloseConn(dbCmp.Connection)
            dbCmp.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns detail rows and subtotal rows in one result through Union All. parGBCFlag picks
    ''' whether the GBC or the GBA code columns are shown and grouped. Both halves must list the
    ''' same columns in the same order, 17 here, for the union to be valid.
    ''' </summary>
    Public Shared Function GetAllReport31Sql(parAcmYear As Integer, Optional parEDate As String = Nothing, Optional parPlanCode As String = Nothing, Optional parOulCode As String = Nothing, Optional parBgtDepCode As String = Nothing, Optional parSelectTxt As String = Nothing, Optional parOrderTxt As String = Nothing, Optional parGBCFlag As Boolean = True, Optional parGetGroupByFlag As String = "1") As String
        Dim strSql As String = " Select * From ( " & vbCrLf
        strSql &= " Select " & vbCrLf
        ' Detail rows carry 0 in g1 to g4, so the final sort puts them ahead of a subtotal row
        ' with the same sort keys.
        strSql &= " 0 as g1,0 as g2, 0 as g3, 0 as g4 " & vbCrLf
        If parGBCFlag Then
            strSql += ", GBCL4PlanCode, GBCL4PlanName, GBCL5PlanCode, GBCL5PlanName, GBCOulCode, GBCOulName, acpBgtUnitNo, BgtDepName, acpMarkDate, acvMemo, acvMoney, acmWordNum, acmNo1 " & vbCrLf
        Else
            strSql += ", GBAL4PlanCode, GBAL4PlanName, GBAL5PlanCode, GBAL5PlanName, GBAOulCode, GBAOulName, acpBgtUnitNo, BgtDepName, acpMarkDate, acvMemo, acvMoney, acmWordNum, acmNo1 " & vbCrLf
        End If

        strSql += " From ( " & vbCrLf

        ' The base query is built here and again below for the subtotal half. Both use the same
        ' arguments, so one set of bound parameters serves both copies.
        strSql &= GetReport31BaseSql(parAcmYear, parEDate, parPlanCode, parOulCode, parBgtDepCode, parSelectTxt, parOrderTxt) & vbCrLf

        strSql &= " ) DS Where IsNull(acvMoney,0) -IsNull(PV1TotalMoney,0)  >0 " & vbCrLf

        strSql &= " Union All " & vbCrLf
        strSql &= " Select " & vbCrLf
        If parGBCFlag Then
            ' Grouping() gives 1 where a column has been rolled up in that row, which the labels
            ' and the sort below rely on.
            strSql &= " Grouping(GBCL4PlanCode) as g1 ,  Grouping(GBCL5PlanCode) as g2,   Grouping(GBCOulCode) as g3,  Grouping(acpBgtUnitNo) as g4 " & vbCrLf
            strSql &= " , GBCL4PlanCode " & vbCrLf
            strSql &= "  , (Case When IsNull(GBCL4PlanCode,'')='' Then Null Else Max(GBCL4PlanName) End) As GBCL4PlanName " & vbCrLf
            strSql &= "  , GBCL5PlanCode " & vbCrLf
            ' A row with level-5 rolled up but level-4 kept is a level-4 total and gets the label
            ' '截至本月止'. Other rows show the name, or null when there is no code.
            strSql &= "  , (Case When Grouping(GBCL5PlanCode)=1 And  Grouping(GBCL4PlanCode)=0 Then  '截至本月止' Else (Case When IsNull(GBCL5PlanCode,'')='' Then Null Else Max(GBCL5PlanName) End) End) As GBCL5PlanName " & vbCrLf
            strSql &= "  , GBCOulCode " & vbCrLf
            ' A row with the outlay rolled up but level-5 kept is a level-5 total and is labelled
            ' '合計'.
            strSql &= "  , (Case When Grouping(GBCOulCode)=1 And  Grouping(GBCL5PlanCode)=0 Then  '合計' Else (Case When IsNull(GBCOulCode,'')='' Then Null Else Max(GBCOulName) End) End ) As GBCOulName " & vbCrLf
            strSql &= "  , acpBgtUnitNo " & vbCrLf
            ' A row with the unit rolled up but the outlay kept is an outlay total and is labelled
            ' '小計'.
            strSql &= "  , (Case When Grouping(acpBgtUnitNo)=1 And  Grouping(GBCOulCode)=0 Then '小計'   Else (Case When IsNull(acpBgtUnitNo,'')='' Then Null Else  Max(BgtDepName) End) End)  As BgtDepName  " & vbCrLf
            ' Null placeholders keep this half the same width as the detail half. Only acvMoney is
            ' summed.
            strSql &= "  ,  Null As acpMarkDate, Null As acvMemo, Sum(acvMoney) As acvMoney  " & vbCrLf
            strSql &= "  , Null As acmWordNum, Null As acmNo1 "
        Else
            strSql &= "   Grouping(GBAL4PlanCode) as g1 ,  Grouping(GBAL5PlanCode) as g2,   Grouping(GBAOulCode) as g3,  Grouping(acpBgtUnitNo) as g4 " & vbCrLf
            strSql &= " , GBAL4PlanCode " & vbCrLf
            strSql &= "  , (Case When IsNull(GBAL4PlanCode,'')='' Then Null Else Max(GBAL4PlanName) End ) As GBAL4PlanName " & vbCrLf
            strSql &= "  , GBAL5PlanCode  " & vbCrLf
            strSql &= "  , (Case When Grouping(GBAL5PlanCode)=1 And  Grouping(GBAL4PlanCode)=0 Then '截至本月止' Else (Case When IsNull(GBAL5PlanCode,'')='' Then Null Else Max(GBAL5PlanName) End ) End) As GBCL5PlanName " & vbCrLf
            strSql &= "  , GBAOulCode  " & vbCrLf
            strSql &= "  , (Case When Grouping(GBAOulCode)=1 And  Grouping(GBAL5PlanCode)=0 Then  '合計' Else (Case When IsNull(GBAOulCode,'')='' Then Null Else Max(GBAOulName) End) End ) As GBAOulName " & vbCrLf
            strSql &= "  , acpBgtUnitNo   " & vbCrLf
            strSql &= "  , (Case When Grouping(acpBgtUnitNo)=1 And  Grouping(GBAOulCode)=0 Then '小計'   Else (Case When IsNull(acpBgtUnitNo,'')='' Then Null Else  Max(BgtDepName) End) End)  As BgtDepName  " & vbCrLf
            strSql &= "  , Null As acpMarkDate, Null As acvMemo, Sum(acvMoney) As acvMoney  " & vbCrLf
            strSql &= "  , Null As acmWordNum, Null As acmNo1 "
        End If
        strSql += " From ( " & vbCrLf
        strSql &= GetReport31BaseSql(parAcmYear, parEDate, parPlanCode, parOulCode, parBgtDepCode, parSelectTxt, parOrderTxt) & vbCrLf

        strSql &= " ) DS Where IsNull(acvMoney,0) -IsNull(PV1TotalMoney,0)  >0 " & vbCrLf
        If parGBCFlag Then
            strSql &= " Group By GBCL4PlanCode , GBCL5PlanCode , GBCOulCode , acpBgtUnitNo " & vbCrLf
            ' ROLLUP yields the full grouping plus totals by outlay, by level-5, by level-4 and
            ' overall. The Having clause keeps only rows with the unit rolled up, since the detail
            ' half already lists the individual rows.
            strSql &= "        With Rollup " & vbCrLf
            strSql &= "    Having    Grouping(acpBgtUnitNo) >0 " & vbCrLf
            strSql &= " ) DS " & vbCrLf
            strSql &= "        Order By " & vbCrLf
            ' Rolled-up codes are null, so each is replaced by a high sort value. A level-4 total,
            ' for example, gets level-5 key '01zzzzz' when its code is '01', which places it after
            ' its own level-5 groups, and the grand total with 'zzzzz' comes last. The g columns
            ' then order detail before totals.
            strSql &= "        IsNull(GBCL4PlanCode, 'zzzzz'), IsNull( GBCL5PlanCode, GBCL4PlanCode + 'zzzzz'), IsNull(GBCOulCode,99), Isnull(acpBgtUnitNo, 'zzzzz'), g1, g2, g3, g4 "
        Else
            strSql &= " Group By GBAL4PlanCode , GBAL5PlanCode , GBAOulCode , acpBgtUnitNo " & vbCrLf
            strSql &= "        With Rollup " & vbCrLf
            strSql &= "    Having    Grouping(acpBgtUnitNo) >0 " & vbCrLf
            strSql &= " ) DS " & vbCrLf
            strSql &= "        Order By " & vbCrLf
            strSql &= "        IsNull(GBAL4PlanCode, 'zzzzz'), IsNull( GBAL5PlanCode, GBAL4PlanCode + 'zzzzz'), IsNull(GBAOulCode,99), Isnull(acpBgtUnitNo, 'zzzzz'), g1, g2, g3, g4 "
        End If
        Return strSql
    End Function

    ''' <summary>
    ''' Runs GetAllReport31Sql with the same parameter binding as GetReport31DT, passing parGBCFlag
    ''' through to choose the GBC or GBA columns.
    ''' </summary>
    Public Shared Function GetAllReport31DT(parAcmYear As Integer, Optional parEDate As String = Nothing, Optional parPlanCode As String = Nothing, Optional parOulCode As String = Nothing, Optional parBgtDepCode As String = Nothing, Optional parSelectTxt As String = Nothing, Optional parOrderTxt As String = Nothing, Optional parGBCFlag As Boolean = True, Optional parGetGroupByFlag As String = "1") As DataTable
        Dim dbCmp As New SqlCommand
        Try
            With dbCmp
                .Connection = MsDbFun.NewConn()
                .CommandText = GetAllReport31Sql(parAcmYear, parEDate, parPlanCode, parOulCode, parBgtDepCode, parOrderTxt, Nothing, parGBCFlag, parGetGroupByFlag)
                .CommandType = CommandType.Text
                With .Parameters
                    .Add(New SqlParameter("@parAcmYear", SqlDbType.SmallInt))
                    dbCmp.Parameters("@parAcmYear").Value = parAcmYear
                    If parEDate <> Nothing Then
                        Dim tmpEDate As String = WebDateFun.StrToDate(parEDate)
                        .Add(New SqlParameter("@parEDate", VarChar))
                        dbCmp.Parameters("@parEDate").Value = tmpEDate
                    End If

                    If parPlanCode <> Nothing Then
                        Dim tmpPlanYear, tmpPlanCode As String
                        If parPlanCode.IndexOf(":") > 0 Then
                            tmpPlanYear = parPlanCode.Split(":")(0)
                            tmpPlanCode = parPlanCode.Split(":")(1)
                        Else
                            tmpPlanYear = parAcmYear
                            tmpPlanCode = parPlanCode
                        End If
                        .Add(New SqlParameter("@parPlanCode", VarChar))
                        dbCmp.Parameters("@parPlanCode").Value = tmpPlanCode & "%"
                    End If
                    If parPlanCode = "A" OrElse parPlanCode = "B" Then
                        .Add(New SqlParameter("@parAcmBgtKind", VarChar)).Value = IIf(parPlanCode = "A", "0", "1")
                    End If
                    If parOulCode <> Nothing Then
                        Dim tmpOulYear, tmpOulCode As String
                        If parOulCode.IndexOf(":") > 0 Then
                            tmpOulYear = parOulCode.Split(":")(0)
                            tmpOulCode = parOulCode.Split(":")(1)
                        Else
                            tmpOulYear = parAcmYear
                            tmpOulCode = parOulCode
                        End If
                        .Add(New SqlParameter("@parOulCode", VarChar))
                        ' Here the outlay code is bound as given, with no '%' appended, so the
                        ' Like matches only what the caller's value matches on its own.
                        dbCmp.Parameters("@parOulCode").Value = tmpOulCode
                    End If
                    If parBgtDepCode <> Nothing Then
                        .Add(New SqlParameter("@parBgtDepCode", VarChar))
                        dbCmp.Parameters("@parBgtDepCode").Value = parBgtDepCode
                    End If

                End With
                .Connection.Open()
                Return MsDbFun.GetDbTable(dbCmp)
            End With
        Catch ex As Exception
            Throw ex
        Finally
            MsDbFun.CloseConn(dbCmp.Connection)
            dbCmp.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Repeats the inner query inline and returns only the ROLLUP sums of acvMoney. Unlike the base
    ''' query, the GBA plan and outlay joins here use the GBA row's values alone, GBAL5PlanCode is
    ''' the GBA row's own plan code, and there is no branch for "A" or "B".
    ''' </summary>
    Public Shared Function GetReport31TotalSql(parAcmYear As Integer, Optional parEDate As String = Nothing, Optional parPlanCode As String = Nothing, Optional parOulCode As String = Nothing, Optional parBgtDepCode As String = Nothing, Optional parOrderTxt As String = Nothing, Optional parGetGroupByFlag As String = "1")
        Dim strSql As String
        ' "1" selects and groups by the GBC codes. Any other value, including Nothing, uses the
        ' GBA codes.
        If parGetGroupByFlag = "1" Then
            strSql &= " Select GBCL4PlanCode , GBCL5PlanCode , GBCOulCode , acpBgtUnitNo, Sum(acvMoney) As acvMoney " & vbCrLf
        Else
            strSql &= " Select GBAL4PlanCode , GBAL5PlanCode , GBAOulCode , acpBgtUnitNo, Sum(acvMoney) As acvMoney  " & vbCrLf
        End If
        strSql &= "   From ( " & vbCrLf
        strSql &= "           SELECT Top 100 Percent   " & vbCrLf
        strSql &= "           PN.plnPlanCode As GBCL4PlanCode, PN.plnPlanName As  GBCL4PlanName " & vbCrLf
        strSql &= "       , PV.acvPlanCode As GBCL5PlanCode , IsNull(PE.plnAliasNo1,'' )+  PE.plnPlanName As GBCL5PlanName " & vbCrLf
        strSql &= "       , PV.acvOutlayCode,O.oulOutlayCode As GBCOulCode, O.oulOutlayName As GBCOulName " & vbCrLf
        strSql &= "       , IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo) As acpBgtUnitNo " & vbCrLf
        strSql &= "       , BD.dptName As BgtDepName , P.acpMarkDate, IsNull(PV.acvMemo, P.acpMemo) As acvMemo " & vbCrLf
        strSql &= "       , M.acmWordNum , PV.acmNo1, PV.acvMoney, PV.acvExchNo " & vbCrLf
        strSql &= "       , PGN.plnPlanCode As GBAL4PlanCode, PGN.plnPlanName AS GBAL4PlanName, "
        strSql &= " PVG.acvPlanCode AS GBAL5PlanCode ,IsNull(PGE.plnAliasNo1,'') +  PGE.plnPlanName AS GBAL5PlanName , "
        strSql &= " PGO.oulOutlayCode AS GBAOulCode, PGO.oulOutlayName As GBAOulName " & vbCrLf
        strSql &= "       , ( " & vbCrLf
        strSql &= "               Select Count(*) From actPayVisa1 PV1  " & vbCrLf
        strSql &= "                       Where  PV.acmYear = PV1.acmYear And PV.acmNo = PV1.acmNo And PV.acvNo = PV1.acvNo " & vbCrLf
        strSql &= "                           AND PV.acmNo1 = PV1.acmNo1 AND PV.acvNo1 = PV1.acvNo1  " & vbCrLf
        strSql &= "                           AND PV.acmNo2 = PV1.acmNo2 AND PV.acvNo2 = PV1.acvNo2 " & vbCrLf
        strSql &= "                           AND PV.acpPayYear = PV1.acpPayYear AND  PV.acpPayNo = PV1.acpPayNo AND PV.acvSubNo = PV1.acvSubNo " & vbCrLf
        strSql &= "           ) as PV1Flag " & vbCrLf
        strSql &= "       , ( " & vbCrLf
        strSql &= "               Select Sum( IsNull(PV1.acvMoney,0)  + IsNull(PV1.acvAdjustMoney,0) )  From actPayVisa1 PV1  " & vbCrLf
        strSql &= "                       Where  PV.acmYear = PV1.acmYear And PV.acmNo = PV1.acmNo And PV.acvNo = PV1.acvNo " & vbCrLf
        strSql &= "                           AND PV.acmNo1 = PV1.acmNo1 AND PV.acvNo1 = PV1.acvNo1  " & vbCrLf
        strSql &= "                           AND PV.acmNo2 = PV1.acmNo2 AND PV.acvNo2 = PV1.acvNo2 " & vbCrLf
        strSql &= "                           AND PV.acpPayYear = PV1.acpPayYear AND  PV.acpPayNo = PV1.acpPayNo AND PV.acvSubNo = PV1.acvSubNo " & vbCrLf
        strSql &= "           ) as PV1TotalMoney " & vbCrLf
        strSql &= "   FROM " & vbCrLf
        strSql &= "       actPayVisa PV Join actPay P ON P.acmYear=@parAcmYear And PV.acmYear=@parAcmYear " & vbCrLf
        strSql &= "                   And PV.acmYear = P.acmYear AND PV.acmNo = P.acmNo " & vbCrLf
        strSql &= "                   And PV.acpPayYear = P.acpPayYear AND   PV.acpPayNo = P.acpPayNo  " & vbCrLf
        If parEDate <> Nothing Then
            strSql &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@parEDate " & vbCrLf
        End If
        strSql &= "      Left Join actPayVisaGBA PVG ON PV.acmYear = PVG.acmYear AND   PV.acmNo = PVG.acmNo  AND PV.acvNo = PVG.acvNo " & vbCrLf
        strSql &= "                       AND  PV.acmNo1 = PVG.acmNo1 AND PV.acvNo1 = PVG.acvNo1  " & vbCrLf
        strSql &= "                       AND  PV.acmNo2 = PVG.acmNo2 AND PV.acvNo2 = PVG.acvNo2  " & vbCrLf
        strSql &= "                       AND PV.acpPayYear = PVG.acpPayYear AND PV.acpPayNo = PVG.acpPayNo  AND   PV.acvSubNo = PVG.acvSubNo " & vbCrLf
        strSql &= "       Left Join actMain M  ON PV.acmYear = M.acmYear AND  IsNull(PV.acmNoPrv, PV.acmNo) = M.acmNo " & vbCrLf
        strSql &= "       Left Join codPlanCode PE On PE.codCodeVer = PV.acvOutlayYear And PV.acvPlanCode  =  PE.plnPlanCode   " & vbCrLf
        strSql &= "       Left Join codPlanCode PN On PN.codCodeVer = PV.acvOutlayYear And PV.acvPlanCode  Like PN.plnPlanCode +'%' And PN.plnLevel=4 " & vbCrLf
        strSql &= "       Left Join codOutlayCode O On O.codCodeVer = PV.acvOutlayYear And PV.acvOutlayCode  Like  O.oulOutlayCode +'%' And O.oulLevel=1 " & vbCrLf
        strSql &= "       Left Join codDepartName BD On BD.dptCode=IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo) " & vbCrLf
        ' With no fallback to the visa row, a GBA row whose plan or outlay fields are null yields
        ' null GBA codes and names.
        strSql &= "       Left Join codPlanCode PGE On PGE.codCodeVer = PVG.acvOutlayYear And PVG.acvPlanCode  =  PGE.plnPlanCode  " & vbCrLf
        strSql &= "       Left Join codPlanCode PGN On PGN.codCodeVer = PVG.acvOutlayYear And PVG.acvPlanCode  Like PGN.plnPlanCode +'%' And PGN.plnLevel=4 " & vbCrLf
        strSql &= "       Left Join codOutlayCode PGO On PGO.codCodeVer = PVG.acvOutlayYear And PVG.acvOutlayCode  Like  PGO.oulOutlayCode +'%' And PGO.oulLevel=1" & vbCrLf
        strSql &= "   Where (PV.acmYear = @parAcmYear) And (ISNULL(PVG.acmYear, 0) > 0)"
        If parPlanCode <> Nothing Then
            strSql &= " And ( (PN.plnPlanCode Like @parPlanCode And PV.acvPlanCode Like @parPlanCode ) Or  (PGN.plnPlanCode Like @parPlanCode And PVG.acvPlanCode Like @parPlanCode ) ) "
        End If
        If parOulCode <> Nothing Then
            strSql &= " And  ( O.oulOutlayCode Like @parOulCode Or PGO.oulOutlayCode Like @parOulCode ) "
        End If
        If parBgtDepCode <> Nothing Then
            strSql &= " And IsNull(P.acpBgtUnitNo, P.acpMarkUnitNo) =@parBgtDepCode "
        End If
        ' Applies the same uncovered-amount filter as the other queries before summing.
        strSql &= " ) DS Where IsNull(acvMoney,0) -IsNull(PV1TotalMoney,0)  >0 "
        strSql &= " Group By "
        If parGetGroupByFlag = "1" Then
            strSql &= " GBCL4PlanCode , GBCL5PlanCode , GBCOulCode , acpBgtUnitNo " & vbCrLf
            ' Here ROLLUP keeps every grouping level, including the full one. Since SQL Server
            ' sorts nulls first in ascending order, the grand total comes first and each total row
            ' precedes the rows it sums.
            strSql &= " With RollUp " & vbCrLf
            strSql &= "   Order By  GBCL4PlanCode , GBCL5PlanCode , GBCOulCode , acpBgtUnitNo  "
        Else
            strSql &= " GBAL4PlanCode , GBAL5PlanCode , GBAOulCode , acpBgtUnitNo " & vbCrLf
            strSql &= " With RollUp " & vbCrLf
            strSql &= "   Order By  GBAL4PlanCode , GBAL5PlanCode , GBAOulCode , acpBgtUnitNo  "
        End If

        Return strSql
    End Function

#End Region


End Class
