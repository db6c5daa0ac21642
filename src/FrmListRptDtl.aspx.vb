' Lists detail rows for the session year in DataGrid1, filtered by date range, plan, outlay,
' budget and work unit, word number, payee, amount, status and memo, and lets users assign group
' word numbers kept in RptGroupWordNum. Page_Load checks the session and menu permission, makes
' sure RptGroupWordNum exists, then fills the default dates and drop-down lists. BtnPrint_Click
' and paging rebuild the grid from one of two query builders, chosen by CBShowType: LoadDataSet
' reads a table produced by CreatePayDetailTmpDT, and GetNewDataDT joins the visa and pay tables
' directly. Either builder can add report 6 or report 7 columns and joins. The field intDefYear,
' set on every request, scopes every query and save. ItemDataBound hides repeated group boxes, and
' BtnSave_Click writes only the visible boxes that changed.
Imports System.Data.SqlClient

Partial Class FrmListRptDtl
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Session year, reloaded from Session in every Page_Load before any click handler runs. It
    ''' sits on a scale 1911 below the calendar year, as the date defaults and LoadPlanData show.
    ''' </summary>
    Dim intDefYear As Integer

    ''' <summary>
    ''' Runs on every request. The session and menu checks come first and end the response on
    ''' failure, so nothing below runs for a user who lacks the MenuID menu. Defaults and list loads
    ''' run only on the first, non-postback request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Put user code to initialize the page here
        '----- 檢查連線是否有效 -----
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session.Item("Default_UserName"), 1)
        intDefYear = Session.Item("Default_Year")

        Dim parMenuno As String
        ' MenuID from the query string is required; a missing value shows the no-permission
        ' message and ends the response.
        parMenuno = Request.QueryString("MenuID")
        If parMenuno <> Nothing Then
            Dim SortMenu As SortedList
            SortMenu = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(parMenuno)
            ' Appending "" turns a missing PK_MnuNo entry into an empty string, so an absent key
            ' and an empty key both deny access. Response.End stops the page, so none of the later
            ' steps run.
            If SortMenu.Item("PK_MnuNo") & "" = "" Then
                ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                If Not IsPostBack Then
                    Dim arrMode() As String
                    ' mnuMode is an &-separated list of name=value pairs; each pair is split at =
                    ' in the loop.
                    arrMode = Split(SortMenu.Item("mnuMode") & "", "&")
                    Dim i As Integer
                    For i = 0 To UBound(arrMode)
                        '設定參數
                        Call LCase(Split(arrMode(i), "=")(0))
                    Next
                End If
            End If
        Else
            ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        If Not IsPostBack Then
            ' Must run before anything reads RptGroupWordNum: both query builders left join it and
            ' BtnSave_Click writes to it.
            Call CheckGroupWordNumTable()

            ' The default range starts on the first day of the session year, written as
            ' year/01/01.
            TBBDate.Text = intDefYear & "/01/01"
            ' Today.Year - 1911 puts today on the session-year scale. An earlier year ends the
            ' range on 12/31; otherwise it ends on the last day of the current month. For example,
            ' in February 2024 DaysInMonth gives 29, so 2024/2/29 goes to WDateToCDate.
            If intDefYear < System.DateTime.Today.Year - 1911 Then
                TBEDate.Text = intDefYear & "/12/31"
            Else
                TBEDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(System.DateTime.Today.Year & "/" & System.DateTime.Today.Month & "/" & System.DateTime.DaysInMonth(System.DateTime.Today.Year, System.DateTime.Today.Month))
            End If

            ' Both department lists are filled from GetDepDT, so budget unit and work unit offer
            ' the same choices.
            Call ToolsFun.WebDDListFun.SetItems(DDLBgtDepName, DB.BasicData.DAT.BasicDataDT.GetDepDT(), "......", , , True)
            Call ToolsFun.WebDDListFun.SetItems(DDLWorkDepName, DB.BasicData.DAT.BasicDataDT.GetDepDT(), "......", , , True)

            ' LoadOulData reads DDLPlanName.SelectedValue, so the plan list has to be filled
            ' first.
            Call LoadPlanData()
            Call LoadOulData()

        End If
    End Sub

    ''' <summary>
    ''' Probes for the table with a WHERE 1=2 query, which returns no rows when the table exists and
    ''' fails when it does not. The create script runs only from the catch.
    ''' </summary>
    Private Sub CheckGroupWordNumTable()

        Dim strSQL As String

        strSQL = " Select * From RptGroupWordNum Where 1=2"

        Try
            Call ToolsFun.MsDbFun.GetDbTable(strSQL)

        Catch ex As SqlClient.SqlException

            ' Only a SqlException with this Number (invalid object name) runs the create script. Any
            ' other failure of the probe is ignored and page load continues.
            If ex.Number = 208 Then
                '-----表不存在-----
                Call ToolsFun.MsDbFun.GetDbExec(GetCreateGroupWordNumTableSql())
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The create script defines acmYear plus two varchar(10) word numbers, with a clustered
    ''' primary key over all three columns. BtnSave_Click deletes by year and acmWordNum before it
    ''' inserts, so each save through this page replaces every group row of that word number.
    ''' </summary>
    Private Function GetCreateGroupWordNumTableSql() As String
        Dim strSql As String

        strSql = " CREATE TABLE [RptGroupWordNum] ( " & vbCrLf & _
                    "               [acmYear] [smallint] NOT NULL  " & vbCrLf & _
                    "           , " & vbTab & "[grpWordNum] [varchar] (10) COLLATE Chinese_Taiwan_Stroke_CI_AS NOT NULL  " & vbCrLf & _
                    "           ," & vbTab & "[acmWordNum] [varchar] (10) COLLATE Chinese_Taiwan_Stroke_CI_AS NOT NULL  " & vbCrLf & _
                    "           ) ON [PRIMARY]  " & vbCrLf & _
                    "   ;  " & vbCrLf & _
                    "   ALTER TABLE [dbo].[RptGroupWordNum] WITH NOCHECK ADD  " & vbCrLf & _
                    "           CONSTRAINT [PK_RptGroupWordNum] PRIMARY KEY  CLUSTERED   " & vbCrLf & _
                    "       (  " & vbCrLf & _
                    "           [acmYear]  " & vbCrLf & _
                    "       ," & vbTab & "[grpWordNum]  " & vbCrLf & _
                    "       ,   [acmWordNum]  " & vbCrLf & _
                    "       )  ON [PRIMARY]   " & vbCrLf & _
                    "  ;  " & vbCrLf

        Return strSql

    End Function

    '-----取得方案名稱-----
    Private Sub LoadPlanData()
        Dim strYear_DT As String

        ' Effective date for the plan list: the session year plus 1911, with today's month and
        ' day. For example, session year 112 on 5 March gives 2023/3/5.
        strYear_DT = (intDefYear + 1911) & "/" & System.DateTime.Today.Month & "/" & System.DateTime.Today.Day

        ' Plan values come back joined with ":", and LoadOulData and both query builders split
        ' them at the colon.
        Call ToolsFun.WebDDListFun.SetItems(DDLPlanName, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(, intDefYear, , , strYear_DT, 1, ":", False, 2), "......", , , True)

    End Sub

    ''' <summary>
    ''' Reruns the search from page 0 with no selection, so a shorter result cannot leave the grid
    ''' on a page past its end.
    ''' </summary>
    Protected Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        Dim dtTmp As DataTable

        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1

        ' When checked, GetNewDataDT reads the visa tables; when unchecked, LoadDataSet reads the
        ' CreatePayDetailTmpDT table. DataGrid1_PageIndexChanged makes the same choice, so the two
        ' must stay in step.
        If CBShowType.Checked Then
            dtTmp = GetNewDataDT()
        Else
            dtTmp = LoadDataSet()
        End If

        DataGrid1.DataSource = dtTmp
        DataGrid1.DataBind()


    End Sub

    ''' <summary>
    ''' Refills the outlay list for the selected plan. The plan value is split into year and code:
    ''' 112:A01 gives year 112 and code A01. A value with no colon, or with more than one, leaves
    ''' year 0 and an empty code.
    ''' </summary>
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        Dim intPlanYear As Integer
        Dim strPlanCode As String
        Dim strOulWhere As String = ""
        Dim arrPlanSp() As String

        ' Only outlay codes starting with 0251 or 04 are listed. GetNewDataDT narrows report 6 and
        ' report 7 to these same two prefixes.
        strOulWhere = " And (A.oulOutlayCode Like '0251%' Or A.oulOutlayCode Like '04%' ) "

        intPlanYear = 0 : strPlanCode = ""

        If DDLPlanName.SelectedValue <> "" Then
            arrPlanSp = DDLPlanName.SelectedValue.Split(CType(":", Char))
            If UBound(arrPlanSp) = 1 Then
                intPlanYear = Val(arrPlanSp(0))
                strPlanCode = arrPlanSp(1)
            Else
                intPlanYear = 0
                strPlanCode = ""
            End If
        End If

        ' Each item value is the code version and the outlay code joined by a colon, and its text
        ' is the code and name. Today's date is passed as the effective date.
        Call ToolsFun.WebDDListFun.SetItems(DDLOul, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", intPlanYear, , strPlanCode, , System.DateTime.Today.Date, , ":", True, , strOulWhere, , True), "......")

        ' Reselects an outlay by rebuilding its value from the plan year if one was parsed, else
        ' the session year, then the code. For example, plan year 0, session year 112 and code X
        ' give 112:X.
        If parOulCode <> Nothing Then
            DDLOul.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLOul.Items, IIf(intPlanYear = 0, intDefYear & ":" & parOulCode, intPlanYear & ":" & parOulCode))
        End If

    End Sub

    ''' <summary>
    ''' CreatePayDetailTmpDT receives the page filters, and the remaining ones are added to the
    ''' WHERE clause here. Report 6 or 7 adds DefFlag, a memo column and a Report6 or Report7 join.
    ''' conn is closed in Finally even when the query throws; errors are not caught here, so they
    ''' reach the caller.
    ''' </summary>
    Private Function LoadDataSet() As DataTable
        Dim strSql As String
        Dim conn As SqlConnection
        Dim cmd As New SqlCommand
        Dim dtTmp As DataTable
        Dim strDefTable As String

        conn = ToolsFun.MsDbFun.NewConn()

        ' The returned name is spliced into FROM as DS, and the command below runs on this same
        ' conn.
        strDefTable = DB.DALRIVIKFun.DAT.BaseFun.CreatePayDetailTmpDT(TBEDate.Text, , intDefYear, DDLOul.SelectedValue, DDLPlanName.SelectedValue,
                                                                          , , DDLBgtDepName.SelectedValue, DDLWorkDepName.SelectedValue, DDLRptName.SelectedValue, "##_TD", conn)

        ' acmNo1 turns null into 0, matching the 0-for-null keys in the Report6 and Report7 joins.
        strSql = " Select M.acmWordNum, DS.acmYear, DS.acmNo, DS.acmNoPrv, DS.acvNo " & vbCrLf & _
                    "           , IsNull(DS.acmNo1,0) As acmNo1, DS.acvNo1, DS.acmNo2, DS.acvNo2 " & vbCrLf & _
                    "           , DS.acpPayYear, DS.acpPayNo, DS.acvSubNo " & vbCrLf & _
                    "           , DS.acpPayNo1, DS.acvSubNo1 " & vbCrLf & _
                    "           , DS.acvMoney " & vbCrLf & _
                    "           , P.plnPlanCode + ' ' + P.plnPlanName As PlanName " & vbCrLf & _
                    "           , O.oulOutlayCode + ' ' + O.oulOutlayName As OulName    " & vbCrLf & _
                    "           , O.oulOutlayCode, M.acmKidNum, PP.acpPayName As acmPayName  " & vbCrLf & _
                    "           , DS.acvExchNo, GW.grpWordNum " & vbCrLf
        ' DefFlag is 1 when any yes/no pair, or all three proc fields, is wholly empty or null,
        ' else 0. For example, gov_y and gov_n both null give 1 even when the rest are filled. The
        ' memo prefers the report row, then the detail memo, then the pay, sub-application and
        ' main memos.
        If DDLRptName.SelectedValue = "6" Then
            strSql = strSql & " , ( Case When  " & vbCrLf & _
                         "                  (IsNull(gov_y,'')='' And IsNull(gov_n,'')='')  " & vbCrLf & _
                         "               Or (IsNull(report_y,'')='' And IsNull(report_n,'')='')  " & vbCrLf & _
                         "               Or (IsNull(proc_s,'')='' And IsNull(proc_p,'')='' And IsNull(proc_o,'')='' )  " & vbCrLf & _
                         "               Or (IsNull(check_y,'')='' And IsNull(check_n,'')='')  " & vbCrLf & _
                         "       Then '1' Else '0' End) As  DefFlag " & vbCrLf & _
                         "   , IsNull(R6.acmMemo,ISNULL( CONVERT(NVARCHAR(255), DS.acmMemo),ISNULL(ISNULL(PP.acpMemo,M1.acmMemo),M.acmMemo))) As acmMemo " & vbCrLf
        ElseIf DDLRptName.SelectedValue = "7" Then
            ' Same rule with report 7's pairs (subsidy, finish, bgt, check): any pair with neither
            ' side filled sets DefFlag to 1.
            strSql = strSql & "  , (Case When " & vbCrLf & _
                         "              (IsNull(subsidy_y,'')='' And IsNull(subsidy_n,'')='') " & vbCrLf & _
                         "           Or (IsNull(finish_y,'')='' And IsNull(finish_n,'')='') " & vbCrLf & _
                         "           Or (IsNull(bgt_y,'')='' And IsNull(bgt_n,'')='')  " & vbCrLf & _
                         "           Or (IsNull(check_y,'')='' And IsNull(check_n,'')='') " & vbCrLf & _
                         "       Then '1' Else '0' End) As  DefFlag " & vbCrLf & _
                         "   , IsNull(R7.acmMemo,ISNULL(CONVERT(NVARCHAR(255), DS.acmMemo),ISNULL(ISNULL(PP.acpMemo,M1.acmMemo),M.acmMemo))) As acmMemo " & vbCrLf
        End If
        ' Every join is a left join, so a DS row without a matching plan, outlay, main, pay or
        ' group row still appears, with nulls. actMain and actMain1 match acmNoPrv alone, while
        ' actPay falls back to acmNo and compares sub and pay numbers with null as 0.
        strSql = strSql & "   From   " & vbCrLf & _
                    "              " & strDefTable & "   DS " & vbCrLf & _
                    "  Left Join codPlanCode P On P.codCodever =DS.acvOutlayYear and p.plnPlanCode = DS.acvPlanCode " & vbCrLf & _
                    "  Left Join codOutlayCode O On   O.codCodever =DS.acvOutlayYear and O.oulOutlayCode = DS.acvOutlaycode " & vbCrLf & _
                    "  Left Join actMain M on M.acmYear=DS.acmYear and M.acmNo=ds.acmNoPrv " & vbCrLf & _
                    "  Left Join actMain1 M1 on M1.acmYear=DS.acmYear and M1.acmNo=DS.acmNoPrv And M1.acmNo1=DS.acmNo1 " & vbCrLf & _
                    "  Left Join actPay PP On PP.acmYear=DS.acmYear And PP.acmNo=IsNull(DS.acmNoPrv, DS.acmNo)  And IsNull(PP.acmNo1,0)=DS.acmNo1 And IsNull(PP.acpPayYear,0)=IsNull(DS.acpPayYear,0) And IsNull(PP.acpPayNo,0)=IsNull(DS.acpPayNo,0) " & vbCrLf & _
                    "  Left Join RptGroupWordNum GW On GW.acmYear=M.acmYear And GW.acmWordNum=M.acmWordNum "
        ' Both sides use acmNoPrv when present, else acmNo. Each nullable DS part is compared as
        ' 0, so a Report6 row matches only if its key columns hold 0 rather than null.
        If DDLRptName.SelectedValue = "6" Then
            strSql = strSql & " Left Join Report6 R6 On DS.acmYear=R6.acmYear And IsNull(DS.acmNoPrv, DS.acmNo)=IsNull(R6.acmNoPrv, R6.acmNo) And R6.acvNo=IsNull(DS.acvNo,0) " & vbCrLf & _
                        "                           And IsNull(DS.acmNo1,0)= R6.acmNo1  And R6.acvNo1=IsNull(DS.acvNo1,0) " & vbCrLf & _
                        "                           And IsNull(DS.acmNo2,0)= R6.acmNo2  And R6.acvNo2=IsNull(DS.acvNo2,0) " & vbCrLf & _
                        "                           And IsNull(DS.acpPayYear,0)= R6.acpPayYear  And IsNull(DS.acpPayNo,0)= R6.acpPayNo And R6.acvSubNo=IsNull(DS.acvSubNo,0) " & vbCrLf & _
                        "                           And IsNull(DS.acpPayNo1,0)= R6.acpPayNo1  And R6.acvSubNo1=IsNull(DS.acvSubNo1,0) " & vbCrLf
        ElseIf DDLRptName.SelectedValue = "7" Then
            ' Report7 is matched as Report6 is: both sides fall back from acmNoPrv to acmNo, and
            ' the other key parts follow the same 0-for-null rule.
            strSql = strSql & " Left Join Report7 R7 On DS.acmYear=R7.acmYear And IsNull(DS.acmNoPrv, DS.acmNo)=IsNull(R7.acmNoPrv, R7.acmNo) And R7.acvNo=ISNULL(DS.acvNo,0) " & vbCrLf & _
                        "                           And IsNull(DS.acmNo1,0)= R7.acmNo1   And  R7.acvNo1=ISNULL(DS.acvNo1,0) " & vbCrLf & _
                        "                           And IsNull(DS.acmNo2,0)= R7.acmNo2  And  R7.acvNo2=ISNULL(DS.acvNo2,0) " & vbCrLf & _
                        "                           And IsNull(DS.acpPayYear,0)= R7.acpPayYear And IsNull(DS.acpPayNo,0)= R7.acpPayNo  And R7.acvSubNo=ISNULL(DS.acvSubNo,0) " & vbCrLf & _
                        "                           And IsNull(DS.acpPayNo1,0)= R7.acpPayNo1 And  R7.acvSubNo1 =ISNULL(DS.acvSubNo1,0) " & vbCrLf
        End If
        ' Drops rows whose money and adjustment are both zero or null. The status filters repeat
        ' the DefFlag CASE because a select-list alias cannot be used in WHERE.
        strSql = strSql & " Where 1=1 And (IsNull(acvMoney,0) <>0 Or IsNull(acvAdjustMoney,0)<>0) " & vbCrLf
        ' Added only for report 6 with a status chosen; status 1 keeps rows that have an empty
        ' pair.
        If DDLRptName.SelectedValue = "6" AndAlso DDLStatus.SelectedValue <> "" Then
            strSql = strSql & " And  ( Case When  " & vbCrLf & _
                         "                  (IsNull(gov_y,'')='' And IsNull(gov_n,'')='')  " & vbCrLf & _
                         "               Or (IsNull(report_y,'')='' And IsNull(report_n,'')='')  " & vbCrLf & _
                         "               Or (IsNull(proc_s,'')='' And IsNull(proc_p,'')='' And IsNull(proc_o,'')='' )  " & vbCrLf & _
                         "               Or (IsNull(check_y,'')='' And IsNull(check_n,'')='')  " & vbCrLf & _
                         "       Then '1' Else '0' End) =@parStatus "
        End If
        If DDLRptName.SelectedValue = "7" AndAlso DDLStatus.SelectedValue <> "" Then
            strSql = strSql & " And (Case When " & vbCrLf & _
                         "              (IsNull(subsidy_y,'')='' And IsNull(subsidy_n,'')='') " & vbCrLf & _
                         "           Or (IsNull(finish_y,'')='' And IsNull(finish_n,'')='') " & vbCrLf & _
                         "           Or (IsNull(bgt_y,'')='' And IsNull(bgt_n,'')='')  " & vbCrLf & _
                         "           Or (IsNull(check_y,'')='' And IsNull(check_n,'')='') " & vbCrLf & _
                         "       Then '1' Else '0' End) =@parStatus "
        End If
        ' Matches either the assigned group word number or the resolved word number: top, else
        ' source, else the row's own.
        If TBAcmWordNum.Text <> "" Then
            strSql = strSql & " And (GW.grpWordNum =@parAcmWordNum Or IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum ) "
        End If
        ' 0 keeps rows whose pay record lacks a payee name, and 1 keeps those that have one; rows
        ' with no pay number fail both. Any other value adds no filter.
        If DDLPayNameFlag.SelectedValue = "0" Then
            strSql = strSql & " And ( IsNull(PP.acpPayNo,0) >0 And IsNull(PP.acpPayName,'')='' ) "
        ElseIf DDLPayNameFlag.SelectedValue = "1" Then
            strSql = strSql & " And ( IsNull(PP.acpPayNo,0) >0 And IsNull(PP.acpPayName,'')<>'' )  "
        End If
        If Trim(TBPayName.Text) <> "" Then
            strSql = strSql & " And  IsNull(PP.acpPayName, IsNull(DS.acmPayName, '')) Like @parPayName " & vbCrLf
        End If
        ' The typed amount has its commas removed and is read by Val: 1,250 gives 1250 and keeps
        ' rows with acvMoney exactly 1250. Blank, 0 or text not starting with a number gives 0,
        ' which adds no filter.
        If Val(Replace(TBMoney.Text, ",", "")) <> 0 Then
            strSql = strSql & " And  IsNull(DS.acvMoney,0) = " & Val(Replace(TBMoney.Text, ",", "")) & vbCrLf
        End If
        ' The budget unit resolves from the sub-application's budget unit, then its work unit,
        ' then the main record's budget unit, then its work unit.
        If DDLBgtDepName.SelectedValue <> Nothing Then
            strSql = strSql & "  And  IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) =@parAcmBgtDepCode  "
        End If
        ' The work unit prefers the sub-application's, then the main record's; a row with neither
        ' compares as empty and matches no chosen unit.
        If DDLWorkDepName.SelectedValue <> Nothing Then
            strSql = strSql & "  And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo),'') = @parAcmWorkDepCode "
        End If
        If TBAcmMemo.Text <> Nothing Then
            If DDLRptName.SelectedValue = "6" Then
                strSql = strSql & " And IsNull(R6.acmMemo, DS.acmMemo) Like  @parAcmMemo "
            ElseIf DDLRptName.SelectedValue = "7" Then
                strSql = strSql & " And IsNull(R7.acmMemo, DS.acmMemo) Like  @parAcmMemo "
            End If
        End If
        ' Sorted by payee, then group or resolved word number, then sub-application and pay
        ' numbers.
        strSql = strSql & "ORDER BY DS.acmPayName, ISNULL(GW.grpWordNum, IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) ) , DS.acmNo1, DS.acpPayNo,DS.acpPayNo1"

        With cmd
            .CommandText = strSql
            .Connection = conn
            .CommandType = Data.CommandType.Text
            With .Parameters
                ' Each parameter is added only when its control has a value, matching the
                ' conditions that reference it. A placeholder left in the text with no parameter
                ' of that name fails at run time.
                .Add(New SqlParameter("@acmYear", intDefYear))
                If TBBDate.Text <> Nothing Then
                    .Add(New SqlParameter("@SDate", SqlDbType.DateTime))
                    .Item("@SDate").Value = ToolsFun.WebDateFun.StrToDate(TBBDate.Text, 1)
                End If
                If TBEDate.Text <> Nothing Then
                    .Add(New SqlParameter("@EDate", SqlDbType.DateTime))
                    .Item("@EDate").Value = ToolsFun.WebDateFun.StrToDate(TBEDate.Text, 1)
                End If
                If DDLOul.SelectedValue <> Nothing Then
                    ' Outlay values are version:code, so the part after the colon becomes a prefix
                    ' pattern: 5:AB gives AB%. A value without a colon, or with the colon first,
                    ' is used whole.
                    If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                        .Add(New SqlParameter("@parOulCode", DDLOul.SelectedValue.Split(CType(":", Char))(1) & "%"))
                    Else
                        .Add(New SqlParameter("@parOulCode", DDLOul.SelectedValue & "%"))
                    End If
                End If
                If DDLPlanName.SelectedValue <> Nothing Then
                    ' Plan values follow the same rule: year:code gives code%.
                    If DDLPlanName.SelectedValue.IndexOf(":") > 0 Then
                        .Add(New SqlParameter("@parPlanCode", DDLPlanName.SelectedValue.Split(CType(":", Char))(1) & "%"))

                    Else
                        .Add(New SqlParameter("@parPlanCode", DDLPlanName.SelectedValue & "%"))
                    End If
                End If
                If DDLBgtDepName.SelectedValue <> Nothing Then
                    .Add(New SqlParameter("@parAcmBgtDepCode", DDLBgtDepName.SelectedValue))
                End If
                If DDLWorkDepName.SelectedValue <> Nothing Then
                    .Add(New SqlParameter("@parAcmWorkDepCode", DDLWorkDepName.SelectedValue))
                End If
                If TBAcmWordNum.Text <> Nothing Then
                    .Add(New SqlParameter("@parAcmWordNum", TBAcmWordNum.Text))
                End If
                If TBAcmMemo.Text <> Nothing Then
                    ' Memo and payee are wrapped in % so LIKE finds them anywhere in the text.
                    .Add(New SqlParameter("@parAcmMemo", "%" & TBAcmMemo.Text & "%"))
                End If
                If Trim(TBPayName.Text) <> "" Then
                    .Add(New SqlParameter("@parPayName", "%" & TBPayName.Text & "%"))
                End If
                If DDLStatus.SelectedValue <> "" Then
                    .Add(New SqlParameter("@parStatus", DDLStatus.SelectedValue))
                End If
            End With
        End With

        ' Finally closes conn whether GetDbTable succeeds or throws.
        Try
            dtTmp = ToolsFun.MsDbFun.GetDbTable(cmd)
        Finally
            Call ToolsFun.MsDbFun.CloseConn(conn)
        End Try

        Return dtTmp
    End Function


    ''' <summary>
    ''' Hides the group box on a data row whose cell 6 text equals that of the row before it, so
    ''' only the first row of a run offers a box, and BtnSave_Click saves only visible boxes.
    ''' ItemIndex &gt; 0 skips header, footer and the first data row.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        Dim objTB As TextBox
        Dim strCurVal As String
        Dim strPreVal As String

        If e.Item.ItemIndex > 0 Then
            strCurVal = e.Item.Cells(6).Text
            ' Only adjacent rows are compared, so equal values separated by another row each keep
            ' a box.
            strPreVal = DataGrid1.Items(e.Item.ItemIndex - 1).Cells(6).Text
            If strCurVal = strPreVal Then
                objTB = CType(e.Item.FindControl("TBdgGroupWordNum"), TextBox)
                objTB.Visible = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Paging reruns the whole query from the current filters, with the same CBShowType choice as
    ''' BtnPrint_Click, then clamps the page. GetNewDataDT returns Nothing after showing an error,
    ''' and the handler then stops without rebinding.
    ''' </summary>
    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        DataGrid1.CurrentPageIndex = e.NewPageIndex

        '----- 計算總頁數 -----
        Dim intRecCnt As Integer
        Dim intPageCnt As Integer

        Dim dtTmp As DataTable

        If CBShowType.Checked Then
            dtTmp = GetNewDataDT()
        Else
            dtTmp = LoadDataSet()
        End If
        If dtTmp Is Nothing Then Exit Sub

        ' Page count rounds up: 45 rows at PageSize 20 give 45 \ 20 = 2, plus 1 for the remainder
        ' 5, so 3 pages, and a request for index 5 becomes 2. With no rows the count is 0, and
        ' Math.Max keeps the index at 0.
        intRecCnt = dtTmp.Rows.Count
        intPageCnt = intRecCnt \ DataGrid1.PageSize
        If intRecCnt Mod DataGrid1.PageSize > 0 Then intPageCnt += 1

        If e.NewPageIndex > intPageCnt - 1 Then
            DataGrid1.CurrentPageIndex = Math.Max(intPageCnt - 1, 0)
        End If

        DataGrid1.DataSource = dtTmp
        DataGrid1.DataBind()

    End Sub

    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Builds a row link. A kid number of other, compared in lower case, always opens the case
    ''' form. Otherwise the deepest nonzero number wins: acpPayNo1, then acpPayNo, then acmNo2, then
    ''' acmNo1, else the apply form. For example, acmNo1 3 with acpPayNo 2 picks the pay form.
    ''' </summary>
    Public Function GetUrlTxt(ByVal parAcmWordNum As String, ByVal parAcmKidNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer,
                               Optional ByVal parAcmNo1 As Integer = Nothing, Optional ByVal parAcmNo2 As Integer = Nothing, Optional ByVal parAcpPayYear As Integer = Nothing,
                               Optional ByVal parAcpPayNo As Integer = Nothing, Optional ByVal parAcpPayNo1 As Integer = Nothing) As String
        Dim strValue As String
        Dim strUrl As String
        Dim strKidNum As String

        strKidNum = LCase(parAcmKidNum)

        Select Case True
            Case strKidNum = "other"
                strUrl = "~/UI.Case.Web/FrmCaseOther.aspx?MenuID=1722" & "&"
            Case Else
                If parAcpPayNo1 > 0 Then
                    strUrl = "~/UI.OffSet.Web/FrmOffSetV1.aspx?MenuID=1723" & "&"
                ElseIf parAcpPayNo > 0 Then
                    strUrl = "~/UI.ActProdPay.Web/FrmActPay.aspx?MenuID=1721" & "&"
                ElseIf parAcmNo2 > 0 Then
                    strUrl = "~/UI.Case.Web/FrmCaseBid.aspx?MenuID=1713" & "&"
                ElseIf parAcmNo1 > 0 Then
                    strUrl = "~/UI.ActProdApply.Web/FrmActSubApply.aspx?MenuID=1712" & "&"
                Else
                    strUrl = "~/UI.ActProdApply.Web/FrmActApply.aspx?MenuID=1711" & "&"
                End If
        End Select

        ' Every key is written, with omitted optional numbers as 0 and the kid number as given
        ' rather than lowered.
        strValue = "acmkidnum=" & parAcmKidNum & "&" & _
                    "acmwordnum=" & parAcmWordNum & "&" & _
                    "acmyear=" & parAcmYear & "&" & _
                    "acmno=" & parAcmNo & "&" & _
                    "acmno1=" & parAcmNo1 & "&" & _
                    "acmno2=" & parAcmNo2 & "&" & _
                    "acppayyear=" & parAcpPayYear & "&" & _
                    "acppayno=" & parAcpPayNo & "&" & _
                    "acppayno1=" & parAcpPayNo1

        Return strUrl & strValue
    End Function

    ''' <summary>
    ''' For each visible box whose trimmed text differs from its ToolTip, deletes this year's
    ''' mapping for the row's cell 6 value, then inserts a new one unless the box is blank or equals
    ''' cell 6. For example, cell A12 with box G01 stores (year, G01, A12), while clearing the box
    ''' or typing A12 only deletes. All rows share one conn, closed in Finally.
    ''' </summary>
    Protected Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim intI As Integer
        Dim objTB As TextBox
        Dim conn As SqlConnection
        Dim strSql As String

        conn = ToolsFun.MsDbFun.NewConn()

        Try
        For intI = 0 To DataGrid1.Items.Count - 1
            objTB = CType(DataGrid1.Items(intI).FindControl("TBdgGroupWordNum"), TextBox)
            If objTB.Visible Then
                If Trim(objTB.Text) <> Trim(objTB.ToolTip) Then
                    ' Quotes are doubled before values go into the SQL text; the delete and the
                    ' insert go as one batch split by a semicolon.
                    strSql = " Delete From RptGroupWordNum Where acmYear= " & intDefYear & " And acmWordNum='" & Replace(DataGrid1.Items(intI).Cells(6).Text, "'", "''") & "'" & vbCrLf & "; " & vbCrLf
                    If Trim(objTB.Text) <> "" AndAlso Trim(objTB.Text) <> DataGrid1.Items(intI).Cells(6).Text Then
                        strSql = strSql & " Insert RptGroupWordNum (acmYear, grpWordNum, acmWordNum) Values(" & _
                                          intDefYear & ", '" & Replace(objTB.Text, "'", "''") & "', '" & Replace(DataGrid1.Items(intI).Cells(6).Text, "'", "''") & "')  "
                    End If
                    Call ToolsFun.MsDbFun.GetDbExec(strSql, , conn)
                End If
            End If
        Next
        Finally
            Call ToolsFun.MsDbFun.CloseConn(conn)
        End Try

    End Sub

    ''' <summary>
    ''' Reads actPay and actPayVisa directly, with the split pair actPay1 and actPayVisa1 left
    ''' joined. Most values prefer the split row and fall back to the main one. Report 6 or 7 adds
    ''' DefFlag, memo and a report join as in LoadDataSet. On error it shows the message and returns
    ''' Nothing.
    ''' </summary>
    Private Function GetNewDataDT() As DataTable
        Dim strSql As String
        Dim cmd As New SqlCommand
        Dim dtTmp As DataTable
        Dim conn As SqlConnection

        ' acmWordNum here is the resolved number (top, else source, else own), whereas LoadDataSet
        ' selects the main record's own acmWordNum.
        strSql = " Select PV.acmYear, PV.acmNo, PV.acmNoPrv, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo, PV1.acpPayNo1, PV1.acvSubNo1 " & vbCrLf & _
                    "           , IsNull(PV1.acvPlanCode, PV.acvPlanCode) As acvPlanCode " & vbCrLf & _
                    "           , PN.plnPlanCode +' ' + PN.plnPlanName As PlanName " & vbCrLf & _
                    "           , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) As acvOutlayYear " & vbCrLf & _
                    "           , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) As oulOutlayCode " & vbCrLf & _
                    "           , O.oulOutlayCode +' '+  O.oulOutlayName As OulName " & vbCrLf & _
                    "           , P.acpPayName As acmPayName  " & vbCrLf & _
                    "           , GW.grpWordNum, IsNull(IsNull(M.acmTopWordNum, acmSourWordNum), M.acmWordNum) As acmWordNum  " & vbCrLf & _
                    "           , IsNull(PV1.acvMoney, PV.acvMoney) As acvMoney" & vbCrLf & _
                    "           , (Case When PV1.acvSubNo1 Is Null Then PV.acvExchNo Else PV1.acvExchNo End) As acvExchNo " & vbCrLf & _
                    "           , M.acmKidNum "
        ' DefFlag rules match LoadDataSet; the memo falls back from the report row to the split
        ' pay memo, then the pay memo.
        If DDLRptName.SelectedValue = "6" Then
            strSql = strSql & " , ( Case When  " & vbCrLf & _
                         "                  (IsNull(gov_y,'')='' And IsNull(gov_n,'')='')  " & vbCrLf & _
                         "               Or (IsNull(report_y,'')='' And IsNull(report_n,'')='')  " & vbCrLf & _
                         "               Or (IsNull(proc_s,'')='' And IsNull(proc_p,'')='' And IsNull(proc_o,'')='' )  " & vbCrLf & _
                         "               Or (IsNull(check_y,'')='' And IsNull(check_n,'')='')  " & vbCrLf & _
                         "       Then '1' Else '0' End) As  DefFlag " & vbCrLf & _
                         "   , IsNull(R6.acmMemo, IsNull(P1.acpMemo, P.acpMemo)) As acmMemo " & vbCrLf
        ElseIf DDLRptName.SelectedValue = "7" Then
            strSql = strSql & "  , (Case When " & vbCrLf & _
                         "              (IsNull(subsidy_y,'')='' And IsNull(subsidy_n,'')='') " & vbCrLf & _
                         "           Or (IsNull(finish_y,'')='' And IsNull(finish_n,'')='') " & vbCrLf & _
                         "           Or (IsNull(bgt_y,'')='' And IsNull(bgt_n,'')='')  " & vbCrLf & _
                         "           Or (IsNull(check_y,'')='' And IsNull(check_n,'')='') " & vbCrLf & _
                         "       Then '1' Else '0' End) As  DefFlag " & vbCrLf & _
                         "   , IsNull(R7.acmMemo, IsNull(P1.acpMemo, P.acpMemo)) As acmMemo " & vbCrLf
        End If
        ' The inner join keeps only visa rows that have a pay record in the @parAcmYear year,
        ' matched on acmNoPrv when set, else acmNo. The split pair is attached on every key part,
        ' so a visa row with no split shows PV1 as null, and one with several splits appears once
        ' per split.
        strSql = strSql & " From (actPay P Join actPayVisa PV On P.acmYear =@parAcmYear And PV.acmYear= @parAcmYear " & vbCrLf & _
                          " And P.acmYear =PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf & _
                          " And P.acpPayNo=PV.acpPayNo And P.acpPayYear=PV.acpPayYear) " & vbCrLf & _
                          " Left Join ( actPay1 P1 Join actPayVisa1 PV1 On P1.acmYear =@parAcmYear And PV1.acmYear = @parAcmYear " & vbCrLf & _
                          "             And P1.acmYear =PV1.acmYear And P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) And P1.acpPayNo=PV1.acpPayNo " & vbCrLf & _
                          "             And P1.acpPayNo1=PV1.acpPayNo1 And P1.acpPayYear=PV1.acpPayYear ) " & vbCrLf & _
                          " On PV1.acmYear =PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo =PV.acvNo " & vbCrLf & _
                          "    And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1 " & vbCrLf & _
                          "    And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2 " & vbCrLf & _
                          "    And PV1.acpPayYear =PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo  " & vbCrLf & _
                          "  Left Join actMain M On M.acmYear=IsNull(PV1.acmYear, PV.acmYear) And M.acmNo=IsNull(IsNull(PV1.acmNoPrv, PV1.acmNo), IsNull(PV.acmNoprv, PV.acmNo)) " & vbCrLf & _
                          "  Left Join codPlanCode PN On PN.codCodever =IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) and PN.plnPlanCode = IsNull(PV1.acvPlanCode, PV.acvPlanCode) " & vbCrLf & _
                          "  Left Join codOutlayCode O On   O.codCodever =IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) and O.oulOutlayCode = IsNull(PV1.acvOutlayCode, PV.acvOutlayCode)  " & vbCrLf & _
                          "  Left Join RptGroupWordNum GW On GW.acmYear=M.acmYear And GW.acmWordNum=M.acmWordNum " & vbCrLf
        ' Report keys take most parts from the visa row and acpPayNo1 and acvSubNo1 from the split
        ' row, each null compared as 0.
        If DDLRptName.SelectedValue = "6" Then
            strSql = strSql & " Left Join Report6 R6 On PV.acmYear=R6.acmYear And IsNull(PV.acmNoPrv, PV.acmNo)=IsNull(R6.acmNoPrv, R6.acmNo) And R6.acvNo=IsNull(PV.acvNo,0) " & vbCrLf & _
                        "                           And IsNull(PV.acmNo1,0)=R6.acmNo1 And R6.acvNo1=IsNull(PV.acvNo1,0) " & vbCrLf & _
                        "                           And IsNull(PV.acmNo2,0)=R6.acmNo2 And R6.acvNo2=IsNull(PV.acvNo2,0) " & vbCrLf & _
                        "                           And IsNull(PV.acpPayYear,0)= R6.acpPayYear And IsNull(PV.acpPayNo,0)= R6.acpPayNo And R6.acvSubNo=IsNull(PV.acvSubNo, 0) " & vbCrLf & _
                        "                           And IsNull(PV1.acpPayNo1,0)= R6.acpPayNo1 And R6.acvSubNo1=IsNull(PV1.acvSubNo1, 0)  " & vbCrLf
        ElseIf DDLRptName.SelectedValue = "7" Then
            strSql = strSql & " Left Join Report7 R7 On PV.acmYear=R7.acmYear And IsNull(PV.acmNoPrv, PV.acmNo)=IsNull(R7.acmNoPrv, R7.acmNo) And R7.acvNo=IsNull(PV.acvNo,0) " & vbCrLf & _
                        "                           And IsNull(PV.acmNo1,0)= R7.acmNo1 And  R7.acvNo1=IsNull(PV.acvNo1,0) " & vbCrLf & _
                        "                           And IsNull(PV.acmNo2,0)= R7.acmNo2 And  R7.acvNo2=IsNull(PV.acvNo2,0)" & vbCrLf & _
                        "                           And IsNull(PV.acpPayYear,0)= R7.acpPayYear And IsNull(PV.acpPayNo,0)= R7.acpPayNo And R7.acvSubNo= IsNull(PV.acvSubNo,0) " & vbCrLf & _
                        "                           And IsNull(PV1.acpPayNo1,0)= R7.acpPayNo1 And  R7.acvSubNo1 =IsNull(PV1.acvSubNo1,0)  " & vbCrLf
        End If
        ' Keeps rows with nonzero money, or a split adjustment above zero; the visa row's own
        ' adjustment is not tested.
        strSql = strSql & " Where 1=1 And (IsNull(IsNull(PV1.acvMoney, PV.acvMoney),0) <>0 Or IsNull(PV1.acvAdjustMoney,0) >0)  " & vbCrLf
        ' Each report type keeps only its own outlay prefix.
        If DDLRptName.SelectedValue = "6" Then
            strSql = strSql & " And IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) Like '0251%'  "
        ElseIf DDLRptName.SelectedValue = "7" Then
            strSql = strSql & " And IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) Like '04%'  "
        End If
        If DDLPlanName.SelectedValue <> "" Then
            strSql = strSql & " And IsNull(PV1.acvPlanCode, PV.acvPlanCode) Like  @parPlanCode "
        End If
        ' The date range is the pay date (the split payment's when there is one); outlay and work
        ' unit narrow the list as they do in LoadDataSet.
        Dim strPayDate As String = " IsNull(LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2), LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2)) "
        ' The pay date text is the year plus 1911, then month and day padded to two digits: P1
        ' null with year 112, month 3 and day 5 gives 2023/03/05. The split row's acpPayYear1 is
        ' used first when present.
        If TBBDate.Text <> Nothing Then strSql = strSql & " And " & strPayDate & ">=@SDate "
        If TBEDate.Text <> Nothing Then strSql = strSql & " And " & strPayDate & "<=@EDate "
        If DDLOul.SelectedValue <> Nothing Then strSql = strSql & " And IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) Like @parOulCode "
        ' The work unit here is the main record's only, and the budget unit below is the pay
        ' record's; LoadDataSet resolves both through the sub-application.
        If DDLWorkDepName.SelectedValue <> Nothing Then strSql = strSql & " And IsNull(M.acmWorkUnitNo,'') = @parAcmWorkDepCode "
        If DDLRptName.SelectedValue = "6" AndAlso DDLStatus.SelectedValue <> "" Then
            strSql = strSql & " And  ( Case When  " & vbCrLf & _
                         "                  (IsNull(gov_y,'')='' And IsNull(gov_n,'')='')  " & vbCrLf & _
                         "               Or (IsNull(report_y,'')='' And IsNull(report_n,'')='')  " & vbCrLf & _
                         "               Or (IsNull(proc_s,'')='' And IsNull(proc_p,'')='' And IsNull(proc_o,'')='' )  " & vbCrLf & _
                         "               Or (IsNull(check_y,'')='' And IsNull(check_n,'')='')  " & vbCrLf & _
                         "       Then '1' Else '0' End) =@parStatus "
        End If
        If DDLRptName.SelectedValue = "7" AndAlso DDLStatus.SelectedValue <> "" Then
            strSql = strSql & " And (Case When " & vbCrLf & _
                         "              (IsNull(subsidy_y,'')='' And IsNull(subsidy_n,'')='') " & vbCrLf & _
                         "           Or (IsNull(finish_y,'')='' And IsNull(finish_n,'')='') " & vbCrLf & _
                         "           Or (IsNull(bgt_y,'')='' And IsNull(bgt_n,'')='')  " & vbCrLf & _
                         "           Or (IsNull(check_y,'')='' And IsNull(check_n,'')='') " & vbCrLf & _
                         "       Then '1' Else '0' End) =@parStatus "
        End If
        ' Prefix match on word-payNo-payNo1 text, using the group if any, else the resolved
        ' number. For example, group G01, acpPayNo 2 and no split give G01-2-0, so input G01-2
        ' compares the first 5 characters and matches.
        If TBAcmWordNum.Text <> "" Then
            strSql = strSql & " And ( Left(IsNull(GW.grpWordNum, IsNull(IsNull(M.acmTopWordNum, acmSourWordNum), M.acmWordNum))  +'-'+ Ltrim(IsNull(PV.acpPayNo,0)) +'-'+ Ltrim(IsNull(PV1.acpPayNo1,0) ), Len(@parAcmWordNum))=@parAcmWordNum  " & vbCrLf & _
                              "      Or Left(IsNull(IsNull(M.acmTopWordNum, acmSourWordNum), M.acmWordNum)  +'-'+ Ltrim(IsNull(PV.acpPayNo,0)) +'-'+ Ltrim(IsNull(PV1.acpPayNo1,0)) , Len(@parAcmWordNum)) =@parAcmWordNum ) "
        End If
        ' Unlike LoadDataSet, 0 and 1 test only the pay record's name, and every row here has a
        ' pay record.
        If DDLPayNameFlag.SelectedValue = "0" Then
            strSql = strSql & " And  IsNull(P.acpPayName,'') ='' " & vbCrLf
        ElseIf DDLPayNameFlag.SelectedValue = "1" Then
            strSql = strSql & " And  IsNull(P.acpPayName,'') <>'' " & vbCrLf
        End If
        ' The payee parameter is @parAcpPayName here but @parPayName in LoadDataSet; each must
        ' stay paired with the parameter added for its own query.
        If Trim(TBPayName.Text) <> "" Then
            strSql = strSql & " And  IsNull(P.acpPayName, '') Like @parAcpPayName " & vbCrLf
        End If
        ' Compares the split money first, with the same Val rule as LoadDataSet.
        If Val(Replace(TBMoney.Text, ",", "")) <> 0 Then
            strSql = strSql & " And  IsNull(IsNull(PV1.acvMoney, PV.acvMoney),0) = " & Val(Replace(TBMoney.Text, ",", "")) & vbCrLf
        End If
        If DDLBgtDepName.SelectedValue <> Nothing Then
            strSql = strSql & "  And  IsNull(P.acpBgtUnitNo,'') =@parAcmBgtDepCode  "
        End If
        If TBAcmMemo.Text <> Nothing Then
            If DDLRptName.SelectedValue = "6" Then
                strSql = strSql & " And IsNull(R6.acmMemo, P.acpMemo) Like  @parAcmMemo "
            ElseIf DDLRptName.SelectedValue = "7" Then
                strSql = strSql & " And IsNull(R7.acmMemo, P.acpMemo) Like  @parAcmMemo "
            End If
        End If


        ' Sorted by group or resolved word number, then payee and the full key, so rows sharing a
        ' group sit together.
        strSql = strSql & " Order By IsNull(GW.grpWordNum,  IsNull(IsNull(M.acmTopWordNum, acmSourWordNum), M.acmWordNum)), P.acpPayName, PV.acmNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo, PV1.acpPayNo1, PV1.acvSubNo "

        With cmd
            .CommandText = strSql
            ' The connection is created only after the SQL is built, and it is closed in Finally
            ' on both outcomes.
            conn = ToolsFun.MsDbFun.NewConn()
            .Connection = conn
            .CommandType = Data.CommandType.Text
            With .Parameters
                ' Same parameter rules as LoadDataSet, except the year is named @parAcmYear, which
                ' the join text uses.
                .Add(New SqlParameter("@parAcmYear", intDefYear))
                If TBBDate.Text <> Nothing Then
                    .Add(New SqlParameter("@SDate", SqlDbType.DateTime))
                    .Item("@SDate").Value = ToolsFun.WebDateFun.StrToDate(TBBDate.Text, 1)
                End If
                If TBEDate.Text <> Nothing Then
                    .Add(New SqlParameter("@EDate", SqlDbType.DateTime))
                    .Item("@EDate").Value = ToolsFun.WebDateFun.StrToDate(TBEDate.Text, 1)
                End If
                If DDLOul.SelectedValue <> Nothing Then
                    If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                        .Add(New SqlParameter("@parOulCode", DDLOul.SelectedValue.Split(CType(":", Char))(1) & "%"))
                    Else
                        .Add(New SqlParameter("@parOulCode", DDLOul.SelectedValue & "%"))
                    End If
                End If
                If DDLPlanName.SelectedValue <> Nothing Then
                    If DDLPlanName.SelectedValue.IndexOf(":") > 0 Then
                        .Add(New SqlParameter("@parPlanCode", DDLPlanName.SelectedValue.Split(CType(":", Char))(1) & "%"))

                    Else
                        .Add(New SqlParameter("@parPlanCode", DDLPlanName.SelectedValue & "%"))
                    End If
                End If
                If DDLBgtDepName.SelectedValue <> Nothing Then
                    .Add(New SqlParameter("@parAcmBgtDepCode", DDLBgtDepName.SelectedValue))
                End If
                If DDLWorkDepName.SelectedValue <> Nothing Then
                    .Add(New SqlParameter("@parAcmWorkDepCode", DDLWorkDepName.SelectedValue))
                End If
                If TBAcmWordNum.Text <> Nothing Then
                    .Add(New SqlParameter("@parAcmWordNum", TBAcmWordNum.Text))
                End If
                If TBAcmMemo.Text <> Nothing Then
                    .Add(New SqlParameter("@parAcmMemo", "%" & TBAcmMemo.Text & "%"))
                End If
                If Trim(TBPayName.Text) <> "" Then
                    .Add(New SqlParameter("@parAcpPayName", "%" & TBPayName.Text & "%"))
                End If
                If DDLStatus.SelectedValue <> "" Then
                    .Add(New SqlParameter("@parStatus", DDLStatus.SelectedValue))
                End If
            End With
        End With

        ' On failure the message is shown and execution falls out of the function, so the caller
        ' gets Nothing.
        Try
            dtTmp = ToolsFun.MsDbFun.GetDbTable(cmd)
            Return dtTmp

        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
        Finally
            Call ToolsFun.MsDbFun.CloseConn(conn)
        End Try

    End Function

End Class
