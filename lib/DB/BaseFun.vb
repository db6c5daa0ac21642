Imports DB.LSBAct.DAT

Namespace DALRIVIKFun.DAT

    Public NotInheritable Class BaseFun

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The pay-detail rows (see PayDetail; with acmMemo, acvExchNo and acmPayName) of year
        ''' acmYear for the list pages, built into TableName on cn, which is opened when closed
        ''' and left open; returns the name. EDate: pay lines paid after it still count as
        ''' unpaid. OulCode and PlanCode ("version:code" list values or bare codes) keep that code
        ''' and those under it; the departments match as the pages show them (actMain1 before
        ''' actMain, the budget unit falling back to the work unit). ReportTableNo "6" keeps
        ''' outlays 0251..., "7" outlays 04..., the codes reports 6 and 7 cover. AcmWordNum and
        ''' PassFlag as in NewBaseSQL.
        ''' </summary>
        Public Shared Function CreatePayDetailTmpDT(ByVal EDate As String, Optional ByVal SDate As String = Nothing, _
                                                    Optional ByVal acmYear As Integer = 0, Optional ByVal OulCode As String = Nothing, _
                                                    Optional ByVal PlanCode As String = Nothing, Optional ByVal AcmWordNum As String = Nothing, _
                                                    Optional ByVal PassFlag As String = Nothing, Optional ByVal BgtDepCode As String = Nothing, _
                                                    Optional ByVal WorkDepCode As String = Nothing, Optional ByVal ReportTableNo As String = Nothing, _
                                                    Optional ByVal TableName As String = Nothing, Optional ByVal cn As SqlConnection = Nothing) As String
            Dim ps As New List(Of SqlParameter)
            ReportFun.AddCommon(ps, acmYear, EDate, SDate)
            Dim cond As String = Conds(ps, CodeOf(OulCode), AcmWordNum, BgtDepCode, WorkDepCode, ReportTableNo)
            If CodeOf(PlanCode) <> "" Then
                cond &= " AND DS.acvPlanCode LIKE @parPlanCode + '%'"
                ps.Add(Par("@parPlanCode", SqlDbType.VarChar, CodeOf(PlanCode)))
            End If
            Dim sql As String = PayDetail.Sql(acmYear, DateText.ToWestern(EDate) <> "", DateText.ToWestern(SDate) <> "", Nothing, _
                                              PayDetail.PassKinds(PassFlag), cond)
            Return ReportFun.FillTmpTable(sql, ps, TableName, cn, False)
        End Function

        ''' <summary>
        ''' The pay-detail rows (see PayDetail) of year acmYear as SQL text for the caller's
        ''' FROM ( ... ) DS, with the argument order of ReportClass.GetPayDetailSQL. The text
        ''' refers to the parameters the caller binds: @acmYear (acmYear &gt; 0), @EDate and @SDate
        ''' ("yyyy/MM/dd", when given), @parOulCode (an outlay LIKE pattern, when OulCode is
        ''' given), @parAcmWordNum (the document number: top, else source, else own word number,
        ''' when AcmWordNum is given), @parAcmBgtDepCode and @parAcmWorkDepCode (when given).
        ''' PassFlag "1" keeps passed pay lines, "0" unpassed ones. ReportTableNo as in
        ''' CreatePayDetailTmpDT; Filter is appended to the WHERE as written.
        ''' </summary>
        Public Shared Function NewBaseSQL(ByVal EDate As String, ByVal SDate As String, ByVal acmYear As Integer, _
                                          ByVal OulCode As String, ByVal AcmWordNum As String, ByVal PassFlag As String, _
                                          ByVal BgtDepCode As String, ByVal WorkDepCode As String, ByVal ReportTableNo As String, _
                                          Optional ByVal Filter As String = Nothing) As String
            Dim cond As String = BaseFun.Conds(Nothing, OulCode, AcmWordNum, BgtDepCode, WorkDepCode, ReportTableNo) & Filter
            Return PayDetail.Sql(acmYear, EDate <> "", SDate <> "", Nothing, PayDetail.PassKinds(PassFlag), cond)
        End Function

        ''' <summary>
        ''' Conditions on the pay-detail rows. With ps, the values are added to it (the outlay
        ''' code as a prefix); without, the caller binds them (the outlay value is then the
        ''' caller's LIKE pattern).
        ''' </summary>
        Private Shared Function Conds(ByVal ps As List(Of SqlParameter), ByVal oulCode As String, ByVal wordNum As String, _
                                      ByVal bgtDep As String, ByVal workDep As String, ByVal reportTableNo As String) As String
            Dim s As String = ""
            If oulCode <> "" Then
                s &= " AND DS.acvOutlayCode LIKE @parOulCode"
                If ps IsNot Nothing Then s &= " + '%'" : ps.Add(Par("@parOulCode", SqlDbType.VarChar, oulCode))
            End If
            If wordNum <> "" Then
                s &= " AND ISNULL(ISNULL(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)=@parAcmWordNum"
                If ps IsNot Nothing Then ps.Add(Par("@parAcmWordNum", SqlDbType.VarChar, wordNum))
            End If
            If bgtDep <> "" Then
                s &= " AND ISNULL(ISNULL(M1.acmBgtUnitNo, M1.acmWorkUnitNo), ISNULL(M.acmBgtUnitNo, M.acmWorkUnitNo))=@parAcmBgtDepCode"
                If ps IsNot Nothing Then ps.Add(Par("@parAcmBgtDepCode", SqlDbType.VarChar, bgtDep))
            End If
            If workDep <> "" Then
                s &= " AND ISNULL(ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo),'')=@parAcmWorkDepCode"
                If ps IsNot Nothing Then ps.Add(Par("@parAcmWorkDepCode", SqlDbType.VarChar, workDep))
            End If
            Select Case reportTableNo & ""
                Case "6" : s &= " AND DS.acvOutlayCode LIKE '0251%'"
                Case "7" : s &= " AND DS.acvOutlayCode LIKE '04%'"
            End Select
            Return s
        End Function

    End Class

End Namespace
