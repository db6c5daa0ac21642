Imports System.Data.SqlClient
Imports ToolsFun
Imports DB.Base
Imports DB.Base.BIZ
Imports DB.SystemData.DAT
Imports DB.LSBAct.DAT
Imports ExcelHelper
Imports DB.BasicData.DAT
Imports DB.DALRIVIKFun.DAT
Partial Class FrmPrint1
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Default year read from Session("Default_Year") on every load; it uses the same numbering as
    ''' Date.Today.Year - 1911, and adding 1911 gives the Gregorian year used in the date strings
    ''' below.
    ''' </summary>
    Dim intDefYear As Integer '預設年度
    Dim strModFlag As String
    ''' <summary>
    ''' Taken from the RptFlag key of the menu's mnuMode string; it picks the report file here and
    ''' the outlay-code prefix in LoadOulData, and stays Nothing when the key is absent.
    ''' </summary>
    Dim strRptFlag As String
    ''' <summary>
    ''' One element only, set to "display:none" when RptFlag is 6 and otherwise left Nothing.
    ''' </summary>
    Public strShowFlag(0) As String
    ''' <summary>
    ''' Runs on every request, so strRptFlag is rebuilt from the menu each time; it must be set
    ''' before LoadOulData runs, because that method builds its outlay filter from it.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), 1)
        intDefYear = Session("Default_Year")
        Dim strMenuID As String
        strMenuID = Request.QueryString("MenuID")

        Dim dtModMenu As SortedList
        Dim strModeArray As String()
        Dim intLen As Integer
        Dim i As Integer
        Dim strTmpModeItem As String
        Dim strTmpModeItemName As String

        Dim strReportName As String

        ' A missing MenuID, or a menu row whose PK_MnuNo is empty, shows the no-permission message
        ' and ends the response, so nothing below runs.
        If strMenuID <> Nothing Then
            dtModMenu = SysDataDT.GetMenuModeDT(strMenuID, Nothing)
            If dtModMenu("PK_MnuNo") & "" = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                    ' mnuMode holds "key=value" pairs joined by "&", and keys are compared
                    ' case-insensitively; for example "rptflag=6&X=1" yields strRptFlag "6".
                    strModeArray = Split(dtModMenu("mnuMode") & "", "&")
                    intLen = UBound(strModeArray)
                    For i = 0 To intLen
                        strTmpModeItem = Split(strModeArray(i), "=")(0)
                        strTmpModeItemName = LCase(strTmpModeItem)
                        Select Case strTmpModeItemName
                            Case LCase("RptFlag")
                                strRptFlag = Split(strModeArray(i), "=")(1) & ""
                        End Select
                    Next
            End If
        Else
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        ' Any flag other than 6 or 7 leaves strReportName Nothing.
        Select Case strRptFlag
            Case "6"
                strReportName = "Report06.xls"
                strShowFlag(0) = "display:none"
            Case "7"
                strReportName = "Report07.xls"
        End Select

        If Not IsPostBack Then
            DDLRptName.SelectedIndex = WebDDListFun.FindIdx(DDLRptName.Items, strReportName, False)
            TBBDate.Visible = True
            ' Begin date is January 1 of the default year. The end date is December 31 when the
            ' default year is earlier than the current one; otherwise it is the last day of the
            ' current month. Example: default 112 and today 2024-05-10 give 2024-1911=113, so the
            ' end date is "112/12/31". With default 113, "2024/5/31" is built and converted by
            ' WDateToCDate.
            TBBDate.Text = intDefYear & "/01/01"
            If intDefYear < Date.Today.Year - 1911 Then
                TBEDate.Text = intDefYear & "/12/31"
            Else
                TBEDate.Text = BaseBiz.WDateToCDate(Date.Today.Year & "/" & Date.Today.Month & "/" & Date.DaysInMonth(Date.Today.Year, Date.Today.Month))
            End If
            '填入計畫主管官署
            WebDDListFun.SetItems(DDLBgtDepName, BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            ' Budget and work department lists are filled from identical GetDepDT calls.
            WebDDListFun.SetItems(DDLWorkDepName, BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            '填入計畫
            LoadPlanData()
            ' Called after LoadPlanData, so any plan selection already in DDLPlanName decides the
            ' year and plan code used for the outlay list.
            LoadOulData()

        End If
    End Sub


    '現呈計畫
    Private Sub LoadPlanData()
        ' The date passed combines the default year plus 1911 with today's month and day; for
        ' example, default 112 on May 10 gives "2023/5/10". LoadOulData and BtnPrint_Click split
        ' the values of this list on ":".
        WebDDListFun.SetItems(DDLPlanName, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(Nothing, intDefYear, Nothing, Nothing, intDefYear + 1911 & "/" & Date.Today.Month & "/" & Date.Today.Day, 1, ":", False, 2, Nothing, Nothing, False, False), "......", Nothing, False, True)
    End Sub
    ''' <summary>
    ''' Appends plans from GetLastPlanCodeSQL (GetFlag 2) with column 0 as value and column 1 as
    ''' text, then inserts "A" (all, this year) at index 1 and "B" (all, earlier years) at index 2.
    ''' The list must already hold at least one item for the first insert to succeed.
    ''' </summary>
    Private Sub GetProviesPlan()
        ' WorkYear 0 is resolved inside GetLastPlanCodeSQL from DateStr, which is passed as
        ' Nothing here.
        Dim SqlStr As String = GetLastPlanCodeSQL(0, , , , , , 0, , , , 2)
        Dim dts As DataTable
        Dim i As Integer
        Dim objItem As ListItem
        dts = MsDbFun.GetDbTable(SqlStr, Nothing, Nothing, Nothing, -1)
        For i = 0 To dts.Rows.Count - 1
            WebDDListFun.AddItem(DDLPlanName.Items, dts.Rows(i).Item(0), dts.Rows(i).Item(1), -1)
        Next
        objItem = New ListItem
        objItem.Value = "A"
        objItem.Text = "全部(本年度)"
        DDLPlanName.Items.Insert(1, objItem)
        objItem = New ListItem
        objItem.Value = "B"
        objItem.Text = "全部(以前年度)"
        DDLPlanName.Items.Insert(2, objItem)

    End Sub

    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        Dim strQueyOulKind As String
        Dim intYr As Integer = 0
        Dim strPlnCode As String = ""
        Dim strTmp As String()
        ' Flag 6 limits outlays to codes starting 0251 and flag 7 to codes starting 04; any other
        ' flag passes Nothing as the extra condition.
        Select Case strRptFlag
            Case "6"
                strQueyOulKind = " And  A.oulOutlayCode Like '0251%' "
            Case "7"
                strQueyOulKind = " And  A.oulOutlayCode Like '04%'  "
        End Select

        ' Only a value with exactly one ":" is split; "112:A01" gives year 112 and plan "A01". Val
        ' turns a non-numeric year into 0, and any other shape falls back to the default year with
        ' an empty plan code.
        If DDLPlanName.SelectedValue <> "" Then
            strTmp = DDLPlanName.SelectedValue.Split(":"c)
            If UBound(strTmp) = 1 Then
                intYr = CInt(Val(strTmp(0)))
                strPlnCode = strTmp(1)
            Else
                intYr = intDefYear
                strPlnCode = ""
            End If
        Else
            intYr = intDefYear
            strPlnCode = ""
        End If

        ' Each item's value is codCodeVer, ":" and the outlay code, for example "112:0251…". Its
        ' text is the outlay code, three spaces, then the name.
        WebDDListFun.SetItems(DDLOul, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode" & " as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", intYr, Nothing, strPlnCode, Nothing, Date.Today.Date, Nothing, ":", True, Nothing, strQueyOulKind, Nothing, True), "......", Nothing, False, False)

        ' The preselection rebuilds the same "year:code" form, using the default year when the
        ' parsed year came out 0.
        If parOulCode <> Nothing Then
            DDLOul.SelectedIndex = WebDDListFun.FindIdx(DDLOul.Items, IIf(intYr = 0, intDefYear & ":" & parOulCode, intYr & ":" & parOulCode), False)
        End If
    End Sub

    ''' <summary>
    ''' Builds, without touching the database, a SELECT over visas joined to their actMain rows and
    ''' to codPlanCode. A visa counts only when acmYear is greater than acvOutlayYear. A visa with
    ''' outlay year 0 matches every code version, and an empty acvPlanCode matches every plan;
    ''' otherwise the plan code must start with A.plnPlanCode.
    ''' </summary>
    Public Shared Function GetLastPlanCodeSQL(Optional ByVal WorkYear As Integer = 0, Optional ByVal DepCode As String = Nothing, Optional ByVal TeamKind As String = Nothing, Optional ByVal OutlayCode As String = Nothing, Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, Optional ByVal oulYear As Integer = Nothing, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal GetFlag As Integer = 1, Optional ByVal FullNameFlag As Boolean = False, Optional ByVal JoinCodeFlag As String = ":") As String
        ' A SelectField not starting with "," replaces the whole select list. One starting with
        ' "," is appended after the default Code and Name columns.
        If SelectField <> Nothing AndAlso SelectField.StartsWith(",") = False Then
            GetLastPlanCodeSQL = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                ' Code is prefixed with the code version and the joiner; version 111 and plan
                ' "A01" give "111:A01".
                GetLastPlanCodeSQL = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                GetLastPlanCodeSQL = "SELECT DISTINCT "
            End If
            If FullNameFlag = True Then
                GetLastPlanCodeSQL += "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                GetLastPlanCodeSQL += "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.plnPlanName as Name"

            End If
            If SelectField <> Nothing Then
                GetLastPlanCodeSQL += SelectField
            End If
        End If
        GetLastPlanCodeSQL += " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear JOIN codPlanCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvPlanCode='' or  W.acvPlanCode Like A.plnPlanCode+'%')"
        ' B is any deeper plan whose code extends A's by at least one character. A numeric
        ' LevelStr such as "3" becomes ">=3"; when atoi gives 0, LevelStr itself is appended after
        ' A.plnLevel. The same level test is added to the WHERE clause further down.
        If GetFlag > 0 Then '須挑出那些符合條件的子計畫
            GetLastPlanCodeSQL += " LEFT OUTER JOIN codPlanCode B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"
            If LevelStr <> Nothing Then
                If StrFun.atoi(LevelStr) <> 0 Then
                    GetLastPlanCodeSQL += " AND A.plnLevel >=" & StrFun.atoi(LevelStr) & " "
                Else
                    GetLastPlanCodeSQL += " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If
        If FullNameFlag = True Then '取全名
            ' C is the direct parent: A's code starts with C's, and A is exactly one level deeper.
            GetLastPlanCodeSQL += " LEFT OUTER JOIN codPlanCode C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        End If
        Dim strWhere As String = ""

        ' When Code or OutlayCode contains the joiner, its leading number from atoi replaces
        ' oulYear if that number is not 0.
        If JoinCodeFlag <> "" Then
            Dim i As Integer = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                i = StrFun.atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                i = StrFun.atoi(OutlayCode)
            End If
            If i <> 0 Then
                oulYear = i
            End If
        End If

        ' An Integer compared with Nothing equals 0, so a zero WorkYear is derived from DateStr by
        ' GetWorkCYear.
        If WorkYear = Nothing Then
            WorkYear = WebDateFun.GetWorkCYear(DateStr, 0)
        End If

        strWhere = " W.acmYear=" & WorkYear

        If DateStr <> Nothing Then
            Dim strDate1, strDate2 As String
            ' DateStr may be one date or "from,to"; StrToDate receives 1 for the start side and 31
            ' for the end side.
            If DateStr.IndexOf(",") >= 0 Then
                Dim tmp As String() = DateStr.Split(","c)
                strDate1 = WebDateFun.StrToDate(tmp(0), 1)
                strDate2 = WebDateFun.StrToDate(tmp(1), 31)
            Else
                strDate1 = WebDateFun.StrToDate(DateStr, 1)
                strDate2 = WebDateFun.StrToDate(DateStr, 31)
            End If
            strWhere += "  AND (ISNULL( A.plnCreateDate,'')<='" & strDate2 & "' AND ( ISNULL(A.plnStopFlag,'')<>'Y' OR A.plnStopDate>'" & strDate1 & "') "
        End If
        ' With the joiner present, only the part after it is used as the LIKE pattern; for example
        ' "111:A01%" filters on 'A01%'.
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                strWhere += " AND A.plnPlanCode Like '" & Code.Split(JoinCodeFlag)(1) & "' "
            Else
                strWhere += " AND A.plnPlanCode Like '" & Code & "' "
            End If
        End If
        If LevelStr <> Nothing Then
            If StrFun.atoi(LevelStr) <> 0 Then
                strWhere += " AND A.plnLevel >=" & StrFun.atoi(LevelStr) & " "
            Else
                strWhere += " AND A.plnLevel " & LevelStr & " "
            End If
        End If

        ' Department is matched against the budget unit, or against the work unit when the budget
        ' unit is null or empty.
        If DepCode <> Nothing Then
            strWhere += " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & DepCode & "')"
        End If
        ' Visas with an empty outlay code pass this filter whatever OutlayCode is.
        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                strWhere += " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Split(JoinCodeFlag)(1) & "')"
            Else
                strWhere += " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode & "')"
            End If
        End If
        If Filter <> Nothing Then
            strWhere += " AND " & Filter
        End If
        If strWhere <> Nothing Then
            GetLastPlanCodeSQL += " WHERE (" & strWhere & ")"
        Else
            GetLastPlanCodeSQL += " WHERE 1=1 "
        End If
        ' GetFlag 2 ORs a copy of the whole condition with " A." rewritten to " B.", so a plan
        ' also qualifies when a descendant meets the filters; for example " AND A.plnLevel >=3"
        ' becomes " AND B.plnLevel >=3". GetFlag 1 keeps plans without descendants, or, with full
        ' names, also plans that have a parent C. GetFlag 0 adds neither a B join nor a clause.
        If GetFlag = 2 Then '須加入跟現呈計畫相同會計科目之計畫
            GetLastPlanCodeSQL += " OR (" & strWhere.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then '只加入跟現呈計畫不同會計科目之計畫
            If FullNameFlag = True Then
                GetLastPlanCodeSQL += " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                GetLastPlanCodeSQL += " AND B.plnPlanCode IS NULL"
            End If
        End If
    End Function


    ''' <summary>
    ''' Plan and outlay values are "year:code"; when both carry a year, the outlay year wins because
    ''' it is parsed second. IndexOf &gt; 0 treats a value that starts with ":" as having no year.
    ''' </summary>
    Protected Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        Dim strPlanCode As String
        Dim intYear As Integer = 0
        If DDLPlanName.SelectedValue <> "" Then
            If DDLPlanName.SelectedValue.IndexOf(":") > 0 Then
                intYear = CInt(DDLPlanName.SelectedValue.Split(":"c)(0))
                strPlanCode = DDLPlanName.SelectedValue.Split(":"c)(1)
            Else
                strPlanCode = DDLPlanName.SelectedValue
            End If
        End If

        Dim strOulCode As String
        If DDLOul.SelectedValue <> "" Then
            If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                intYear = CInt(DDLOul.SelectedValue.Split(":"c)(0))
                strOulCode = DDLOul.SelectedValue.Split(":"c)(1)
            Else
                strOulCode = DDLOul.SelectedValue
            End If
        End If


        ' The start date is always January 1 of the default year in Gregorian form, for example
        ' 112 → "2023/1/1". The end date is TBEDate as typed, and TBBDate is not read here. The
        ' two report methods take these dates in different argument orders.
        Try
            Dim dts As DataTable
            Dim strDataNo As String
            Select Case DDLRptName.SelectedValue
                Case "Report06.xls"
                    ' An empty outlay selection falls back to the bare prefix "0251" for report 6
                    ' and "04" for report 7.
                    If DDLOul.SelectedValue <> "" Then
                        If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                            strOulCode = DDLOul.SelectedValue.Split(":"c)(1)
                        Else
                            strOulCode = DDLOul.SelectedValue
                        End If
                    Else
                        strOulCode = "0251"
                    End If
                    dts = ReportClass.ShowRpt06(Nothing, TBEDate.Text, intDefYear + 1911 & "/1/1", intDefYear, Nothing, intYear, Nothing, Nothing, DDLBgtDepName.SelectedValue, DDLWorkDepName.SelectedValue, Nothing, strPlanCode, strOulCode, Nothing, Nothing, Nothing, TBAcmWordNum.Text, Nothing, False, False, False, False, ", * ", Nothing, Nothing, -1, -1, Nothing, TBPayName.Text)
                    strDataNo = "DataNo"

                Case "Report07.xls"
                    If DDLOul.SelectedValue <> "" Then
                        If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                            strOulCode = DDLOul.SelectedValue.Split(":"c)(1)
                        Else
                            strOulCode = DDLOul.SelectedValue
                        End If
                    Else
                        strOulCode = "04"
                    End If
                    dts = ReportClass.ShowRpt07(intDefYear, intDefYear + 1911 & "/1/1", TBEDate.Text, strOulCode, intYear, TBAcmWordNum.Text, DDLBgtDepName.SelectedValue, DDLWorkDepName.SelectedValue, strPlanCode, DDLMoneyKind.SelectedValue, TBPayName.Text)
                    strDataNo = "DataNo"
            End Select
            ' Any other report value leaves dts and strDataNo Nothing. Exceptions raised while
            ' building or exporting the report are shown as a message.
            ExcelHelper.ShowExcelObj.ShowExcel(dts, DDLRptName.SelectedValue, Nothing, True, strDataNo, True, Nothing, 1, 0, "1", Nothing, Nothing, Nothing)
        Catch Ex As Exception
            WebMsgFun.Show(Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a one-row table for Cover.xls. The year is converted by WNumToCNum and suffixed "年度",
    ''' and the period always spans January 1 to December 31 of the default year, ignoring both date
    ''' boxes.
    ''' </summary>
    Protected Sub BtnRptCover_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnRptCover.Click
        Dim dts As DataTable = New DataTable()
        dts.Columns.Add("DataYear")
        dts.Columns.Add("DataDate")
        dts.Columns.Add("ReportName")
        Dim NewRow As DataRow = dts.NewRow
        NewRow("DataYear") = BaseBiz.WNumToCNum(intDefYear) & "年度"
        NewRow("DataDate") = "〈" & intDefYear & "年01月01日至" & intDefYear & "年12月31日〉"
        ' The report name comes from the selected item's display text, not its file-name value.
        NewRow("ReportName") = DDLRptName.SelectedItem.Text
        dts.Rows.Add(NewRow)
        ExcelHelper.ShowExcelObj.ShowExcel(dts, "Cover.xls", Nothing, True, Nothing, True, Nothing, 1, 0, "1", Nothing, Nothing, Nothing)

    End Sub
End Class
