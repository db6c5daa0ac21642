Imports System.Data
Imports System.Data.SqlClient
Imports DB.LSBAct.BIZ
Imports ToolsFun

Public Class FrmEditPayName
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' These fields are rebuilt on each request, so Page_Load refills them from the query string
    ''' before BtnSave_Click runs; the Load event comes before control events.
    ''' </summary>
    Dim intAcmYear As Integer
    Dim intAcmNo As Integer
    Dim intAcmNoPrv As Integer
    Dim intAcmNo1 As Integer
    Dim intAcmNo2 As Integer
    Dim intAcpPayYear As Integer
    Dim intAcpPayNo As Integer
    Dim intAcpPayNo1 As Integer
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' acmyear, acmno and acmnoprv are converted directly. A missing value becomes 0, but
        ' non-numeric text raises an error, unlike with the Val calls below.
        intAcmYear = Request.QueryString("acmyear")
        intAcmNo = Request.QueryString("acmno")
        ' Val returns 0 when the text is missing or has no leading digits, so an absent stage
        ' number reads as 0.
        intAcmNo1 = Val(Request.QueryString("acmno1") & "")
        intAcmNo2 = Val(Request.QueryString("acmno2") & "")
        intAcpPayYear = Val(Request.QueryString("acppayyear") & "")
        intAcpPayNo = Val(Request.QueryString("acppayno") & "")
        intAcpPayNo1 = Val(Request.QueryString("acppayno1") & "")
        intAcmNoPrv = Request.QueryString("acmnoprv")
        ' The name is read and written on the header row, IsNull(acmNoPrv, acmNo) as the other pages join it.
        If intAcmNoPrv = 0 Then intAcmNoPrv = intAcmNo
        ' The deepest stage present picks the label. For example, acmno=5 and acmno1=2 with no
        ' acmno2 or pay numbers takes the intAcmNo1 branch.
        If intAcpPayNo1 > 0 Then
            Label1.Text = "轉正階段"
        ElseIf intAcpPayNo > 0 Then
            Label1.Text = "報支階段"
        ElseIf intAcmNo2 > 0 Then
            Label1.Text = "決標階段"
        ElseIf intAcmNo1 > 0 Then
            Label1.Text = "再簽階段"
        ElseIf intAcmNo > 0 Then
            Label1.Text = "簽證階段"
        Else
            Label1.Text = ""
        End If

        ' Loading the name only on first display keeps the user's edited text in TBPayName when
        ' the save button posts back.
        If Not IsPostBack Then
            TBPayName.Text = GetPayName()
        End If

    End Sub
    Protected Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        Dim strSql As String
        ' Picks the table from the deepest stage in the same order as GetPayName, so the row saved
        ' is the row loaded. Only the name travels as a parameter.
        If intAcpPayNo > 0 Then
            strSql = " Update actPay Set acpPayName = @PayName Where acmYear=" & intAcmYear & " And acmNo=" & intAcmNoPrv & " And acpPayYear=" & intAcpPayYear & " And acpPayNo=" & intAcpPayNo
        ElseIf intAcmNo2 > 0 Then
            strSql = " Update actMain2 Set acmPayName = @PayName Where acmYear=" & intAcmYear & " And acmNo=" & intAcmNoPrv & " And acmNo1=" & intAcmNo1 & " And acmNo2=" & intAcmNo2
        ElseIf intAcmNo1 > 0 Then
            strSql = " Update actMain1 Set acmPayName =  @PayName  Where acmYear=" & intAcmYear & " And acmNo=" & intAcmNoPrv & " And acmNo1=" & intAcmNo1
        ElseIf intAcmNo > 0 Then
            strSql = " Update actMain Set acmPayName =  @PayName  Where acmYear=" & intAcmYear & " And acmNo=" & intAcmNoPrv
        End If
        Dim sCmd As New SqlCommand
        With sCmd
            .CommandText = strSql
            .CommandType = CommandType.Text
            .Connection = MsDbFun.NewConn(Nothing, Nothing)
            With .Parameters
                .Add(New SqlParameter("@PayName", TBPayName.Text))
            End With
        End With

        ' Any exception from MsDbFun.GetDbVal is shown in Label2 instead of the success text.
        Try
            MsDbFun.GetDbVal(sCmd, Nothing, Nothing, -1)
            Label2.Text = "存檔成功。"
        Catch ex As Exception
            Label2.Text = ex.Message
        End Try
        sCmd = Nothing
    End Sub
    ''' <summary>
    ''' Reads the current name from the stage table chosen as in BtnSave_Click and returns it as
    ''' text.
    ''' </summary>
    Private Function GetPayName() As String
        Dim strSql As String
        If intAcpPayNo > 0 Then
            strSql = " Select acpPayName From actPay  Where acmYear=" & intAcmYear & " And acmNo=" & intAcmNoPrv & " And acpPayYear=" & intAcpPayYear & " And acpPayNo=" & intAcpPayNo
        ElseIf intAcmNo2 > 0 Then
            strSql = " Select acmPayName From actMain2  Where acmYear=" & intAcmYear & " And acmNo=" & intAcmNoPrv & " And acmNo1=" & intAcmNo1 & " And acmNo2=" & intAcmNo2
        ElseIf intAcmNo1 > 0 Then
            strSql = " Select acmPayName From actMain1 Where acmYear=" & intAcmYear & " And acmNo=" & intAcmNoPrv & " And acmNo1=" & intAcmNo1
        ElseIf intAcmNo > 0 Then
            strSql = " Select acmPayName From actMain Where acmYear=" & intAcmYear & " And acmNo=" & intAcmNoPrv
        End If

        Try
            Dim strValue As String = ""
            ' With no stage number above 0 no branch sets strSql, and VB treats Nothing as equal
            ' to empty text, so no query runs and an empty name is returned.
            If strSql <> "" Then
                strValue = MsDbFun.GetDbVal(strSql, Nothing, Nothing, Nothing, -1)
            End If
            Return strValue
        Catch ex As Exception
            Label2.Text = ex.Message
            ' Disabling save after a failed read stops the empty text box from being written over
            ' the stored name.
            BtnSave.Enabled = False
            Return ""
        End Try
    End Function
End Class
