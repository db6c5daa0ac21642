Namespace BasicData.DAT

    ''' <summary>
    ''' Code lists for the drop-downs. Each table has the value in its first column and the text in
    ''' its second, the order WebDDListFun.SetItems reads them in.
    ''' </summary>
    Public NotInheritable Class BasicDataDT

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Departments: dptCode, dptName, ordered by code. DepCode keeps the department and those
        ''' under it (codes starting with it); Filter is appended to the WHERE as written. The
        ''' other arguments are part of the call form only; every caller leaves them empty.
        ''' </summary>
        Public Shared Function GetDepDT(Optional ByVal SelectField As String = Nothing, Optional ByVal DepCode As String = Nothing, _
                                        Optional ByVal Filter As String = Nothing, Optional ByVal OrderBy As String = Nothing, _
                                        Optional ByVal p5 As Integer = 0, Optional ByVal p6 As Boolean = False, _
                                        Optional ByVal p7 As String = Nothing, Optional ByVal p8 As String = Nothing) As DataTable
            Dim ps As New List(Of SqlParameter)
            Dim sql As String = SelectOf(SelectField, "dptCode, dptName") & " FROM codDepartName WHERE 1=1"
            If DepCode <> "" Then
                sql &= " AND dptCode LIKE @DepCode + '%'"
                ps.Add(Par("@DepCode", SqlDbType.VarChar, DepCode))
            End If
            Return RunTable(sql & Filter & OrderOf(OrderBy, "dptCode"), ps)
        End Function

        ''' <summary>Accounting items (會計科目): accKind, accKindName, ordered by code.</summary>
        Public Shared Function GetAccKindDT(Optional ByVal SelectField As String = Nothing, Optional ByVal AccKind As String = Nothing, _
                                            Optional ByVal Filter As String = Nothing, Optional ByVal OrderBy As String = Nothing, _
                                            Optional ByVal p5 As String = Nothing) As DataTable
            Dim ps As New List(Of SqlParameter)
            Dim sql As String = SelectOf(SelectField, "accKind, accKindName") & " FROM codAccKindName WHERE 1=1"
            If AccKind <> "" Then
                sql &= " AND accKind = @AccKind"
                ps.Add(Par("@AccKind", SqlDbType.VarChar, AccKind))
            End If
            Return RunTable(sql & Filter & OrderOf(OrderBy, "accKind"), ps)
        End Function

        ''' <summary>
        ''' Budget sources (經費來源): orgCode, orgName, ordered by code. codBgtOrigin has no
        ''' version column, so the year the callers pass selects nothing.
        ''' </summary>
        Public Shared Function GetBgtSourceDT(Optional ByVal SelectField As String = Nothing, Optional ByVal CodeVer As Integer = 0, _
                                              Optional ByVal OrgCode As String = Nothing, Optional ByVal Filter As String = Nothing, _
                                              Optional ByVal p5 As Integer = 0, Optional ByVal OrderBy As String = Nothing, _
                                              Optional ByVal p7 As String = Nothing, Optional ByVal p8 As String = Nothing, _
                                              Optional ByVal p9 As String = Nothing) As DataTable
            Dim ps As New List(Of SqlParameter)
            Dim sql As String = SelectOf(SelectField, "orgCode, orgName") & " FROM codBgtOrigin WHERE 1=1"
            If OrgCode <> "" Then
                sql &= " AND orgCode = @OrgCode"
                ps.Add(Par("@OrgCode", SqlDbType.VarChar, OrgCode))
            End If
            Return RunTable(sql & Filter & OrderOf(OrderBy, "orgCode"), ps)
        End Function

        ''' <summary>
        ''' Businesses a department controls, for one code version. The caller's select list refers
        ''' to A (codDepBiz: codCodeVer, dpzDptCode, dpzBizCode) and W (codBizName); the default
        ''' gives "version:bizCode" and the name. SubDepFlag "1" takes in the departments under
        ''' DepCode too (codes starting with it); an empty DepCode lists every department's.
        ''' </summary>
        Public Shared Function GetCtrlDepBizDT(Optional ByVal SelectField As String = Nothing, Optional ByVal CodeVer As Integer = 0, _
                                               Optional ByVal DepCode As String = Nothing, Optional ByVal Filter As String = Nothing, _
                                               Optional ByVal p5 As String = Nothing, Optional ByVal p6 As String = Nothing, _
                                               Optional ByVal SubDepFlag As String = Nothing) As DataTable
            Dim ps As New List(Of SqlParameter)
            Dim sql As String = SelectOf(SelectField, "DISTINCT CONVERT(varchar, A.codCodeVer) + ':' + A.dpzBizCode AS BizCode, W.BizName") & _
                " FROM codDepBiz A JOIN codBizName W ON W.codCodeVer = A.codCodeVer AND W.BizCode = A.dpzBizCode WHERE 1=1"
            If CodeVer > 0 Then
                sql &= " AND A.codCodeVer = @CodeVer"
                ps.Add(Par("@CodeVer", SqlDbType.SmallInt, CodeVer))
            End If
            If DepCode <> "" Then
                sql &= If(SubDepFlag = "1", " AND A.dpzDptCode LIKE @DepCode + '%'", " AND A.dpzDptCode = @DepCode")
                ps.Add(Par("@DepCode", SqlDbType.VarChar, DepCode))
            End If
            Return RunTable(sql & Filter & " ORDER BY 1", ps)
        End Function

        ''' <summary>
        ''' Runs the plan query of BasicData.GetPlanSql (same arguments 1 to 10) on cn, which is
        ''' left as it was; OrderBy as there.
        ''' </summary>
        Public Shared Function GetPlanDT(Optional ByVal SelectField As String = Nothing, Optional ByVal CodeVer As Integer = 0, _
                                         Optional ByVal DepCode As String = Nothing, Optional ByVal TeamKind As String = Nothing, _
                                         Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, _
                                         Optional ByVal Code As String = Nothing, Optional ByVal FaceData As Boolean = True, _
                                         Optional ByVal Filter As String = Nothing, Optional ByVal IsReturnTable As Integer = 0, _
                                         Optional ByVal cn As SqlConnection = Nothing, Optional ByVal OrderBy As String = Nothing) As DataTable
            Return RunTable(BasicData.GetPlanSql(SelectField, CodeVer, DepCode, TeamKind, LevelStr, DateStr, Code, FaceData, Filter, IsReturnTable, OrderBy), Nothing, cn)
        End Function

        ''' <summary>"SELECT" plus the caller's list (which may start with SELECT itself) or the default list.</summary>
        Friend Shared Function SelectOf(ByVal selectField As String, ByVal defaultList As String) As String
            Dim s As String = Trim(selectField & "")
            If s = "" Then Return "SELECT " & defaultList
            If s.StartsWith("select ", StringComparison.OrdinalIgnoreCase) Then Return " " & s
            Return "SELECT " & s
        End Function

        Private Shared Function OrderOf(ByVal orderBy As String, ByVal defaultOrder As String) As String
            Return " ORDER BY " & If(Trim(orderBy & "") = "", defaultOrder, orderBy)
        End Function

    End Class

End Namespace

Namespace BasicData.DAT.BasicData

    ''' <summary>
    ''' BasicData is a namespace (not a class) so that pages importing both DB.BasicData.DAT and
    ''' DB.LSBAct.DAT still reach DB.LSBAct.DAT.BasicData.CheckSession as BasicData.CheckSession.
    ''' </summary>
    Public Module PlanSql

        ''' <summary>
        ''' SQL text over the plan codes, codPlanCode aliased A, for one code version (CodeVer, 0
        ''' for all). The callers run the text themselves, without parameters, so the only value
        ''' written into it is the Integer version. SelectField is the select list (with or
        ''' without SELECT; default version, code, name and levels). A numeric LevelStr n keeps
        ''' plans whose level range reaches level n or deeper. Filter is appended to the WHERE as
        ''' written (the callers' own conditions, e.g. the plan whose code is a prefix of a
        ''' detail row's). OrderBy "codPlanCode" sorts by version and plan code, so a parent comes
        ''' before its children; any other text is used as the ORDER BY list. DepCode, TeamKind,
        ''' DateStr, Code, FaceData and IsReturnTable belong to the call form; every caller leaves
        ''' them empty or at the values that change nothing (FaceData False, IsReturnTable 1).
        ''' </summary>
        Public Function GetPlanSql(Optional ByVal SelectField As String = Nothing, Optional ByVal CodeVer As Integer = 0, _
                                   Optional ByVal DepCode As String = Nothing, Optional ByVal TeamKind As String = Nothing, _
                                   Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, _
                                   Optional ByVal Code As String = Nothing, Optional ByVal FaceData As Boolean = True, _
                                   Optional ByVal Filter As String = Nothing, Optional ByVal IsReturnTable As Integer = 0, _
                                   Optional ByVal OrderBy As String = Nothing) As String
            Dim sql As String = BasicDataDT.SelectOf(SelectField, "A.codCodeVer, A.plnPlanCode, A.plnPlanName, A.plnLevel, A.plnLevelEnd") & _
                " FROM codPlanCode A WHERE 1=1"
            If CodeVer > 0 Then sql &= " AND A.codCodeVer = " & CodeVer
            If Val(LevelStr & "") > 0 Then sql &= " AND ISNULL(A.plnLevelEnd, A.plnLevel) >= " & CInt(Val(LevelStr))
            sql &= Filter
            If OrderBy = "codPlanCode" Then
                sql &= " ORDER BY A.codCodeVer, A.plnPlanCode"
            ElseIf Trim(OrderBy & "") <> "" Then
                sql &= " ORDER BY " & OrderBy
            End If
            Return sql
        End Function

    End Module

End Namespace
