' Serves a search-and-edit page over payment voucher rows for the session's year. Page_Load checks
' the session and the MenuID menu entry, then fills the date range, department, plan and outlay
' lists; plans load first because the outlay list is narrowed by the chosen plan. The print button
' and paging fetch rows from either LoadDataSet, which queries a temporary detail table, or
' GetNewDataDT, which reads the pay tables directly, as CBShowType chooses, and bind them to
' DataGrid1. Both queries left-join RptGroupWordNum, a per-year mapping from a word number to a
' group word number, which CheckGroupWordNumTable creates when it is absent and BtnSave rewrites
' from the grid's text boxes. The field intDefYear, read from the session on every request, scopes
' all queries and writes.
Imports DB.Base.BIZ.BaseBiz
Imports System.Data
Imports System.Data.SqlClient
Imports ToolsFun.WebDDListFun
Imports DB.LSBAct.DAT
Imports ToolsFun
Imports DB.DALRIVIKFun.DAT
Imports DB.SystemData.DAT
Imports DB.BasicData.DAT

Public Class WebForm1
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Session year used by every query and write. It is compared with the Gregorian year minus
    ''' 1911 and has 1911 added to build Gregorian dates, so it runs 1911 below the calendar year
    ''' (2024 pairs with 113). It is reloaded from the session on each request because page fields
    ''' don't survive postbacks.
    ''' </summary>
    Private intDefYear As Integer

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs ahead of every other step, including the session-year read below, on first load and
        ' on every postback alike.
        BasicData.CheckSession(Me, Session("Default_UserName"), "1")
        '--------------------------------------------------------------------------'
        ' 1. 檢查 session() 是否存在                  
        ' 2. 檢查是否有進入 該頁面的權限                
        '--------------------------------------------------------------------------'
        intDefYear = Session("Default_Year")

        ' MenuID is required. Without it, or when GetMenuModeDT returns no PK_MnuNo for it, the
        ' page shows the no-permission message and Response.End stops the request, so nothing
        ' below runs.
        Dim sID As String = Request.QueryString("MenuID")
        If sID <> Nothing Then
            Dim oDRt As SortedList
            oDRt = SysDataDT.GetMenuModeDT(sID)
            ' Appending an empty string turns a missing or null PK_MnuNo into an empty string, so
            ' both cases count as no permission.
            If oDRt("PK_MnuNo") & "" = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                If Not IsPostBack Then
                    ' mnuMode holds name=value pairs joined by '&'. Each pair is split on '=' and
                    ' its name is lowercased before matching, on first load only.
                    Dim aryMode() As String = Split("" & oDRt("mnuMode"), "&")
                    For i As Integer = 0 To UBound(aryMode)
                        Dim aryNameValue() As String = Split(aryMode(i), "=")
                        Select Case LCase(aryNameValue(0))
                            Case ""
                        End Select
                    Next
                End If
            End If
        Else
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        ' First-load setup only, so a postback keeps the user's dates and list choices instead of
        ' resetting them.
        If Not IsPostBack Then
            ' Makes sure RptGroupWordNum exists before either query joins it or BtnSave writes to
            ' it.
            CheckGroupWordNumTable()

            ' The start date is 1 January of the session year in the session's own numbering, e.g.
            ' 112/01/01.
            TBBDate.Text = intDefYear & "/01/01"
            ' A past session year ends on its 31 December; the current year, or a later one, ends
            ' on the last day of this month. With today 2024-05-10 (year 113), session year 112
            ' gives 112/12/31, while session year 113 gives 2024/5/31 passed through WDateToCDate.
            If (intDefYear < Date.Today.Year - 1911) Then
                TBEDate.Text = intDefYear & "/12/31"
            Else
                TBEDate.Text = WDateToCDate(CStr(Date.Today.Year) & "/" & CStr(Date.Today.Month) & "/" & _
                                            CStr(Date.DaysInMonth(Date.Today.Year, Date.Today.Month)))
            End If
            ' Both department lists take the same department table, with the placeholder text
            ' passed here as their leading item.
            SetItems(DDLBgtDepName, BasicDataDT.GetDepDT, "......")
            SetItems(DDLWorkDepName, BasicDataDT.GetDepDT, "......")

            ' Plans must load before outlays because LoadOulData reads DDLPlanName.SelectedValue
            ' to narrow the outlay list.
            LoadPlanData()
            LoadOulData()
        End If
    End Sub

    Private Sub CheckGroupWordNumTable()
        ' Where 1=2 returns no rows, so the select only probes whether the table exists.
        Const ccSql As String = " Select * From RptGroupWordNum Where 1=2"

        Try
            MsDbFun.GetDbTable(ccSql)
        Catch sqlErr As SqlException
            ' Only error 208 leads to creating the table. Other SqlException numbers and every
            ' other exception are swallowed, and the page carries on.
            If sqlErr.Number = 208 Then
                MsDbFun.GetDbExec(GetCreateGroupWordNumTableSql())
            End If
        Catch e As Exception
            '208  Invalid object name 'RptGroupWordNum'
        End Try
    End Sub

    ''' <summary>
    ''' Returns a two-statement batch that creates the table and then adds a clustered primary key
    ''' over year, group word number and word number, so a word number can be listed under a given
    ''' group only once per year. The Chinese_Taiwan_Stroke_CI_AS collation makes comparisons on the
    ''' two text columns case-insensitive.
    ''' </summary>
    Private Function GetCreateGroupWordNumTableSql() As String
        Dim ccSql As String

        ccSql = " CREATE TABLE [RptGroupWordNum] ( " & vbCrLf & _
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

        Return ccSql

    End Function



    ''' <summary>
    ''' Fills the plan list for the session year. ccToday keeps today's month and day but moves them
    ''' into the session year in Gregorian form: session year 112 on 5 March gives '2023/3/5'.
    ''' LoadOulData and both query builders split the chosen plan value on ':', expecting
    ''' 'version:code', which is the separator passed here.
    ''' </summary>
    Private Sub LoadPlanData()
        Dim ccToday As String = CStr(intDefYear + 1911) & "/" & CStr(Date.Today.Month) & "/" & _
                                CStr(Date.Today.Day)
        SetItems(DDLPlanName, BaseCodeDT.GetDepPlanDT(, intDefYear, , , ccToday, 1, ":", , 2), "......")
    End Sub

    ''' <summary>
    ''' Starts a new search on page 1 with no selected row, so a page index left over from an
    ''' earlier, longer result can't point past the new data. A checked CBShowType selects the
    ''' direct pay-table query; otherwise the temporary-table query is used.
    ''' </summary>
    Protected Sub BtnPrint_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnPrint.Click
        Dim ccDS As DataTable

        DataGrid1.CurrentPageIndex = 0          '重回第1頁
        DataGrid1.SelectedIndex = -1

        If CBShowType.Checked Then
            ccDS = GetNewDataDT()
        Else
            ccDS = LoadDataSet()
        End If
        DataGrid1.DataSource = ccDS
        DataGrid1.DataBind()
    End Sub

    ''' <summary>
    ''' Fills the outlay list, narrowed to the chosen plan and to outlay codes starting with 0251 or
    ''' 04. Each item value is 'codeVersion:outlayCode', as built in the Code column expression, so
    ''' the query builders take the part after ':' as the code.
    ''' </summary>
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)

        Dim intCodeVer As Integer = 0
        Dim ChrPlanCode As String = ""
        Dim ccDS As DataTable
        Dim ccWhere As String = " And (A.oulOutlayCode Like '0251%' Or A.oulOutlayCode Like '04%' ) "
        Dim aryData() As String
        ' A plan value must split into exactly two parts. Anything else, or no plan at all, leaves
        ' version 0 and an empty plan code; '112:A01' gives version 112 and plan A01.
        If DDLPlanName.SelectedValue <> "" Then
            aryData = DDLPlanName.SelectedValue.Split(":")
            If UBound(aryData) = 1 Then
                intCodeVer = Val(aryData(0))
                ChrPlanCode = aryData(1)
            Else
                intCodeVer = 0
                ChrPlanCode = ""
            End If
        End If
        ccDS = BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", _
                                             intCodeVer, , ChrPlanCode, , CStr(Date.Today.Date), , CStr(":"), True, , ccWhere, , True)
        SetItems(DDLOul, ccDS, "......", , , False)

        ' When an outlay code is passed, it is reselected by rebuilding its 'version:code' key,
        ' with the session year as the version when no plan was chosen. With no plan and session
        ' year 112, code 0251 is looked up as '112:0251'.
        If parOulCode <> Nothing Then
            DDLOul.SelectedIndex = FindIdx(DDLOul.Items, IIf(intCodeVer = 0, CStr(intDefYear) & ":" & parOulCode, CStr(intCodeVer) & ":" & parOulCode))
        End If

    End Sub

    ''' <summary>
    ''' Builds the temporary-table search. CreatePayDetailTmpDT receives the end date, year, outlay,
    ''' plan, both departments and report choice, and returns the table name placed in FROM. It is
    ''' handed myConn, and the same connection runs the select and is closed only afterwards,
    ''' because a SQL Server temporary table must be read while the connection that built it is
    ''' still open.
    ''' </summary>
    Private Function LoadDataSet() As DataTable
        Dim ccSql As String
        Dim ccTmpDataTable As String

        Dim myConn As SqlConnection = MsDbFun.NewConn
        ccTmpDataTable = BaseFun.CreatePayDetailTmpDT(TBEDate.Text, , intDefYear, DDLOul.SelectedValue, _
                                                      DDLPlanName.SelectedValue, , , DDLBgtDepName.SelectedValue, _
                                                      DDLWorkDepName.SelectedValue, _
                                                      DDLRptName.SelectedValue, "##_TD", myConn)
        ' These columns are shared by every report choice. Reports 6 and 7 add DefFlag and a memo;
        ' other choices return neither.
        ccSql = " Select M.acmWordNum, DS.acmYear, DS.acmNo, DS.acmNoPrv, DS.acvNo " & vbCrLf
        ccSql = ccSql & "           , IsNull(DS.acmNo1,0) As acmNo1, DS.acvNo1, DS.acmNo2, DS.acvNo2 " & vbCrLf
        ccSql = ccSql & "           , DS.acpPayYear, DS.acpPayNo, DS.acvSubNo " & vbCrLf
        ccSql = ccSql & "           , DS.acpPayNo1, DS.acvSubNo1 " & vbCrLf
        ccSql = ccSql & "           , DS.acvMoney " & vbCrLf
        ccSql = ccSql & "           , P.plnPlanCode + ' ' + P.plnPlanName As PlanName " & vbCrLf
        ccSql = ccSql & "           , O.oulOutlayCode + ' ' + O.oulOutlayName As OulName    " & vbCrLf
        ccSql = ccSql & "           , O.oulOutlayCode, M.acmKidNum, PP.acpPayName As acmPayName  " & vbCrLf
        ccSql = ccSql & "           , DS.acvExchNo, GW.grpWordNum " & vbCrLf
        ' DefFlag is '1' when at least one answer group of the report row has all its boxes blank
        ' or null, and '0' otherwise. For example, gov_y='V' with report_y and report_n both blank
        ' gives '1', and a row with no Report6 match is all nulls and so also gets '1'. The
        ' report's own memo wins over the detail memo.
        If DDLRptName.SelectedValue = "6" Then
            ccSql = ccSql & " , ( Case When  " & vbCrLf
            ccSql = ccSql & "                  (IsNull(gov_y,'')='' And IsNull(gov_n,'')='')  " & vbCrLf
            ccSql = ccSql & "               Or (IsNull(report_y,'')='' And IsNull(report_n,'')='')  " & vbCrLf
            ccSql = ccSql & "               Or (IsNull(proc_s,'')='' And IsNull(proc_p,'')='' And IsNull(proc_o,'')='' )  " & vbCrLf
            ccSql = ccSql & "               Or (IsNull(check_y,'')='' And IsNull(check_n,'')='')  " & vbCrLf
            ccSql = ccSql & "       Then '1' Else '0' End) As  DefFlag " & vbCrLf
            ccSql = ccSql & "   , IsNull(R6.acmMemo, DS.acmMemo) As acmMemo " & vbCrLf
        ElseIf DDLRptName.SelectedValue = "7" Then
            ccSql = ccSql & "  , (Case When " & vbCrLf
            ccSql = ccSql & "              (IsNull(subsidy_y,'')='' And IsNull(subsidy_n,'')='') " & vbCrLf
            ccSql = ccSql & "           Or (IsNull(finish_y,'')='' And IsNull(finish_n,'')='') " & vbCrLf
            ccSql = ccSql & "           Or (IsNull(bgt_y,'')='' And IsNull(bgt_n,'')='')  " & vbCrLf
            ccSql = ccSql & "           Or (IsNull(check_y,'')='' And IsNull(check_n,'')='') " & vbCrLf
            ccSql = ccSql & "       Then '1' Else '0' End) As  DefFlag " & vbCrLf
            ccSql = ccSql & "   , IsNull(R7.acmMemo, DS.acmMemo) As acmMemo " & vbCrLf
        End If
        ccSql = ccSql & "   From   " & vbCrLf
        ccSql = ccSql & "              " & ccTmpDataTable & "   DS " & vbCrLf
        ccSql = ccSql & "  Left Join codPlanCode P On P.codCodever =DS.acvOutlayYear and p.plnPlanCode = DS.acvPlanCode " & vbCrLf
        ccSql = ccSql & "  Left Join codOutlayCode O On   O.codCodever =DS.acvOutlayYear and O.oulOutlayCode = DS.acvOutlaycode " & vbCrLf
        ' The main-case join uses acmNoPrv only, while the pay join below falls back to acmNo when
        ' acmNoPrv is null.
        ccSql = ccSql & "  Left Join actMain M on M.acmYear=DS.acmYear and M.acmNo=ds.acmNoPrv " & vbCrLf
        ccSql = ccSql & "  Left Join actMain1 M1 on M1.acmYear=DS.acmYear and M1.acmNo=DS.acmNoPrv And M1.acmNo1=DS.acmNo1 " & vbCrLf
        ' Null pay year and pay number count as 0 on both sides, so a detail row without pay keys
        ' can still match a pay record whose pay keys are empty.
        ccSql = ccSql & "  Left Join actPay PP On PP.acmYear=DS.acmYear And PP.acmNo=IsNull(DS.acmNoPrv, DS.acmNo)  And IsNull(PP.acmNo1,0)=DS.acmNo1 And IsNull(PP.acpPayYear,0)=IsNull(DS.acpPayYear,0) And IsNull(PP.acpPayNo,0)=IsNull(DS.acpPayNo,0) " & vbCrLf
        ' GW supplies the group word number set on this page for the case's word number in that
        ' year; rows without a mapping get null.
        ccSql = ccSql & "  Left Join RptGroupWordNum GW On GW.acmYear=M.acmYear And GW.acmWordNum=M.acmWordNum "
        If DDLRptName.SelectedValue = "6" Then
            ' A Report6 row applies at each level only when its own voucher numbers are 0. A 0 or
            ' null acmNo1, acmNo2, acpPayYear, acpPayNo or acpPayNo1 on the report row turns into
            ' null through NullIF, and IsNull then substitutes the detail row's value, so that
            ' test always holds. R6.acmNo1=0 therefore matches sub-cases 1, 2 and 3 alike, while
            ' R6.acmNo1=2 matches only sub-case 2.
            ccSql = ccSql & " Left Join Report6 R6 On DS.acmYear=R6.acmYear And IsNull(DS.acmNoPrv, DS.acmNo)=IsNull(R6.acmNoPrv, R6.acmNo) And R6.acvNo=0 " & vbCrLf
            ccSql = ccSql & "                           And IsNull(DS.acmNo1,0)=IsNull(NullIF(R6.acmNo1, 0), IsNull(DS.acmNo1,0)) And R6.acvNo1=0 " & vbCrLf
            ccSql = ccSql & "                           And IsNull(DS.acmNo2,0)=IsNull(NullIF(R6.acmNo2, 0), IsNull(DS.acmNo2,0)) And R6.acvNo2=0 " & vbCrLf
            ccSql = ccSql & "                           And IsNull(DS.acpPayYear,0)=IsNull(NullIF(R6.acpPayYear,0),IsNull(DS.acpPayYear,0))  And IsNull(DS.acpPayNo,0)=IsNull(NullIF(R6.acpPayNo,0),IsNull(DS.acpPayNo,0))  And R6.acvSubNo=0 " & vbCrLf
            ccSql = ccSql & "                           And IsNull(DS.acpPayNo1,0)=IsNull(NullIF(R6.acpPayNo1,0),IsNull(DS.acpPayNo1,0)) And R6.acvSubNo1=0 " & vbCrLf
        ElseIf DDLRptName.SelectedValue = "7" Then
            ccSql = ccSql & " Left Join Report7 R7 On DS.acmYear=R7.acmYear And IsNull(DS.acmNoPrv, DS.acmNo)=IsNull(R7.acmNoPrv, R7.acmNo) And R7.acvNo=0 " & vbCrLf
            ccSql = ccSql & "                           And IsNull(DS.acmNo1,0)=IsNull(NullIF(R7.acmNo1,0), IsNull(DS.acmNo1,0))  And  R7.acvNo1=0 " & vbCrLf
            ccSql = ccSql & "                           And IsNull(DS.acmNo2,0)=IsNull(NullIF(R7.acmNo2,0), IsNull(DS.acmNo2,0))  And  R7.acvNo2=0 " & vbCrLf
            ccSql = ccSql & "                           And IsNull(DS.acpPayYear,0)=IsNull(NullIF(R7.acpPayYear,0),IsNull(DS.acpPayYear,0))  And IsNull(DS.acpPayNo,0)=IsNull(NullIF(R7.acpPayNo,0), IsNull(DS.acpPayNo,0))  And R7.acvSubNo=0 " & vbCrLf
            ccSql = ccSql & "                           And IsNull(DS.acpPayNo1,0)=IsNull(NullIF(R7.acpPayNo1,0), IsNull(DS.acpPayNo1,0)) And  R7.acvSubNo1 =0 " & vbCrLf
        End If
        ' Rows with a zero or null amount are always dropped.
        ccSql = ccSql & " Where 1=1 And IsNull(acvMoney,0) <>0 " & vbCrLf
        ' The status filter repeats DefFlag's CASE expression because a SELECT alias can't be
        ' referenced in WHERE. The chosen status value is compared with the same '1'/'0' result.
        If DDLRptName.SelectedValue = "6" AndAlso DDLStatus.SelectedValue <> "" Then
            ccSql = ccSql & " And  ( Case When  " & vbCrLf
            ccSql = ccSql & "                  (IsNull(gov_y,'')='' And IsNull(gov_n,'')='')  " & vbCrLf
            ccSql = ccSql & "               Or (IsNull(report_y,'')='' And IsNull(report_n,'')='')  " & vbCrLf
            ccSql = ccSql & "               Or (IsNull(proc_s,'')='' And IsNull(proc_p,'')='' And IsNull(proc_o,'')='' )  " & vbCrLf
            ccSql = ccSql & "               Or (IsNull(check_y,'')='' And IsNull(check_n,'')='')  " & vbCrLf
            ccSql = ccSql & "       Then '1' Else '0' End) =@parStatus"
        End If
        If DDLRptName.SelectedValue = "7" AndAlso DDLStatus.SelectedValue <> "" Then
            ccSql = ccSql & " And (Case When " & vbCrLf
            ccSql = ccSql & "              (IsNull(subsidy_y,'')='' And IsNull(subsidy_n,'')='') " & vbCrLf
            ccSql = ccSql & "           Or (IsNull(finish_y,'')='' And IsNull(finish_n,'')='') " & vbCrLf
            ccSql = ccSql & "           Or (IsNull(bgt_y,'')='' And IsNull(bgt_n,'')='')  " & vbCrLf
            ccSql = ccSql & "           Or (IsNull(check_y,'')='' And IsNull(check_n,'')='') " & vbCrLf
            ccSql = ccSql & "       Then '1' Else '0' End) =@parStatus"
        End If
        ' A word number matches either the group word number or the case's own word number,
        ' exactly.
        If TBAcmWordNum.Text <> "" Then
            ccSql = ccSql & " And (GW.grpWordNum =@parAcmWordNum Or M.acmWordNum =@parAcmWordNum ) "
        End If
        ' Pay-name flag '0' keeps only rows with a pay number but a blank name, and '1' only rows
        ' with a pay number and a name. Any other value adds no filter.
        If DDLPayNameFlag.SelectedValue = "0" Then
            ccSql = ccSql & " And ( IsNull(PP.acpPayNo,0) >0 And IsNull(PP.acpPayName,'')='' ) "
        ElseIf DDLPayNameFlag.SelectedValue = "1" Then
            ccSql = ccSql & " And ( IsNull(PP.acpPayNo,0) >0 And IsNull(PP.acpPayName,'')<>'' )  "
        End If
        ' The pay name is matched anywhere within the pay record's name, or within the detail
        ' row's name when there is no pay record name.
        If Trim(TBPayName.Text) <> "" Then
            ccSql = ccSql & " And  IsNull(PP.acpPayName, IsNull(DS.acmPayName, '')) Like @parAcpPayName " & vbCrLf
        End If

        ' Commas are stripped and Val reads the number, so '12,500' filters on 12500. Zero or
        ' non-numeric text gives 0 and adds no filter.
        If Val(Replace(TBMoney.Text, ",", "")) <> 0 Then
            ccSql = ccSql & " And  IsNull(DS.acvMoney,0) = " & Val(Replace(TBMoney.Text, ",", "")) & vbCrLf
        End If

        ' The budget unit comes from the sub-case first and the main case second, each falling
        ' back from budget unit to work unit. A sub-case with only work unit W therefore uses W
        ' even when the main case has a budget unit.
        If DDLBgtDepName.SelectedValue <> Nothing Then
            ccSql = ccSql & "  And  IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) =@parAcmBgtDepCode  "
        End If
        ' The work unit prefers the sub-case's, then the main case's; having no unit at all
        ' compares as an empty string.
        If DDLWorkDepName.SelectedValue <> Nothing Then
            ccSql = ccSql & "  And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo),'') = @parAcmWorkDepCode "
        End If

        ' The memo filter uses the same report-first memo as the select, and applies only to
        ' reports 6 and 7.
        If TBAcmMemo.Text <> Nothing Then
            If DDLRptName.SelectedValue = "6" Then
                ccSql = ccSql & " And IsNull(R6.acmMemo, DS.acmMemo) Like  @parAcmMemo "
            ElseIf DDLRptName.SelectedValue = "7" Then
                ccSql = ccSql & " And IsNull(R7.acmMemo, DS.acmMemo) Like  @parAcmMemo "
            End If
        End If


        ' Each parameter is added under the same condition that added its placeholder above. The
        ' two sets of conditions must stay in step, because a placeholder left without a value
        ' makes the command fail.
        Dim ccCmd As New SqlCommand
        With ccCmd
            .CommandText = ccSql
            .Connection = myConn
            .CommandType = CommandType.Text
            With .Parameters
                .Add(New SqlParameter("@acmYear", intDefYear))
                If TBBDate.Text <> Nothing Then
                    .Add(New SqlParameter("@SDate", SqlDbType.DateTime))
                    ccCmd.Parameters("@SDate").Value = WebDateFun.StrToDate(TBBDate.Text, 1)
                End If
                If TBEDate.Text <> Nothing Then
                    .Add(New SqlParameter("@EDate", SqlDbType.DateTime))
                    ccCmd.Parameters("@EDate").Value = WebDateFun.StrToDate(TBEDate.Text, 1)
                End If
                If DDLOul.SelectedValue <> Nothing Then
                    ' Plan and outlay values are 'version:code'. The code after the colon gets a
                    ' trailing % for a prefix match, so '112:0251001' becomes '0251001%'; a value
                    ' without a colon after its first character is used whole.
                    If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                        .Add(New SqlParameter("@parOulCode", DDLOul.SelectedValue.Split(":")(1) & "%"))
                    Else
                        .Add(New SqlParameter("@parOulCode", DDLOul.SelectedValue & "%"))
                    End If
                End If
                If DDLPlanName.SelectedValue <> Nothing Then
                    If DDLPlanName.SelectedValue.IndexOf(":") > 0 Then
                        .Add(New SqlParameter("@parPlanCode", DDLPlanName.SelectedValue.Split(":")(1) & "%"))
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
        ' The connection, and with it the temporary table, is closed even when the select throws;
        ' the exception still reaches the caller.
        Try
            LoadDataSet = MsDbFun.GetDbTable(ccCmd)
        Finally
            MsDbFun.CloseConn(myConn)
        End Try
    End Function

    ''' <summary>
    ''' For each data row after the first (header and footer rows have index -1), the group word
    ''' number box is hidden when column 6, the cell BtnSave reads as the word number, equals the
    ''' previous row's. Only the first row of a run keeps an editable box, and BtnSave skips hidden
    ''' boxes, so a run of rows with the same word number is saved through its first row only.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemIndex > 0 Then
            If e.Item.Cells(6).Text = DataGrid1.Items(e.Item.ItemIndex - 1).Cells(6).Text Then
                CType(e.Item.FindControl("TBdgGroupWordNum"), TextBox).Visible = False

            End If
        End If
    End Sub

    ''' <summary>
    ''' The grid keeps no data between requests, so the chosen source is queried again before
    ''' rebinding.
    ''' </summary>
    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        Dim ccDS As DataTable
        Dim intPage As Integer

        DataGrid1.CurrentPageIndex = e.NewPageIndex
        If CBShowType.Checked Then
            ccDS = GetNewDataDT()
        Else
            ccDS = LoadDataSet()
        End If
        ' GetNewDataDT returns Nothing after a failed query, and in that case the grid is not
        ' rebound.
        If ccDS Is Nothing Then Exit Sub
        ' The page count is the row count divided by the page size, rounded up: 45 rows at 20 per
        ' page give 2 with remainder 5, so 3 pages. If the requested page no longer exists, the
        ' last page is shown instead; with no rows, Max keeps the index at 0.
        intPage = ccDS.Rows.Count \ DataGrid1.PageSize
        If ((ccDS.Rows.Count Mod DataGrid1.PageSize)) > 0 Then
            intPage = intPage + 1
        End If
        If e.NewPageIndex > intPage - 1 Then    ''當資料異動過後,現在的頁次比原來可用之頁次多時
            DataGrid1.CurrentPageIndex = Math.Max(intPage - 1, 0)      ''將頁次設成最後一頁
        End If
        DataGrid1.DataSource = ccDS
        DataGrid1.DataBind()
    End Sub

    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DataGrid1.SelectedIndexChanged
    End Sub


    ''' <summary>
    ''' Builds the link to the editing page for one grid row. Kid number 'other', in any letter
    ''' case, always leads to the other-application page. Otherwise the deepest non-zero level
    ''' decides, checked from pay sub-number down to sub-case: acmNo1=2 with acpPayNo=5 leads to the
    ''' case-pay page with MenuID 1331. All nine values are then appended as a query string in a
    ''' fixed order, zeros included.
    ''' </summary>
    Public Function GetUrlTxt(ByVal parAcmWordNum As String, ByVal parAcmKidNum As String, ByVal parAcmYear As Integer, _
                             ByVal parAcmNo As Integer, Optional ByVal parAcmNo1 As Integer = 0, _
                             Optional ByVal parAcmNo2 As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, _
                             Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0) As String
        Dim ccUrl, ccSql As String

        Select Case LCase(parAcmKidNum)
            Case "other"
                ccUrl = "~/Pay/FrmOtherApply.aspx?MenuID=1332&"
            Case Else
                If parAcpPayNo1 > 0 Then
                    ccUrl = "~/Pay/FrmOffSet.aspx?MenuID=1333&"
                ElseIf parAcpPayNo > 0 Then
                    ccUrl = "~/Pay/FrmCaseApply.aspx?MenuID=1331&"
                ElseIf parAcmNo2 > 0 Then
                    ccUrl = "~/Bid/FrmCaseBid.aspx?MenuID=1323&"
                ElseIf parAcmNo1 > 0 Then
                    ccUrl = "~/Act/FrmCaseSubApply.aspx?MenuID=1322&"
                Else
                    ccUrl = "~/Act/FrmCaseApply.aspx?MenuID=1321&"
                End If
        End Select
        ccSql = "acmkidnum=" & parAcmKidNum & _
                                "&acmwordnum=" & parAcmWordNum & "&acmyear=" & parAcmYear & _
                                "&acmno=" & parAcmNo & "&acmno1=" & parAcmNo1 & _
                                "&acmno2=" & parAcmNo2 & _
                                "&acppayyear=" & parAcpPayYear & "&acppayno=" & parAcpPayNo & _
                                "&acppayno1=" & parAcpPayNo1
        Return ccUrl & ccSql
    End Function

    ''' <summary>
    ''' Saves the group word numbers typed in the grid, as one batch per changed row, all on one
    ''' connection that is closed in Finally. Hidden boxes and boxes whose trimmed text equals their
    ''' trimmed ToolTip are skipped. A failure stops the loop, with earlier rows already written.
    ''' </summary>
    Protected Sub BtnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnSave.Click
        Dim ccSql As String
        Dim i As Integer
        Dim txtNewText As TextBox

        Dim myConn As SqlConnection = MsDbFun.NewConn

        Try
        For i = 0 To DataGrid1.Items.Count - 1
            txtNewText = CType(DataGrid1.Items(i).FindControl("TBdgGroupWordNum"), TextBox)
            If txtNewText.Visible Then
                If Trim(txtNewText.Text) <> Trim(txtNewText.ToolTip) Then
                    ' Every mapping for the row's word number in the session year is deleted
                    ' first, whatever its group, so after a save the word number has at most one
                    ' group. Quotes are doubled so the cell text stays inside its SQL string
                    ' literal.
                    ccSql = " Delete From RptGroupWordNum Where acmYear= " & intDefYear & " And acmWordNum='" & Replace(DataGrid1.Items(i).Cells(6).Text, "'", "''") & "'" & vbCrLf
                    ccSql = ccSql & "; " & vbCrLf
                    ' A new mapping is inserted only when the box isn't blank and differs from the
                    ' row's own word number. Clearing the box, or typing the row's own number,
                    ' leaves only the delete, which removes the grouping.
                    If Trim(txtNewText.Text) <> "" AndAlso Trim(txtNewText.Text) <> DataGrid1.Items(i).Cells(6).Text Then
                        ccSql = ccSql & " Insert RptGroupWordNum (acmYear, grpWordNum, acmWordNum) " & _
                                "Values(" & intDefYear & ", '" & Replace(txtNewText.Text, "'", "''") & "', '" & Replace(DataGrid1.Items(i).Cells(6).Text, "'", "''") & "')  "
                    End If
                    MsDbFun.GetDbExec(ccSql, , myConn)
                End If
            End If
        Next i
        Finally
            MsDbFun.CloseConn(myConn)
        End Try
    End Sub

    ''' <summary>
    ''' Reads payment visa rows straight from actPay and actPayVisa, and left-joins split-payment
    ''' rows (actPay1 joined to actPayVisa1) that match every key of the parent row. Where a split
    ''' row exists, its plan, outlay and amount replace the parent's. Unlike LoadDataSet, this query
    ''' applies the date, plan and outlay filters itself and sorts the result.
    ''' </summary>
    Private Function GetNewDataDT() As DataTable
        Dim ccSql As String
        Dim ccCmd As New SqlCommand
        Dim myConn As SqlConnection

        ccSql = " Select PV.acmYear, PV.acmNo, PV.acmNoPrv, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo, PV1.acpPayNo1, PV1.acvSubNo1 " & vbCrLf
        ccSql = ccSql & "           , IsNull(PV1.acvPlanCode, PV.acvPlanCode) As acvPlanCode " & vbCrLf
        ccSql = ccSql & "           , PN.plnPlanCode +' ' + PN.plnPlanName As PlanName " & vbCrLf
        ccSql = ccSql & "           , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) As acvOutlayYear " & vbCrLf
        ccSql = ccSql & "           , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) As oulOutlayCode " & vbCrLf
        ccSql = ccSql & "           , O.oulOutlayCode +' '+  O.oulOutlayName As OulName " & vbCrLf
        ccSql = ccSql & "           , P.acpPayName As acmPayName  " & vbCrLf
        ' The displayed word number is the top word number, else acmSourWordNum, else the case's
        ' own. The same chain feeds the word-number filter and the sort.
        ccSql = ccSql & "           , GW.grpWordNum, IsNull(IsNull(M.acmTopWordNum, acmSourWordNum), M.acmWordNum) As acmWordNum  " & vbCrLf
        ccSql = ccSql & "           , IsNull(PV1.acvMoney, PV.acvMoney) As acvMoney" & vbCrLf
        ' The exchange number switches to the split row's only when a split row matched (its
        ' acvSubNo1 is not null), even when that row's acvExchNo is null.
        ccSql = ccSql & "           , (Case When PV1.acvSubNo1 Is Null Then PV.acvExchNo Else PV1.acvExchNo End) As acvExchNo " & vbCrLf
        ccSql = ccSql & "           , M.acmKidNum "
        If DDLRptName.SelectedValue = "6" Then
            ccSql = ccSql & " , ( Case When  " & vbCrLf
            ccSql = ccSql & "                  (IsNull(gov_y,'')='' And IsNull(gov_n,'')='')  " & vbCrLf
            ccSql = ccSql & "               Or (IsNull(report_y,'')='' And IsNull(report_n,'')='')  " & vbCrLf
            ccSql = ccSql & "               Or (IsNull(proc_s,'')='' And IsNull(proc_p,'')='' And IsNull(proc_o,'')='' )  " & vbCrLf
            ccSql = ccSql & "               Or (IsNull(check_y,'')='' And IsNull(check_n,'')='')  " & vbCrLf
            ccSql = ccSql & "       Then '1' Else '0' End) As  DefFlag " & vbCrLf
            ccSql = ccSql & "   , IsNull(R6.acmMemo, IsNull(P1.acpMemo, P.acpMemo)) As acmMemo " & vbCrLf
        ElseIf DDLRptName.SelectedValue = "7" Then
            ccSql = ccSql & "  , (Case When " & vbCrLf
            ccSql = ccSql & "              (IsNull(subsidy_y,'')='' And IsNull(subsidy_n,'')='') " & vbCrLf
            ccSql = ccSql & "           Or (IsNull(finish_y,'')='' And IsNull(finish_n,'')='') " & vbCrLf
            ccSql = ccSql & "           Or (IsNull(bgt_y,'')='' And IsNull(bgt_n,'')='')  " & vbCrLf
            ccSql = ccSql & "           Or (IsNull(check_y,'')='' And IsNull(check_n,'')='') " & vbCrLf
            ccSql = ccSql & "       Then '1' Else '0' End) As  DefFlag " & vbCrLf
            ccSql = ccSql & "   , IsNull(R7.acmMemo, IsNull(P1.acpMemo, P.acpMemo)) As acmMemo " & vbCrLf
        End If
        ' Both sides of the pay join, and both sides of the split pair, are pinned to @parAcmYear
        ' inside the ON clauses, so only the session year's pay records take part. Because the
        ' split pair is an inner join in parentheses, a split row joins only when both its pay
        ' record and its visa record exist.
        ccSql = ccSql & " From (actPay P Join actPayVisa PV On P.acmYear =@parAcmYear And PV.acmYear= @parAcmYear " & vbCrLf
        ccSql = ccSql & " And P.acmYear =PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf
        ccSql = ccSql & " And P.acpPayNo=PV.acpPayNo And P.acpPayYear=PV.acpPayYear) " & vbCrLf
        ccSql = ccSql & " Left Join ( actPay1 P1 Join actPayVisa1 PV1 On P1.acmYear =@parAcmYear And PV1.acmYear = @parAcmYear " & vbCrLf
        ccSql = ccSql & "             And P1.acmYear =PV1.acmYear And P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) And P1.acpPayNo=PV1.acpPayNo " & vbCrLf
        ccSql = ccSql & "             And P1.acpPayNo1=PV1.acpPayNo1 And P1.acpPayYear=PV1.acpPayYear ) " & vbCrLf
        ccSql = ccSql & " On PV1.acmYear =PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo =PV.acvNo " & vbCrLf
        ccSql = ccSql & "    And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1 " & vbCrLf
        ccSql = ccSql & "    And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2 " & vbCrLf
        ccSql = ccSql & "    And PV1.acpPayYear =PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo  " & vbCrLf
        ' The main case is found from the split row's numbers when a split row exists, else from
        ' the visa row's, each preferring acmNoPrv over acmNo.
        ccSql = ccSql & "  Left Join actMain M On M.acmYear=IsNull(PV1.acmYear, PV.acmYear) And M.acmNo=IsNull(IsNull(PV1.acmNoPrv, PV1.acmNo), IsNull(PV.acmNoprv, PV.acmNo)) " & vbCrLf
        ccSql = ccSql & "  Left Join codPlanCode PN On PN.codCodever =IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) and PN.plnPlanCode = IsNull(PV1.acvPlanCode, PV.acvPlanCode) " & vbCrLf
        ccSql = ccSql & "  Left Join codOutlayCode O On   O.codCodever =IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) and O.oulOutlayCode = IsNull(PV1.acvOutlayCode, PV.acvOutlayCode)  " & vbCrLf
        ccSql = ccSql & "  Left Join RptGroupWordNum GW On GW.acmYear=M.acmYear And GW.acmWordNum=M.acmWordNum " & vbCrLf
        If DDLRptName.SelectedValue = "6" Then
            ' Report rows match by the same zero-means-any rule as in LoadDataSet, here against
            ' the visa row, with the pay sub-number taken from the split row.
            ccSql = ccSql & " Left Join Report6 R6 On PV.acmYear=R6.acmYear And IsNull(PV.acmNoPrv, PV.acmNo)=IsNull(R6.acmNoPrv, R6.acmNo) And R6.acvNo=0 " & vbCrLf
            ccSql = ccSql & "                           And IsNull(PV.acmNo1,0)=IsNull(NullIF(R6.acmNo1, 0), IsNull(PV.acmNo1,0)) And R6.acvNo1=0 " & vbCrLf
            ccSql = ccSql & "                           And IsNull(PV.acmNo2,0)=IsNull(NullIF(R6.acmNo2, 0), IsNull(PV.acmNo2,0)) And R6.acvNo2=0 " & vbCrLf
            ccSql = ccSql & "                           And IsNull(PV.acpPayYear,0)=IsNull(NullIF(R6.acpPayYear,0),IsNull(PV.acpPayYear,0))  And IsNull(PV.acpPayNo,0)=IsNull(NullIF(R6.acpPayNo,0),IsNull(PV.acpPayNo,0))  And R6.acvSubNo=0 " & vbCrLf
            ccSql = ccSql & "                           And IsNull(PV1.acpPayNo1,0)=IsNull(NullIF(R6.acpPayNo1,0),IsNull(PV1.acpPayNo1,0)) And R6.acvSubNo1=0 " & vbCrLf
        ElseIf DDLRptName.SelectedValue = "7" Then
            ccSql = ccSql & " Left Join Report7 R7 On PV.acmYear=R7.acmYear And IsNull(PV.acmNoPrv, PV.acmNo)=IsNull(R7.acmNoPrv, R7.acmNo) And R7.acvNo=0 " & vbCrLf
            ccSql = ccSql & "                           And IsNull(PV.acmNo1,0)=IsNull(NullIF(R7.acmNo1,0), IsNull(PV.acmNo1,0))  And  R7.acvNo1=0 " & vbCrLf
            ccSql = ccSql & "                           And IsNull(PV.acmNo2,0)=IsNull(NullIF(R7.acmNo2,0), IsNull(PV.acmNo2,0))  And  R7.acvNo2=0 " & vbCrLf
            ccSql = ccSql & "                           And IsNull(PV.acpPayYear,0)=IsNull(NullIF(R7.acpPayYear,0),IsNull(PV.acpPayYear,0))  And IsNull(PV.acpPayNo,0)=IsNull(NullIF(R7.acpPayNo,0), IsNull(PV.acpPayNo,0))  And R7.acvSubNo=0 " & vbCrLf
            ccSql = ccSql & "                           And IsNull(PV1.acpPayNo1,0)=IsNull(NullIF(R7.acpPayNo1,0), IsNull(PV1.acpPayNo1,0)) And  R7.acvSubNo1 =0 " & vbCrLf
        End If
        ccSql = ccSql & " Where 1=1 And IsNull(IsNull(PV1.acvMoney, PV.acvMoney),0) <>0 " & vbCrLf

        ' Report 6 keeps only outlay codes starting with 0251 and report 7 only those starting
        ' with 04, the two prefixes LoadOulData offers.
        If DDLRptName.SelectedValue = "6" Then
            ccSql = ccSql & " And IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) Like '0251%'  "
        ElseIf DDLRptName.SelectedValue = "7" Then
            ccSql = ccSql & " And IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) Like '04%'  "
        End If
        ' The date range is the pay date (the split payment's when there is one); plan, outlay and
        ' work unit narrow the list as they do in LoadDataSet.
        Dim ccPayDate As String = " IsNull(LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2), LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2)) "
        ' ccPayDate yields 'yyyy/MM/dd' text: pay year 112, month 3, day 7 becomes '2023/03/07'.
        ' Comparing it with the datetime parameters converts the text to a date. A split record's
        ' date uses acpPayYear1 when that is set; with no split record the first expression is
        ' null and the parent's date is used.
        If TBBDate.Text <> Nothing Then ccSql = ccSql & " And " & ccPayDate & ">=@SDate "
        If TBEDate.Text <> Nothing Then ccSql = ccSql & " And " & ccPayDate & "<=@EDate "
        If DDLPlanName.SelectedValue <> Nothing Then ccSql = ccSql & " And IsNull(PV1.acvPlanCode, PV.acvPlanCode) Like @parPlanCode "
        If DDLOul.SelectedValue <> Nothing Then ccSql = ccSql & " And IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) Like @parOulCode "
        ' The work unit here comes from the main case only, and the budget unit below from the pay
        ' record, unlike LoadDataSet's sub-case-first choice.
        If DDLWorkDepName.SelectedValue <> Nothing Then ccSql = ccSql & " And IsNull(M.acmWorkUnitNo,'') = @parAcmWorkDepCode "
        If DDLRptName.SelectedValue = "6" AndAlso DDLStatus.SelectedValue <> "" Then
            ccSql = ccSql & " And  ( Case When  " & vbCrLf
            ccSql = ccSql & "                  (IsNull(gov_y,'')='' And IsNull(gov_n,'')='')  " & vbCrLf
            ccSql = ccSql & "               Or (IsNull(report_y,'')='' And IsNull(report_n,'')='')  " & vbCrLf
            ccSql = ccSql & "               Or (IsNull(proc_s,'')='' And IsNull(proc_p,'')='' And IsNull(proc_o,'')='' )  " & vbCrLf
            ccSql = ccSql & "               Or (IsNull(check_y,'')='' And IsNull(check_n,'')='')  " & vbCrLf
            ccSql = ccSql & "       Then '1' Else '0' End) =@parStatus"
        End If
        If DDLRptName.SelectedValue = "7" AndAlso DDLStatus.SelectedValue <> "" Then
            ccSql = ccSql & " And (Case When " & vbCrLf
            ccSql = ccSql & "              (IsNull(subsidy_y,'')='' And IsNull(subsidy_n,'')='') " & vbCrLf
            ccSql = ccSql & "           Or (IsNull(finish_y,'')='' And IsNull(finish_n,'')='') " & vbCrLf
            ccSql = ccSql & "           Or (IsNull(bgt_y,'')='' And IsNull(bgt_n,'')='')  " & vbCrLf
            ccSql = ccSql & "           Or (IsNull(check_y,'')='' And IsNull(check_n,'')='') " & vbCrLf
            ccSql = ccSql & "       Then '1' Else '0' End) =@parStatus"
        End If
        If TBAcmWordNum.Text <> "" Then
            ' The word-number filter is a prefix match on 'word-payNo-payNo1', built from the
            ' group word number or, in the second test, from the case's own word chain. With word
            ' A123, pay 5 and no split, the string is 'A123-5-0', so typing 'A123' or 'A123-5'
            ' matches it.
            ccSql = ccSql & " And ( Left(IsNull(GW.grpWordNum, IsNull(IsNull(M.acmTopWordNum, acmSourWordNum), M.acmWordNum))  +'-'+ Ltrim(IsNull(PV.acpPayNo,0)) +'-'+ Ltrim(IsNull(PV1.acpPayNo1,0) ), Len(@parAcmWordNum))=@parAcmWordNum  " & vbCrLf
            ccSql = ccSql & "      Or Left(IsNull(IsNull(M.acmTopWordNum, acmSourWordNum), M.acmWordNum)  +'-'+ Ltrim(IsNull(PV.acpPayNo,0)) +'-'+ Ltrim(IsNull(PV1.acpPayNo1,0)) , Len(@parAcmWordNum)) =@parAcmWordNum ) "
        End If
        ' Pay-name flag '0' keeps pay records without a name and '1' those with one; unlike
        ' LoadDataSet, no pay-number check is added.
        If DDLPayNameFlag.SelectedValue = "0" Then
            ccSql = ccSql & " And  IsNull(P.acpPayName,'') ='' " & vbCrLf
        ElseIf DDLPayNameFlag.SelectedValue = "1" Then
            ccSql = ccSql & " And  IsNull(P.acpPayName,'') <>'' " & vbCrLf
        End If
        If Trim(TBPayName.Text) <> "" Then
            ccSql = ccSql & " And  IsNull(P.acpPayName, '') Like  @parPayName " & vbCrLf
        End If
        If Val(Replace(TBMoney.Text, ",", "")) <> 0 Then
            ccSql = ccSql & " And  IsNull(IsNull(PV1.acvMoney, PV.acvMoney),0) = " & Val(Replace(TBMoney.Text, ",", "")) & vbCrLf
        End If
        If DDLBgtDepName.SelectedValue <> Nothing Then
            ccSql = ccSql & "  And  IsNull(P.acpBgtUnitNo,'') =@parAcmBgtDepCode  "
        End If
        If TBAcmMemo.Text <> Nothing Then
            If DDLRptName.SelectedValue = "6" Then
                ccSql = ccSql & " And IsNull(R6.acmMemo, P.acpMemo) Like  @parAcmMemo "
            ElseIf DDLRptName.SelectedValue = "7" Then
                ccSql = ccSql & " And IsNull(R7.acmMemo, P.acpMemo) Like  @parAcmMemo "
            End If
        End If
        ' Sorting first by group word number (or by the word chain when ungrouped) keeps the rows
        ' of one group next to each other in the grid.
        ccSql = ccSql & " Order By IsNull(GW.grpWordNum,  IsNull(IsNull(M.acmTopWordNum, acmSourWordNum), M.acmWordNum)), P.acpPayName, PV.acmNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo, PV1.acpPayNo1, PV1.acvSubNo "

        myConn = MsDbFun.NewConn
        With ccCmd
            .CommandText = ccSql
            .Connection = myConn
            .CommandType = CommandType.Text
            With .Parameters
                .Add(New SqlParameter("@parAcmYear", intDefYear))
                If TBBDate.Text <> Nothing Then
                    .Add(New SqlParameter("@SDate", SqlDbType.DateTime))
                    ccCmd.Parameters("@SDate").Value = WebDateFun.StrToDate(TBBDate.Text, 1)
                End If
                If TBEDate.Text <> Nothing Then
                    .Add(New SqlParameter("@EDate", SqlDbType.DateTime))
                    ccCmd.Parameters("@EDate").Value = WebDateFun.StrToDate(TBEDate.Text, 1)
                End If
                If DDLOul.SelectedValue <> Nothing Then
                    If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                        .Add(New SqlParameter("@parOulCode", DDLOul.SelectedValue.Split(":")(1) & "%"))
                    Else
                        .Add(New SqlParameter("@parOulCode", DDLOul.SelectedValue & "%"))
                    End If
                End If
                If DDLPlanName.SelectedValue <> Nothing Then
                    If DDLPlanName.SelectedValue.IndexOf(":") > 0 Then
                        .Add(New SqlParameter("@parPlanCode", DDLPlanName.SelectedValue.Split(":")(1) & "%"))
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
                    ' This parameter is named @parPayName to match this query's placeholder, not
                    ' LoadDataSet's @parAcpPayName.
                    .Add(New SqlParameter("@parPayName", "%" & TBPayName.Text & "%"))
                End If
                If DDLStatus.SelectedValue <> "" Then
                    .Add(New SqlParameter("@parStatus", DDLStatus.SelectedValue))
                End If
            End With
        End With
        ' On failure the message is shown and the function ends without a value, so callers
        ' receive Nothing; the connection is closed either way.
        Try
            Return MsDbFun.GetDbTable(ccCmd)
        Catch Exp As Exception
            WebMsgFun.Show(Exp.Message)
        Finally
            MsDbFun.CloseConn(myConn)
        End Try
    End Function
End Class
