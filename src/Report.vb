' Fills a database table with report rows. CreateReprt34TmpDT turns each filter argument that has
' a value into an SQL parameter. It joins the SQL from GetReport34BaseSql and GetTotalVisa1Sql
' with Union and runs SELECT INTO a table named from the caller's prefix plus a time stamp.
' GetTotalVisa1Sql only returns text: for each non-empty argument it appends a clause naming an @
' parameter, which the caller must add under the same condition. DelPayDetailTmpDT drops a table
' by the name CreateReprt34TmpDT returned. A '#' table lives only in the session that created it,
' so creating, reading and dropping it must share one connection.
Imports System.Data.SqlClient

Imports DbAccess = ToolsFun.MsDbFun
Imports CmnFun = ToolsFun.CommonFun
Imports WebDateFun = ToolsFun.WebDateFun
Imports DictFun = ToolsFun.DictionaryFun
Imports ExcelFun = ToolsFun.ExcelFun

Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Web.HttpResponse

Imports ComponentArt.Web.UI

Partial Public Class ReportClass

    ''' <summary>
    ''' 再付憑單資料
    ''' </summary>
    ''' <param name="TmpTableName"> 暫存檔名，如不傳入，處會自動建立 </param>
    ''' <param name="parBDate"> 起日 </param>
    ''' <param name="parEDate"> 迄日 </param>
    ''' <param name="parAcmYear"> 年度 </param>
    ''' <returns> TmpTableName: 產生出來的表名</returns>
    Public Shared Function CreateReprt34TmpDT(ByVal parBDate As String, ByVal parEDate As String _
                                               , ByVal parAcmYear As Integer _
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
                                               , Optional ByVal parGroupFlag As Boolean = False _
                                               , Optional ByVal TmpTableName As String = Nothing _
                                               , Optional ByVal parBMoney As Double = 0 _
                                               , Optional ByVal parEMoney As Double = 0 _
                                               , Optional ByRef Conn As SqlConnection = Nothing _
                                               , Optional ByVal parAcmBgtKind As String = Nothing) As String
        Dim ReturnValue As String
        Dim Cmd As New SqlCommand
        Dim Sqlstr As String

        With Cmd
            .CommandType = CommandType.Text
            ' Uses the caller's connection when one is passed, otherwise one from
            ' DbAccess.NewConn. Pass the same Conn later to DelPayDetailTmpDT when the table name
            ' starts with '#'.
            .Connection = If(Conn, DbAccess.NewConn(Nothing, Nothing))
            With .Parameters
                ' In VB a String compared with Nothing treats Nothing as "", so an empty result
                ' also leaves the parameter out. The visa query always compares against @parBDate
                ' and @parEDate, so both dates must convert or the statement fails and the
                ' function returns Nothing.
                Dim BuildDate As String = WebDateFun.StrToDate(parBDate, 0)
                If BuildDate <> Nothing Then .Add(New SqlParameter("@parBDate", BuildDate))
                BuildDate = WebDateFun.StrToDate(parEDate, 0)
                If BuildDate <> Nothing Then .Add(New SqlParameter("@parEDate", BuildDate))
                ' Always added, because the visa query joins on V.acmYear=@parAcmYear with no
                ' condition.
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                If parBgtDepCode <> Nothing Then .Add(New SqlParameter("@parBgtDepCode", parBgtDepCode))
                If parWorkDepCode <> Nothing Then .Add(New SqlParameter("@parWorkDepCode", parWorkDepCode))
                ' An Integer optional declared as Nothing defaults to 0, so only a positive outlay
                ' year becomes a filter.
                If parOulYear > 0 Then .Add(New SqlParameter("@parOulYear", parOulYear))
                If parOulCode <> Nothing Then .Add(New SqlParameter("@parOulCode", parOulCode & "%"))
                If parPlanCode <> Nothing Then .Add(New SqlParameter("@parPlanCode", parPlanCode & "%"))
                If parAcmWordNum <> Nothing Then .Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
                If parWorkUserName <> Nothing Then .Add(New SqlParameter("@parWorkUserName", parWorkUserName))
                ' The trailing % makes a prefix pattern: the visa query matches it with Like, so
                ' 'ABC' finds pay names such as 'ABC Ltd'.
                If parAcpPayName <> Nothing Then .Add(New SqlParameter("@parAcpPayName", parAcpPayName & "%"))
                If parBizCode <> Nothing Then .Add(New SqlParameter("@parBizCode", parBizCode))
                If parAcvAccKind <> Nothing Then .Add(New SqlParameter("@parAcvAccKind", parAcvAccKind))
                ' Wrapping the memo in % on both sides makes the Like in the visa query a
                ' substring match anywhere in IsNull(V.acvMemo, M.acmMemo).
                If parAcvMemo <> Nothing Then .Add(New SqlParameter("@parAcvMemo", "%" & parAcvMemo & "%"))
                If parAcvBgtSourceCode <> Nothing Then .Add(New SqlParameter("@parAcvBgtSourceCode", parAcvBgtSourceCode))
                If parAcmBgtKind <> Nothing Then .Add(New SqlParameter("@parAcmBgtKind", parAcmBgtKind))
            End With
        End With

        ' Both argument lists are passed in the same order as the two builders declare them, so
        ' each builder sees the same filters bound above.
        Sqlstr = GetReport34BaseSql(parBDate, parEDate, parAcmYear, parBgtDepCode, parWorkDepCode _
                                                                , parOulYear, parOulCode, parPlanCode _
                                                                , parAcmWordNum, parWorkUserName _
                                                                , parAcpPayName, parBizCode _
                                                                , parAcvAccKind, parAcvMemo, parAcvBgtSourceCode, parExchNoFlag, parAcvExchNo, parMoneyKind, parGroupFlag, parBMoney, parEMoney, parAcmBgtKind)
        ' Union requires both selects to return the same number of columns in the same order with
        ' compatible types. A column added to one builder must also be added to the other. Union
        ' also drops rows that are identical in every column.
        Sqlstr &= " Union "
        Sqlstr &= GetTotalVisa1Sql(parBDate, parEDate, parAcmYear, parBgtDepCode, parWorkDepCode _
                                                                , parOulYear, parOulCode, parPlanCode _
                                                                , parAcmWordNum, parWorkUserName _
                                                                , parAcpPayName, parBizCode _
                                                                , parAcvAccKind, parAcvMemo, parAcvBgtSourceCode, parExchNoFlag, parAcvExchNo, parMoneyKind, parGroupFlag, parBMoney, parEMoney, parAcmBgtKind)
        Dim strNowTime As String
        ' In .NET format strings 'fffffff' is fractions of a second, 'ss' seconds, 'mm' minutes,
        ' 'HH' hours, 'MM' month and 'yyyy' year. With the leading underscore the suffix is 20
        ' characters long.
        strNowTime = Format(Now(), "_fffffffssmmHHMMyyyy")

        Dim NewTableName As String
        ' If TmpTableName is Nothing, the concatenation yields only the 20-character suffix. The
        ' name then starts with '_' rather than '#', so the table is not a session temp table.
        NewTableName = TmpTableName & strNowTime
        If TmpTableName IsNot Nothing AndAlso TmpTableName.StartsWith("#") AndAlso NewTableName.Length > 116 Then '在resource Tempdb中，暫存資料表之資料表名稱長度不得大於最大大小116 .
            ' Because the suffix is 20 characters, cutting only happens when the prefix is longer
            ' than 96. For example, a 100-character '#' prefix gives 120 characters, and the last
            ' 4 suffix characters are removed.
            NewTableName = Left(NewTableName, 116)
        End If

        ' SELECT INTO creates the table and fails if the name already exists. The derived table
        ' needs an alias, here EV.
        Sqlstr = "SELECT * INTO " & NewTableName & " FROM (" & Sqlstr & ") EV "
        Cmd.CommandText = Sqlstr
        Try
            ' Any exception from executing the statement is caught below and turned into a Nothing
            ' return. Callers must test the result for Nothing instead of catching errors.
            DbAccess.GetDbVal(Cmd, Nothing, Nothing, -1)
            ReturnValue = NewTableName
        Catch ex As Exception
            ReturnValue = Nothing
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' 刪除再付憑單資料
    ''' </summary>
    Public Shared Function DelPayDetailTmpDT(ByRef PayDetail_TmpTableName As String _
                                              , Optional ByRef Conn As SqlConnection = Nothing)
        ' Declared without a return type, so under late binding it returns Object holding True or
        ' False.
        Try
            ' A Nothing or empty name skips the drop and still returns True. Because the ByRef
            ' name is cleared after a drop, calling this again with the same variable does
            ' nothing.
            If PayDetail_TmpTableName <> "" Then
                ' The name is concatenated straight into the statement. It is meant to be the
                ' value CreateReprt34TmpDT returned.
                Dim Sqlstr As String = "DROP TABLE " & PayDetail_TmpTableName
                DbAccess.GetDbVal(Sqlstr, Nothing, Conn, Nothing, -1)
                PayDetail_TmpTableName = Nothing
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 再簽剩餘數
    ''' </summary>
    ''' <param name="parBDate">緒行處理之起日 </param>
    ''' <param name="parEDate">緒行處理之迄日 </param>
    ''' <param name="parAcmYear">緒行處理之年度 </param>
    ''' <returns>查詢 SQL</returns>
    Public Shared Function GetTotalVisa1Sql(ByVal parBDate As String, ByVal parEDate As String _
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
        ' The outer select reads the derived table DS. 再簽剩餘數 and 簽證餘額 use the same Case: when the
        ' actVisa1 sums are positive, the remainder is 原簽證數 minus both sums, otherwise 0. Example:
        ' 原簽證數 1000, 再簽總數 300, 再簽調整總數 NULL gives 1000 - 300 - 0 = 700. This branch sets the
        ' payment columns to 0, so 實付數 and 暫付數 come out 0 and 簽證實支餘額 equals 簽證數.
        Dim Sqlstr As String
        Sqlstr = " Select Top 100 Percent 簽證日期,摘要, 動支編號 As 動支編號 , 經費單位, acmBgtUnitNo, 執行單位, acmWorkUnitNo " & vbCrLf & _
                "        , acvOutlayYear, acvPlanCode, 計畫名稱, acvOutlayCode, 用途別名稱, 簽證數 " & vbCrLf & _
                "        , 原簽證數 " & vbCrLf & _
                "        ,  (Case When IsNull(再簽總數,0) >0 or IsNull(再簽調整總數, 0) >0   Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End ) As 再簽剩餘數  " & vbCrLf & _
                "        , IsNull(實付數,0) + IsNull(實付數1,0) As 實付數 " & vbCrLf & _
                "        , IsNull(暫付數,0) - IsNull(實付數1,0) - IsNull(轉正調整,0) As 暫付數 " & vbCrLf & _
                "        ,  (Case When IsNull(再簽總數,0) >0 or IsNull(再簽調整總數, 0) >0   Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End )   As 簽證餘額   " & vbCrLf & _
                "        , IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0)  - IsNull(報支調整, 0) - IsNull(轉正調整,0)  As 簽證實支餘額  " & vbCrLf & _
                "       , 0 As 報支剩餘數 " & vbCrLf & _
                "       --, (Case When IsNull(AcmNo1,0) >0 Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End )  + (IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0))  As 合計 " & vbCrLf & _
                "      , 0 As 合計 " & vbCrLf & _
                "      , IsNull(原簽證數,0)- IsNull(再簽總數,0)- IsNull(再簽調整總數,0)-IsNull(決標調整數,0) -IsNull(報支調整,0) As 合計1 " & vbCrLf & _
                "       , acmYear, IsNull(acmNo1,0) As acmNo1, DS.acvNo, DS.acvNo1, acmPayName " & vbCrLf
        ' DS gives one row per actVisa line whose actMain header falls in the year and date range,
        ' with the header's memo and payer.
        Sqlstr &= "   From ( " & vbCrLf & " Select Top 100 percent M.acmMarkDate As 簽證日期 " & vbCrLf
        Sqlstr &= "       , M.acmMemo As 摘要, M.acmPayName " & vbCrLf
        ' 動支編號 takes acmTopWordNum if present, else acmSourWordNum, else acmWordNum. The date test
        ' below builds a 'yyyy/MM/dd' text from acmYear+1911 and zero-padded month and day, for
        ' example month 3 becomes '03'. It compares that text with the date parameters, so they
        ' must use the same padded slash format for text order to match date order. Both actVisa1
        ' subqueries sum the rows sharing acmYear, acmNo and acvNo with the visa line. They return
        ' NULL when there are none.
        Sqlstr &= "       , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) As 動支編號 " & vbCrLf & _
                "       , IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) As acmBgtUnitNo, BD.dptName  As 經費單位 " & vbCrLf & _
                "       , M.acmWorkUnitNo, WD.dptName As 執行單位 " & vbCrLf & _
                "       , PE.plnPlanCode As acvPlanCode, PE.plnPlanName As 計畫名稱 " & vbCrLf & _
                "       , V.acvOutlayYear " & vbCrLf & _
                "       , O.oulOutlayCode As acvOutlayCode,  O.oulOutlayName As 用途別名稱 " & vbCrLf & _
                "       , V.acvMoney As 簽證數 " & vbCrLf & _
                "       , V.acvMoney As 原簽證數, V.acmYear " & vbCrLf & _
                "         , 0 As acmNo1 " & vbCrLf & _
                "         , V.acvNo,0  As acvNo1 " & vbCrLf & _
                "          , ( Select Sum(acvMoney) From actVisa1 V1D Where V1D.acmYear=  V.acmYear " & vbCrLf & _
                "                                   And V1D.acmNo= V.acmNo And V1D.acvNo= V.acvNo " & vbCrLf & _
                "            ) As  再簽總數 " & vbCrLf & _
                "          , ( Select Sum(acvAdjustMoney) From actVisa1 V1D Where V1D.acmYear=  V.acmYear " & vbCrLf & _
                "                                   And V1D.acmNo= V.acmNo And V1D.acvNo= V.acvNo " & vbCrLf & _
                "            ) As  再簽調整總數 " & vbCrLf & _
                "          , 0 As  決標調整數  " & vbCrLf & _
                "       , 0 As  實付數 " & vbCrLf & _
                "       , 0 As  暫付數 " & vbCrLf & _
                "       , 0 As  報支調整 " & vbCrLf & _
                "       , 0 As  實付數1 " & vbCrLf & _
                "       , 0 As  暫付數1 " & vbCrLf & _
                "       , 0 As  轉正調整 " & vbCrLf & _
                "           From (actVisa V Join actMain M On V.acmYear=@parAcmYear And V.acmYear=M.acmYear And V.acmNo=M.acmNo " & vbCrLf & _
                "                           And (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(M.acmDay),2))>=@parBDate " & vbCrLf & _
                "                           And (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(M.acmDay),2))<=@parEDate " & vbCrLf & _
                "                 )  " & vbCrLf
        ' The outlay name comes from the level-1 outlay code whose code is a prefix of the line's
        ' outlay code. The budget unit name uses the same IsNull(acmBgtUnitNo, acmWorkUnitNo)
        ' fallback as the acmBgtUnitNo column.
        Sqlstr &= "       Left Join codPlanCode PE On PE.codCodeVer = V.acvOutlayYear And V.acvPlanCode  =  PE.plnPlanCode   " & vbCrLf & _
                    "       Left Join codPlanCode PN On PN.codCodeVer = V.acvOutlayYear And V.acvPlanCode  Like PN.plnPlanCode +'%' And PN.plnLevel=3 " & vbCrLf & _
                    "       Left Join codOutlayCode O On O.codCodeVer = V.acvOutlayYear And V.acvOutlayCode  Like  O.oulOutlayCode +'%' And O.oulLevel=1 " & vbCrLf & _
                    "       Left Join codDepartName BD On BD.dptCode=IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) " & vbCrLf & _
                    "       Left Join codDepartName WD On WD.dptCode=M.acmWorkUnitNo " & vbCrLf & _
                    "       Left Join codAccKindName K On V.acvAccKind = K.accKind " & vbCrLf & _
                    "       Left Join codBgtOrigin BO On orgCode = V.acvBgtSourceCode " & vbCrLf & _
                    "       Left Join codBizName BZ On V.acvOutlayYear=BZ.codCodeVer And V.acvBizCode=BZ.BizCode " & vbCrLf
        ' '1=1' lets every optional filter below start with And, whether or not any filter was
        ' added before it.
        Sqlstr &= " Where 1=1 " & vbCrLf
        ' Each condition here mirrors one in CreateReprt34TmpDT that adds the parameter. Changing
        ' one side without the other leaves an @ name undeclared or unused.
        If parBgtDepCode <> Nothing Then Sqlstr &= " And IsNull(M.acmBgtUnitNo,  M.acmWorkUnitNo)=@parBgtDepCode " & vbCrLf
        If parWorkDepCode <> Nothing Then Sqlstr &= " And M.acmWorkUnitNo = @parWorkDepCode " & vbCrLf
        If parOulYear > 0 Then Sqlstr &= " And V.acvOutlayYear = @parOulYear  " & vbCrLf
        If parAcmBgtKind <> Nothing Then Sqlstr &= " And IsNull(M.acmBgtKind,'0')= @parAcmBgtKind " & vbCrLf
        ' Matches the word number through the same three-way IsNull fallback used for 動支編號, so the
        ' filter agrees with the displayed number.
        If parAcmWordNum <> Nothing Then Sqlstr &= " And V.acmNo in (Select acmNo From actMain M Where M.acmYear=V.acmYear And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum ) "
        ' The parameter named parWorkUserName is compared with M.acmWorkUserNo.
        If parWorkUserName <> Nothing Then Sqlstr &= " And M.acmWorkUserNo=@parWorkUserName "
        If parAcpPayName <> Nothing Then Sqlstr &= " And M.acmPayName Like @parAcpPayName "
        If parBizCode <> Nothing Then Sqlstr &= " And V.acvBizCode  = @parBizCode  " & vbCrLf
        If parAcvAccKind <> Nothing Then Sqlstr &= " And V.acvAccKind  = @parAcvAccKind  " & vbCrLf
        If parAcvMemo <> Nothing Then Sqlstr &= " And  IsNull(V.acvMemo, M.acmMemo)  Like @parAcvMemo "
        If parAcvBgtSourceCode <> Nothing Then Sqlstr &= " And V.acvBgtSourceCode = @parAcvBgtSourceCode  " & vbCrLf
        Sqlstr &= " ) DS " & vbCrLf
        ' SQL cannot use a column alias in the WHERE of the same select, so the 再簽剩餘數 expression
        ' is written out again. Lines with no actVisa1 rows get 0 and are dropped. Only lines with
        ' a positive remainder are kept.
        Sqlstr &= " Where   (Case When IsNull(再簽總數,0) >0 or IsNull(再簽調整總數, 0) >0   Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End )  > 0  " & vbCrLf
        ' Only "0" and "1" add a clause; any other value adds nothing. Because this query sets
        ' 實付數, 實付數1 and 暫付數 to 0, either clause leaves no rows from this part.
        If parMoneyKind <> Nothing Then
            Select Case parMoneyKind
                Case "0" '尚未全部保管 : 還有實付數
                    Sqlstr &= " And IsNull(實付數,0) + IsNull(實付數1,0)  >0 " & vbCrLf
                Case "1" '尚未完全銷帳 : 還有暫付
                    Sqlstr &= " And IsNull(暫付數,0) - IsNull(實付數1,0)  >0 " & vbCrLf
            End Select
        End If
        ' A zero bound means that side is open, and both zero means no amount filter. Each group
        ' below applies the bounds to one amount, and a row passes if any group holds. For
        ' example, parBMoney 500 and parEMoney 0 give '(簽證數 >= 500) Or (原簽證數 >= 500) Or …'.
        If parBMoney <> 0 OrElse parEMoney <> 0 Then
            Sqlstr &= " And ( " & vbCrLf

            Sqlstr &= "  ("
            If parBMoney <> 0 Then
                ' The Double is inlined as text rather than bound as a parameter, so it relies on
                ' the string conversion of the number.
                Sqlstr &= " 簽證數 >= " & parBMoney
                If parEMoney <> 0 Then Sqlstr &= " And "
            End If
            If parEMoney <> 0 Then Sqlstr &= " 簽證數 <= " & parEMoney
            Sqlstr &= ") " & vbCrLf
            Sqlstr &= " Or ("
            If parBMoney <> 0 Then
                Sqlstr &= " 原簽證數 >= " & parBMoney
                If parEMoney <> 0 Then Sqlstr &= " And "
            End If
            If parEMoney <> 0 Then Sqlstr &= " 原簽證數 <= " & parEMoney
            Sqlstr &= ") " & vbCrLf

            Sqlstr &= " Or ("
            If parBMoney <> 0 Then
                ' This Case tests acmNo1, which DS sets to 0 here, so the group compares 0 with
                ' the bounds.
                Sqlstr &= " (Case When IsNull(AcmNo1,0) >0 Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End ) >= " & parBMoney
                If parEMoney <> 0 Then Sqlstr &= " And "
            End If
            If parEMoney <> 0 Then Sqlstr &= " (Case When IsNull(AcmNo1,0) >0 Then  原簽證數 - IsNull(再簽總數,0) - IsNull(再簽調整總數, 0) Else 0 End ) <= " & parEMoney
            Sqlstr &= ") " & vbCrLf

            Sqlstr &= " Or ("
            If parBMoney <> 0 Then
                Sqlstr &= " IsNull(實付數,0) + IsNull(實付數1,0)  >= " & parBMoney
                If parEMoney <> 0 Then Sqlstr &= " And "
            End If
            If parEMoney <> 0 Then Sqlstr &= " IsNull(實付數,0) + IsNull(實付數1,0)  <= " & parEMoney
            Sqlstr &= ") " & vbCrLf

            Sqlstr &= " Or ("
            If parBMoney <> 0 Then
                Sqlstr &= " IsNull(暫付數,0) - IsNull(實付數1,0) - IsNull(轉正調整,0)  >= " & parBMoney
                If parEMoney <> 0 Then Sqlstr &= " And "
            End If
            If parEMoney <> 0 Then Sqlstr &= " IsNull(暫付數,0) - IsNull(實付數1,0) - IsNull(轉正調整,0)  <= " & parEMoney
            Sqlstr &= ") " & vbCrLf

            Sqlstr &= " Or ("
            If parBMoney <> 0 Then
                ' This group subtracts 暫付數, while the group at 281 subtracts 實付數1. Both are 0 in
                ' this branch, so both reduce to 簽證數 against the bounds.
                Sqlstr &= " IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0) >= " & parBMoney
                If parEMoney <> 0 Then Sqlstr &= " And "
            End If
            If parEMoney <> 0 Then Sqlstr &= " IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(暫付數,0) - IsNull(報支調整, 0) <= " & parEMoney
            Sqlstr &= ") " & vbCrLf

            Sqlstr &= " Or ("
            If parBMoney <> 0 Then
                Sqlstr &= " IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0)  - IsNull(報支調整, 0) >= " & parBMoney
                If parEMoney <> 0 Then Sqlstr &= " And "
            End If
            If parEMoney <> 0 Then Sqlstr &= " IsNull(簽證數,0) - IsNull(實付數,0) - IsNull(實付數1,0)  - IsNull(報支調整, 0) <= " & parEMoney
            Sqlstr &= ") " & vbCrLf
            Sqlstr &= " ) " & vbCrLf
        End If
        ' Returns SQL text only. The caller must supply every @ parameter named in the clauses
        ' above, including @parAcmYear, @parBDate and @parEDate.
        Return Sqlstr
    End Function


End Class

''' <summary>
''' A public class with no members.
''' </summary>
Public Class TmpBaseSql
End Class
