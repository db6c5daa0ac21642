' Edits two sets of extra report fields, stored as Report6 and Report7 rows, for one accounting
' record whose keys arrive in the query string. Page_Load re-reads the keys into fields on every
' request. On first load it fills the form either from stored rows (edit mode,
' GetSelectDT1/GetSelectDT2) or from earlier entries and fixed defaults (GetDefValue1/GetDefValue2
' through GetPreviousSelectDT1/GetPreviousSelectDT2), then shows the tab chosen by the unit code
' prefix. Each save button runs its deletes and inserts on one connection and transaction from
' CheckConnection. With the apply-to-all checkbox it rebuilds every row of the record's
' word-number group; without it, it replaces only this record's rows through
' BLLReport6/BLLReport7. The select routines and Page_Load share the bolNoData flag, so the order
' in which they are called matters.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports DB.Base.BIZ
Imports DB.DALRIVIKFun.DAT

Imports ToolsFun
Imports System.Data.SqlClient
Imports MyToolFun.SQLDBTool

Partial Class FrmRptExtraDtl
	Inherits System.Web.UI.Page

	''' <summary>
	''' Key fields for the record being edited. Page fields do not survive a postback, so Page_Load
	''' fills them again on every request, and the save and delete handlers depend on that.
	''' </summary>
	Private intAcmYear, intAcmNo As Integer
	Private intAcvNo As Integer
	Private intAcmNo1, intAcvNo1 As Integer
	Private intAcmNo2, intAcvNo2 As Integer
	Private intAcpPayYear, intAcpPayNo As Integer
	Private intAcvSubNo As Integer
	Private intAcpPayNo1, intAcvSubNo1 As Integer
	Private intAcmNoPrv As Integer
	Private strAcmMemo As String
	Private strOulCode As String
	Private strWorkStatus As String
	''' <summary>
	''' Despite its name, True means a stored row was found. The select routines set it, and
	''' Page_Load, GetDefValue1 and GetDefValue2 read it right after them.
	''' </summary>
	Private bolNoData As Boolean = False

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		' Runs before any query-string value is read, on first loads and on postbacks alike.
		DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), 1)

		' These three keys are converted implicitly. A missing key gives 0, but non-numeric text
		' such as "abc" raises a conversion error instead of defaulting to 0.
		intAcmYear = Request.QueryString("acmyear")
		intAcmNo = Request.QueryString("acmno")
		intAcvNo = Request.QueryString("acvno")


		' Appending "" turns a missing key into "", and Val("") is 0, so an absent optional key
		' means level 0. Val also stops at the first non-digit, so "7x" gives 7.
		intAcmNoPrv = Val(Request.QueryString("acmnoprv") & "")
		intAcmNo1 = Val(Request.QueryString("acmno1") & "")
		intAcvNo1 = Val(Request.QueryString("acvno1") & "")
		intAcmNo2 = Val(Request.QueryString("acmno2") & "")
		intAcvNo2 = Val(Request.QueryString("acvno2") & "")
		intAcpPayYear = Val(Request.QueryString("acppayyear") & "")
		intAcpPayNo = Val(Request.QueryString("acppayno") & "")
		intAcvSubNo = Val(Request.QueryString("acvsubno") & "")
		intAcpPayNo1 = Val(Request.QueryString("acppayno1") & "")
		intAcvSubNo1 = Val(Request.QueryString("acvsubno1") & "")

		' Absent text keys become "". Any workstatus other than exactly "edit" takes the new-entry
		' branch below.
		strAcmMemo = Request.QueryString("acmmemo") & ""
		strWorkStatus = Request.QueryString("workstatus") & ""
		strOulCode = Request.QueryString("oulcode") & ""
		' A code of the form "prefix:code" keeps only the part after the first colon, for example
		' "X:043702" becomes "043702". Because IndexOf must be greater than 0, a leading colon as
		' in ":0251" leaves the code unchanged.
		If strOulCode.IndexOf(":") > 0 Then
			strOulCode = strOulCode.Split(CChar(":"))(1)
		End If

		' Control values are set only on the first load. On postbacks the user's edits come back
		' through view state and reach the save handlers unchanged.
		If Not IsPostBack Then
			' In edit mode the apply-to-all checkboxes are shown and stored rows are loaded first.
			' The defaults in GetDefValue1/GetDefValue2 run only when no stored detail row was
			' found, and the LBRpt labels show only in that case.
			If strWorkStatus = "edit" Then
				CBRpt6.Visible = True
				CBRpt7.Visible = True

				GetSelectDT1()
				If Not bolNoData Then
					GetDefValue1()
					LBRpt6.Visible = True
				Else
					LBRpt6.Visible = False
				End If

				' GetSelectDT2 resets bolNoData itself, so the Report6 result above cannot leak
				' into this check.
				GetSelectDT2()
				If Not bolNoData Then
					GetDefValue2()
					LBRpt7.Visible = True
				Else
					LBRpt7.Visible = False
				End If
			Else
				' For a new entry, the query-string memo prefills both tabs first.
				' GetDefValue1/GetDefValue2 may then replace it with a memo stored for the same
				' record.
				TB151.Text = strAcmMemo
				TB251.Text = strAcmMemo
				GetDefValue1()
				GetDefValue2()
				CBRpt6.Visible = False
				CBRpt7.Visible = False
			End If


			' The "0251" prefix is tested first and shows only the Report6 tab. Any other code
			' starting "04", such as "043702", shows only Report7, and every other code hides both
			' tabs.
			If Left(strOulCode, 4) = "0251" Then
				TabRpt6.Visible = True
				TabRpt7.Visible = False
			ElseIf Left(strOulCode, 2) = "04" Then
				TabRpt6.Visible = False
				TabRpt7.Visible = True
			Else
				TabRpt6.Visible = False
				TabRpt7.Visible = False
			End If

			' These two cells appear only for the exact code "043702", not for other "04" codes.
			If strOulCode = "043702" Then
				td1.Visible = True
				td2.Visible = True
			Else
				td1.Visible = False
				td2.Visible = False
			End If

			' Two confirm dialogs in a row. The onclick returns true, letting the postback go
			' ahead, only when both are accepted; cancelling either returns false and stops the
			' submit.
			BtnSaveRpt8.Attributes.Add("onclick", "if(confirm('是否確定刪除整筆套用資料?')) return confirm('確定要永久刪除整筆套用資料?'); else return false;")
			BtnSaveRpt9.Attributes.Add("onclick", "if(confirm('是否確定刪除整筆套用資料?')) return confirm('確定要永久刪除整筆套用資料?'); else return false;")

		End If

		' Runs on every request, after the first-load branch, so the checkboxes never show caption
		' text. The values live in the paired TB text boxes.
		ClearCBTxt()
	End Sub

	''' <summary>
	''' Blanks the captions of CB101–CB114 and CB201–CB208. CB209's caption is cleared only by
	''' GetSelectDT2 and GetPreviousSelectDT2.
	''' </summary>
	Private Sub ClearCBTxt()
		CB101.Text = ""
		CB102.Text = ""
		CB103.Text = ""
		CB104.Text = ""
		CB105.Text = ""
		CB106.Text = ""
		CB107.Text = ""
		CB108.Text = ""
		CB109.Text = ""
		CB110.Text = ""
		CB111.Text = ""
		CB112.Text = ""
		CB113.Text = ""
		CB114.Text = ""

		CB201.Text = ""
		CB202.Text = ""
		CB203.Text = ""
		CB204.Text = ""
		CB205.Text = ""
		CB206.Text = ""
		CB207.Text = ""
		CB208.Text = ""
	End Sub

	''' <summary>
	''' Saves the Report6 fields. Either it rebuilds all Report6 rows of the record's word-number
	''' group in one SQL batch, or it replaces only this record's summary and detail rows, and both
	''' paths are committed or rolled back together.
	''' </summary>
	Protected Sub BtnSaveRpt6_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSaveRpt6.Click
		Dim objConn As SqlClient.SqlConnection
		Dim objCmd As SqlClient.SqlCommand
		Dim tran As SqlClient.SqlTransaction

		' The command, transaction and connection used by every step below come from this call.
		' They are declared without values here, and the Try, Catch and Finally blocks rely on all
		' three.
		MyToolFun.SQLDBTool.CheckConnection(objCmd, tran, objConn, objCmd, tran, objConn)

		' The two StrToDateSQL results are spliced straight into the batch SQL below, so they must
		' already be valid SQL value text. The end date instead goes through the @rptContractEDate
		' parameter.
		Dim strContractBDate As String = ""
		Dim strContractDate As String = ""
		Dim strContractEDate As String = ""
		If Trim(TB154.Text) <> "" Then
			strContractEDate = TB154.Text
		Else
			strContractEDate = ""
		End If
		strContractBDate = WebDateFun.StrToDateSQL(TBContractBDate.Text, 0)
		strContractDate = WebDateFun.StrToDateSQL(TBContractDate.Text, 0)


		Dim objRpt6 As New BLLReport6

		Try
			' Apply-to-all branch: every record sharing this record's word number gets the same
			' form values.
			If CBRpt6.Checked Then
				Dim strWordNum As String

				Dim strSql As String
				Dim i As Integer
				' Finds the group word number (the top word number, else the source word number,
				' else the record's own) and the acmNo of the head record whose acmWordNum equals
				' it. For example, with acmTopWordNum null and acmSourWordNum 'S1', the group is
				' 'S1'. The scalar subquery must match at most one row; otherwise SQL Server
				' raises an error, which the Catch turns into a rollback.
				strSql = " Select " & _
						"IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum " & _
						", (Select acmNo From actMain MD Where MD.acmYear=M.acmYear " & _
						"   And  MD.acmWordNum  =IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) " & _
						" ) As acmNo " & _
						"From actMain M Where M.acmYear = " & intAcmYear & " And M.acmNo= " & intAcmNo
				Dim dtWordnum As Data.DataTable = MsDbFun.GetDbTable(strSql, Nothing, Nothing, Nothing, -1)
				' i ends up as the head record number. It falls back to this record's acmNo when
				' actMain has no row or the head lookup yields null or 0.
				If dtWordnum.Rows.Count > 0 Then
					strWordNum = dtWordnum.Rows(0).Item("acmWordNum") & ""
					i = Val(dtWordnum.Rows(0).Item("acmNo") & "")
				End If
				If i = 0 Then
					i = intAcmNo
				End If
				' The delete removes every Report6 row of any record in the year with the same
				' group word number, so the two inserts that follow rebuild the whole group. All
				' three statements go out as one batch on the same command.
				strSql = " Delete From Report6 Where acmYear=" & intAcmYear & _
						" And acmNo in (Select acmNo From actMain Where acmYear=" & intAcmYear & _
						" And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) ='" & Replace(strWordNum, "'", "''") & "' )  ;"
				' The first insert writes one detail row per distinct key set found in actVisa,
				' actVisa1, actVisa2, actPayVisa and actPayVisa1 for rows whose IsNull(acmNoPrv,
				' acmNo) equals the head number. Each source fills the key columns it lacks with
				' 0, and UNION drops duplicates. A V2Money of blank or 0 becomes Null, otherwise
				' the number is spliced in, for example "1,234" becomes 1234.
				strSql &= " Insert Into Report6 ( " & _
						" acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2 " & _
						"	 , acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1 " & _
						"	 , acmNoPrv, PayName, acmMemo, V2Money  " & _
						"	 , ContractDate, ContractBDate, ContractEDate, PlanName " & _
						"	 , AcpPayMoney, VisaMoney, ReserveMoney, TotalMoney  " & _
						"	 , gov_y, gov_n, auth_a, auth_s, auth_o, report_y, report_n " & _
						"	 , judge_y, judge_n, proc_s, proc_p, proc_o, check_y, check_n " & _
						"	 , memo1, CreateUser, LoginUser " & _
						" 	   ) " & vbNewLine
				' 先拿acmNoPrv的資料塞入 Report6 內, 用acvNo是否=0 判斷是修正前的資料 Begin
				strSql &= "SELECT" & vbNewLine & _
						"      acmYear, acmNo, acvNo" & vbNewLine & _
						"      , acmNo1, acvNo1" & vbNewLine & _
						"      , acmNo2, acvNo2" & vbNewLine & _
						"      , acpPayYear, acpPayNo, acvSubNo" & vbNewLine & _
						"      , acpPayNo1, acvSubNo1" & vbNewLine & _
						"      , IsNull(acmNoPrv, acmNo) As acmNoPrv " & vbNewLine & _
						"           , Null, @rptAcmMemo, " & _
						IIf(Val(Replace(TBV2Money.Text, ",", "")) = 0, "Null", Val(Replace(TBV2Money.Text, ",", ""))) & vbNewLine & _
						"           ,  " & strContractDate & ", " & strContractBDate & ", @rptContractEDate, Null " & vbNewLine & _
						"           , Null, Null, Null, Null " & vbNewLine & _
						"           , @rptTB101, @rptTB102" & vbNewLine & _
						"           , @rptTB103, @rptTB104, @rptTB105" & vbNewLine & _
						"           , @rptTB106, @rptTB107" & vbNewLine & _
						"           , @rptTB108, @rptTB109" & vbNewLine & _
						"           , @rptTB110, @rptTB111, @rptTB112" & vbNewLine & _
						"           , @rptTB113, @rptTB114" & vbNewLine & _
						"           , @rptTB153, Null, Null " & vbNewLine & _
						"    FROM " & vbNewLine & _
						"            (" & vbNewLine & _
						"                    SELECT " & vbNewLine & _
						"                        acmYear, acmNo, acvNo" & vbNewLine & _
						"                        , 0 AS acmNo1, 0 AS acvNo1" & vbNewLine & _
						"                        , 0 AS acmNo2, 0 AS acvNo2" & vbNewLine & _
						"                        , 0 As acpPayYear, 0 AS acpPayNo, 0 AS acvSubNo" & vbNewLine & _
						"                        , 0 AS acpPayNo1, 0 AS acvSubNo1 " & vbNewLine & _
						"                        , acmNoPrv " & vbNewLine & _
						"                    FROM actVisa " & vbNewLine & _
						"                    WHERE acmYear=@parAcmYear AND IsNull(acmNoPrv, acmNo) =@parAcmNo" & vbNewLine & _
						"                Union" & vbNewLine & _
						"                    SELECT " & vbNewLine & _
						"                        acmYear, acmNo, acvNo" & vbNewLine & _
						"                        , acmNo1,acvNo1" & vbNewLine & _
						"                        , 0 AS acmNo2, 0 AS acvNo2" & vbNewLine & _
						"                        , 0 As acpPayYear, 0 AS acpPayNo, 0 AS acvSubNo" & vbNewLine & _
						"                        , 0 AS acpPayNo1, 0 AS acvSubNo1 " & vbNewLine & _
						"                        , acmNoPrv " & vbNewLine & _
						"                    FROM actVisa1 " & vbNewLine & _
						"                    WHERE acmYear=@parAcmYear AND IsNull(acmNoPrv, acmNo) =@parAcmNo" & vbNewLine & _
						"                Union" & vbNewLine & _
						"                    SELECT " & vbNewLine & _
						"                        acmYear, acmNo, acvNo" & vbNewLine & _
						"                        , acmNo1,  acvNo1" & vbNewLine & _
						"                        ,  acmNo2,  acvNo2" & vbNewLine & _
						"                        , 0 As acpPayYear, 0 AS acpPayNo, 0 AS acvSubNo" & vbNewLine & _
						"                        , 0 AS acpPayNo1, 0 AS acvSubNo1" & vbNewLine & _
						"                        , acmNoPrv " & vbNewLine & _
						"                    FROM actVisa2 " & vbNewLine & _
						"                    WHERE acmYear=@parAcmYear AND IsNull(acmNoPrv, acmNo) =@parAcmNo" & vbNewLine & _
						"                Union" & vbNewLine & _
						"                    SELECT " & vbNewLine & _
						"                        acmYear, acmNo, acvNo" & vbNewLine & _
						"                        , acmNo1,  acvNo1" & vbNewLine & _
						"                        ,  acmNo2,  acvNo2" & vbNewLine & _
						"                        ,  acpPayYear,  acpPayNo,  acvSubNo" & vbNewLine & _
						"                        , 0 AS acpPayNo1, 0 AS acvSubNo1" & vbNewLine & _
						"                        , acmNoPrv " & vbNewLine & _
						"                    FROM actPayVisa " & vbNewLine & _
						"                    WHERE acmYear=@parAcmYear AND IsNull(acmNoPrv, acmNo) =@parAcmNo" & vbNewLine & _
						"                Union" & vbNewLine & _
						"                    SELECT " & vbNewLine & _
						"                        acmYear, acmNo, acvNo" & vbNewLine & _
						"                        , acmNo1,  acvNo1" & vbNewLine & _
						"                        , acmNo2,  acvNo2" & vbNewLine & _
						"                        , acpPayYear,  acpPayNo,  acvSubNo" & vbNewLine & _
						"                        , acpPayNo1,  acvSubNo1" & vbNewLine & _
						"                        , acmNoPrv " & vbNewLine & _
						"                    FROM actPayVisa1 " & vbNewLine & _
						"                    WHERE acmYear=@parAcmYear AND IsNull(acmNoPrv, acmNo) =@parAcmNo" & vbNewLine & _
						"            ) DS" & vbNewLine & _
						"    ORDER BY" & vbNewLine & _
						"         acmYear, acmNo, acvNo" & vbNewLine & _
						"        , acmNo1,  acvNo1" & vbNewLine & _
						"        ,  acmNo2,  acvNo2" & vbNewLine & _
						"        ,  acpPayYear,  acpPayNo,  acvSubNo" & vbNewLine & _
						"        ,  acpPayNo1,  acvSubNo1" & vbNewLine
				' The second insert adds memo-only summary rows: the same sources with acvNo,
				' acvNo1, acvNo2, acvSubNo and acvSubNo1 forced to 0. For example, an actPayVisa
				' row with acmNo 5, acvNo 2, acmNo1 3, acvNo1 1, acmNo2 7, acvNo2 4, acpPayNo 8
				' and acvSubNo 6 gives a row with acmNo 5, acmNo1 3, acmNo2 7 and acpPayNo 8, with
				' every acv and sub column 0.
				strSql &= " ; Insert Into Report6 ( " & vbNewLine & _
						"   acmYear , acmNo , acvNo" & vbNewLine & _
						" , acmNo1 , acvNo1 , acmNo2" & vbNewLine & _
						" , acvNo2 , acpPayYear , acpPayNo" & vbNewLine & _
						" , acvSubNo , acpPayNo1 , acvSubNo1" & vbNewLine & _
						" , acmNoPrv " & vbNewLine & _
						" , acmMemo " & vbNewLine & _
						"  )  " & vbNewLine
				' DISTINCT is needed because several detail rows collapse to the same summary keys
				' once their acv columns are zeroed.
				strSql &= "SELECT Distinct " & vbNewLine & _
						"      acmYear, acmNo, acvNo" & vbNewLine & _
						"      , acmNo1, acvNo1" & vbNewLine & _
						"      , acmNo2, acvNo2" & vbNewLine & _
						"      , acpPayYear, acpPayNo, acvSubNo" & vbNewLine & _
						"      , acpPayNo1, acvSubNo1" & vbNewLine & _
						"      , IsNull(acmNoPrv, acmNo) As acmNoPrv " & vbNewLine & _
						"           , @rptAcmMemo" & vbNewLine & _
						"    FROM " & vbNewLine & _
						"            (" & vbNewLine & _
						"                    SELECT " & vbNewLine & _
						"                        acmYear, acmNo, 0 As acvNo" & vbNewLine & _
						"                        , 0 AS acmNo1, 0 AS acvNo1" & vbNewLine & _
						"                        , 0 AS acmNo2, 0 AS acvNo2" & vbNewLine & _
						"                        , 0 As acpPayYear, 0 AS acpPayNo, 0 AS acvSubNo" & vbNewLine & _
						"                        , 0 AS acpPayNo1, 0 AS acvSubNo1 " & vbNewLine & _
						"                        , acmNoPrv " & vbNewLine & _
						"                    FROM actVisa " & vbNewLine & _
						"                    WHERE acmYear=@parAcmYear AND IsNull(acmNoPrv, acmNo) =@parAcmNo" & vbNewLine & _
						"                Union" & vbNewLine & _
						"                    SELECT " & vbNewLine & _
						"                        acmYear, acmNo, 0 As acvNo" & vbNewLine & _
						"                        , acmNo1, 0 As acvNo1" & vbNewLine & _
						"                        , 0 AS acmNo2, 0 AS acvNo2" & vbNewLine & _
						"                        , 0 As acpPayYear, 0 AS acpPayNo, 0 AS acvSubNo" & vbNewLine & _
						"                        , 0 AS acpPayNo1, 0 AS acvSubNo1 " & vbNewLine & _
						"                        , acmNoPrv " & vbNewLine & _
						"                    FROM actVisa1 " & vbNewLine & _
						"                    WHERE acmYear=@parAcmYear AND IsNull(acmNoPrv, acmNo) =@parAcmNo" & vbNewLine & _
						"                Union" & vbNewLine & _
						"                    SELECT " & vbNewLine & _
						"                        acmYear, acmNo, 0 As acvNo" & vbNewLine & _
						"                        , acmNo1, 0 As acvNo1" & vbNewLine & _
						"                        , acmNo2,  0 As  acvNo2" & vbNewLine & _
						"                        , 0 As acpPayYear, 0 AS acpPayNo, 0 AS acvSubNo" & vbNewLine & _
						"                        , 0 AS acpPayNo1, 0 AS acvSubNo1" & vbNewLine & _
						"                        , acmNoPrv " & vbNewLine & _
						"                    FROM actVisa2 " & vbNewLine & _
						"                    WHERE acmYear=@parAcmYear AND IsNull(acmNoPrv, acmNo) =@parAcmNo" & vbNewLine & _
						"                Union" & vbNewLine & _
						"                    SELECT " & vbNewLine & _
						"                        acmYear, acmNo, 0 As  acvNo" & vbNewLine & _
						"                        , acmNo1,  0 As  acvNo1" & vbNewLine & _
						"                        , acmNo2,  0 As  acvNo2" & vbNewLine & _
						"                        , acpPayYear,  acpPayNo,  0 As  acvSubNo" & vbNewLine & _
						"                        , 0 AS acpPayNo1, 0 AS acvSubNo1" & vbNewLine & _
						"                        , acmNoPrv " & vbNewLine & _
						"                    FROM actPayVisa " & vbNewLine & _
						"                    WHERE acmYear=@parAcmYear AND IsNull(acmNoPrv, acmNo) =@parAcmNo" & vbNewLine & _
						"                Union" & vbNewLine & _
						"                    SELECT " & vbNewLine & _
						"                        acmYear, acmNo, 0 As  acvNo" & vbNewLine & _
						"                        , acmNo1,  0 As  acvNo1" & vbNewLine & _
						"                        , acmNo2,  0 As  acvNo2" & vbNewLine & _
						"                        , acpPayYear,  acpPayNo,  0 As  acvSubNo" & vbNewLine & _
						"                        , acpPayNo1,  0 As  acvSubNo1" & vbNewLine & _
						"                        , acmNoPrv " & vbNewLine & _
						"                    FROM actPayVisa1 " & vbNewLine & _
						"                    WHERE acmYear=@parAcmYear AND IsNull(acmNoPrv, acmNo) =@parAcmNo" & vbNewLine & _
						"            ) DS" & vbNewLine & _
						"    ORDER BY" & vbNewLine & _
						"         acmYear, acmNo, acvNo" & vbNewLine & _
						"        , acmNo1,  acvNo1" & vbNewLine & _
						"        ,  acmNo2,  acvNo2" & vbNewLine & _
						"        ,  acpPayYear,  acpPayNo,  acvSubNo" & vbNewLine & _
						"        ,  acpPayNo1,  acvSubNo1" & vbNewLine


				' objCmd1 is only another reference to objCmd. Clearing its parameters clears the
				' shared command's parameters, and setting objCmd1 to Nothing afterwards leaves
				' objCmd intact for the GetDbVal call.
				Dim objCmd1 As Data.SqlClient.SqlCommand = objCmd
				objCmd1.Parameters.Clear()
				With objCmd1.Parameters
					.Add(New SqlClient.SqlParameter("@EDate", SqlDbType.DateTime, 0))
					objCmd.Parameters("@EDate").Value = Date.Today.Date

					.Add(New SqlClient.SqlParameter("@AcmYear", SqlDbType.SmallInt, 0))
					objCmd.Parameters("@AcmYear").Value = intAcmYear

					.Add(New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt))
					objCmd.Parameters("@parAcmYear").Value = intAcmYear
					.Add(New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int))
					objCmd.Parameters("@parAcmNo").Value = i
					If strWordNum <> vbNullString Then
						.Add(New SqlClient.SqlParameter("@parAcmWordNum", SqlDbType.VarChar, 0))
						objCmd.Parameters("@parAcmWordNum").Value = strWordNum
					End If
					If strOulCode <> vbNullString Then
						.Add(New SqlClient.SqlParameter("@parOulCode", SqlDbType.VarChar, 0))
						objCmd.Parameters("@parOulCode").Value = strOulCode & "%"
					End If

					' The memo and check texts travel as parameters, so quotes typed by the user
					' need no escaping here, unlike the word number spliced into the delete above.
					.AddWithValue("@rptAcmMemo", TB151.Text)
					.AddWithValue("@rptContractEDate", IIf(Trim(strContractEDate) = "", DBNull.Value, Trim(strContractEDate)))
					.AddWithValue("@rptTB101", TB101.Text)
					.AddWithValue("@rptTB102", TB102.Text)
					.AddWithValue("@rptTB103", TB103.Text)
					.AddWithValue("@rptTB104", TB104.Text)
					.AddWithValue("@rptTB105", TB105.Text)
					.AddWithValue("@rptTB106", TB106.Text)
					.AddWithValue("@rptTB107", TB107.Text)
					.AddWithValue("@rptTB108", TB108.Text)
					.AddWithValue("@rptTB109", TB109.Text)
					.AddWithValue("@rptTB110", TB110.Text)
					.AddWithValue("@rptTB111", TB111.Text)
					' proc_o comes from TB152 when it is filled, otherwise from TB112. This
					' matches how the loaders split proc_o: "V" goes to TB112 with TB152 blank,
					' and any other value to both. For example, a loaded "abc" is saved back as
					' "abc".
					.AddWithValue("@rptTB112", IIf(Trim(TB152.Text) = "", TB112.Text, Trim(TB152.Text)))
					' Blank check and memo fields become DBNull, while TB101–TB111 are sent as
					' typed, empty strings included. The loaders treat Null and "" alike because
					' they test the value & "" against "".
					.AddWithValue("@rptTB113", IIf(Trim(TB113.Text) = "", DBNull.Value, TB113.Text))
					.AddWithValue("@rptTB114", IIf(Trim(TB114.Text) = "", DBNull.Value, TB114.Text))
					.AddWithValue("@rptTB153", IIf(Trim(TB153.Text) = "", DBNull.Value, TB153.Text))

				End With
				objCmd1.CommandText = strSql
				objCmd1 = Nothing
				' Executes the whole delete-and-insert batch through objCmd, the command that
				' CheckConnection set up.
				MsDbFun.GetDbVal(objCmd, Nothing, Nothing, -1)
				' 此筆的原帳務資料
			Else
				' The nested IIf passes -1 when a level's acv number is above 0 but its parent
				' number is 0, and otherwise passes the parent number. For example, acvNo2 3 with
				' acmNo2 0 gives -1, acvNo2 0 with acmNo2 0 gives 0, and acvNo2 3 with acmNo2 6
				' gives 6. With every acv argument 0, this delete and the insert after it target
				' the memo-only summary row.
				objRpt6.DeleteData(intAcmYear, intAcmNo, intAcmNoPrv, 0, Val(intAcmNo1), 0, _
								   IIf(intAcvNo2 > 0, IIf(Val(intAcmNo2) = 0, -1, Val(intAcmNo2)), Val(intAcmNo2)), _
								   0, Val(intAcpPayYear), IIf(intAcvSubNo > 0, IIf(Val(intAcpPayNo) = 0, -1, Val(intAcpPayNo)), Val(intAcpPayNo)), _
								   0, IIf(intAcvSubNo1 > 0, IIf(Val(intAcpPayNo1) = 0, -1, Val(intAcpPayNo1)), Val(intAcpPayNo1)), _
								   0, objCmd, objConn, tran)

				' Rewrites the summary row with only the keys and the TB151 memo; money arguments
				' are 0.0 and every other field is Nothing.
				objRpt6.InsertData(intAcmYear, intAcmNo, intAcmNoPrv, 0, Val(intAcmNo1), 0, _
								   IIf(intAcvNo2 > 0, IIf(Val(intAcmNo2) = 0, -1, Val(intAcmNo2)), Val(intAcmNo2)), _
								   0, Val(intAcpPayYear), IIf(intAcvSubNo > 0, IIf(Val(intAcpPayNo) = 0, -1, Val(intAcpPayNo)), Val(intAcpPayNo)), _
								   0, IIf(intAcvSubNo1 > 0, IIf(Val(intAcpPayNo1) = 0, -1, Val(intAcpPayNo1)), Val(intAcpPayNo1)), _
								   0, Nothing, TB151.Text, 0.0, Nothing, Nothing, Nothing, Nothing, _
								   0.0, 0.0, 0.0, 0.0, _
								   Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
								   Nothing, Nothing, Nothing, Nothing, Nothing, objCmd, objConn, tran)


				' Removes the row holding this record's acvNo with every deeper key 0. The two
				' deletes together cover the main-level row and the row keyed exactly like the
				' insert below.
				objRpt6.DeleteData(intAcmYear, intAcmNo, intAcmNoPrv, intAcvNo, 0, 0, 0, 0, 0, 0, 0, 0, 0, objCmd, objConn, tran)

				' Then removes the row carrying this record's keys, mapped as its insert below writes them.
				objRpt6.DeleteData(intAcmYear, intAcmNo, intAcmNoPrv, intAcvNo, intAcmNo1, intAcvNo1, _
						   IIf(intAcvNo2 > 0, IIf(Val(intAcmNo2) = 0, -1, Val(intAcmNo2)), Val(intAcmNo2)), intAcvNo2, intAcpPayYear, _
						   IIf(intAcvSubNo > 0, IIf(Val(intAcpPayNo) = 0, -1, Val(intAcpPayNo)), Val(intAcpPayNo)), intAcvSubNo, _
						   IIf(intAcvSubNo1 > 0, IIf(Val(intAcpPayNo1) = 0, -1, Val(intAcpPayNo1)), Val(intAcpPayNo1)), intAcvSubNo1, objCmd, objConn, tran)

				' The dates are computed again with StrToDate, because InsertData takes plain
				' values rather than the SQL-ready text built at the top of the handler.
				strContractBDate = WebDateFun.StrToDate(TBContractBDate.Text, 0) & ""
				strContractDate = WebDateFun.StrToDate(TBContractDate.Text, 0) & ""
				strContractEDate = TB154.Text

				' Inserts the full detail row using the same -1 key mapping as the delete just
				' above, so a later save finds and replaces this row.
				objRpt6.InsertData(intAcmYear, intAcmNo, intAcmNoPrv, intAcvNo, _
						   intAcmNo1, intAcvNo1, _
						   IIf(intAcvNo2 > 0, IIf(Val(intAcmNo2) = 0, -1, Val(intAcmNo2)), Val(intAcmNo2)), intAcvNo2, intAcpPayYear, _
						   IIf(intAcvSubNo > 0, IIf(Val(intAcpPayNo) = 0, -1, Val(intAcpPayNo)), Val(intAcpPayNo)), intAcvSubNo, _
						   IIf(intAcvSubNo1 > 0, IIf(Val(intAcpPayNo1) = 0, -1, Val(intAcpPayNo1)), Val(intAcpPayNo1)), intAcvSubNo1, _
						   Nothing, TB151.Text, Val(Replace(TBV2Money.Text, ",", "")), strContractDate, strContractBDate, Trim(strContractEDate), Nothing, _
						   0.0, 0.0, 0.0, 0.0, TB101.Text, TB102.Text, TB103.Text, TB104.Text, TB105.Text, TB106.Text, TB107.Text, TB108.Text, TB109.Text, TB110.Text, TB111.Text, _
						   IIf(Trim(TB152.Text) = "", TB112.Text, Trim(TB152.Text)), TB113.Text, TB114.Text, TB153.Text, objCmd, objConn, tran)
			End If

			' The commit comes only after every step has succeeded. Any exception rolls back all
			' of them together, including the group-wide batch delete, and shows the exception
			' message.
			tran.Commit()
			LBRpt6.Visible = False
			WebMsgFun.Show("存檔成功")
		Catch ex As Exception
			tran.Rollback()
			WebMsgFun.Show(ex.Message)
		Finally
			' Runs after both a commit and a rollback, releasing the command and the connection.
			objCmd.Dispose()
			MsDbFun.CloseConn(objConn)
		End Try
		objRpt6 = Nothing

	End Sub

	''' <summary>
	''' Edit-mode loader for Report6. The first query, with every acv key 0, reads the summary row's
	''' memo. The second reads this record's exact detail row, limited to acvNo above 0. The final
	''' bolNoData reflects only the detail query: a memo hit alone ends as False, so Page_Load still
	''' goes on to apply defaults.
	''' </summary>
	Private Sub GetSelectDT1()
		Dim objRpt6 As New BLLReport6

		Dim dt As Data.DataTable
		dt = objRpt6.GetSelectData(intAcmYear, intAcmNo, 0, Val(intAcmNo1), 0, _
							 Val(intAcmNo2), 0, Val(intAcpPayYear), Val(intAcpPayNo), 0, _
							 Val(intAcpPayNo1), 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		If dt.Rows.Count > 0 Then
			TB151.Text = dt.Rows(0).Item("acmMemo") & ""
			bolNoData = True
		End If

		dt = objRpt6.GetSelectData(intAcmYear, intAcmNo, intAcvNo, intAcmNo1, intAcvNo1, _
							 intAcmNo2, intAcvNo2, intAcpPayYear, intAcpPayNo, intAcvSubNo, _
							 intAcpPayNo1, intAcvSubNo1, Nothing, " And acvNo >0 ", Nothing, Nothing, Nothing, Nothing)
		If dt.Rows.Count > 0 Then
			bolNoData = True
			' "#,#" adds thousands separators, so 1234567 shows as 1,234,567, while 0 formats as
			' an empty box.
			TBV2Money.Text = Format(Val(dt.Rows(0).Item("V2Money") & ""), "#,#")
			' Blank stored dates leave the date boxes empty; any other value is passed through
			' BaseBiz.WDateToCDate for display.
			If Trim(dt.Rows(0).Item("ContractDate") & "") <> "" Then
				TBContractDate.Text = BaseBiz.WDateToCDate(Trim(dt.Rows(0).Item("ContractDate") & ""))
			Else
				TBContractDate.Text = ""
			End If
			If Trim(dt.Rows(0).Item("ContractBDate") & "") <> "" Then
				TBContractBDate.Text = BaseBiz.WDateToCDate(Trim(dt.Rows(0).Item("ContractBDate") & ""))
			Else
				TBContractBDate.Text = ""
			End If

			TB154.Text = dt.Rows(0).Item("ContractEDate") & ""

			' Each checkbox is ticked when its stored column is non-empty, and the paired text box
			' holds the trimmed value. The save handlers send the text boxes, not the checkbox
			' state.
			CB101.Checked = IIf(dt.Rows(0).Item("gov_y") & "" <> "", True, False)
			CB102.Checked = IIf(dt.Rows(0).Item("gov_n") & "" <> "", True, False)
			TB101.Text = Trim(dt.Rows(0).Item("gov_y") & "")
			TB102.Text = Trim(dt.Rows(0).Item("gov_n") & "")

			CB103.Checked = IIf(dt.Rows(0).Item("auth_a") & "" <> "", True, False)
			CB104.Checked = IIf(dt.Rows(0).Item("auth_s") & "" <> "", True, False)
			CB105.Checked = IIf(dt.Rows(0).Item("auth_o") & "" <> "", True, False)
			TB103.Text = Trim(dt.Rows(0).Item("auth_a") & "")
			TB104.Text = Trim(dt.Rows(0).Item("auth_s") & "")
			TB105.Text = Trim(dt.Rows(0).Item("auth_o") & "")

			CB106.Checked = IIf(dt.Rows(0).Item("report_y") & "" <> "", True, False)
			CB107.Checked = IIf(dt.Rows(0).Item("report_n") & "" <> "", True, False)
			TB106.Text = Trim(dt.Rows(0).Item("report_y") & "")
			TB107.Text = Trim(dt.Rows(0).Item("report_n") & "")

			CB108.Checked = IIf(dt.Rows(0).Item("judge_y") & "" <> "", True, False)
			CB109.Checked = IIf(dt.Rows(0).Item("judge_n") & "" <> "", True, False)
			TB108.Text = Trim(dt.Rows(0).Item("judge_y") & "")
			TB109.Text = Trim(dt.Rows(0).Item("judge_n") & "")


			CB110.Checked = IIf(dt.Rows(0).Item("proc_s") & "" <> "", True, False)
			CB111.Checked = IIf(dt.Rows(0).Item("proc_p") & "" <> "", True, False)
			TB110.Text = Trim(dt.Rows(0).Item("proc_s") & "")
			TB111.Text = Trim(dt.Rows(0).Item("proc_p") & "")
			' A proc_o of exactly "V" means the plain box is ticked. Any other value is free text
			' shown in TB152, and TB112 gets a copy.
			If Trim(dt.Rows(0).Item("proc_o") & "") = "V" Then
				CB112.Checked = True
				TB152.Text = ""
				TB112.Text = Trim(dt.Rows(0).Item("proc_o") & "")
			Else
				CB112.Checked = False
				TB152.Text = Trim(dt.Rows(0).Item("proc_o") & "")
				TB112.Text = Trim(dt.Rows(0).Item("proc_o") & "")
			End If

			CB113.Checked = IIf(dt.Rows(0).Item("check_y") & "" <> "", True, False)
			CB114.Checked = IIf(dt.Rows(0).Item("check_n") & "" <> "", True, False)
			TB113.Text = Trim(dt.Rows(0).Item("check_y") & "")
			TB114.Text = Trim(dt.Rows(0).Item("check_n") & "")

			TB153.Text = Trim(dt.Rows(0).Item("memo1") & "")
		Else
			bolNoData = False
		End If
	End Sub

	''' <summary>
	''' Edit-mode loader for Report7. It clears bolNoData first and makes a single lookup for this
	''' record's detail row with acvNo above 0. There is no separate memo-row query, unlike
	''' GetSelectDT1.
	''' </summary>
	Private Sub GetSelectDT2()
		bolNoData = False

		Dim objRpt7 As New BLLReport7

		Dim dt As Data.DataTable
		dt = objRpt7.GetSelectData(intAcmYear, intAcmNo, intAcvNo, intAcmNo1, intAcvNo1, intAcmNo2, _
								 intAcvNo2, intAcpPayYear, intAcpPayNo, intAcvSubNo, intAcpPayNo1, intAcvSubNo1, _
								 Nothing, " And acvNo > 0 ", Nothing, Nothing, Nothing, Nothing)
		If dt.Rows.Count > 0 Then
			bolNoData = True

			TB251.Text = dt.Rows(0).Item("acmMemo") & ""

			CB201.Text = ""
			CB202.Text = ""
			CB203.Text = ""
			CB204.Text = ""
			CB205.Text = ""
			CB206.Text = ""
			CB207.Text = ""
			CB208.Text = ""
			CB208.Text = ""
			CB209.Text = ""

			CB201.Checked = IIf(dt.Rows(0).Item("subsidy_y") & "" <> "", True, False)
			CB202.Checked = IIf(dt.Rows(0).Item("subsidy_n") & "" <> "", True, False)
			TB201.Text = Trim(dt.Rows(0).Item("subsidy_y") & "")
			TB202.Text = Trim(dt.Rows(0).Item("subsidy_n") & "")

			CB203.Checked = IIf(dt.Rows(0).Item("finish_y") & "" <> "", True, False)
			CB204.Checked = IIf(dt.Rows(0).Item("finish_n") & "" <> "", True, False)
			TB203.Text = Trim(dt.Rows(0).Item("finish_y") & "")
			TB204.Text = Trim(dt.Rows(0).Item("finish_n") & "")

			' "-1" is the value BtnSaveRpt7_Click stores when CB2060 is ticked. In that case only
			' CB2060 is set, and the bgt pair keeps whatever it held.
			If (dt.Rows(0).Item("bgt_y") & "") = "-1" Then
				CB2060.Checked = True
			Else
				CB205.Checked = IIf(dt.Rows(0).Item("bgt_y") & "" <> "", True, False)
				CB206.Checked = IIf(dt.Rows(0).Item("bgt_n") & "" <> "", True, False)
				TB205.Text = Trim(dt.Rows(0).Item("bgt_y") & "")
				TB206.Text = Trim(dt.Rows(0).Item("bgt_n") & "")
			End If

			TB252.Text = Trim(dt.Rows(0).Item("unfinishmemo") & "")

			' The same "-1" convention applies to check_y and CB2070.
			If (dt.Rows(0).Item("check_y") & "") = "-1" Then
				CB2070.Checked = True
			Else
				CB207.Checked = IIf(dt.Rows(0).Item("check_y") & "" <> "", True, False)
				CB208.Checked = IIf(dt.Rows(0).Item("check_n") & "" <> "", True, False)
				TB207.Text = Trim(dt.Rows(0).Item("check_y") & "")
				TB208.Text = Trim(dt.Rows(0).Item("check_n") & "")
			End If
			' BtnSaveRpt7_Click stores subsidykind as 1 or Null, so any non-empty value ticks
			' CB209.
			CB209.Checked = IIf(dt.Rows(0).Item("subsidykind") & "" <> "", True, False)

			TB253.Text = Trim(dt.Rows(0).Item("memo1") & "")
		Else
			bolNoData = False
		End If

	End Sub

	''' <summary>
	''' 相同單位帶入前一度資料
	''' </summary>
	''' <remarks></remarks>
	Private Sub GetDefValueOld()
		' Applies both default sets in one routine, chosen by unit prefix. Its Report6 defaults
		' differ from GetDefValue1: no end date is set, and CB104 and CB108 stay unticked.
		If Left(strOulCode, 4) = "0251" Then
			If GetPreviousSelectDT1() = "N" Then
				If Val(intAcmNo2 & "") > 0 Then
					CB101.Checked = True
					CB102.Checked = False
					TB101.Text = "V"
				Else
					CB101.Checked = False
					CB102.Checked = True
					TB102.Text = "V"
				End If
				CB103.Checked = False
				CB104.Checked = False
				CB105.Checked = False
				CB106.Checked = True
				TB106.Text = "V"
				CB107.Checked = False
				CB108.Checked = False
				CB109.Checked = False
				CB110.Checked = True
				TB110.Text = "V"
				CB111.Checked = False
				CB112.Checked = False
				CB113.Checked = False
				CB114.Checked = True
				TB114.Text = "V"
			End If
			LBRpt6.Visible = True
		ElseIf Left(strOulCode, 2) = "04" Then
			If GetPreviousSelectDT2() = "N" Then
				CB201.Checked = True
				TB201.Text = "V"
				CB202.Checked = False
				CB203.Checked = True
				TB203.Text = "V"
				CB204.Checked = False
				CB205.Checked = False
				CB206.Checked = True
				TB206.Text = "V"
				CB207.Checked = True
				TB207.Text = "V"
				CB208.Checked = False
			End If
			LBRpt7.Visible = True
		End If

	End Sub

	''' <summary>
	''' Defaults apply only for "0251" units, and only when GetPreviousSelectDT1 finds no earlier
	''' entry. gov_y is chosen when acmNo2 is above 0, otherwise gov_n. The end date becomes the
	''' year key followed by "/12/31". Each ticked box gets "V" in its paired text box, because the
	''' save sends the text.
	''' </summary>
	Private Sub GetDefValue1()
		If Left(strOulCode, 4) = "0251" Then
			If GetPreviousSelectDT1() = "N" Then
				If Val(intAcmNo2 & "") > 0 Then
					CB101.Checked = True
					CB102.Checked = False
					TB101.Text = "V"
				Else
					CB101.Checked = False
					CB102.Checked = True
					TB102.Text = "V"
				End If

				TB154.Text = CStr(intAcmYear) & "/12/31"
				CB103.Checked = False
				CB104.Checked = True
				TB104.Text = "V"
				CB105.Checked = False
				CB106.Checked = True
				TB106.Text = "V"
				CB107.Checked = False
				CB108.Checked = True
				TB108.Text = "V"
				CB109.Checked = False
				CB110.Checked = True
				TB110.Text = "V"
				CB111.Checked = False
				CB112.Checked = False
				CB113.Checked = False
				CB114.Checked = True
				TB114.Text = "V"

				' The memo comes from the query string only when neither an earlier entry nor a
				' memo-only row was found; otherwise GetPreviousSelectDT1 has already filled TB151.
				If Not bolNoData Then
					TB151.Text = strAcmMemo
				End If
			End If

			LBRpt6.Visible = True
		End If
	End Sub

	''' <summary>
	''' The Report7 counterpart, limited to "04" units. It follows the same rule: defaults and the
	''' query-string memo are used only when no earlier entry exists.
	''' </summary>
	Private Sub GetDefValue2()
		If Left(strOulCode, 2) = "04" Then
			If GetPreviousSelectDT2() = "N" Then
				CB201.Checked = True
				TB201.Text = "V"
				CB202.Checked = False
				CB203.Checked = True
				TB203.Text = "V"
				CB204.Checked = False
				CB205.Checked = False
				CB206.Checked = True
				TB206.Text = "V"
				CB207.Checked = True
				TB207.Text = "V"
				CB208.Checked = False

				If Not bolNoData Then
					TB251.Text = strAcmMemo
				End If
			End If
			LBRpt7.Visible = True
		End If
	End Sub

	''' <summary>
	''' Returns "Y" after filling the Report6 controls from an earlier entry, or "N" when none is
	''' found. It first reads the memo-only row, which sets bolNoData on a hit. On a miss it never
	''' resets the flag, so a memo-only hit stays visible to GetDefValue1.
	''' </summary>
	Private Function GetPreviousSelectDT1() As String
		Dim objRpt6 As New BLLReport6

		Dim dt As Data.DataTable
		dt = objRpt6.GetSelectData(intAcmYear, intAcmNo, 0, Val(intAcmNo1), 0, _
							 Val(intAcmNo2), 0, Val(intAcpPayYear), Val(intAcpPayNo), 0, _
							 Val(intAcpPayNo1), 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		If dt.Rows.Count > 0 Then
			TB151.Text = dt.Rows(0).Item("acmMemo") & ""
			bolNoData = True
		End If

		' Looks one level up from the deepest key present by zeroing that level. With acpPayNo1
		' set, the pay-level-1 keys are dropped. Otherwise, with acpPayNo set, all pay keys are
		' dropped, and so on down to acmNo2 and acmNo1. For example, acmNo1 3 with no deeper keys
		' looks up the main-level row with acmNo1 and acvNo1 0. Only a record with none of these
		' set is looked up by its exact keys.
		If intAcpPayNo1 > 0 Then
			dt = objRpt6.GetSelectData(intAcmYear, intAcmNo, intAcvNo, intAcmNo1, intAcvNo1, _
							 intAcmNo2, intAcvNo2, intAcpPayYear, intAcpPayNo, intAcvSubNo, _
							 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

		ElseIf intAcpPayNo > 0 Then
			dt = objRpt6.GetSelectData(intAcmYear, intAcmNo, intAcvNo, intAcmNo1, intAcvNo1, _
							 intAcmNo2, intAcvNo2, 0, 0, 0, _
							 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		ElseIf intAcmNo2 > 0 Then
			dt = objRpt6.GetSelectData(intAcmYear, intAcmNo, intAcvNo, intAcmNo1, intAcvNo1, _
							 0, 0, 0, 0, 0, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		ElseIf intAcmNo1 > 0 Then
			dt = objRpt6.GetSelectData(intAcmYear, intAcmNo, intAcvNo, 0, 0, _
							 0, 0, 0, 0, 0, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		Else
			dt = objRpt6.GetSelectData(intAcmYear, intAcmNo, intAcvNo, intAcmNo1, intAcvNo1, _
							 intAcmNo2, intAcvNo2, intAcpPayYear, intAcpPayNo, intAcvSubNo, _
							 intAcpPayNo1, intAcvSubNo1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

		End If

		' Unlike GetSelectDT1, these lookups add no acvNo filter, so a summary row with acvNo 0
		' can match and supply the values.
		If dt.Rows.Count > 0 Then
			bolNoData = True
			CB101.Checked = IIf(dt.Rows(0).Item("gov_y") & "" <> "", True, False)
			CB102.Checked = IIf(dt.Rows(0).Item("gov_n") & "" <> "", True, False)
			TB101.Text = Trim(dt.Rows(0).Item("gov_y") & "")
			TB102.Text = Trim(dt.Rows(0).Item("gov_n") & "")

			CB103.Checked = IIf(dt.Rows(0).Item("auth_a") & "" <> "", True, False)
			CB104.Checked = IIf(dt.Rows(0).Item("auth_s") & "" <> "", True, False)
			CB105.Checked = IIf(dt.Rows(0).Item("auth_o") & "" <> "", True, False)
			TB103.Text = Trim(dt.Rows(0).Item("auth_a") & "")
			TB104.Text = Trim(dt.Rows(0).Item("auth_s") & "")
			TB105.Text = Trim(dt.Rows(0).Item("auth_o") & "")

			CB106.Checked = IIf(dt.Rows(0).Item("report_y") & "" <> "", True, False)
			CB107.Checked = IIf(dt.Rows(0).Item("report_n") & "" <> "", True, False)
			TB106.Text = Trim(dt.Rows(0).Item("report_y") & "")
			TB107.Text = Trim(dt.Rows(0).Item("report_n") & "")

			CB108.Checked = IIf(dt.Rows(0).Item("judge_y") & "" <> "", True, False)
			CB109.Checked = IIf(dt.Rows(0).Item("judge_n") & "" <> "", True, False)
			TB108.Text = Trim(dt.Rows(0).Item("judge_y") & "")
			TB109.Text = Trim(dt.Rows(0).Item("judge_n") & "")


			CB110.Checked = IIf(dt.Rows(0).Item("proc_s") & "" <> "", True, False)
			CB111.Checked = IIf(dt.Rows(0).Item("proc_p") & "" <> "", True, False)
			TB110.Text = Trim(dt.Rows(0).Item("proc_s") & "")
			TB111.Text = Trim(dt.Rows(0).Item("proc_p") & "")
			If Trim(dt.Rows(0).Item("proc_o") & "") = "V" Then
				CB112.Checked = True
				TB152.Text = ""
				TB112.Text = Trim(dt.Rows(0).Item("proc_o") & "")
			Else
				CB112.Checked = False
				TB152.Text = Trim(dt.Rows(0).Item("proc_o") & "")
				TB112.Text = Trim(dt.Rows(0).Item("proc_o") & "")
			End If

			CB113.Checked = IIf(dt.Rows(0).Item("check_y") & "" <> "", True, False)
			CB114.Checked = IIf(dt.Rows(0).Item("check_n") & "" <> "", True, False)
			TB113.Text = Trim(dt.Rows(0).Item("check_y") & "")
			TB114.Text = Trim(dt.Rows(0).Item("check_n") & "")

			TB153.Text = Trim(dt.Rows(0).Item("memo1") & "")
			Return "Y"
		Else
			Return "N"
		End If
	End Function

	''' <summary>
	''' Report7 counterpart of GetPreviousSelectDT1, with the same memo-first read and the same
	''' ladder of parent-level lookups. It returns "Y" or "N" in the same way.
	''' </summary>
	Private Function GetPreviousSelectDT2() As String
		Dim objRpt7 As New BLLReport7

		Dim dt As Data.DataTable

		dt = objRpt7.GetSelectData(intAcmYear, intAcmNo, 0, Val(intAcmNo1), 0, _
							 Val(intAcmNo2), 0, Val(intAcpPayYear), Val(intAcpPayNo), 0, _
							 Val(intAcpPayNo1), 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

		If dt.Rows.Count > 0 Then
			TB251.Text = dt.Rows(0).Item("acmMemo") & ""
			bolNoData = True
		End If

		If intAcpPayNo1 > 0 Then
			dt = objRpt7.GetSelectData(intAcmYear, intAcmNo, intAcvNo, intAcmNo1, intAcvNo1, _
							 intAcmNo2, intAcvNo2, intAcpPayYear, intAcpPayNo, intAcvSubNo, _
							 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

		ElseIf intAcpPayNo > 0 Then
			dt = objRpt7.GetSelectData(intAcmYear, intAcmNo, intAcvNo, intAcmNo1, intAcvNo1, _
							 intAcmNo2, intAcvNo2, 0, 0, 0, _
							 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		ElseIf intAcmNo2 > 0 Then
			dt = objRpt7.GetSelectData(intAcmYear, intAcmNo, intAcvNo, intAcmNo1, intAcvNo1, _
							 0, 0, 0, 0, 0, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		ElseIf intAcmNo1 > 0 Then
			dt = objRpt7.GetSelectData(intAcmYear, intAcmNo, intAcvNo, 0, 0, _
							 0, 0, 0, 0, 0, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		Else
			dt = objRpt7.GetSelectData(intAcmYear, intAcmNo, intAcvNo, intAcmNo1, intAcvNo1, _
							 intAcmNo2, intAcvNo2, intAcpPayYear, intAcpPayNo, intAcvSubNo, _
							 intAcpPayNo1, intAcvSubNo1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		End If

		If dt.Rows.Count > 0 Then
			bolNoData = True

			CB201.Text = ""
			CB202.Text = ""
			CB203.Text = ""
			CB204.Text = ""
			CB205.Text = ""
			CB206.Text = ""
			CB207.Text = ""
			CB208.Text = ""
			CB209.Text = ""

			CB201.Checked = IIf(dt.Rows(0).Item("subsidy_y") & "" <> "", True, False)
			CB202.Checked = IIf(dt.Rows(0).Item("subsidy_n") & "" <> "", True, False)
			TB201.Text = Trim(dt.Rows(0).Item("subsidy_y") & "")
			TB202.Text = Trim(dt.Rows(0).Item("subsidy_n") & "")

			CB203.Checked = IIf(dt.Rows(0).Item("finish_y") & "" <> "", True, False)
			CB204.Checked = IIf(dt.Rows(0).Item("finish_n") & "" <> "", True, False)
			TB203.Text = Trim(dt.Rows(0).Item("finish_y") & "")
			TB204.Text = Trim(dt.Rows(0).Item("finish_n") & "")

			' "-1" in bgt_y (and check_y below) stands for CB2060 (CB2070), as in GetSelectDT2.
			CB205.Checked = IIf(dt.Rows(0).Item("bgt_y") & "" <> "", True, False)
			CB206.Checked = IIf(dt.Rows(0).Item("bgt_n") & "" <> "", True, False)
			TB205.Text = Trim(dt.Rows(0).Item("bgt_y") & "")
			TB206.Text = Trim(dt.Rows(0).Item("bgt_n") & "")
			' TB205 is checked after it is filled, so a stored "-1" ticks CB2060 and the sentinel
			' is then cleared from the visible box and CB205.
			CB2060.Checked = (TB205.Text = "-1")
			If CB2060.Checked Then CB205.Checked = False : TB205.Text = ""

			TB252.Text = Trim(dt.Rows(0).Item("unfinishmemo") & "")

			CB207.Checked = IIf(dt.Rows(0).Item("check_y") & "" <> "", True, False)
			CB208.Checked = IIf(dt.Rows(0).Item("check_n") & "" <> "", True, False)
			CB209.Checked = IIf(dt.Rows(0).Item("subsidykind") & "" <> "", True, False)
			TB207.Text = Trim(dt.Rows(0).Item("check_y") & "")
			TB208.Text = Trim(dt.Rows(0).Item("check_n") & "")
			CB2070.Checked = (TB207.Text = "-1")
			If CB2070.Checked Then CB207.Checked = False : TB207.Text = ""

			TB253.Text = Trim(dt.Rows(0).Item("memo1") & "")
			Return "Y"
		Else
			Return "N"
		End If

	End Function

	''' <summary>
	''' Builds, without running it, an insert-select text for Report6. The select chains left joins
	''' from actVisa through actVisa1, actVisa2 and actPayVisa to actPayVisa1, each restricted to
	''' intAcmNoPrv. Form values are spliced into the text as quoted literals.
	''' </summary>
	Private Function GetSetReport6DataSql(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer) As String
		Dim strSql As String

		Dim strContractEDate As String = ""
		If Trim(TB154.Text) <> "" Then
			strContractEDate = WebDateFun.StrToDate(TB154.Text, 0) & ""
		End If

		' 先拿acmNoPrv的資料塞入 Report6 內, 用acvNo是否=0 判斷是修正前的資料 Begin
		strSql = " Insert Into Report6 ( " & _
				" acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2 " & _
				"	 , acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1 " & _
				"	 , acmNoPrv, PayName, acmMemo, V2Money  " & _
				"	 , ContractDate, ContractBDate, ContractEDate, PlanName " & _
				"	 , AcpPayMoney, VisaMoney, ReserveMoney, TotalMoney  " & _
				"	 , gov_y, gov_n, auth_a, auth_s, auth_o, report_y, report_n " & _
				"	 , judge_y, judge_n, proc_s, proc_p, proc_o, check_y, check_n " & _
				"	 , memo1, CreateUser, LoginUser " & _
				" 	   ) " & vbNewLine
		' Each key is taken from the deepest joined table that has a row, through nested IsNull.
		' For example, a V row with a matching V1 row but no V2 row takes acmNo1 from V1 and gets
		' acmNo2 0.
		strSql += " Select " & vbNewLine & _
				"	 IsNull(IsNull(IsNull(IsNull(PV1.acmYear, PV.acmYear), V2.acmYear), V1.acmYear), V.acmYear) As acmYear " & vbNewLine & _
				"	 , IsNull(IsNull(IsNull( IsNull(PV1.acmNo, PV.acmNo) , V2.acmNo), V1.acmNo), V.acmNo) As acmNo   " & vbNewLine & _
				"	 , IsNull(IsNull(IsNull( IsNull(PV1.acvNo, PV.acvNo) , V2.acvNo), V1.acvNo), V.acvNo) As acvNo      " & vbNewLine & _
				"	 , IsNull(IsNull(IsNull( IsNull(PV1.acmNo1, PV.acmNo1) , V2.acmNo1), V1.acmNo1),0) As acmYear      " & vbNewLine & _
				"	 , IsNull(IsNull(IsNull( IsNull(PV1.acvNo1, PV.acvNo1) , V2.acvNo1), V1.acvNo1),0) As acvNo1      " & vbNewLine & _
				"        , IsNull(IsNull( IsNull(PV1.acmNo2, PV.acmNo2) , V2.acmNo2),0)  As acmNo2      " & vbNewLine & _
				"        , IsNull(IsNull( IsNull(PV1.acvNo2, PV.acvNo2) , V2.acvNo2),0)  As acmNo2      " & vbNewLine & _
				"        , IsNull(IsNull(PV1.acpPayYear, PV.acpPayYear),0)  As acpPayYear      " & vbNewLine & _
				"	 , IsNull( IsNull(PV1.acpPayNo, PV.acpPayNo) , 0) As acpPayNo " & vbNewLine & _
				"	,IsNull( IsNull(PV1.acvSubNo, PV.acvSubNo) , 0) As acvSubNo      " & vbNewLine & _
				"	 , IsNull( PV1.acpPayNo1 , 0) As acpPayNo " & vbNewLine & _
				"	,IsNull( PV1.acvSubNo1 , 0) As acvSubNo    " & vbNewLine & _
				"	 , IsNull(IsNull(IsNull( IsNull(PV1.acmNoPrv, PV.acmNoPrv) , V2.acmNoPrv), V1.acmNoPrv), V.acmNoPrv) As acmNoPrv       " & vbNewLine & _
				"	 , Null, " & Trim(TB151.Text) & ", Null  " & vbNewLine & _
				"           , Null, Null, '" & Trim(strContractEDate) & "' , Null " & vbNewLine & _
				"           , Null, Null, Null, Null  " & vbNewLine & _
				"           , '" & TB101.Text & "','" & TB102.Text & "', '" & TB103.Text & "', '" & TB104.Text & "','" & TB105.Text & "','" & TB106.Text & "', '" & TB107.Text & "' " & vbNewLine & _
				"           , '" & TB108.Text & "','" & TB109.Text & "', '" & TB110.Text & "','" & TB111.Text & "', '" & IIf(Trim(TB152.Text) = "", TB112.Text, Trim(TB152.Text)) & "' , '" & TB113.Text & "''" & TB114.Text & "' " & vbNewLine & _
				"           , '" & TB153.Text & "', Null, Null  " & vbNewLine & _
				"" & vbNewLine & _
				"" & vbNewLine & _
				"  From " & vbNewLine & _
				"       ( Select  *  From actVisa  " & vbNewLine & _
				"                       Where acmYear=" & intAcmYear & " And acmNo= " & intAcmNoPrv & vbNewLine & _
				"                                And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) ='') V " & vbNewLine & _
				"   Left Join  " & vbNewLine & _
				"       ( Select  *  From actVisa1  " & vbNewLine & _
				"                       Where acmYear=" & intAcmYear & " And acmNo= " & intAcmNoPrv & vbNewLine & _
				"                                And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) ='') V1 " & vbNewLine & _
				"       On  V.acmYear=V1.acmYear and V.acmNo=V1.acmNo and V.acvNo=V1.acvNo   " & vbNewLine & _
				"   Left Join  " & vbNewLine & _
				"       ( Select  *  From actVisa2  " & vbNewLine & _
				"                       Where acmYear=" & intAcmYear & " And acmNo= " & intAcmNoPrv & vbNewLine & _
				"                                And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) ='') V2 " & vbNewLine & _
				"       V2 On  V2.acmYear=IsNull(V1.acmYear, V.acmYear) and V2.acmNo=IsNull(V1.acmNo, V.acmNo)  and V2.acvNo=IsNull(V1.acvNo, V.acvNo)  " & vbNewLine & _
				"                   And V2.acmNo1=IsNull(V1.acmNo1,0) And V2.acvNo1=IsNull(V1.acvNo1,0)  " & vbNewLine & _
				"  Left  Join  " & vbNewLine & _
				"       ( Select  *  From actPayVisa  " & vbNewLine & _
				"                       Where acmYear=" & intAcmYear & " And acmNo= " & intAcmNoPrv & vbNewLine & _
				"                                And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) ='') PV " & vbNewLine & _
				"       On  PV.acmYear=IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) and PV.acmNo=IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  and PV.acvno=IsNull(IsNull(V2.acvNo, v1.acvno), V.acvNo)   " & vbNewLine & _
				"       And PV.acmNo1=IsNull(IsNull(V2.acmNo1, V1.acmNo1),0) And PV.acvNo1=IsNull(IsNull(V2.acvNo2, V1.acvNo1),0) and PV.acmNo2=Isnull(V2.acmno2, 0) and PV.acvNo2=isnull(V2.acvno2,0)  " & vbNewLine & _
				"   Left Join  " & vbNewLine & _
				"       ( Select  *  From actPayVisa1  " & vbNewLine & _
				"                       Where acmYear=" & intAcmYear & " And acmNo= " & intAcmNoPrv & vbNewLine & _
				"                                And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) ='') PV1 " & vbNewLine & _
				"   On  PV1.acmYear = PV.acmYear and PV1.acmno=PV.acmNo  and PV1.acvno=PV.acvNo  " & vbNewLine & _
				"   And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1  " & vbNewLine & _
				"   And PV1.acmNo2=PV.acmNo2  and PV1.acvNo2=PV.acvNo2  " & vbNewLine & _
				"   And PV1.acpPayYear=PV.acmYear And PV1.acpPayNo = PV.acpPayNo and PV1.acvSubNo=PV.acvSubNo  "

		GetSetReport6DataSql = strSql
	End Function


	''' <summary>
	''' Builds the same join chain as GetSetReport6DataSql, but with the Report7 column list and the
	''' TB2xx values spliced in as literals. Like that routine, it only returns the text.
	''' </summary>
	Private Function GetSetReport7DataSql() As String
		Dim strSql As String

		Dim strContractEDate As String = ""
		If Trim(TB154.Text) <> "" Then
			strContractEDate = WebDateFun.StrToDate(TB154.Text, 0) & ""
		End If

		' 先拿acmNoPrv的資料塞入 Report7 內, 用acvNo是否=0 判斷是修正前的資料 Begin
		strSql = " Insert Into Report7 ( " & _
				" acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear " & _
				" , acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acmNoPrv, OulName   " & vbNewLine & _
				"	 , acmMemo, PlanName, subsidy_y, subsidy_n, PayMoney, KeepMoney   " & vbNewLine & _
				"	 , TotalMoney, finish_y, finish_n, bgt_y, bgt_n, unfinishmemo, ReturnMoney  " & vbNewLine & _
				"	 , markdate, check_y, check_n, memo1         " & vbNewLine & _
				"       ) " & vbNewLine
		' The key expressions match GetSetReport6DataSql; only the trailing value list changes to
		' the Report7 fields.
		strSql += " Select " & vbNewLine & _
				"	 IsNull(IsNull(IsNull(IsNull(PV1.acmYear, PV.acmYear), V2.acmYear), V1.acmYear), V.acmYear) As acmYear " & vbNewLine & _
				"	 , IsNull(IsNull(IsNull( IsNull(PV1.acmNo, PV.acmNo) , V2.acmNo), V1.acmNo), V.acmNo) As acmNo   " & vbNewLine & _
				"	 , IsNull(IsNull(IsNull( IsNull(PV1.acvNo, PV.acvNo) , V2.acvNo), V1.acvNo), V.acvNo) As acvNo      " & vbNewLine & _
				"	 , IsNull(IsNull(IsNull( IsNull(PV1.acmNo1, PV.acmNo1) , V2.acmNo1), V1.acmNo1),0) As acmYear      " & vbNewLine & _
				"	 , IsNull(IsNull(IsNull( IsNull(PV1.acvNo1, PV.acvNo1) , V2.acvNo1), V1.acvNo1),0) As acvNo1      " & vbNewLine & _
				"        , IsNull(IsNull( IsNull(PV1.acmNo2, PV.acmNo2) , V2.acmNo2),0)  As acmNo2      " & vbNewLine & _
				"        , IsNull(IsNull( IsNull(PV1.acvNo2, PV.acvNo2) , V2.acvNo2),0)  As acmNo2      " & vbNewLine & _
				"        , IsNull(IsNull(PV1.acpPayYear, PV.acpPayYear),0)  As acpPayYear      " & vbNewLine & _
				"	 , IsNull( IsNull(PV1.acpPayNo, PV.acpPayNo) , 0) As acpPayNo " & vbNewLine & _
				"	,IsNull( IsNull(PV1.acvSubNo, PV.acvSubNo) , 0) As acvSubNo      " & vbNewLine & _
				"	 , IsNull( PV1.acpPayNo1 , 0) As acpPayNo " & vbNewLine & _
				"	,IsNull( PV1.acvSubNo1 , 0) As acvSubNo    " & vbNewLine & _
				"	 , IsNull(IsNull(IsNull( IsNull(PV1.acmNoPrv, PV.acmNoPrv) , V2.acmNoPrv), V1.acmNoPrv), V.acmNoPrv) As acmNoPrv       " & vbNewLine & _
				"	 , Null " & vbNewLine & _
				"           , " & Trim(TB251.Text) & ", Null,  '" & TB201.Text & "' , '" & TB202.Text & "', Null  , Null " & vbNewLine & _
				"           , Null , '" & TB203.Text & "', '" & TB204.Text & "', '" & TB205.Text & "', '" & TB206.Text & "' '" & TB252.Text & "', Null  " & vbNewLine & _
				"   , Null, '" & TB207.Text & "', '" & TB208.Text & "',  '" & TB253.Text & "' " & vbNewLine & _
				"" & vbNewLine & _
				"" & vbNewLine & _
				"  From " & vbNewLine & _
				"       ( Select  *  From actVisa  " & vbNewLine & _
				"                       Where acmYear=" & intAcmYear & " And acmNo= " & intAcmNoPrv & vbNewLine & _
				"                                And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) ='') V " & vbNewLine & _
				"   Left Join  " & vbNewLine & _
				"       ( Select  *  From actVisa1  " & vbNewLine & _
				"                       Where acmYear=" & intAcmYear & " And acmNo= " & intAcmNoPrv & vbNewLine & _
				"                                And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) ='') V1 " & vbNewLine & _
				"       On  V.acmYear=V1.acmYear and V.acmNo=V1.acmNo and V.acvNo=V1.acvNo   " & vbNewLine & _
				"   Left Join  " & vbNewLine & _
				"       ( Select  *  From actVisa2  " & vbNewLine & _
				"                       Where acmYear=" & intAcmYear & " And acmNo= " & intAcmNoPrv & vbNewLine & _
				"                                And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) ='') V2 " & vbNewLine & _
				"       V2 On  V2.acmYear=IsNull(V1.acmYear, V.acmYear) and V2.acmNo=IsNull(V1.acmNo, V.acmNo)  and V2.acvNo=IsNull(V1.acvNo, V.acvNo)  " & vbNewLine & _
				"                   And V2.acmNo1=IsNull(V1.acmNo1,0) And V2.acvNo1=IsNull(V1.acvNo1,0)  " & vbNewLine & _
				"  Left  Join  " & vbNewLine & _
				"       ( Select  *  From actPayVisa  " & vbNewLine & _
				"                       Where acmYear=" & intAcmYear & " And acmNo= " & intAcmNoPrv & vbNewLine & _
				"                                And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) ='') PV " & vbNewLine & _
				"       On  PV.acmYear=IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) and PV.acmNo=IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  and PV.acvno=IsNull(IsNull(V2.acvNo, v1.acvno), V.acvNo)   " & vbNewLine & _
				"       And PV.acmNo1=IsNull(IsNull(V2.acmNo1, V1.acmNo1),0) And PV.acvNo1=IsNull(IsNull(V2.acvNo2, V1.acvNo1),0) and PV.acmNo2=Isnull(V2.acmno2, 0) and PV.acvNo2=isnull(V2.acvno2,0)  " & vbNewLine & _
				"   Left Join  " & vbNewLine & _
				"       ( Select  *  From actPayVisa1  " & vbNewLine & _
				"                       Where acmYear=" & intAcmYear & " And acmNo= " & intAcmNoPrv & vbNewLine & _
				"                                And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) ='') PV1 " & vbNewLine & _
				"   On  PV1.acmYear = PV.acmYear and PV1.acmno=PV.acmNo  and PV1.acvno=PV.acvNo  " & vbNewLine & _
				"   And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1  " & vbNewLine & _
				"   And PV1.acmNo2=PV.acmNo2  and PV1.acvNo2=PV.acvNo2  " & vbNewLine & _
				"   And PV1.acpPayYear=PV.acmYear And PV1.acpPayNo = PV.acpPayNo and PV1.acvSubNo=PV.acvSubNo  "

		GetSetReport7DataSql = strSql
	End Function

	''' <summary>
	''' Saves the Report7 fields, either group-wide from a generated base query or for this record
	''' alone through BLLReport7. Both paths share one transaction.
	''' </summary>
	Protected Sub BtnSaveRpt7_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSaveRpt7.Click
		Dim objConn As SqlClient.SqlConnection
		Dim objCmd As SqlClient.SqlCommand
		Dim tran As SqlClient.SqlTransaction

		MyToolFun.SQLDBTool.CheckConnection(objCmd, tran, objConn, objCmd, tran, objConn)

		Dim i As Integer = 0
		Dim objRpt7 As New BLLReport7


		Try
			' The special checkboxes are written into the text boxes before the parameters are
			' built, because only the text is saved. TB205 or TB207 gets "-1" and the partner box
			' is cleared, which the loaders then read back as CB2060 or CB2070.
			If CB2060.Checked Then
				TB205.Text = "-1"
				TB206.Text = ""
			End If
			If CB2070.Checked Then
				TB207.Text = "-1"
				TB208.Text = ""
			End If
			' 塞入 Report7 內
			If CBRpt7.Checked Then
				Dim strSql As String
				Dim strWordNum As String
				strSql = " Select " & _
						"IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum " & _
						", (Select acmNo From actMain MD Where MD.acmYear=M.acmYear " & _
						"   And  MD.acmWordNum  =IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) " & _
						" ) As acmNo " & _
						"From actMain M Where M.acmYear = " & intAcmYear & " And M.acmNo= " & intAcmNo
				' Uses the same group word-number and head-record lookup as BtnSaveRpt6_Click.
				Dim dtWordnum As Data.DataTable = MsDbFun.GetDbTable(strSql, Nothing, Nothing, Nothing, -1)
				' 取acmWordNum「相同收支編號」Begin
				If dtWordnum.Rows.Count > 0 Then
					strWordNum = dtWordnum.Rows(0).Item("acmWordNum") & ""
					i = Val(dtWordnum.Rows(0).Item("acmNo") & "")
				End If
				If i = 0 Then
					i = intAcmNo
				End If

				' The SQL text returned here becomes derived table DS below. It must expose the
				' acmYear, acmNo, acvNo and deeper key columns the select reads; Null keys are
				' turned into 0 there.
				Dim strSql7 As String = BaseFun.NewBaseSQL(Nothing, Nothing, intAcmYear, Nothing, strWordNum, _
														Nothing, Nothing, Nothing, Nothing, Nothing)

				' Removes every Report7 row of the group before the insert, inside the same batch
				' and transaction.
				strSql = " Delete From Report7 Where acmYear=" & intAcmYear & _
				" And acmNo in (Select acmNo From actMain Where acmYear=" & intAcmYear & _
				" And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) ='" & Replace(strWordNum, "'", "''") & "' )  ;"
				strSql &= " Insert Into Report7 ( " & _
						" acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2 " & _
						" , acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1 " & _
						" , acmNoPrv   " & _
						" , OulName , acmMemo , PlanName" & _
						" , subsidy_y , subsidy_n , PayMoney" & _
						" , KeepMoney , TotalMoney " & _
						" , finish_y, finish_n , bgt_y , bgt_n" & _
						" , unfinishmemo , ReturnMoney , markdate" & _
						" , check_y , check_n , Memo1,subsidykind                      " & _
						" 	   ) " & vbNewLine
				' Every group row gets the same form values. DISTINCT keeps one row per key set,
				' and subsidykind is spliced in as 1 or Null depending on CB209.
				strSql &= " Select Distinct DS.acmYear, DS.acmNo, DS.acvNo " & _
						"           , IsNull(DS.acmNo1,0) As acmNo1, IsNull(DS.acvNo1,0) As acvNo1, IsNull(DS.acmNo2,0) As acmNo2 , IsNull(DS.acvNo2,0) As acvNo2 " & _
						"           , IsNull(DS.acpPayYear,0) As acpPayYear, IsNull(DS.acpPayNo,0) As acpPayNo, IsNull(DS.acvSubNo,0) As acvSubNo " & _
						"           , IsNull(DS.acpPayNo1,0) As acpPayNo1 , IsNull(DS.acvSubNo1,0) As acvSubNo1  " & _
						"           , Null  " & _
						"           , Null, @rptAcmMemo, Null " & vbNewLine & _
						"           , @rptTB201" & vbNewLine & _
						"           , @rptTB202" & vbNewLine & _
						"           , Null " & vbNewLine & _
						"           , Null, Null " & vbNewLine & _
						"           , @rptTB203" & vbNewLine & _
						"           , @rptTB204" & vbNewLine & _
						"           , @rptTB205" & vbNewLine & _
						"           , @rptTB206" & vbNewLine & _
						"           , @rptTB252" & vbNewLine & _
						"           , Null, Null " & vbNewLine & _
						"           , @rptTB207" & vbNewLine & _
						"           , @rptTB208" & vbNewLine & _
						"           , @rptTB253" & vbNewLine & _
						"           , " & IIf(CB209.Checked, "1", "Null") & vbNewLine & _
						"   From  (  " & vbNewLine & _
						strSql7 & " ) DS   "

				Dim objCmd1 As Data.SqlClient.SqlCommand = objCmd
				objCmd1.Parameters.Clear()
				With objCmd1.Parameters
					.Add(New SqlClient.SqlParameter("@EDate", SqlDbType.DateTime, 0))
					objCmd.Parameters("@EDate").Value = Date.Today.Date

					.Add(New SqlClient.SqlParameter("@AcmYear", SqlDbType.SmallInt, 0))
					objCmd.Parameters("@AcmYear").Value = intAcmYear
					If strWordNum <> vbNullString Then
						.Add(New SqlClient.SqlParameter("@parAcmWordNum", SqlDbType.VarChar, 0))
						objCmd.Parameters("@parAcmWordNum").Value = strWordNum
					End If
					If strOulCode <> vbNullString Then
						.Add(New SqlClient.SqlParameter("@parOulCode", SqlDbType.VarChar, 0))
						' Report7 matches units by their first two characters, so "043702" gives
						' "04%", whereas BtnSaveRpt6_Click passes the full code followed by "%".
						objCmd.Parameters("@parOulCode").Value = Left(strOulCode, 2) & "%"
					End If

					' Blank fields go in as DBNull, and a CB2060 or CB2070 tick arrives here as
					' "-1".
					.AddWithValue("@rptAcmMemo", TB251.Text)
					.AddWithValue("@rptTB201", IIf(Trim(TB201.Text) = "", DBNull.Value, TB201.Text))
					.AddWithValue("@rptTB202", IIf(Trim(TB202.Text) = "", DBNull.Value, TB202.Text))
					.AddWithValue("@rptTB203", IIf(Trim(TB203.Text) = "", DBNull.Value, TB203.Text))
					.AddWithValue("@rptTB204", IIf(Trim(TB204.Text) = "", DBNull.Value, TB204.Text))
					.AddWithValue("@rptTB205", IIf(Trim(TB205.Text) = "", DBNull.Value, TB205.Text))
					.AddWithValue("@rptTB206", IIf(Trim(TB206.Text) = "", DBNull.Value, TB206.Text))
					.AddWithValue("@rptTB252", IIf(Trim(TB252.Text) = "", DBNull.Value, TB252.Text))
					.AddWithValue("@rptTB207", IIf(Trim(TB207.Text) = "", DBNull.Value, TB207.Text))
					.AddWithValue("@rptTB208", IIf(Trim(TB208.Text) = "", DBNull.Value, TB208.Text))
					.AddWithValue("@rptTB253", IIf(Trim(TB253.Text) = "", DBNull.Value, TB253.Text))

				End With
				objCmd1.CommandText = strSql
				objCmd1 = Nothing
				MsDbFun.GetDbVal(objCmd, Nothing, Nothing, -1)
			Else
				' This branch passes intAcmNo as both the second and the third argument, where
				' BtnSaveRpt6_Click passes intAcmNoPrv third. It also skips the -1 mapping for
				' missing parent numbers.
				objRpt7.DeleteData(intAcmYear, intAcmNo, intAcmNo, intAcvNo, intAcmNo1, intAcvNo1, Val(intAcmNo2), intAcvNo2, intAcpPayYear, Val(intAcpPayNo), intAcvSubNo, Val(intAcpPayNo1), intAcvSubNo1, objCmd, objConn, tran)

				' 新的此筆資料
				objRpt7.InsertData(intAcmYear, intAcmNo, intAcmNo, intAcvNo, intAcmNo1, intAcvNo1, Val(intAcmNo2), intAcvNo2, intAcpPayYear, Val(intAcpPayNo), intAcvSubNo, Val(intAcpPayNo1), intAcvSubNo1, Nothing, TB251.Text, Nothing, _
						  TB201.Text, TB202.Text, 0, 0, 0, TB203.Text, TB204.Text, TB205.Text, TB206.Text, TB252.Text, 0, Nothing, TB207.Text, TB208.Text, TB253.Text, IIf(CB209.Checked, "1", Nothing), objCmd, objConn, tran)
			End If

			' As in BtnSaveRpt6_Click, the commit happens only after every step succeeds, and any
			' exception rolls the whole save back.
			tran.Commit()
			LBRpt7.Visible = False
			WebMsgFun.Show("存檔成功")
		Catch ex As Exception
			tran.Rollback()
			WebMsgFun.Show(ex.Message)
		Finally
			objCmd.Dispose()
			MsDbFun.CloseConn(objConn)
		End Try
		objRpt7 = Nothing

	End Sub

	''' <summary>
	''' Deletes the group's Report6 rows whose deeper keys are all 0, which keeps any row with a
	''' nonzero acmNo1, acmNo2 or pay key. It runs through MsDbFun helpers, not the connection and
	''' transaction used by the save handlers.
	''' </summary>
	Protected Sub BtnSaveRpt8_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSaveRpt8.Click
		Dim strWordNum As String
		Dim strSql As String = " Select  IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) As acmWordNum" & _
					" From actMain Where acmYear = " & intAcmYear & " And acmNo= " & intAcmNo
		Try
			' A missing or null word number becomes "", and the embedded quotes are doubled before
			' it is spliced into the delete.
			strWordNum = MsDbFun.GetDbVal(strSql, Nothing, Nothing, Nothing, -1) & ""
			strSql = " Delete From Report6 Where acmYear=" & intAcmYear & _
					" And acmNo in (Select acmNo From actMain Where acmYear=" & intAcmYear & _
					" And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) ='" & Replace(strWordNum, "'", "''") & "' ) " & _
					"  And acmNo1=0 and acvNo1=0 And acmNo2=0 And acvNo2=0 And acpPayYear =0 And acpPayNo=0 And acvSubNo=0 And acpPayNo1=0 And acvSubNo1=0 ;"
			MsDbFun.GetDbExec(strSql, Nothing, Nothing, Nothing, -1)
			WebMsgFun.Show("整筆套用資料已刪除。")
		Catch ex As Exception
			WebMsgFun.Show(ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Deletes every Report7 row of the group, with no key filter, unlike the Report6 delete
	''' button.
	''' </summary>
	Protected Sub BtnSaveRpt9_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSaveRpt9.Click
		Dim strWordNum As String
		Dim strSql As String = " Select  IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) As acmWordNum" & _
					" From actMain Where acmYear = " & intAcmYear & " And acmNo= " & intAcmNo
		Try
			strWordNum = MsDbFun.GetDbVal(strSql, Nothing, Nothing, Nothing, -1) & ""
			strSql = " Delete From Report7 Where acmYear=" & intAcmYear & _
					" And acmNo in (Select acmNo From actMain Where acmYear=" & intAcmYear & _
					" And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) ='" & Replace(strWordNum, "'", "''") & "' )  "
			MsDbFun.GetDbExec(strSql, Nothing, Nothing, Nothing, -1)
			WebMsgFun.Show("整筆套用資料已刪除。")
		Catch ex As Exception
			WebMsgFun.Show(ex.Message)
		End Try
	End Sub

End Class
