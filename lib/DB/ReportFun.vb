Namespace LSBAct.DAT

    Public NotInheritable Class ReportFun

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Report kinds. The live reports pass their own kind numbers (2, 5), which narrow
        ''' nothing; 獨立預算 (independent budget) keeps only documents whose budget kind
        ''' actMain.acmBgtKind is not the ordinary '0'.
        ''' </summary>
        Public Enum REPORT_KIND_FILTER
            獨立預算 = 1
        End Enum

        ''' <summary>
        ''' Builds the pay-detail rows of year acmYear (see PayDetail) into the table TableName
        ''' (e.g. "##_TA") on cn and returns that name for the caller's FROM. cn is opened when
        ''' closed and left open: a ## table lasts only as long as the session that made it.
        ''' EDate: pay lines paid after it still count as unpaid; SDate: paid rows before it are
        ''' left out (ROC or Western date text). The five flags choose the five parts of the row
        ''' set (deepest stage, then the ActVisa, ActVisa1, ActVisa2 and ActPayVisa remainders).
        ''' parAppend False drops a table left under that name first; True adds to it.
        ''' EdtKindList: stage codes to keep, e.g. "1,2,3,6,7" (see PayDetail.KindFilter).
        ''' </summary>
        Public Shared Function CreatePayDetailTmpDT(ByVal EDate As String, ByVal SDate As String, ByVal Kind As REPORT_KIND_FILTER, _
                                                    ByVal acmYear As Integer, ByVal Part1 As Boolean, ByVal Part2 As Boolean, _
                                                    ByVal Part3 As Boolean, ByVal Part4 As Boolean, ByVal Part5 As Boolean, _
                                                    ByVal TableName As String, ByVal cn As SqlConnection, _
                                                    Optional ByVal parAppend As Boolean = False, _
                                                    Optional ByVal EdtKindList As String = Nothing) As String
            Dim conds As String = KindCond(Kind)
            Dim sql As String = PayDetail.Sql(acmYear, DateText.ToWestern(EDate) <> "", DateText.ToWestern(SDate) <> "", _
                                              New Boolean() {Part1, Part2, Part3, Part4, Part5}, EdtKindList, conds)
            Dim ps As New List(Of SqlParameter)
            AddCommon(ps, acmYear, EDate, SDate)
            Return FillTmpTable(sql, ps, TableName, cn, parAppend)
        End Function

        ''' <summary>
        ''' The pay-detail row set as SQL text for the caller's FROM ( ... ) EV. The caller binds
        ''' @acmYear when acmYear &gt; 0, and @EDate / @SDate ("yyyy/MM/dd") when those dates are
        ''' given. OulYear &gt; 0 keeps that outlay year only. The five flags, EdtKindList and
        ''' Kind as in CreatePayDetailTmpDT. The last six arguments belong to the call form; the
        ''' callers pass none of them.
        ''' </summary>
        Public Shared Function GetPayDetailSQL(ByVal EDate As String, ByVal SDate As String, ByVal acmYear As Integer, _
                                               ByVal OulYear As Integer, ByVal Part1 As Boolean, ByVal Part2 As Boolean, _
                                               ByVal Part3 As Boolean, ByVal Part4 As Boolean, ByVal Part5 As Boolean, _
                                               ByVal EdtKindList As String, ByVal Kind As REPORT_KIND_FILTER, _
                                               Optional ByVal p12 As String = Nothing, Optional ByVal p13 As String = Nothing, _
                                               Optional ByVal p14 As String = Nothing, Optional ByVal p15 As String = Nothing, _
                                               Optional ByVal p16 As String = Nothing, Optional ByVal p17 As String = Nothing) As String
            Dim conds As String = KindCond(Kind)
            If OulYear > 0 Then conds &= " AND DS.acvOutlayYear=" & OulYear
            Return PayDetail.Sql(acmYear, EDate <> "", SDate <> "", New Boolean() {Part1, Part2, Part3, Part4, Part5}, EdtKindList, conds)
        End Function

        ''' <summary>
        ''' The internal-control budget (內控額度) of year acmYear: the sum of actBudget.bgtMoney
        ''' over the rows that match every code given and are dated on or before EDate (a row
        ''' without a date always counts). Plan and outlay codes match the code and those under
        ''' it; "version:code" values are taken by their code. 0 when nothing matches. EMonth and
        ''' SMonth are -1 at every caller (no month bounds); acmTeaCode, acmWordNum and the last
        ''' four arguments belong to the call form and select nothing.
        ''' </summary>
        Public Shared Function GetBudgetVal(ByVal EDate As String, ByVal SDate As String, ByVal EMonth As Integer, ByVal SMonth As Integer, _
                                            ByVal acmYear As Integer, ByVal acmTeaCode As String, ByVal acvOutlayYear As Integer, _
                                            ByVal acvBgtSourceCode As String, ByVal acvAccKind As String, ByVal acmBgtUnitNo As String, _
                                            ByVal acmWorkUnitNo As String, ByVal acvBizCode As String, ByVal plnPlanCode As String, _
                                            ByVal oulOutlayCode As String, ByVal acmWordNum As String, _
                                            Optional ByVal p16 As Integer = 0, Optional ByVal p17 As Integer = 0, _
                                            Optional ByVal p18 As Integer = 0, Optional ByVal p19 As Integer = 0) As Double
            Dim ps As New List(Of SqlParameter)
            Dim sql As String = "SELECT SUM(bgtMoney) FROM actBudget WHERE bgtYear=@acmYear"
            ps.Add(Par("@acmYear", SqlDbType.SmallInt, acmYear))
            If acvOutlayYear > 0 Then
                sql &= " AND bgtOutlayYear=@OulYear"
                ps.Add(Par("@OulYear", SqlDbType.SmallInt, acvOutlayYear))
            End If
            sql &= Cond(ps, "bgtBgtSourceCode", "=", acvBgtSourceCode) & Cond(ps, "bgtAccKind", "=", acvAccKind) & _
                   Cond(ps, "bgtBgtUnitNo", "=", acmBgtUnitNo) & Cond(ps, "bgtWorkUnitNo", "=", acmWorkUnitNo) & _
                   Cond(ps, "bgtBizCode", "=", acvBizCode) & Cond(ps, "bgtPlanCode", "LIKE", CodeOf(plnPlanCode)) & _
                   Cond(ps, "bgtOutlayCode", "LIKE", CodeOf(oulOutlayCode))
            Dim d As Date, rocYear As Integer
            If DateText.TryRead(EDate, d, rocYear) Then
                sql &= " AND (bgtDate IS NULL OR bgtDate<=@EDate)"
                ps.Add(Par("@EDate", SqlDbType.DateTime, d))
            End If
            Dim dt As DataTable = RunTable(sql, ps)
            Return Val(dt.Rows(0)(0) & "")
        End Function

        ''' <summary>" AND col = @col" or " AND col LIKE @col + '%'" when value is given.</summary>
        Private Shared Function Cond(ByVal ps As List(Of SqlParameter), ByVal col As String, ByVal op As String, ByVal value As String) As String
            If value = "" Then Return ""
            ps.Add(Par("@" & col, SqlDbType.VarChar, value))
            Return " AND " & col & " " & op & " @" & col & If(op = "LIKE", " + '%'", "")
        End Function

        Friend Shared Function KindCond(ByVal kind As REPORT_KIND_FILTER) As String
            If kind = REPORT_KIND_FILTER.獨立預算 Then Return " AND ISNULL(M.acmBgtKind,'0')<>'0'"
            Return ""
        End Function

        ''' <summary>@acmYear, and @EDate / @SDate as "yyyy/MM/dd" text when readable.</summary>
        Friend Shared Sub AddCommon(ByVal ps As List(Of SqlParameter), ByVal acmYear As Integer, ByVal eDate As String, ByVal sDate As String)
            ps.Add(Par("@acmYear", SqlDbType.SmallInt, acmYear))
            If DateText.ToWestern(eDate) <> "" Then ps.Add(Par("@EDate", SqlDbType.VarChar, DateText.ToWestern(eDate)))
            If DateText.ToWestern(sDate) <> "" Then ps.Add(Par("@SDate", SqlDbType.VarChar, DateText.ToWestern(sDate)))
        End Sub

        ''' <summary>The table name is spliced into SQL, so only "#", "##" and word characters pass.</summary>
        Friend Shared Sub CheckName(ByVal tableName As String)
            If Not System.Text.RegularExpressions.Regex.IsMatch(tableName & "", "^#{0,2}\w+$") Then
                Throw New ArgumentException("Not a table name: " & tableName)
            End If
        End Sub

        ''' <summary>
        ''' Runs SELECT ... INTO tableName (or INSERT INTO when appending) on cn, opening it if
        ''' closed and leaving it open, and returns tableName.
        ''' </summary>
        Friend Shared Function FillTmpTable(ByVal sql As String, ByVal ps As List(Of SqlParameter), ByVal tableName As String, _
                                            ByVal cn As SqlConnection, ByVal append As Boolean) As String
            CheckName(tableName)
            If cn.State = ConnectionState.Closed Then cn.Open()
            If Not append Then
                Try
                    Using drop As New SqlCommand("DROP TABLE " & tableName, cn)
                        drop.ExecuteNonQuery()
                    End Using
                Catch ex As SqlException
                    ' No table of that name yet.
                End Try
            End If
            Dim text As String = If(append, "INSERT INTO " & tableName & " SELECT EV.* FROM (" & sql & ") EV", _
                                             "SELECT EV.* INTO " & tableName & " FROM (" & sql & ") EV")
            Using cmd As New SqlCommand(text, cn)
                cmd.Parameters.AddRange(ps.ToArray())
                cmd.CommandTimeout = 300
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            End Using
            Return tableName
        End Function

    End Class

    Public NotInheritable Class CheckBudget

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Temp pay (暫付數) and real pay (實支數) of year acmYear's documents, paid in that same
        ''' year, in one row: the pay-detail rows (or the table PayDetailTmpTableName holding
        ''' them) that match every filter given. Plan and outlay codes match the code and those
        ''' under it ("version:code" values by their code); the budget unit falls back to the
        ''' work unit. With parAmtZero False a result of zero in both columns gives no row.
        ''' parEDate: pay lines after it do not count. Conn and trans, when given, run the query
        ''' and are left as they were. acmTeaCode and the last two arguments belong to the call
        ''' form and select nothing.
        ''' </summary>
        Public Shared Function GetVisaMoneyDT(Optional ByVal acmYear As Integer = 0, Optional ByVal acmTeaCode As String = Nothing, _
                                              Optional ByVal acvOutlayYear As Integer = 0, Optional ByVal acvBgtSourceCode As String = Nothing, _
                                              Optional ByVal acvAccKind As String = Nothing, Optional ByVal acmBgtUnitNo As String = Nothing, _
                                              Optional ByVal acmWorkUnitNo As String = Nothing, Optional ByVal acvBizCode As String = Nothing, _
                                              Optional ByVal plnPlanCode As String = Nothing, Optional ByVal oulOutlayCode As String = Nothing, _
                                              Optional ByVal acmWordNum As String = Nothing, Optional ByVal parAmtZero As Boolean = False, _
                                              Optional ByVal PayDetailTmpTableName As String = Nothing, _
                                              Optional ByRef Conn As SqlConnection = Nothing, Optional ByVal parEDate As String = Nothing, _
                                              Optional ByVal p16 As Integer = 0, Optional ByVal trans As SqlTransaction = Nothing, _
                                              Optional ByVal p18 As Object = Nothing) As DataTable
            Dim ps As New List(Of SqlParameter)
            ReportFun.AddCommon(ps, acmYear, parEDate, Nothing)
            Dim src As String = PayDetailTmpTableName
            If src <> "" Then
                ReportFun.CheckName(src)
            Else
                src = "(" & PayDetail.Sql(acmYear, DateText.ToWestern(parEDate) <> "", False, Nothing, Nothing, "") & ")"
            End If
            Dim payThisYear As String = "EV.acvMoney_Kind>=11 AND EV.acmYear=ISNULL(EV.acpPayYear1,EV.acpPayYear)"
            Dim temp As String = "SUM(CASE WHEN ISNULL(EV.acvPrePayFlag,'0')='1' AND " & payThisYear & " THEN EV.acvMoney ELSE 0 END)"
            Dim real As String = "SUM(CASE WHEN ISNULL(EV.acvPrePayFlag,'0')<>'1' AND " & payThisYear & " THEN EV.acvMoney ELSE 0 END)"
            Dim sql As String = "SELECT " & temp & " AS 暫付數, " & real & " AS 實支數 FROM " & src & " EV" & _
                " LEFT JOIN actMain M ON M.acmYear=EV.acmYear AND M.acmNo=ISNULL(EV.acmNoPrv,EV.acmNo) WHERE EV.acmYear=@acmYear"
            If acvOutlayYear > 0 Then
                sql &= " AND EV.acvOutlayYear=@OulYear"
                ps.Add(Par("@OulYear", SqlDbType.SmallInt, acvOutlayYear))
            End If
            sql &= Filter(ps, "EV.acvBgtSourceCode", "=", "@BgtSource", acvBgtSourceCode) & Filter(ps, "EV.acvAccKind", "=", "@AccKind", acvAccKind) & _
                   Filter(ps, "ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo)", "=", "@BgtUnit", acmBgtUnitNo) & _
                   Filter(ps, "M.acmWorkUnitNo", "=", "@WorkUnit", acmWorkUnitNo) & Filter(ps, "EV.acvBizCode", "=", "@BizCode", acvBizCode) & _
                   Filter(ps, "EV.acvPlanCode", "LIKE", "@PlanCode", CodeOf(plnPlanCode)) & _
                   Filter(ps, "EV.acvOutlayCode", "LIKE", "@OulCode", CodeOf(oulOutlayCode)) & _
                   Filter(ps, "ISNULL(ISNULL(M.acmTopWordNum,M.acmSourWordNum),M.acmWordNum)", "=", "@WordNum", acmWordNum)
            If Not parAmtZero Then sql &= " HAVING " & temp & "<>0 OR " & real & "<>0"
            Return RunTable(sql, ps, Conn, trans)
        End Function

        Private Shared Function Filter(ByVal ps As List(Of SqlParameter), ByVal expr As String, ByVal op As String, ByVal name As String, ByVal value As String) As String
            If value = "" Then Return ""
            ps.Add(Par(name, SqlDbType.VarChar, value))
            Return " AND " & expr & " " & op & " " & name & If(op = "LIKE", " + '%'", "")
        End Function

    End Class

End Namespace
