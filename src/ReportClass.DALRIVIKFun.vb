' Builds the SQL for report 33 and runs it. GetReport33DT opens one connection and fills two
' temporary pay-detail tables: the first with the start date, the second with Nothing in its
' place. It then hands their names to GetReport33AllSql, which unions a detail block with a
' cumulative total block and adds code-name lookups. The detail, month and total builders share
' one join of the pay rows (alias DS) onto actMain/actMain1 and the plan and outlay code tables.
' Each builder reads the given temp table, or inlines GetReport33BaseSql when no name is given.
' The grouping text is read character by character, and each recognised character picks a column.
' Optional filters only add SQL fragments, and GetReport33DT binds a parameter only for the same
' non-empty inputs, so each fragment and its parameter must stay paired.
Imports System.Data
Imports System.Data.SqlClient
Imports DB.LSBAct.BIZ
Imports DB.LSBAct.DAT
Imports DB.BasicData.BIZ
Imports DB.BasicData.DAT
Imports DB.DALRIVIKFun.BIZ
Imports DB.DALRIVIKFun.DAT
Imports DB.SystemData.BIZ
Imports DB.SystemData.DAT
Imports ToolsFun
Imports ComponentArt.Web.UI

Partial Public Class ReportClass

    ''' <summary>
    ''' Returns the detail query text; it executes nothing. Its select list has 20 columns, ending
    ''' with OrderFlag and the two names, in the same order as the month and total builders, so the
    ''' blocks can be combined positionally. OrderFlag is fixed at 0 to mark detail rows.
    ''' </summary>
    Public Shared Function GetReport33SqlV1( _
                ByVal parBDate As String, ByVal parEDate As String, _
                ByVal parAcmYear As Integer, _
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
                Optional ByVal parAcvExchNo As String = Nothing, _
                Optional ByVal parGroupTxt As String = Nothing, _
                Optional ByVal parTempTableName As String = Nothing _
                ) As String

        Dim aTxt As String

        ' The budget unit falls back from M1's budget unit to M's budget unit to M's work unit.
        ' Memo and exchange numbers likewise prefer the acv/PV1 value over the older one inside
        ' Max.
        aTxt = " Select " & vbCrLf & _
                      "       Max(acpMarkDate) As acpMarkDate, Max(IsNull(acvMemo, acpMemo)) As acpMemo, M.acmWordNum " & vbCrLf & _
                      "       , Max(IsNull(acvExchNoPV1, acvExchNoPV)) As acvExchNo, Max(acvExchNo1PV1) As acvExchNo1 " & vbCrLf & _
                      "       , Sum(TempPay) As TempPay, Sum(RealPay) As RealPay " & vbCrLf & _
                      "       , Sum(acvAdjustMoneyPV) As acvAdjustMoneyPV, Sum(acvAdjustMoneyPV1) As acvAdjustMoneyPV1 " & vbCrLf & _
                      "       , Max(DS.acvOutlayYear) As acvOutlayYear, IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) As acmBgtUnitNo " & vbCrLf & _
                      "       , IsNulL(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf & _
                      "       , PN.plnPlanCode, DS.acvAccKind,  O.oulOutlayCode " & vbCrLf & _
                      "       , DS.acvBizCode, DS.acvBgtSourceCode " & vbCrLf & _
                      "       , 0 As OrderFlag " & vbCrLf & _
                      "       , PN.plnPlanName , O.oulOutlayName " & vbCrLf & _
                      "   From  " & vbCrLf
        ' In Visual Basic a String compared with Nothing treats Nothing and "" as equal, so either
        ' value makes the base query inline as a parenthesised derived table.
        If parTempTableName = Nothing Then
            ' GetReport33BaseSql takes the end date before the year and the start date, which
            ' differs from this method's own parameter order. The pass flag is always Nothing
            ' here, while the total builder forwards parPassFlag.
            aTxt += "(" & vbCrLf & _
                    GetReport33BaseSql(parEDate, parAcmYear, parBDate, parBgtDepCode, parWorkDepCode, parOulYear, parOulCode, parPlanCode, parAcmWordNum, parWorkUserName, parAcpPayName, parBizCode, parAcvAccKind, parAcvMemo, parAcvBgtSourceCode, parExchNoFlag, parAcvExchNo, Nothing) & vbCrLf & _
                    " )"
        Else
            ' The temp table name is concatenated into the SQL as raw text and is then given the
            ' alias DS, the same as the derived table.
            aTxt += parTempTableName
        End If

        ' M1 is attached to M only when both rows have year @parAcmYear and share acmNo. DS then
        ' matches on year and acmNoPrv taken from M1, falling back to M. A null acmNo1 on either
        ' side is compared as 0, so header rows without an M1 record still join.
        aTxt += "  DS " & vbCrLf & _
                " Left Join " & vbCrLf & _
                "       (actMain M Left Join actMain1 M1 On M.acmYear=@parAcmYear and M1.acmYear =@parAcmYear And M.acmYear=M1.acmYear And M.acmNo=M1.acmNo)" & vbCrLf & _
                "   On DS.acmYear=IsNull(M1.acmYear , M.acmYear)  And DS.acmNoPrv = IsNull(M1.acmNo, M.acmNo) And IsNull(DS.acmNo1,0)=IsNull(M1.acmNo1 ,0) " & vbCrLf

        ' The joins use prefix matching within the same code version (acvOutlayYear). For example,
        ' a DS plan code 'ABC12' joins the level-4 plan 'ABC', and its outlay code joins whichever
        ' level-1 outlay code it begins with.
        aTxt += "       Left Join codPlanCode PN On PN.codCodeVer =  DS.acvOutlayYear And  DS.acvPlanCode Like PN.plnPlanCode +'%' And PN.plnLevel=4 " & vbCrLf & _
                "       Left Join codOutlayCode O On O.codCodeVer = DS.acvOutlayYear  And DS.acvOutlayCode Like  O.oulOutlayCode +'%' And O.oulLevel=1 " & vbCrLf

        ' Each optional filter adds text only for a non-empty argument, and GetReport33DT adds the
        ' matching @ parameter under the same condition, so the two must change together.
        If parBgtDepCode <> Nothing Then
            aTxt += " And IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) = @parBgtDepCode " & vbCrLf
        End If
        If parWorkDepCode <> Nothing Then
            aTxt += " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = @parWorkDepCode " & vbCrLf
        End If

        If parWorkUserName <> Nothing Then
            aTxt += " And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo)=@parWorkUserName "
        End If

        If parAcpPayName <> Nothing Then
            ' The payee filter prefers the detail row's payee, then M1's, then M's. GetReport33DT
            ' wraps the value as %value%, so it matches anywhere in the name.
            aTxt += " And IsNull(IsNull(DS.acpPayName, M1.acmPayName), M.acmPayName) Like @parAcpPayName "
        End If
        Dim aGroup As String
        ' A non-empty grouping text turns the rows into aggregates. With Rollup also adds subtotal
        ' rows for each leading prefix of the group columns, plus a grand total whose group
        ' columns are Null.
        aGroup = GetGroupStr(parGroupTxt)
        If aGroup <> "" Then
            aTxt += " Group By " & aGroup
            aTxt += " With Rollup "
        End If
        Return aTxt
    End Function

    ''' <summary>
    ''' Builds the GROUP BY column list from the grouping text. Columns appear in the order their
    ''' characters occur, and unrecognised characters are skipped. A repeated character emits its
    ''' column again.
    ''' </summary>
    Private Shared Function GetGroupStr(ByVal parGroupTxt As String) As String
        Dim aLen, aPos As Integer
        Dim aGroup As String
        aLen = parGroupTxt.Length

        ' Mid is 1-based, so aPos runs from 1 to the length. An empty grouping text skips the loop
        ' entirely.
        For aPos = 1 To aLen
            Dim aChar As String
            aChar = Mid(parGroupTxt, aPos, 1)

            ' Example: for the text "計預" the first pass adds PN.plnPlanCode. The second pass sees
            ' a non-empty list, adds ", " and then the budget-unit expression, giving
            ' "PN.plnPlanCode, IsNull(M1.acmBgtUnitNo, …)".
            If aChar = "預" Then
                If aGroup <> "" Then
                    aGroup += ", "
                End If
                aGroup += " IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) " & vbCrLf
            End If
            If aChar = "申" Then
                If aGroup <> "" Then
                    aGroup += ", "
                End If
                aGroup += " IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)  " & vbCrLf
            End If
            If aChar = "計" Then
                If aGroup <> "" Then
                    aGroup += ", "
                End If
                aGroup += " PN.plnPlanCode "
            End If
            If aChar = "門" Then
                If aGroup <> "" Then
                    aGroup += ", "
                End If
                aGroup += " DS.acvAccKind "
            End If
            If aChar = "用" Then
                If aGroup <> "" Then
                    aGroup += ", "
                End If
                aGroup += " O.oulOutlayCode "
            End If
            If aChar = "承" Then
                If aGroup <> "" Then
                    aGroup += ", "
                End If
                aGroup += " DS.acvBizCode "
            End If
            If aChar = "來" Then
                If aGroup <> "" Then
                    aGroup += ", "
                End If
                aGroup += " DS.acvBgtSourceCode "
            End If
        Next

        ' aGroup stays Nothing when no character matched. Appending "" turns that into an empty
        ' string, so callers can test it with <> "".
        Return aGroup & ""
    End Function

    ''' <summary>
    ''' Builds the seven group columns of the month and total select lists in one fixed order,
    ''' regardless of character order. An absent character yields a Null column with the same alias,
    ''' so the column count and positions stay identical to the detail query for Union All.
    ''' </summary>
    Private Shared Function GetGroupSelectStr(ByVal parGroupTxt As String) As String
        Dim aGroupStr As String = ""

        ' IndexOf only tests presence, so unlike GetGroupStr a repeated character does not add a
        ' second column here.
        If parGroupTxt.IndexOf("預") >= 0 Then
            aGroupStr += ",  IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) As acmBgtUnitNo " & vbCrLf
        Else
            aGroupStr += ",  Null As acmBgtUnitNo " & vbCrLf
        End If

        If parGroupTxt.IndexOf("申") >= 0 Then
            aGroupStr += ",  IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf
        Else
            aGroupStr += ",  Null As acmWorkUnitNo " & vbCrLf
        End If

        If parGroupTxt.IndexOf("計") >= 0 Then
            aGroupStr += ", PN.plnPlanCode "
        Else
            aGroupStr += ", Null As plnPlanCode "
        End If

        If parGroupTxt.IndexOf("門") >= 0 Then
            aGroupStr += ", DS.acvAccKind "
        Else
            aGroupStr += ", Null As acvAccKind "
        End If

        If parGroupTxt.IndexOf("用") >= 0 Then
            aGroupStr += ", O.oulOutlayCode "
        Else
            aGroupStr += ", Null As oulOutlayCode " & vbCrLf
        End If

        If parGroupTxt.IndexOf("承") >= 0 Then
            aGroupStr += ", DS.acvBizCode "
        Else
            aGroupStr += ", Null As acvBizCode  " & vbCrLf
        End If

        If parGroupTxt.IndexOf("來") >= 0 Then
            aGroupStr += ", DS.acvBgtSourceCode "
        Else
            aGroupStr += ", Null As acvBgtSourceCode  " & vbCrLf
        End If

        Return aGroupStr & ""
    End Function

    ''' <summary>
    ''' Returns the query for the per-group sums. Its rows carry OrderFlag 2, a fixed memo text and
    ''' Null in the per-voucher columns. Plan and outlay names come from Max because they are not
    ''' grouped.
    ''' </summary>
    Public Shared Function GetReport33MonthSql( _
                ByVal parBDate As String, ByVal parEDate As String, _
                ByVal parAcmYear As Integer, _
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
                Optional ByVal parAcvExchNo As String = Nothing, _
                Optional ByVal parGroupTxt As String = Nothing, _
                Optional ByVal parTempTableName As String = Nothing _
                ) As String

        Dim aGroupSelect As String = GetGroupSelectStr(parGroupTxt)
        Dim aTxt As String

        ' These constant columns keep the 20-column layout of the detail select. Only the money
        ' sums and the selected group columns carry data.
        aTxt = " Select " & vbCrLf & _
                      "       Null As acpMarkDate,  '本月合計數' As acpMemo,  Null As  acmWordNum " & vbCrLf & _
                      "       , Null  As acvExchNo,  Null As acvExchNo1 " & vbCrLf & _
                      "       , Sum(TempPay) As TempPay, Sum(RealPay) As RealPay " & vbCrLf & _
                      "       , Sum(acvAdjustMoneyPV) As acvAdjustMoneyPV " & vbCrLf & _
                      "       , Sum(acvAdjustMoneyPV1) As acvAdjustMoneyPV1 " & vbCrLf & _
                      "       , Null As acvOutlayYear " & vbCrLf & _
                      aGroupSelect & vbCrLf & _
                      "       , 2 As OrderFlag " & vbCrLf & _
                      "       , Max(PN.plnPlanName) As plnPlanName , Max(O.oulOutlayName) As oulOutlayName  " & vbCrLf & _
                      "   From  " & vbCrLf

        ' As in the detail builder, the pass flag is passed to the base query as Nothing.
        If parTempTableName = Nothing Then
            aTxt += "(" & vbCrLf & _
                    GetReport33BaseSql(parEDate, parAcmYear, parBDate, parBgtDepCode, parWorkDepCode, parOulYear, parOulCode, parPlanCode, parAcmWordNum, parWorkUserName, parAcpPayName, parBizCode, parAcvAccKind, parAcvMemo, parAcvBgtSourceCode, parExchNoFlag, parAcvExchNo, Nothing) & vbCrLf & _
                    " )"
        Else
            aTxt += parTempTableName
        End If
        aTxt += "  DS " & vbCrLf & _
                " Left Join " & vbCrLf & _
                "       (actMain M Left Join actMain1 M1 On M.acmYear=@parAcmYear and M1.acmYear =@parAcmYear And M.acmYear=M1.acmYear And M.acmNo=M1.acmNo)" & vbCrLf & _
                "   On DS.acmYear=IsNull(M1.acmYear , M.acmYear)  And DS.acmNoPrv = IsNull(M1.acmNo, M.acmNo) And IsNull(DS.acmNo1,0)=IsNull(M1.acmNo1 ,0) " & vbCrLf

        aTxt += "       Left Join codPlanCode PN On PN.codCodeVer =  DS.acvOutlayYear And  DS.acvPlanCode Like PN.plnPlanCode +'%' And PN.plnLevel=4 " & vbCrLf & _
                "       Left Join codOutlayCode O On O.codCodeVer = DS.acvOutlayYear  And DS.acvOutlayCode Like  O.oulOutlayCode +'%' And O.oulLevel=1 " & vbCrLf

        If parBgtDepCode <> Nothing Then
            aTxt += " And IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) = @parBgtDepCode " & vbCrLf
        End If
        If parWorkDepCode <> Nothing Then
            aTxt += " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = @parWorkDepCode " & vbCrLf
        End If

        If parWorkUserName <> Nothing Then
            aTxt += " And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo)=@parWorkUserName "
        End If

        If parAcpPayName <> Nothing Then
            aTxt += " And IsNull(IsNull(DS.acpPayName, M1.acmPayName), M.acmPayName) Like @parAcpPayName "
        End If
        Dim aGroup As String
        aGroup = GetGroupStr(parGroupTxt)
        ' This builder uses a plain Group By without Rollup, so it returns one row per group and
        ' no subtotal rows.
        If aGroup <> "" Then
            aTxt += " Group By " & aGroup
        End If
        Return aTxt
    End Function

    ''' <summary>
    ''' Returns the cumulative block with OrderFlag 3. Unlike the month builder, it forwards
    ''' parPassFlag to the base query and begins its filters with a real Where clause.
    ''' </summary>
    Public Shared Function GetReport33TotalSql( _
              ByVal parBDate As String, ByVal parEDate As String, _
              ByVal parAcmYear As Integer, _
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
              Optional ByVal parAcvExchNo As String = Nothing, _
              Optional ByVal parGroupTxt As String = Nothing, _
              Optional ByVal parTempTableName As String = Nothing, _
              Optional ByVal parPassFlag As String = Nothing _
              ) As String

        Dim aGroupSelect As String = GetGroupSelectStr(parGroupTxt)
        Dim aTxt As String

        ' The mark date is a fixed string, and the memo is a fixed label. The money columns are
        ' sums over every DS row in the group.
        aTxt = " Select " & vbCrLf & _
                      "       '3000/01/01' As acpMarkDate,  '截至本月止累計數' As acpMemo,  Null As  acmWordNum " & vbCrLf & _
                      "       , Null  As acvExchNo,  Null As acvExchNo1 " & vbCrLf & _
                      "       , Sum(TempPay) As TempPay, Sum(RealPay) As RealPay " & vbCrLf & _
                      "       , Sum(acvAdjustMoneyPV) As acvAdjustMoneyPV " & vbCrLf & _
                      "       , Sum(acvAdjustMoneyPV1) As acvAdjustMoneyPV1 " & vbCrLf & _
                      "       , Null As acvOutlayYear " & vbCrLf & _
                      aGroupSelect & vbCrLf & _
                      "       , 3 As OrderFlag " & vbCrLf & _
                      "       , Max(PN.plnPlanName) As plnPlanName , Max(O.oulOutlayName) As oulOutlayName  " & vbCrLf & _
                      "   From  " & vbCrLf

        ' GetReport33DT supplies the table built with no start date here, so these sums cover all
        ' rows up to the end date.
        If parTempTableName = Nothing Then
            aTxt += "(" & vbCrLf & _
                    GetReport33BaseSql(parEDate, parAcmYear, parBDate, parBgtDepCode, parWorkDepCode, parOulYear, parOulCode, parPlanCode, parAcmWordNum, parWorkUserName, parAcpPayName, parBizCode, parAcvAccKind, parAcvMemo, parAcvBgtSourceCode, parExchNoFlag, parAcvExchNo, parPassFlag) & vbCrLf & _
                    " )"
        Else
            aTxt += parTempTableName
        End If
        aTxt += "  DS " & vbCrLf & _
                " Left Join " & vbCrLf & _
                "       (actMain M Left Join actMain1 M1 On M.acmYear=@parAcmYear and M1.acmYear =@parAcmYear And M.acmYear=M1.acmYear And M.acmNo=M1.acmNo)" & vbCrLf & _
                "   On DS.acmYear=IsNull(M1.acmYear , M.acmYear)  And DS.acmNoPrv = IsNull(M1.acmNo, M.acmNo) And IsNull(DS.acmNo1,0)=IsNull(M1.acmNo1 ,0) " & vbCrLf

        ' "Where 1=1" is always true, and it lets each optional filter below start with And
        ' whether or not earlier ones were added.
        aTxt += "       Left Join codPlanCode PN On PN.codCodeVer =  DS.acvOutlayYear And  DS.acvPlanCode Like PN.plnPlanCode +'%' And PN.plnLevel=4 " & vbCrLf & _
                "       Left Join codOutlayCode O On O.codCodeVer = DS.acvOutlayYear  And DS.acvOutlayCode Like  O.oulOutlayCode +'%' And O.oulLevel=1 " & vbCrLf & _
                "      Where 1=1 " & vbCrLf

        If parBgtDepCode <> Nothing Then
            aTxt += " And IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) = @parBgtDepCode " & vbCrLf
        End If
        If parWorkDepCode <> Nothing Then
            aTxt += " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = @parWorkDepCode " & vbCrLf
        End If

        If parWorkUserName <> Nothing Then
            aTxt += " And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo)=@parWorkUserName "
        End If

        If parAcpPayName <> Nothing Then
            aTxt += " And IsNull(IsNull(DS.acpPayName, M1.acmPayName), M.acmPayName) Like @parAcpPayName "
        End If
        Dim aGroup As String
        aGroup = GetGroupStr(parGroupTxt)
        If aGroup <> "" Then
            aTxt += " Group By " & aGroup
        End If
        Return aTxt
    End Function

    ''' <summary>
    ''' Wraps the detail block from GetReport33Sql and the total block in one derived table, MyDS.
    ''' It then adds lookup names, drops rows with nothing to show and orders the rows by the group
    ''' columns. Two temp table names are accepted because the two blocks read different sources.
    ''' </summary>
    Public Shared Function GetReport33AllSql( _
          ByVal parBDate As String, ByVal parEDate As String, _
          ByVal parAcmYear As Integer, _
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
          Optional ByVal parAcvExchNo As String = Nothing, _
          Optional ByVal parGroupTxt As String = Nothing, _
          Optional ByVal parTempTableName As String = Nothing, _
          Optional ByVal parTempTableNameTotal As String = Nothing, _
          Optional ByVal parPassFlag As String = Nothing _
          ) As String

        Dim aTxt As String

        ' aTxt starts as Nothing, and += treats it as an empty string, so the first append needs
        ' no initialisation.
        aTxt += " Select " & vbCrLf
        aTxt += "       MyDS.* " & vbCrLf & _
                "      , PT.plnPlanName As L3PlanName " & vbCrLf & _
                "      , Right(MyDS.plnPlanCode,2) + ' ' + MyDS.plnPlanName As L4PlanName " & vbCrLf & _
                "      , K.accKindName, BO.orgName, BZ.bizName  " & vbCrLf & _
                "      , (Select dptName From codDepartName Where dptCode=acmBgtUnitNo) As BgtDepName " & vbCrLf & _
                "      , (Select dptName From codDepartName Where dptCode=acmWorkUnitNo) As WorkDepName " & vbCrLf & _
                " From ( " & vbCrLf

        ' The detail block reads parTempTableName.
        aTxt += GetReport33Sql(parBDate, parEDate, parAcmYear, parBgtDepCode, parWorkDepCode, parOulYear, parOulCode, parPlanCode, parAcmWordNum, parWorkUserName, parAcpPayName, parBizCode, parAcvAccKind, parAcvMemo, parAcvBgtSourceCode, parExchNoFlag, parAcvExchNo, parGroupTxt, parTempTableName, parPassFlag)

        aTxt += vbCrLf & vbCrLf & vbCrLf & _
                "  Union All " & vbCrLf & vbCrLf & vbCrLf
        ' The total block reads parTempTableNameTotal.
        aTxt += GetReport33TotalSql(parBDate, parEDate, parAcmYear, parBgtDepCode, parWorkDepCode, parOulYear, parOulCode, parPlanCode, parAcmWordNum, parWorkUserName, parAcpPayName, parBizCode, parAcvAccKind, parAcvMemo, parAcvBgtSourceCode, parExchNoFlag, parAcvExchNo, parGroupTxt, parTempTableNameTotal, parPassFlag)
        aTxt += vbCrLf & " ) MyDS " & vbCrLf

        ' PT finds the level-3 parent plan by the same prefix rule used for the level-4 join. The
        ' Where keeps a row only if TempPay, RealPay or acvAdjustMoneyPV1 is above zero, with Null
        ' counted as 0.
        aTxt += "       Left Join codAccKindName K On MyDS.acvAccKind = K.accKind " & vbCrLf & _
                "       Left Join codBgtOrigin BO On orgCode = MyDS.acvBgtSourceCode  " & vbCrLf & _
                "       Left Join codBizName BZ On MyDS.acvOutlayYear=BZ.codCodeVer And MyDS.acvBizCode=BZ.BizCode " & vbCrLf & _
                "       Left Join codPlanCode PT On PT.codCodeVer =  MyDS.acvOutlayYear And  MyDS.plnPlanCode Like PT.plnPlanCode +'%' And PT.plnLevel=3 " & vbCrLf & _
                "     Where IsNull(TempPay,0)>0 Or IsNull(RealPay,0)>0 Or IsNull(acvAdjustMoneyPV1,0)>0 " & vbCrLf


        ' This repeats the GetGroupStr scan, but it uses MyDS's output column names because the
        ' ORDER BY runs outside the derived table. Plan code keeps the MyDS prefix because PT also
        ' has a plnPlanCode column.
        Dim aLen, aPos As Integer
        Dim aGroup As String
        aLen = parGroupTxt.Length

        For aPos = 1 To aLen
            Dim aChar As String
            aChar = Mid(parGroupTxt, aPos, 1)

            If aChar = "預" Then
                If aGroup <> "" Then
                    aGroup += ", "
                End If
                aGroup += "  acmBgtUnitNo " & vbCrLf
            End If
            If aChar = "申" Then
                If aGroup <> "" Then
                    aGroup += ", "
                End If
                aGroup += " acmWorkUnitNo " & vbCrLf
            End If
            If aChar = "計" Then
                If aGroup <> "" Then
                    aGroup += ", "
                End If
                aGroup += " MyDS.plnPlanCode "
            End If
            If aChar = "門" Then
                If aGroup <> "" Then
                    aGroup += ", "
                End If
                aGroup += " acvAccKind "
            End If
            If aChar = "用" Then
                If aGroup <> "" Then
                    aGroup += ", "
                End If
                aGroup += " oulOutlayCode "
            End If
            If aChar = "承" Then
                If aGroup <> "" Then
                    aGroup += ", "
                End If
                aGroup += " acvBizCode "
            End If
            If aChar = "來" Then
                If aGroup <> "" Then
                    aGroup += ", "
                End If
                aGroup += " acvBgtSourceCode "
            End If

        Next

        ' Nothing and "" compare equal here, so an empty grouping text adds no Order By at all.
        If parGroupTxt <> Nothing Then
            ' After the group columns, OrderFlag puts detail rows (0) before total rows (3) within
            ' each group. Exchange numbers then order the detail rows.
            aTxt += " Order By  " & aGroup & ",OrderFlag , acvExchNo, acvExchNo1 "
        End If
        Return aTxt
    End Function

    ''' <summary>
    ''' Runs the whole report and returns the resulting table. The temp tables, the query and the
    ''' cleanup all use one connection opened here, and the Finally block removes the temp tables
    ''' and closes the connection whether or not the query succeeds.
    ''' </summary>
    Public Shared Function GetReport33DT( _
          ByVal parBDate As String, ByVal parEDate As String, _
          ByVal parAcmYear As Integer, _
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
          Optional ByVal parAcvExchNo As String = Nothing, _
          Optional ByVal parGroupTxt As String = Nothing, _
          Optional ByVal parPassFlag As String = Nothing _
          ) As DataTable

        ' The connection is opened before the temp tables are built because CreatePayDetailTmpDT1
        ' receives it and works through it.
        Dim aMyConn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)
        aMyConn.Open()
        ' The name "##TG" uses SQL Server's global temporary table prefix. The returned table
        ' name, not the literal, is what gets passed on and later deleted.
        Dim aTempPayDT As String = CreatePayDetailTmpDT1(parEDate, parAcmYear, parBDate, parBgtDepCode, parWorkDepCode, parOulYear, parOulCode, parPlanCode, parAcmWordNum, parWorkUserName, parAcpPayName, parBizCode, parAcvAccKind, parAcvMemo, parAcvBgtSourceCode, parExchNoFlag, parAcvExchNo, Nothing, "##TG", parPassFlag, aMyConn)
        ' This is the same build with the start date replaced by Nothing. It feeds the cumulative
        ' total block through parTempTableNameTotal.
        Dim aTempPayDT1 As String = CreatePayDetailTmpDT1(parEDate, parAcmYear, Nothing, parBgtDepCode, parWorkDepCode, parOulYear, parOulCode, parPlanCode, parAcmWordNum, parWorkUserName, parAcpPayName, parBizCode, parAcvAccKind, parAcvMemo, parAcvBgtSourceCode, parExchNoFlag, parAcvExchNo, Nothing, "##TT", parPassFlag, aMyConn)

        Dim aCommand = New SqlCommand
        With aCommand
            ' The temp table names go into the SQL text, while filter values go in as parameters.
            .CommandText = GetReport33AllSql(parBDate, parEDate, parAcmYear, parBgtDepCode, parWorkDepCode, parOulYear, parOulCode, parPlanCode, parAcmWordNum, parWorkUserName, parAcpPayName, parBizCode, parAcvAccKind, parAcvMemo, parAcvBgtSourceCode, parExchNoFlag, parAcvExchNo, parGroupTxt, aTempPayDT, aTempPayDT1, parPassFlag)
            .CommandType = CommandType.Text
            .Connection = aMyConn

            With .Parameters
                Dim aTempDate As String


                ' A date parameter is added only when the conversion returns a value. A blank or
                ' unconvertible date therefore leaves @parBDate or @parEDate unbound.
                aTempDate = WebDateFun.StrToDate(parBDate, 0)
                If aTempDate <> Nothing Then .Add(New SqlParameter("@parBDate", aTempDate))

                aTempDate = WebDateFun.StrToDate(parEDate, 0)
                If aTempDate <> Nothing Then .Add(New SqlParameter("@parEDate", aTempDate))

                ' The year is bound under two names, @parAcmYear and @AcmYear, so SQL text can
                ' refer to either one.
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@AcmYear", parAcmYear))
                If parBgtDepCode <> Nothing Then .Add(New SqlParameter("@parBgtDepCode", parBgtDepCode))
                If parWorkDepCode <> Nothing Then .Add(New SqlParameter("@parWorkDepCode", parWorkDepCode))

                If parOulYear > 0 Then .Add(New SqlParameter("@parOulYear", parOulYear))
                ' Outlay and plan codes get a trailing % for prefix matching. For example, "12"
                ' becomes "12%" and matches "123".
                If parOulCode <> Nothing Then .Add(New SqlParameter("@parOulCode", parOulCode & "%"))
                If parPlanCode <> Nothing Then .Add(New SqlParameter("@parPlanCode", parPlanCode & "%"))
                If parAcmWordNum <> Nothing Then .Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))

                If parWorkUserName <> Nothing Then .Add(New SqlParameter("@parWorkUserName", parWorkUserName))
                ' Payee and memo are wrapped as %value% for substring matching. The other codes
                ' are bound exactly as given.
                If parAcpPayName <> Nothing Then .Add(New SqlParameter("@parAcpPayName", "%" & parAcpPayName & "%"))

                If parBizCode <> Nothing Then .Add(New SqlParameter("@parBizCode", parBizCode))

                If parAcvAccKind <> Nothing Then .Add(New SqlParameter("@parAcvAccKind", parAcvAccKind))
                If parAcvMemo <> Nothing Then .Add(New SqlParameter("@parAcvMemo", "%" & parAcvMemo & "%"))

                If parAcvBgtSourceCode <> Nothing Then .Add(New SqlParameter("@parAcvBgtSourceCode", parAcvBgtSourceCode))

                If parAcvExchNo <> Nothing Then .Add(New SqlParameter("@parAcvExchNo", parAcvExchNo))
            End With
        End With
        Try

            ' The table is produced before the Finally block runs, so cleanup happens only after
            ' the data has been read.
            Return MsDbFun.GetDbTable(aCommand, Nothing, Nothing, -1)

        Catch ex As Exception
            Throw ex
        Finally
            ' Both temp tables are deleted on the same connection before it is closed, including
            ' when the query throws.
            DelPayDetailTmpDT(aTempPayDT, aMyConn)
            DelPayDetailTmpDT(aTempPayDT1, aMyConn)

            MsDbFun.CloseConn(aMyConn)
        End Try

    End Function

End Class
