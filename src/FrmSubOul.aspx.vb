Imports System
Imports System.DBNull
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports DB.LSBAct.DAT
Imports DB.BasicData.DAT
Imports DB.CDCFun.DAT
Imports ToolsFun
Imports MyToolFun



Partial Class FrmSubOul
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Maintains subsidy categories for the session's default year, and for each category the set
    ''' of outlay codes linked to it. A grid lists the categories, and choosing a row fills the text
    ''' boxes and two list boxes, holding selected and unselected outlay codes, through
    ''' ShowGridSelectData. The button handlers set the ViewState value strWorkStatus (add, edit,
    ''' search, save, cancel, Delete, Print or empty), and PreRender reads it later to bind the grid
    ''' once and pick the row to show. While adding or editing, list moves survive postbacks only
    ''' because Page_Load copies the list boxes into objSelectDT and objUnSelectDT, and saving
    ''' writes a category and its links in one transaction.
    ''' </summary>
    Dim intDefYear As Integer
    Dim objSelectDT As New DataTable        '已選定科目DataTable(每位使用者各一份，回傳時由清單重建)
    Dim objUnSelectDT As New DataTable      '未選定科目DataTable
    ''' <summary>
    ''' BindGrid1Data sets this so the grid is data-bound once in PreRender, after every handler has
    ''' run, however many times the data source was replaced during the request.
    ''' </summary>
    Dim BindFlag As Boolean = False
    Dim intAddcodCodeVer As Integer         '新增時傳入之年度
    Dim strAddSubCatCode As String            '新增時傳入之設備代碼


