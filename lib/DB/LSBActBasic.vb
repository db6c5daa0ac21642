Namespace LSBAct.DAT

    ''' <summary>What a page does; the pages of this module are all Production (1).</summary>
    Public Enum EnumAction
        Production = 1
    End Enum

    Public NotInheritable Class BasicData

        Private Sub New()
        End Sub

        ''' <summary>
        ''' First call of every page's Page_Load: a visitor without a signed-in session
        ''' (Session("Default_UserName") empty, e.g. after a long idle time) is sent to the start
        ''' page ~/Default.aspx to sign in, and the rest of the request does not run. Which menu
        ''' entries a signed-in user may open is checked by the pages themselves through
        ''' SysDataDT.GetMenuModeDT.
        ''' </summary>
        Public Shared Sub CheckSession(ByVal page As System.Web.UI.Page, ByVal userName As Object, _
                                       Optional ByVal action As EnumAction = EnumAction.Production)
            If Trim(userName & "") = "" Then
                page.Response.Redirect(page.ResolveUrl("~/Default.aspx"), True)
            End If
        End Sub

    End Class

    ''' <summary>Plan and outlay lists of a code version, as "version:code" values.</summary>
    Public NotInheritable Class BaseCodeDT

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Plans of code version WorkYear (0: the working year from WebDateFun.GetWorkCYear).
        ''' Default columns: Code = version + JoinCodeFlag + plnPlanCode (e.g. "113:A01", the
        ''' value the forms split on ':'), Name = code, a space and the name. A numeric LevelStr n
        ''' keeps plans whose level range reaches level n or deeper. DateStr keeps codes created by
        ''' that date and not stopped before it. GetFlag 1 keeps only plans with no child code;
        ''' other values keep every level. Code (LIKE pattern) and Filter (appended as written)
        ''' narrow further. DepCode, TeamKind and the last two flags are part of the call form
        ''' only; every caller leaves them empty or False.
        ''' </summary>
        Public Shared Function GetDepPlanDT(Optional ByVal SelectField As String = Nothing, Optional ByVal WorkYear As Integer = 0, _
                                            Optional ByVal DepCode As String = Nothing, Optional ByVal TeamKind As String = Nothing, _
                                            Optional ByVal DateStr As String = Nothing, Optional ByVal LevelStr As String = Nothing, _
                                            Optional ByVal JoinCodeFlag As String = ":", Optional ByVal FullNameFlag As Boolean = False, _
                                            Optional ByVal GetFlag As Integer = 1, Optional ByVal Code As String = Nothing, _
                                            Optional ByVal Filter As String = Nothing, Optional ByVal p12 As Boolean = False, _
                                            Optional ByVal p13 As Boolean = False) As DataTable
            Return CodeList("codPlanCode", "pln", "plnPlanCode", "plnPlanName", SelectField, WorkYear, Nothing, DateStr, LevelStr, _
                            JoinCodeFlag, GetFlag, Code, Filter)
        End Function

        ''' <summary>
        ''' Outlay items (支出用途別) of code version WorkYear (0: the working year), codOutlayCode
        ''' aliased A. The callers' select lists start without SELECT ("DISTINCT ... as Code, ...
        ''' as Name"). PlanCode ("version:code" or a bare code) keeps the outlays that visas of
        ''' that plan, or of plans under it, have used in that version. DateValue keeps codes
        ''' valid on that date; Filter is appended as written (e.g. " And A.oulLevel=1 ").
        ''' </summary>
        Public Shared Function GetDepPlanOutlayDT(Optional ByVal SelectField As String = Nothing, Optional ByVal WorkYear As Integer = 0, _
                                                  Optional ByVal DepCode As String = Nothing, Optional ByVal PlanCode As String = Nothing, _
                                                  Optional ByVal LevelStr As String = Nothing, Optional ByVal DateValue As Object = Nothing, _
                                                  Optional ByVal Code As String = Nothing, Optional ByVal JoinCodeFlag As String = ":", _
                                                  Optional ByVal p9 As Boolean = False, Optional ByVal p10 As String = Nothing, _
                                                  Optional ByVal Filter As String = Nothing, Optional ByVal p12 As String = Nothing, _
                                                  Optional ByVal p13 As Boolean = False) As DataTable
            Return CodeList("codOutlayCode", "oul", "oulOutlayCode", "oulOutlayName", SelectField, WorkYear, PlanCode, _
                            DateValue, LevelStr, JoinCodeFlag, 0, Code, Filter)
        End Function

        Private Shared Function CodeList(ByVal table As String, ByVal pre As String, ByVal codeCol As String, ByVal nameCol As String, _
                                         ByVal selectField As String, ByVal workYear As Integer, ByVal planCode As String, _
                                         ByVal dateStr As Object, ByVal levelStr As String, ByVal joinCodeFlag As String, _
                                         ByVal getFlag As Integer, ByVal code As String, ByVal filter As String) As DataTable
            Dim ps As New List(Of SqlParameter)
            If workYear = 0 Then workYear = ToolsFun.WebDateFun.GetWorkCYear(Nothing, 0)
            Dim sql As String = DB.BasicData.DAT.BasicDataDT.SelectOf(selectField, _
                "DISTINCT LTRIM(STR(A.codCodeVer)) + '" & Replace(joinCodeFlag & "", "'", "''") & "' + A." & codeCol & " AS Code, A." & codeCol & " + ' ' + A." & nameCol & " AS Name")
            sql &= " FROM " & table & " A WHERE A.codCodeVer = @CodeVer"
            ps.Add(Par("@CodeVer", SqlDbType.SmallInt, workYear))
            If Val(levelStr & "") > 0 Then
                sql &= " AND ISNULL(A." & pre & "LevelEnd, A." & pre & "Level) >= " & CInt(Val(levelStr))
            End If
            Dim onDate As String = DateText.ToWestern(dateStr)
            If onDate <> "" Then
                ' Created by the date, and not stopped, or stopped only after it.
                sql &= " AND (A." & pre & "CreateDate IS NULL OR A." & pre & "CreateDate <= @OnDate)" & _
                       " AND (ISNULL(A." & pre & "StopFlag, '') <> 'Y' OR A." & pre & "StopDate > @OnDate)"
                ps.Add(Par("@OnDate", SqlDbType.VarChar, onDate))
            End If
            If getFlag = 1 Then
                sql &= " AND NOT EXISTS (SELECT 1 FROM " & table & " B WHERE B.codCodeVer = A.codCodeVer AND B." & codeCol & " LIKE A." & codeCol & " + '_%')"
            End If
            If CodeOf(planCode, joinCodeFlag) <> "" Then
                sql &= " AND EXISTS (SELECT 1 FROM actVisa V WHERE V.acvOutlayYear = A.codCodeVer" & _
                       " AND V.acvPlanCode LIKE @PlanCode + '%' AND V.acvOutlayCode LIKE A.oulOutlayCode + '%')"
                ps.Add(Par("@PlanCode", SqlDbType.VarChar, CodeOf(planCode, joinCodeFlag)))
            End If
            If CodeOf(code, joinCodeFlag) <> "" Then
                sql &= " AND A." & codeCol & " LIKE @Code"
                ps.Add(Par("@Code", SqlDbType.VarChar, CodeOf(code, joinCodeFlag)))
            End If
            Return RunTable(sql & filter & " ORDER BY 1", ps)
        End Function

    End Class

End Namespace
