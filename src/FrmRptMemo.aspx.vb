Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports DB.LSBAct.DAT
Imports ToolsFun
Imports MyToolFun

Partial Public Class FrmRptMemo
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set by BindGrid1Data so that DataGrid1.DataBind runs once in Page_PreRender, after every
    ''' event handler of the request has had the chance to change the page, selection or data
    ''' source.
    ''' </summary>
    Dim BindFlag As Boolean = False
    ''' <summary>
    ''' Year and code of a record just inserted by BtnSave_Click; as plain page fields they last
    ''' only for the current request, and Page_PreRender uses a non-zero year to move the grid onto
    ''' the new record and then resets it to 0.
    ''' </summary>
    Dim intAddRptYear As Integer
    Dim strAddRptCode As String

    ''' <summary>
    ''' Working year taken from the session on every load; it is the year written by inserts and
    ''' updates and the year searched for by TBSearchSql_TextChanged.
    ''' </summary>
    Dim intDefYear As Integer
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '檢查使用者所選的功能之Session是否存在
        BasicData.CheckSession(Me, Session("Default_UserName"), 1)

        ' Read on every request, postbacks included, because the save, update and search handlers
        ' that run after Page_Load depend on it.
        intDefYear = Session("Default_Year")

        If Not IsPostBack Then
            ' Returning false from onclick cancels the postback, so the delete only reaches the
            ' server after both confirmations are accepted.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")

            ' Only the first load binds here; postbacks rebind through the handlers or
            ' Page_PreRender, and the grid state otherwise comes back from view state.
            Call BindGrid1Data()

            Call BtnSaveStatus()
        End If
    End Sub

    ''' <summary>
    ''' Central refresh step driven by ViewState("strWorkStatus"): "search" reloads and shows the
    ''' first matching row, add/edit only re-mark the selected row, and any other state (including
    ''' "" and "save") shows the selected or newly added record in the detail controls.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        If BindFlag = True Then
            DataGrid1.DataBind()
            BindFlag = False
        End If
        '新增完跳到輸入資料那筆
        If Me.ViewState("strWorkStatus") = "search" Then
            ' The search dialog fills TBFindSql and BtnSearch_Click reset the grid to page 0, so
            ' this reload applies the new filter before the first row is shown.
            Call BindGrid1Data()
            Me.ViewState("strWorkStatus") = ""
            DataGrid1.DataBind()
            If DataGrid1.Items.Count > 0 Then
                Call CheckGrid1IndexValide()
                ' Cell 0 of the selected row is overwritten with "V" as the visible selection
                ' marker; CheckGrid1IndexValide has just made SelectedIndex a valid item index, so
                ' this lookup cannot go out of range.
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                ' Cells 1 and 2 hold the record's year and code, which together identify the
                ' record to reload into the detail controls.
                Call GetCurrentData(CInt(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text), DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text)
            Else
            End If
        ElseIf Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            If DataGrid1.Items.Count > 0 Then
                Call CheckGrid1IndexValide()
                ' A non-zero year means a record was inserted during this request, so the grid
                ' jumps to wherever that record falls in the current filter and order instead of
                ' keeping the old selection.
                If intAddRptYear <> 0 Then
                    Call MoveToCurrentData(intAddRptYear, strAddRptCode, , TBFindSql.Value, TBOrderTxt.Value)
                    intAddRptYear = 0
                Else
                    Call GetCurrentData(CInt(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text), DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text)
                End If
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            Else
                ' With an empty grid there is nothing to show, so the memo box is blanked.
                Call TxtClear()
            End If
            ' Leaving add/edit/save/cancel behind returns the page to plain browse state for the
            ' next postback.
            Me.ViewState("strWorkStatus") = ""
        Else
            If DataGrid1.Items.Count > 0 Then
                ' While adding or editing, the detail controls hold the user's unsaved input, so
                ' only the row marker is refreshed and no record is reloaded.
                Call CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            End If
        End If

        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then '新增時不查
            If DataGrid1.Items.Count > 0 Then
            End If
        End If

        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then '新增時不查
            Call CheckBtnFun()
        End If
    End Sub
    ''' <summary>
    ''' Clamps SelectedIndex into 0..Items.Count-1, for example 5 items with index 7 becomes 4 and
    ''' index -1 becomes 0; callers only use it when the grid has at least one item.
    ''' </summary>
    Private Sub CheckGrid1IndexValide()
        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1 : Exit Sub
        If DataGrid1.SelectedIndex < 0 Then DataGrid1.SelectedIndex = 0
    End Sub
    Private Sub CheckBtnFun()

    End Sub

    ''' <summary>
    ''' Loads the record matching the given year and code through LoadGrid1Data and shows its first
    ''' row; when nothing matches, the detail controls keep their current values.
    ''' </summary>
    Private Sub GetCurrentData(Optional ByVal parRptYear As Integer = 0, Optional ByVal parRptCode As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim tbSearchData As New DataTable
        Dim curRow As DataRow
        tbSearchData = LoadGrid1Data(parRptYear, parRptCode, parSelectTxt, parWhereTxt, parOrderTxt, parSqlCm, parSqlCn, parSqlTrans)
        With tbSearchData
            If .Rows.Count > 0 Then
                curRow = .Rows(0)
                Call ShowGridSelectData(curRow)
            End If
            .Dispose()
        End With
    End Sub

    ''' <summary>
    ''' Loads the whole list under the current filter and order, finds the row with the given year
    ''' and code, and turns its absolute position into a grid page and a row on that page.
    ''' </summary>
    Private Sub MoveToCurrentData(Optional ByVal parRptYear As Integer = 0, Optional ByVal parRptCode As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim tbSearchData As New DataTable
        Dim i As Integer

        ' Year and code are not passed as filters because the row's position within the full
        ' ordered list is what decides its page.
        tbSearchData = LoadGrid1Data(0, Nothing, parSelectTxt, parWhereTxt, parOrderTxt, parSqlCm, parSqlCn, parSqlTrans)
        With tbSearchData
            If .Rows.Count > 0 Then
                '從資料頭讀到資料尾,找出使用者所點選的那一筆資料
                For i = 0 To .Rows.Count - 1
                    If .Rows(i).Item("RptYear") > 0 And .Rows(i).Item("RptCode") <> Nothing Then
                        If .Rows(i).Item("RptYear") = parRptYear And .Rows(i).Item("RptCode") = parRptCode Then
                            DataGrid1.DataSource = tbSearchData
                            ' For example with PageSize 10 a match at i = 23 selects row 3 on page
                            ' 2 (23 Mod 10 = 3, 23 \ 10 = 2).
                            DataGrid1.SelectedIndex = (i Mod DataGrid1.PageSize)
                            DataGrid1.CurrentPageIndex = i \ DataGrid1.PageSize
                            DataGrid1.DataBind()
                            '找到資料,將指到那一筆資料顯示出來,並且中斷迴圈
                            Call ShowGridSelectData(.Rows(i))
                            Exit For
                        End If
                    End If
                    ' Reached only when the last row did not match, because a match leaves the
                    ' loop through Exit For before this check.
                    If i = .Rows.Count - 1 Then
                        '找不到資料,顯示查無資料
                        Call WebMsgFun.Show("找不到該筆資料。")
                    End If
                Next
            End If
            .Dispose()
        End With
    End Sub

    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
        ' The code value selects the dropdown entry and the memo fills the text box; the & ""
        ' turns a database null into an empty string.
        Select Case parRow("RptCode") & ""
            Case "06"
            Case "07"
        End Select

        DDLRptName.SelectedIndex = WebDDListFun.FindIdx(DDLRptName.Items, parRow("RptCode") & "", False)
        TBRptMemo.Text = parRow("RptMemo") & ""
    End Sub

    ''' <summary>
    ''' Edit-mode button layout: only save and cancel are usable and the input controls are
    ''' unlocked; it also stores the current page and row so DataGrid1_SelectedIndexChanged can hold
    ''' the selection while editing.
    ''' </summary>
    Private Sub BtnAddStatus()
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Enabled = False
        DDLRptName.Enabled = True
        TBRptMemo.Enabled = True
        Call GetCurrentIndex()
    End Sub

    ''' <summary>
    ''' Browse-mode layout, the inverse of BtnAddStatus, with the input controls locked so the
    ''' detail view is read-only.
    ''' </summary>
    Private Sub BtnSaveStatus()
        BtnAdd.Enabled = True
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint.Enabled = True
        DDLRptName.Enabled = False
        TBRptMemo.Enabled = False

    End Sub
    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)
        TBRptMemo.Text = ""

    End Sub

    ''' <summary>
    ''' The status is set before DisableGrid1LinkBtn runs, because that method decides from the
    ''' status whether the grid's row links are enabled.
    ''' </summary>
    Private Sub BtnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        Me.ViewState("strWorkStatus") = "add"
        Call TxtClear(True)
        Call GetCurrentIndex()
        Call DisableGrid1LinkBtn()

        Call BtnAddStatus()
    End Sub

    Private Sub BtnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnEdit.Click

        ' Runs before the status changes here, so the row links are set for the state the page was
        ' in when the button was clicked.
        Call DisableGrid1LinkBtn()

        '點選DataGrid1 之後才會edit
        If DataGrid1.Items.Count > 0 Then
            ' A selection outside the rows on the current page counts as no selection.
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                Call WebMsgFun.Show("請點選一筆資料。")
            Else
                Me.ViewState("strWorkStatus") = "edit"
                Call BtnAddStatus()
            End If
        Else
            Call WebMsgFun.Show("請點選一筆資料。")
        End If

    End Sub

    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        ' "cancel" is not add or edit, so Page_PreRender reloads the selected record and discards
        ' the unsaved input.
        Me.ViewState("strWorkStatus") = "cancel"
        Call DisableGrid1LinkBtn()

        Call BindGrid1Data()


        Call BtnSaveStatus()
    End Sub

    Private Sub BtnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim strRtn As String
        Call DisableGrid1LinkBtn()

        ' CheckAllInputData returns the text "OK" when input passes, otherwise the message to
        ' show.
        strRtn = CheckAllInputData()

        If strRtn = "OK" Then
            '檢查新增存檔,還是修改存檔
            If Me.ViewState("strWorkStatus") = "edit" Then
                ' The update and insert helpers show their own error message and return "N", so
                ' the page stays in edit mode with the user's input intact.
                If UpdateEditData() = "N" Then
                    Exit Sub
                End If
            ElseIf Me.ViewState("strWorkStatus") = "add" Then
                If UpdateAddData() = "N" Then
                    Exit Sub
                End If
                ' Remembers the new record's key for Page_PreRender and moves the grid back to
                ' page 0, so MoveToCurrentData can set the page that holds it.
                Me.intAddRptYear = Me.intDefYear
                Me.strAddRptCode = DDLRptName.SelectedValue
                Call ClearGrid1Index()
            End If
            ' "save" makes Page_PreRender follow its browse path and show the saved or newly added
            ' record.
            Me.ViewState("strWorkStatus") = "save"
            Call BindGrid1Data()

            Call BtnSaveStatus()
        Else
            Call WebMsgFun.Show(strRtn)
            Exit Sub
        End If
    End Sub

    Private Sub BtnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        If DataGrid1.Items.Count > 0 Then
            Me.ViewState("strWorkStatus") = "Delete"
            Call UpdateDeleteData()
            ' If the deleted row was the only one on a page other than the first, that page no
            ' longer exists, so the grid steps back one page before rebinding.
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                DataGrid1.CurrentPageIndex -= 1
            End If

            Call BindGrid1Data()
            Me.ViewState("strWorkStatus") = ""
        Else
            Call WebMsgFun.Show("無資料可刪除。")
        End If
    End Sub

    ''' <summary>
    ''' The filter itself comes from the client-side search dialog in TBFindSql; the server side
    ''' only resets the grid so Page_PreRender can show the first hit.
    ''' </summary>
    Private Sub BtnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        Me.ViewState("strWorkStatus") = "search"
        Call ClearGrid1Index()
    End Sub

    Private Sub BtnPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        Me.ViewState("strWorkStatus") = "Print"

    End Sub

    ''' <summary>
    ''' Always loads with the hidden search text (TBFindSql) and sort order (TBOrderTxt) and leaves
    ''' the DataBind to Page_PreRender through BindFlag.
    ''' </summary>
    Private Sub BindGrid1Data(Optional ByVal parRptYear As Integer = 0, Optional ByVal parRptCode As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        DataGrid1.DataSource = LoadGrid1Data(, , , TBFindSql.Value, TBOrderTxt.Value)
        BindFlag = True
    End Sub

    ''' <summary>
    ''' Builds the query arguments for BLLcodReportMemo.GetSelectData: the search text becomes a
    ''' parameterised LIKE clause, the sort order is limited to known columns, and the result table
    ''' is returned to the caller.
    ''' </summary>
    Private Function LoadGrid1Data(Optional ByVal parRptYear As Integer = 0, Optional ByVal parRptCode As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable
        Dim objQuery As New BLLcodReportMemo  '宣告資料處理元件
        Dim objTbQuery As New DataTable  '宣告回傳資料集

        ' parWhereTxt is the text typed in the search dialog; it reaches the SQL only as @parFindTxt.
        If parWhereTxt <> Nothing Then
            parSqlCm = New SqlCommand
            ' The wildcards wrap the text, so "AB" matches any code or memo containing AB; passing
            ' it as a parameter keeps the typed text out of the SQL string.
            parSqlCm.Parameters.AddWithValue("@parFindTxt", "%" & parWhereTxt & "%")
            parWhereTxt = " And (RptCode Like @parFindTxt Or RptMemo Like @parFindTxt)"
        End If
        ' The order comes back from the client, so only a grid column's sort expression with ASC or DESC is kept.
        If Not DataGrid1.Columns.Cast(Of DataGridColumn)().Any(Function(c) c.SortExpression <> "" AndAlso (parOrderTxt = c.SortExpression & " ASC" OrElse parOrderTxt = c.SortExpression & " DESC")) Then parOrderTxt = Nothing
        ' With no order given or accepted, the newest year comes first and within a year the
        ' highest code, matching the order that the insert position in MoveToCurrentData is
        ' computed against.
        If parOrderTxt = Nothing Or parOrderTxt = "" Then
            parOrderTxt = " rptYear Desc, rptCode Desc" '作語法

        End If
        objTbQuery = objQuery.GetSelectData(parRptYear, parRptCode, parSelectTxt, parWhereTxt, parOrderTxt, parSqlCm, parSqlCn, parSqlTrans)

        Return objTbQuery
    End Function

    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then
            ' The pager row is a single cell, so it is stretched across the grid's columns to span
            ' the full width.
            CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 5)
        End If
    End Sub

    Protected Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
        End If
    End Sub

    ''' <summary>
    ''' While adding, editing or searching, a click on a row is undone by restoring the index saved
    ''' by GetCurrentIndex, so the record being worked on stays selected.
    ''' </summary>
    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        '跳到確定資料index
        If Me.ViewState("strWorkStatus") = "add" Or Me.ViewState("strWorkStatus") = "edit" Or Me.ViewState("strWorkStatus") = "search" Then
            DataGrid1.SelectedIndex = Me.ViewState("intRecNo")
        End If
    End Sub

    Protected Sub DataGrid1_PageIndexChanged(ByVal source As Object, _
       ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs)  _
       Handles DataGrid1.PageIndexChanged
        '跳到確定資料index
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then
            DataGrid1.CurrentPageIndex = e.NewPageIndex
            Call BindGrid1Data()
        End If
    End Sub

    ''' <summary>
    ''' Toggles the sort between ascending and descending on repeated clicks of one column, and
    ''' starts ascending on a new column; for example "RptCode ASC" in TBOrderTxt and a click on
    ''' RptCode gives "RptCode DESC" with ▼.
    ''' </summary>
    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim i As Integer
        Dim strOrder As String
        Dim strImage As String

        If TBOrderTxt.Value = " Then  " Then
            strOrder = e.SortExpression & " ASC"
            strImage = "▲"
        Else
            If TBOrderTxt.Value.IndexOf(e.SortExpression) >= 0 Then '點選第二次
                ' IndexOf > 0 suffices because "ASC" always follows the column name and a space,
                ' so it is never at position 0.
                If TBOrderTxt.Value.IndexOf("ASC") > 0 Then
                    strOrder = e.SortExpression & " DESC"
                    strImage = "▼"
                Else
                    strOrder = e.SortExpression & " ASC"
                    strImage = "▲"
                End If
            Else '不同欄位
                strOrder = e.SortExpression & " ASC"
                strImage = "▲"
            End If
        End If
        ' Arrows are removed from every header first, so only the column just sorted shows one.
        For i = 0 To DataGrid1.Columns.Count - 1
            DataGrid1.Columns(i).HeaderText = Replace(DataGrid1.Columns(i).HeaderText, "▼", "")
            DataGrid1.Columns(i).HeaderText = Replace(DataGrid1.Columns(i).HeaderText, "▲", "")
            If DataGrid1.Columns(i).SortExpression = e.SortExpression Then
                DataGrid1.Columns(i).HeaderText &= strImage
            End If
        Next

        ' Stored in a hidden field, so paging, rebinding and MoveToCurrentData on later postbacks
        ' keep this order.
        TBOrderTxt.Value = strOrder

        DataGrid1.DataSource = LoadGrid1Data(, , , TBFindSql.Value, strOrder)
        DataGrid1.DataBind()
    End Sub


    ''' <summary>
    ''' Saves the grid position in view state so it survives the postbacks made while in edit mode.
    ''' </summary>
    Private Sub GetCurrentIndex()
        Me.ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        Me.ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub
    Private Sub ClearGrid1Index()
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub
    ''' <summary>
    ''' Enables each row's select link (the first control in cell 0) when the status is add, edit or
    ''' search, and disables it in every other status.
    ''' </summary>
    Private Sub DisableGrid1LinkBtn()
        Dim i As Integer
        With DataGrid1
            For i = 0 To .Items.Count - 1
                If Me.ViewState("strWorkStatus") = "add" Or Me.ViewState("strWorkStatus") = "edit" Or Me.ViewState("strWorkStatus") = "search" Then '新增時不能點下面link
                    CType(.Items(i).Cells(0).Controls(0), LinkButton).Enabled = True
                Else
                    CType(.Items(i).Cells(0).Controls(0), LinkButton).Enabled = False
                End If
            Next
        End With
    End Sub
    Private Function CheckAllInputData()
        Dim strErrMsg As String
        Dim blnErrFlag As Boolean = False

        If strErrMsg = "" Then
            Return "OK"
        Else
            Return (strErrMsg)
        End If
    End Function
    Private Function UpdateDeleteData() As String
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim cm As SqlClient.SqlCommand = Nothing
        Dim sqlTran As SqlClient.SqlTransaction = Nothing
        ' CheckConnection fills the command, transaction and connection passed by reference; the
        ' delete then runs inside that transaction and is committed only when the call succeeds.
        SQLDBTool.CheckConnection(cm, sqlTran, cn)
        Try
            Dim objUp As New BLLcodReportMemo
            ' The record key is read from the selected row's year cell and code cell, so a valid
            ' SelectedIndex is required.
            objUp.DeleteData(CInt(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text), DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, cm, cn, sqlTran)
            sqlTran.Commit()
            Return "Y"
        Catch ex As Exception
            Call WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            cm.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Function

    Private Function UpdateEditData() As String
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim cm As SqlClient.SqlCommand = Nothing
        Dim sqlTran As SqlClient.SqlTransaction = Nothing
        SQLDBTool.CheckConnection(cm, sqlTran, cn)
        Try
            Dim objUp As New BLLcodReportMemo


            '更新資料庫
            objUp.UpdateData(Me.intDefYear, DDLRptName.SelectedValue, TBRptMemo.Text, CInt(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text), DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text, cm, cn, sqlTran)
            sqlTran.Commit()
            Return "Y"
        Catch ex As Exception
            Call WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            cm.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Function

    Private Function UpdateAddData()
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim cm As SqlClient.SqlCommand = Nothing
        Dim sqlTran As SqlClient.SqlTransaction = Nothing
        SQLDBTool.CheckConnection(cm, sqlTran, cn)
        Try
            Dim objAdd As New BLLcodReportMemo

            ' The new record always takes the session's working year; its code comes from the
            ' dropdown.
            objAdd.InsertData(Me.intDefYear, DDLRptName.SelectedValue, TBRptMemo.Text, cm, cn, sqlTran)

            sqlTran.Commit()
            Return "Y"
        Catch ex As Exception
            Call WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            cm.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Typing a code jumps to that record in the working year under the current filter and order,
    ''' and the box is then reset to its prompt text so the next change is raised as a new event.
    ''' </summary>
    Protected Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        If TBSearchSql.Text <> "" Then
            Call MoveToCurrentData(Me.intDefYear, TBSearchSql.Text, , TBFindSql.Value, TBOrderTxt.Value)
        End If
        TBSearchSql.Text = "尋找編號"
    End Sub
End Class