#Region "程式起始點與事件"

    '程式起始點
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        '每頁都判斷是否有權限使用此功能或是閒置過久需再登入
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), EnumAction.Production)
        ' Hidden on every request, whatever Enabled value BtnSaveStatus or BtnAddStatus gives it.
        BtnPrint.Visible = False
        '載入身分別以及狀態之預設資料
        intDefYear = CInt(Session("Default_Year"))
        ' Both tables are new on every request, so their two columns must be added before anything
        ' fills them; the names match the DataTextField and DataValueField used by the bind
        ' methods.
        objSelectDT.Columns.Add("oulOutlayCode") : objSelectDT.Columns.Add("oulOutlayName")
        objUnSelectDT.Columns.Add("oulOutlayCode") : objUnSelectDT.Columns.Add("oulOutlayName")
        ' In a single-line If both colon-separated calls belong to Then. On a postback the list
        ' boxes, restored from view state, are copied into the tables, so that in add or edit
        ' mode, where BindSelectDT and BindUnSelectDT skip the database, the lists can be rebound
        ' from these copies.
        If IsPostBack Then SaveSelectDT() : SaveUnSelectDT()

        '第一次顯示出網頁時
        If Not (IsPostBack) Then
            ' Two confirm prompts: the postback goes ahead only if the user accepts both, and
            ' declining either returns false and cancels the click.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            ' The client function runs first; the server handler for this button then only sets
            ' the search status.
            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")
            ' Only the data source is set on first load; the DataBind happens in PreRender because
            ' BindFlag is now set.
            Call BindGrid1Data()                    '將第一頁資料顯示至DataGrid1
            BtnSaveStatus()                         '設定按鈕為控查詢狀態
        End If
    End Sub

    ''' <summary>
    ''' Runs after all event handlers, so it sees the final strWorkStatus and data source of the
    ''' request. It binds the grid if asked, then either reloads and selects the first row (search),
    ''' shows the selected row's details and resets the status to empty (any status other than add
    ''' or edit), or only marks the kept selection (add or edit).
    ''' </summary>
    Private Sub FrmSubOul_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        If BindFlag Then                            '在該頁面中有需要再次重新顯示DataGrid資料時
            DataGrid1.DataBind()                    '重新顯示DataGrid資料
            BindFlag = False
        End If


        '在查詢狀況下，點畫面上之儲存鈕將顯示第一筆資料
        If Me.ViewState("strWorkStatus") = "search" Then
            ' Search case: BtnSearch_Click set the index to -1, so after rebinding
            ' CheckGrid1IndexValide moves it to 0 and the first row of the filtered list is shown.
            ' Cell 1 holds the year and cell 2 the category code passed to GetCurrentData.
            Call BindGrid1Data()
            Me.ViewState("strWorkStatus") = ""              '回復一般模式
            DataGrid1.DataBind()
            If DataGrid1.Items.Count > 0 Then
                Call CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                Call GetCurrentData(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text)
            Else
            End If

        ElseIf (Me.ViewState("strWorkStatus") <> "add") AndAlso (Me.ViewState("strWorkStatus") <> "edit") Then
            If DataGrid1.Items.Count > 0 Then                  '執行完刪除後，將刪除資料上方之資料顯示至表單
                Call CheckGrid1IndexValide()                    '檢查所選之Datagrid index 是否有效
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"

                If intAddcodCodeVer <> 0 Then                       '如果是新增狀態時在程式按下儲存鈕
                    Call MoveToCurrentData(intAddcodCodeVer, strAddSubCatCode)     '移動至新增儲存之資料
                    intAddcodCodeVer = 0
                Else
                    ' Covers save, cancel, print and the empty status: the details and both lists
                    ' are reloaded from the database for the selected grid row, which drops any
                    ' unsaved list moves.
                    Call GetCurrentData(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text)
                End If


            Else                                                '如果刪除完為無資料時
                Call TxtClear()                                  '將TextBox清空
            End If
            Me.ViewState("strWorkStatus") = ""     '改回一般編輯模式
        Else
            ' In add or edit mode the selection is only marked with V; the text boxes and lists
            ' keep what the user has typed or moved.
            If DataGrid1.Items.Count > 0 Then
                Call CheckGrid1IndexValide()                    '檢查所選之Datagrid index 是否有效
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            End If
        End If

        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            If DataGrid1.Items.Count > 0 Then
            Else
            End If
        End If

        '----格式控制---------
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            Call CheckBtnFun()
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds objUnSelectDT from the unselected list box, one row per item with its value as code
    ''' and its text as name; an empty list leaves an empty table.
    ''' </summary>
    Private Sub SaveUnSelectDT()

        Dim nrow As DataRow
        Dim i As Integer

        objUnSelectDT.Clear()

        For i = 0 To LBUnSelect.Items.Count - 1
            nrow = objUnSelectDT.NewRow
            nrow("oulOutlayCode") = LBUnSelect.Items(i).Value
            nrow("oulOutlayName") = LBUnSelect.Items(i).Text
            objUnSelectDT.Rows.Add(nrow)
        Next

    End Sub

    ''' <summary>
    ''' Same as SaveUnSelectDT for the selected list. UpdateEditData and UpdateAddData insert one
    ''' link for each row this leaves in objSelectDT.
    ''' </summary>
    Private Sub SaveSelectDT()

        Dim nrow As DataRow
        Dim i As Integer

        objSelectDT.Clear()
        For i = 0 To LBSelect.Items.Count - 1
            nrow = objSelectDT.NewRow
            nrow("oulOutlayCode") = LBSelect.Items(i).Value
            nrow("oulOutlayName") = LBSelect.Items(i).Text
            objSelectDT.Rows.Add(nrow)
        Next

    End Sub

    ''' <summary>
    ''' Outside add and edit the table is read from the database for the given category, falling
    ''' back to TBSubCatCode when the argument is Nothing or empty, since VB compares Nothing as an
    ''' empty string. In add or edit the current objUnSelectDT is reused as it stands, and either
    ''' way the list box is rebuilt from it.
    ''' </summary>
    Private Sub BindUnSelectDT(Optional ByVal parSubCatCode As String = Nothing)
        Dim objBLL As BLLSubOul
        If (Me.ViewState("strWorkStatus") <> "add") AndAlso (Me.ViewState("strWorkStatus") <> "edit") Then
            objBLL = New BLLSubOul

            objUnSelectDT = objBLL.LoadUnSelectOutlayData(intDefYear, IIf(parSubCatCode <> Nothing, parSubCatCode, TBSubCatCode.Text))
        End If
        ' A ListBox bound to a DataTable reads its DefaultView, so this sort fixes the list order.
        ' Tables rebuilt from the list boxes hold string columns, so codes sort as text: "10"
        ' comes before "9".
        objUnSelectDT.DefaultView.Sort = " oulOutlayCode Asc "
        Me.LBUnSelect.Items.Clear()
        With LBUnSelect
            .DataSource = objUnSelectDT
            .DataTextField = "oulOutlayName"
            .DataValueField = "oulOutlayCode"
            .DataBind()
        End With
    End Sub

    ''' <summary>
    ''' Mirror of BindUnSelectDT for the selected codes, read through LoadSelecteOutlayData.
    ''' </summary>
    Private Sub BindSelectDT(Optional ByVal parSubCatCode As String = Nothing)
        Dim objBLL As BLLSubOul
        If (Me.ViewState("strWorkStatus") <> "add") AndAlso (Me.ViewState("strWorkStatus") <> "edit") Then
            objBLL = New BLLSubOul
            objSelectDT = objBLL.LoadSelecteOutlayData(intDefYear, IIf(parSubCatCode <> Nothing, parSubCatCode, TBSubCatCode.Text))
        End If
        objSelectDT.DefaultView.Sort = " oulOutlayCode Asc "
        Me.LBSelect.Items.Clear()
        With LBSelect
            .DataSource = objSelectDT
            .DataTextField = "oulOutlayName"
            .DataValueField = "oulOutlayCode"
            .DataBind()
        End With

    End Sub

    '全部加入
    Protected Sub BtnSelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSelectAll.Click
        Dim nrow As System.Data.DataRow
        Dim i As Integer

        ' Walks backwards so RemoveAt(i) only shifts items already visited; walking forwards would
        ' skip the item that slides into slot i.
        For i = LBUnSelect.Items.Count - 1 To 0 Step -1
            LBSelect.Items.Add(LBUnSelect.Items(i))
            LBUnSelect.Items.RemoveAt(i)
        Next

        ' The moved items are copied into the tables and the lists are rebound from them, which
        ' re-sorts both by code. The move only sticks while the status is add or edit; in any
        ' other status the Bind calls reload both lists from the database.
        Call SaveSelectDT()         '將選定清單存至objSelectDT
        Call SaveUnSelectDT()       '將未選定清單存至objUnSelectDT
        Call BindSelectDT()         '調整已選定科目清單
        BindUnSelectDT()            '調整未選定科目清單

    End Sub

    '選定加入
    Protected Sub BtnSelect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSelect.Click
        Dim nrow As System.Data.DataRow
        Dim i As Integer

        ' Same backward walk as BtnSelectAll_Click, limited to the highlighted items.
        For i = LBUnSelect.Items.Count - 1 To 0 Step -1
            If LBUnSelect.Items(i).Selected = True Then
                LBSelect.Items.Add(LBUnSelect.Items(i))
                LBUnSelect.Items.RemoveAt(i)
            End If
        Next

        Call SaveSelectDT()         '將選定清單存至objSelectDT
        Call SaveUnSelectDT()       '將未選定清單存至objUnSelectDT
        Call BindSelectDT()         '調整已選定科目清單
        Call BindUnSelectDT()       '調整未選定科目清單

    End Sub

    '選定移除
    Protected Sub BtnRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnRemove.Click
        Dim nrow As System.Data.DataRow
        Dim i As Integer

        ' Reverse of BtnSelect_Click: highlighted selected codes go back to the unselected list,
        ' which the rebind re-sorts by code.
        For i = LBSelect.Items.Count - 1 To 0 Step -1
            If LBSelect.Items(i).Selected = True Then
                LBUnSelect.Items.Add(LBSelect.Items(i))
                LBSelect.Items.RemoveAt(i)
            End If
        Next

        Call SaveSelectDT()         '將選定清單存至objSelectDT
        Call SaveUnSelectDT()       '將未選定清單存至objUnSelectDT
        Call BindSelectDT()         '調整已選定科目清單
        Call BindUnSelectDT()       '調整未選定科目清單
    End Sub

    '全部移除
    Protected Sub BtnRemoveall_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnRemoveall.Click
        Dim nrow As System.Data.DataRow
        Dim i As Integer

        ' Moves every selected code back, leaving objSelectDT empty; saving then leaves the
        ' category with no links.
        For i = LBSelect.Items.Count - 1 To 0 Step -1
            LBUnSelect.Items.Add(LBSelect.Items(i))
            LBSelect.Items.RemoveAt(i)
        Next

        Call SaveSelectDT()         '將選定清單存至objSelectDT
        Call SaveUnSelectDT()       '將未選定清單存至objUnSelectDT
        Call BindSelectDT()         '調整已選定科目清單
        Call BindUnSelectDT()       '調整未選定科目清單
    End Sub

    ''' <summary>
    ''' Loads the rows for one year and category code through LoadGrid1Data and shows the first, or
    ''' clears the form when nothing matches. The table is disposed once its row has been handed to
    ''' ShowGridSelectData.
    ''' </summary>
    Private Sub GetCurrentData(Optional ByVal parcodCodeVer As Integer = 0, Optional ByVal parSubCatCode As String = Nothing, _
                                Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, _
                                Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)

        Dim objDT As New DataTable

        '取得主檔資料
        objDT = LoadGrid1Data(parcodCodeVer, parSubCatCode, parSelectTxt, parWhereTxt, parOrderTxt, parSqlCm, parSqlCn, parSqlTrans)

        With objDT
            If .Rows.Count > 0 Then
                Call ShowGridSelectData(.Rows(0))
            Else
                Call TxtClear()
            End If
            .Dispose()
        End With

    End Sub

    ''' <summary>
    ''' Loads every row of the year, since the category is not passed as a filter, and scans for the
    ''' row matching both year and code. It then turns that row's position into page and row: row 23
    ''' with PageSize 10 gives page 23 \ 10 = 2 and SelectedIndex 23 Mod 10 = 3. The grid is bound
    ''' here directly rather than through BindFlag.
    ''' </summary>
    Private Sub MoveToCurrentData(Optional ByVal parcodCodeVer As Integer = 0, Optional ByVal parSubCatCode As String = Nothing, _
                                Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, _
                                Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim rowIndex As Integer
        Dim objDT As New DataTable

        '取得主檔資料
        objDT = LoadGrid1Data(parcodCodeVer, Nothing, parSelectTxt, parWhereTxt, parOrderTxt, parSqlCm, parSqlCn, parSqlTrans)

        With objDT
            If .Rows.Count > 0 Then

                For rowIndex = 0 To .Rows.Count - 1
                    ' Rows with a year not above zero or an empty code are passed over.
                    If .Rows(rowIndex)("codCodeVer") > 0 And .Rows(rowIndex)("SubCatCode") <> Nothing Then   '確定是主檔資料
                        If .Rows(rowIndex)("codCodeVer") = parcodCodeVer And .Rows(rowIndex)("SubCatCode") = parSubCatCode Then
                            DataGrid1.DataSource = objDT
                            DataGrid1.SelectedIndex = rowIndex Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = rowIndex \ DataGrid1.PageSize
                            DataGrid1.DataBind()
                            Call ShowGridSelectData(.Rows(rowIndex))
                            Exit For
                        End If
                    End If
                    ' Reached only when the last row did not match, since a match leaves the loop;
                    ' an empty result shows no message at all.
                    If rowIndex = .Rows.Count - 1 Then
                        WebMsgFun.Show("找不到該筆資料。")
                    End If
                Next
            End If
            .Dispose()
        End With

    End Sub

    ''' <summary>
    ''' The text boxes must be filled first, because BindSelectDT and BindUnSelectDT read
    ''' TBSubCatCode when called without an argument. Appending "" turns DBNull into an empty
    ''' string.
    ''' </summary>
    Private Sub ShowGridSelectData(ByVal parRow As DataRow)

        TBcodCodeVer.Text = parRow("codCodeVer") & ""
        TBSubCatCode.Text = parRow("SubCatCode") & ""
        TBSubCatName.Text = Trim(parRow("SubCatName") & "")
        TBSubCatLevel.Text = parRow("SubCatLevel") & ""

        '----------------------------
        BindSelectDT()                  '顯示已選定清單
        BindUnSelectDT()                '顯示未選定清單

    End Sub

    ''' <summary>
    ''' Switches the form to entry mode: save, cancel, the fields and the list move buttons on, and
    ''' navigation buttons off. It also saves the grid page and row so that
    ''' DataGrid1_SelectedIndexChanged can hold the selection during entry.
    ''' </summary>
    Private Sub BtnAddStatus()
        '設定按鈕狀態
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Enabled = False

        '設定資料狀態
        TBcodCodeVer.Enabled = True
        TBSubCatCode.Enabled = True
        TBSubCatName.Enabled = True
        TBSubCatLevel.Enabled = True

        Call GetCurrentIndex()      '記住目前筆數

        BtnSelectAll.Enabled = True
        BtnSelect.Enabled = True
        BtnRemove.Enabled = True
        BtnRemoveall.Enabled = True

    End Sub

    ''' <summary>
    ''' Opposite of BtnAddStatus: fields and list move buttons are locked, so typing and list moves
    ''' are only possible in add or edit.
    ''' </summary>
    Private Sub BtnSaveStatus()
        '設定按鈕狀態 
        BtnAdd.Enabled = True
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint.Enabled = True

        '設定資料狀態
        TBcodCodeVer.Enabled = False
        TBSubCatCode.Enabled = False
        TBSubCatName.Enabled = False
        TBSubCatLevel.Enabled = False

        BtnSelectAll.Enabled = False
        BtnSelect.Enabled = False
        BtnRemove.Enabled = False
        BtnRemoveall.Enabled = False
    End Sub

    ''' <summary>
    ''' With parReSetFlag the year box is preset to the default year for a new record; otherwise it
    ''' is blanked. Only the selected list is emptied, and the unselected list is left for the
    ''' caller to refill.
    ''' </summary>
    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)

        If parReSetFlag = True Then
            TBcodCodeVer.Text = intDefYear
        Else
            TBcodCodeVer.Text = ""
        End If

        TBSubCatCode.Text = ""
        TBSubCatName.Text = ""
        TBSubCatLevel.Text = ""

        LBSelect.Items.Clear()
        If objSelectDT IsNot Nothing Then objSelectDT.Rows.Clear()

    End Sub

    Private Sub CheckBtnFun()

    End Sub


    ''' <summary>
    ''' The status is set to add before anything else so that BindUnSelectDT skips its own database
    ''' read and binds the table loaded just below. That table is loaded with category code -1
    ''' rather than the TBSubCatCode text that TxtClear just blanked.
    ''' </summary>
    Private Sub BtnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        Dim objBLL As BLLSubOul

        Me.ViewState("strWorkStatus") = "add"

        TxtClear(True)              '將畫面清空，並呈現新增狀態。
        Call GetCurrentIndex()      '記住目前筆數
        Call DisableGrid1LinkBtn()      '設定DataGrid1 LinkButton為不可按
        Call BtnAddStatus()         '設定按鈕為新增狀態

        objBLL = New BLLSubOul
        objUnSelectDT = objBLL.LoadUnSelectOutlayData(intDefYear, "-1")
        Call BindUnSelectDT()       '將所有未被選定之設備顯示
    End Sub

    ''' <summary>
    ''' Edit needs a selected row inside the current page; SelectedIndex -1 or past the last item
    ''' shows a prompt and leaves the status unchanged. Year and category code stay locked because
    ''' they identify the row that UpdateEditData updates.
    ''' </summary>
    Private Sub BtnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnEdit.Click

        Call DisableGrid1LinkBtn()      '設定DataGrid1 LinkButton為不可按
        If DataGrid1.Items.Count > 0 Then

            If (DataGrid1.SelectedIndex < 0) Or (DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1) Then
                WebMsgFun.Show("請點選一筆資料。")
            Else
                Me.ViewState("strWorkStatus") = "edit"
                Call BtnAddStatus()
                TBcodCodeVer.Enabled = False : TBSubCatCode.Enabled = False     '年度、類別代碼為更新條件，修改時不可變更
            End If
        Else
            WebMsgFun.Show("請點選一筆資料。")
        End If


    End Sub

    ''' <summary>
    ''' Cancel is neither add nor edit, so PreRender reloads the selected row from the database,
    ''' discarding typed values and list moves, and then resets the status to empty.
    ''' </summary>
    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        Me.ViewState("strWorkStatus") = "cancel"

        Call DisableGrid1LinkBtn()      '設定DataGrid1 LinkButton為不可按
        Call BindGrid1Data()
        Call BtnSaveStatus()
    End Sub

    ''' <summary>
    ''' The lists are copied into the tables first because the update methods insert links from
    ''' objSelectDT. If an update returns N the handler leaves with the status still add or edit, so
    ''' the form stays open for another try. After an add the grid goes to page 0 and row -1, which
    ''' PreRender clamps to the first row because the status save is neither add nor edit.
    ''' </summary>
    Private Sub BtnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim result As String

        Call DisableGrid1LinkBtn()      '設定DataGrid1 LinkButton為不可按
        Call SaveSelectDT()         '將選定清單存至objSelectDT
        Call SaveUnSelectDT()       '將未選定清單存至objUnSelectDT

        '檢查各項資料是否合理
        result = Me.CheckAllInputData()
        If result = "OK" Then

            If Me.ViewState("strWorkStatus") = "edit" Then
                '變更資料
                If UpdateEditData() = "N" Then       '當執行失敗時中斷離開
                    Exit Sub
                End If
            ElseIf Me.ViewState("strWorkStatus") = "add" Then
                If UpdateAddData() = "N" Then
                    Exit Sub
                End If
                Call ClearGrid1Index()
            End If
            Me.ViewState("strWorkStatus") = "save"
            Call BindGrid1Data()

            Call BtnSaveStatus()
        Else
            WebMsgFun.Show(result)
        End If

    End Sub

    ''' <summary>
    ''' Deleting the only row on a page other than the first steps back a page, so the rebound grid
    ''' does not land on an empty page: one row left on page index 2 moves the grid to index 1.
    ''' PreRender then clamps the selection into the rebound page and shows that row.
    ''' </summary>
    Private Sub BtnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        If DataGrid1.Items.Count > 0 Then
            Me.ViewState("strWorkStatus") = "Delete"
            Call UpdateDeleteData()

            '檢查為最後一筆刪除時
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                DataGrid1.CurrentPageIndex -= 1
            End If

            Call BindGrid1Data()
            Me.ViewState("strWorkStatus") = ""     '改回一般編輯模式
        Else
            WebMsgFun.Show("無資料可刪除。")
        End If

    End Sub

    ''' <summary>
    ''' Only records the search status and resets the grid to page 0 and row -1; PreRender rebinds
    ''' with the filter read from TBFindSql and shows the first match.
    ''' </summary>
    Private Sub BtnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        Me.ViewState("strWorkStatus") = "search"
        Call ClearGrid1Index()              '線將DataGrid index=-1
    End Sub

    Private Sub BtnPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        Me.ViewState("strWorkStatus") = "Print"
    End Sub

    ''' <summary>
    ''' Copies the previous year's categories and their outlay links into the default year, but only
    ''' when the default year has no rows in either table. With default year N, rows with codCodeVer
    ''' N-1 are inserted again with codCodeVer N. The statements are joined into one SQL text passed
    ''' to MsDbFun.GetDbVal, and any exception is shown as a message.
    ''' </summary>
    Private Sub BtnImport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnImport.Click

        Dim strSQL As String
        Dim objSubCatDT, objOulDT As DataTable
        Dim objConn As SqlConnection = MsDbFun.NewConn()
        Dim strResult As String
        Try

            '檢查輸入年度是否已有獎補助類別或設備代碼資料
            strSQL = "   Select *  From codSubsidyCatName Where codCodeVer=" & intDefYear
            objSubCatDT = MsDbFun.GetDbTable(strSQL, Nothing, objConn, Nothing)

            strSQL = "   Select *  From codSubsidyOutlay Where codCodeVer=" & intDefYear
            objOulDT = MsDbFun.GetDbTable(strSQL, Nothing, objConn, Nothing)

            '有資料時
            If objSubCatDT.Rows.Count > 0 OrElse objOulDT.Rows.Count > 0 Then
                ' If either table already holds rows for the year, nothing is written.
                strResult = "本年度獎補助類別資料已存在，無法匯入資料。"
            Else
                strSQL = "  Delete From codSubsidyCatName Where codCodeVer=" & intDefYear & " ;" & vbNewLine
                strSQL &= "  Delete From codSubsidyOutlay Where codCodeVer=" & intDefYear & " ;" & vbNewLine

                strSQL &= " Insert Into codSubsidyOutlay(codCodeVer, SubCatCode, OutlayCode ) " & vbNewLine & _
                          "   Select " & intDefYear & ", SubCatCode, OutlayCode From codSubsidyOutlay Where codCodeVer=" & intDefYear - 1 & ";" & vbNewLine

                strSQL &= " Insert Into codSubsidyCatName (codCodeVer, SubCatCode, SubCatName, SubCatLevel) " & vbNewLine & _
                          "   Select " & intDefYear & ", SubCatCode, SubCatName, SubCatLevel From codSubsidyCatName Where codCodeVer=" & intDefYear - 1

                MsDbFun.GetDbVal(strSQL, Nothing, Nothing, Nothing)

                strResult = "匯入成功。"

                Call BindGrid1Data()
            End If
            WebMsgFun.Show(strResult)


        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' 設定DataGrid傳入參數
    ''' </summary>
    ''' <remarks>主要做為BindGrid1Data時設定參數</remarks>
    Private Sub BindGrid1Data(Optional ByVal parcodCodeVer As Integer = 0, Optional ByVal parSubCatCode As String = Nothing, _
                              Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, _
                              Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, _
                              Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing)
        Dim strSqlTxt As String

        strSqlTxt = "Select  codCodeVer, SubCatCode, REPLICATE('　', ISNULL(SubCatLevel, 0) - 1) + SubCatName  As SubCatName, SubCatLevel  "

        ' Always filters by the default year, the search text in TBFindSql and the order in
        ' TBOrderTxt. Only the data source is set here; DataBind is left to PreRender through
        ' BindFlag.
        DataGrid1.DataSource = LoadGrid1Data(parcodCodeVer:=intDefYear, parSelectTxt:=strSqlTxt, _
                                             parWhereTxt:=TBFindSql.Value, parOrderTxt:=TBOrderTxt.Value)
        BindFlag = True
    End Sub

    ''' <summary>
    ''' 執行SELECT SQL命令，設定DataGrid 並回傳 DataTable 物件
    ''' </summary>
    Private Function LoadGrid1Data(Optional ByVal parcodCodeVer As Integer = 0, Optional ByVal parSubCatCode As String = Nothing, _
                                   Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, _
                                 Optional ByVal parOrderTxt As String = Nothing, Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                 Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As DataTable
        Dim objBLL As New BLLSubsidy        '呼叫BLL元件
        Dim objDT As New DataTable
        Dim strSelectTxt As String

        ' Names are indented by one full-width space per level above 1: level 3 gives two spaces
        ' and level 1 none.
        strSelectTxt = "Select  codCodeVer, SubCatCode, REPLICATE('　', ISNULL(SubCatLevel, 0) - 1) + SubCatName  As SubCatName, SubCatLevel  "
        ' parWhereTxt is the text typed in the search dialog; it reaches the SQL only as @parFindTxt.
        If parWhereTxt <> Nothing Then
            parSqlCm = New SqlCommand
            ' The command is created only to carry this parameter and goes back to the caller
            ' through the ByRef argument. The text is wrapped in %, so A1 matches any code or name
            ' containing A1.
            parSqlCm.Parameters.AddWithValue("@parFindTxt", "%" & parWhereTxt & "%")
            parWhereTxt = " And (SubCatCode Like @parFindTxt Or SubCatName Like @parFindTxt)"
        End If
        ' The order comes back from the client, so only a grid column's sort expression with ASC or DESC is kept.
        If Not DataGrid1.Columns.Cast(Of DataGridColumn)().Any(Function(c) c.SortExpression <> "" AndAlso (parOrderTxt = c.SortExpression & " ASC" OrElse parOrderTxt = c.SortExpression & " DESC")) Then parOrderTxt = Nothing
        '呼叫BLL執行SELECT
        objDT = objBLL.GetSelectData(parcodCodeVer, parSubCatCode, strSelectTxt, parWhereTxt, parOrderTxt, parSqlCm, parSqlCn, parSqlTrans)
        ' The order handed to the BLL is either Nothing or a grid column's sort expression
        ' followed by ASC or DESC, such as SubCatCode DESC; an empty or other order text becomes
        ' Nothing.
        Return objDT
    End Function

    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then
            ' The pager row has a single cell, so colspan 5 stretches it across the grid's
            ' columns.
            CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 5)
        End If
    End Sub

    '在此階段，資料庫中資料都已經存入DataGrid1內。
    Protected Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        '----------------

        If (e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem) Then

        End If
    End Sub

    '在指定任一筆資料時，按下事件可以取得資料
    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        If (Me.ViewState("strWorkStatus") = "add") Or (Me.ViewState("strWorkStatus") = "edit") Or (Me.ViewState("strWorkStatus") = "search") Then
            ' While adding, editing or searching, a row click is undone by restoring the row saved
            ' by GetCurrentIndex, so the form keeps showing the record being worked on.
            DataGrid1.SelectedIndex = Me.ViewState("intRecNo")
        End If
    End Sub

    Protected Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        '在新增、修改、搜尋、三種模式時，按下datagrid的指定頁面，是不會動作的
        If (Me.ViewState("strWorkStatus") <> "add") AndAlso (Me.ViewState("strWorkStatus") <> "edit") AndAlso _
           (Me.ViewState("strWorkStatus") <> "search") Then
            ' The new page is bound in PreRender through BindFlag.
            DataGrid1.CurrentPageIndex = e.NewPageIndex
            Call BindGrid1Data()
        End If
    End Sub

    ''' <summary>
    ''' Clicking the same column again toggles between ascending and descending, and any other
    ''' column starts ascending. For example, with TBOrderTxt holding SubCatName ASC, clicking
    ''' SubCatName gives SubCatName DESC and ▼. The arrow is stripped from every header and added
    ''' back only on the sorted column, and TBOrderTxt keeps the new order for later binds.
    ''' </summary>
    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand

        Dim i As Integer
        Dim strOrderExp As String
        Dim strArrow As String              '儲存文字，未來填入標題以顯示排列順序

        '檢查執行前是否已排序過，做後依之作順序更動
        If Me.TBOrderTxt.Value = " Then  " Then
            '沒排序過時，以欄位遞增排序
            strOrderExp = e.SortExpression & " ASC"
            strArrow = "▲"
        Else
            '已排序過時
            If Me.TBOrderTxt.Value.IndexOf(e.SortExpression) >= 0 Then
                '與前次排序同欄位時，則變更排序順序(遞增or遞減)
                If Me.TBOrderTxt.Value.IndexOf("ASC") > 0 Then
                    strOrderExp = e.SortExpression & " DESC"
                    strArrow = "▼"
                Else
                    strOrderExp = e.SortExpression & " ASC"
                    strArrow = "▲"
                End If
            Else
                '前欄位排序與目前欄位不同時
                strOrderExp = e.SortExpression & " ASC"
                strArrow = "▲"
            End If
        End If


        '將所有文字記錄去掉
        For i = 0 To DataGrid1.Columns.Count - 1
            DataGrid1.Columns(i).HeaderText = Replace(DataGrid1.Columns(i).HeaderText, "▼", "")
            DataGrid1.Columns(i).HeaderText = Replace(DataGrid1.Columns(i).HeaderText, "▲", "")

            '顯示使用者當下排序顯示之箭頭及順序
            If DataGrid1.Columns(i).SortExpression = e.SortExpression Then
                DataGrid1.Columns(i).HeaderText &= strArrow
            End If
        Next i

        Me.TBOrderTxt.Value = strOrderExp      '將新排序順序置於hidden欄位
        Dim objBLL As New BLLSubsidy
        '顯示出排序後資料
        Call BindGrid1Data()                   '依本年度及搜尋條件重新排序
        ' Binds at once here, and PreRender binds again because BindGrid1Data set BindFlag.
        DataGrid1.DataBind()

    End Sub

#End Region

#Region "畫面與資料格式控制"

    ''' <summary>
    ''' The saved row is read back by DataGrid1_SelectedIndexChanged while adding, editing or
    ''' searching.
    ''' </summary>
    Private Sub GetCurrentIndex()
        Me.ViewState("intPageNo") = DataGrid1.CurrentPageIndex        '記住目前頁數
        Me.ViewState("intRecNo") = DataGrid1.SelectedIndex            '記住目前筆數
    End Sub

    ''' <summary>
    ''' Page 0 and no selection; CheckGrid1IndexValide later turns -1 into 0.
    ''' </summary>
    Private Sub ClearGrid1Index()
        DataGrid1.CurrentPageIndex = 0                                  '設定datagrid起始為0
        DataGrid1.SelectedIndex = -1
    End Sub

    '將GridView1所有筆LinkButton修改為不可按
    Private Sub DisableGrid1LinkBtn()
        ' Sets Enabled on the LinkButton that must be the first control in cell 0 of each row,
        ' using the status at the time of the call: true for add, edit and search, false
        ' otherwise. Callers such as BtnEdit_Click and BtnSave_Click change the status afterwards,
        ' so they act on the earlier status.
        Dim i As Integer
        With DataGrid1
            For i = 0 To .Items.Count - 1

                If (Me.ViewState("strWorkStatus") = "add") Or (Me.ViewState("strWorkStatus") = "edit") _
                   Or (Me.ViewState("strWorkStatus") = "search") Then
                    CType(.Items(i).Cells(0).Controls(0), LinkButton).Enabled = True
                Else
                    CType(.Items(i).Cells(0).Controls(0), LinkButton).Enabled = False
                End If
            Next
        End With

    End Sub

    '檢查所選之GridIndex是否可用
    Private Sub CheckGrid1IndexValide()
        ' Keeps the selection inside the rows of the current page: SelectedIndex 7 with 4 rows
        ' becomes 3, and -1 becomes 0. Callers check that the page has rows first, so
        ' Items(SelectedIndex) is then valid.
        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
        ElseIf DataGrid1.SelectedIndex < 0 Then
            DataGrid1.SelectedIndex = 0
        End If
    End Sub

#End Region

#Region "資料處理與檢查"

    '檢查所有欄位是否合理
    Private Function CheckAllInputData()

        Dim strResult As String
        Dim blnExistZeroFlag As Boolean = False

        ' BtnSave_Click goes on only when the result is OK; any other text is shown to the user as
        ' the reason.
        If strResult = "" Then strResult = "OK"
        Return strResult

    End Function

    ''' <summary>
    ''' Removes the category of the selected grid row, identified by cells 1 and 2, then the outlay
    ''' links for the code in TBSubCatCode, and commits. On an exception the message is shown and N
    ''' is returned without Commit; Finally disposes the command and closes the connection.
    ''' </summary>
    Private Function UpdateDeleteData() As String
        Dim objCn As SqlConnection
        Dim objCm As SqlCommand
        Dim objTrans As SqlTransaction
        SQLDBTool.CheckConnection(objCm, objTrans, objCn)
        Try
            '刪除outlayCode
            Dim objBLL As New BLLSubsidy
            objBLL.DeleteData(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(1).Text, DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text)

            Dim objOulBLL As New BLLSubOul
            objOulBLL.DeleteData(intDefYear, TBSubCatCode.Text, Nothing, Nothing, objCn, objTrans)

            objTrans.Commit()
            Return "Y"
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            objCm.Dispose()
            objCn.Close()
            objCn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Updates the category, then replaces its links: all links for the year and code are deleted
    ''' and one is inserted for each row of objSelectDT, so an empty selected list leaves the
    ''' category with no links. Everything shares one connection and transaction and is committed
    ''' only after the last insert. An exception shows its message and returns N, which stops
    ''' BtnSave_Click.
    ''' </summary>
    Private Function UpdateEditData() As String
        Dim objCn As SqlConnection
        Dim objCm As SqlCommand
        Dim objTrans As SqlTransaction
        SQLDBTool.CheckConnection(objCm, objTrans, objCn)
        Try
            '更新主檔資料
            Dim objBLL As New BLLSubsidy
            objBLL.UpdateData(TBcodCodeVer.Text, TBSubCatCode.Text, TBSubCatName.Text, TBSubCatLevel.Text, objCm, objCn, objTrans)

            '刪除設備代碼outlayCode，再新增已選定設備代碼
            Dim objOulBLL As New BLLSubOul
            '刪除outlayCode
            objOulBLL.DeleteData(intDefYear, TBSubCatCode.Text, Nothing, Nothing, objCn, objTrans)

            For i = 0 To objSelectDT.Rows.Count - 1
                objOulBLL.InsertData(intDefYear, TBSubCatCode.Text, objSelectDT.Rows(i).Item("oulOutlayCode"), Nothing, objCn, objTrans)
            Next

            objTrans.Commit()
            Return "Y"
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            objCm.Dispose()
            objCn.Close()
            objCn.Dispose()
        End Try
    End Function

    '新增資料庫資料，成功會回傳Y，不成功會回傳N
    Private Function UpdateAddData()
        ' Same shape as UpdateEditData, but it inserts the category instead of updating it; the
        ' delete before the inserts clears any links already stored for that year and code.
        Dim objCn As SqlConnection
        Dim objCm As SqlCommand
        Dim objTrans As SqlTransaction
        SQLDBTool.CheckConnection(objCm, objTrans, objCn)
        Try

            '新增資料
            Dim objBLL As New BLLSubsidy
            objBLL.InsertData(TBcodCodeVer.Text, TBSubCatCode.Text, TBSubCatName.Text, TBSubCatLevel.Text, objCm, objCn, objTrans)

            Dim objOulBLL As New BLLSubOul
            '刪除outlayCode(以防萬一)
            objOulBLL.DeleteData(intDefYear, TBSubCatCode.Text, Nothing, Nothing, objCn, objTrans)
            For i = 0 To objSelectDT.Rows.Count - 1
                objOulBLL.InsertData(intDefYear, TBSubCatCode.Text, objSelectDT.Rows(i).Item("oulOutlayCode"), objCm, objCn, objTrans)
            Next


            objTrans.Commit()
            Return "Y"
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            objCm.Dispose()
            objCn.Close()
            objCn.Dispose()
        End Try

    End Function

#End Region

#Region "搜尋事件"

    ''' <summary>
    ''' Jumps straight to a typed category code with MoveToCurrentData, keeping the current search
    ''' filter and order, then puts the prompt text back so that the next code typed counts as a
    ''' change. A blank entry only resets the prompt.
    ''' </summary>
    Protected Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        If TBSearchSql.Text <> "" Then
            Call MoveToCurrentData(intDefYear, TBSearchSql.Text, , TBFindSql.Value, TBOrderTxt.Value)
        End If
        TBSearchSql.Text = "尋找類別代碼"
    End Sub


#End Region

End Class
