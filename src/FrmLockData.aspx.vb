' Lets a user view, change or clear the close date kept in basBaseData. On first load the stored
' date is read and shown in the text box through WDateToCDate. Saving checks the typed date with
' StrToDate before passing it to UpdateData, while clearing passes an empty string. After each
' write UpdateData reads the date back, keeps it in Session("LockDate") and refreshes the box.
Imports ComponentArt.Web
Imports ComponentArt.Web.UI
Imports System.Data.SqlClient
Imports System.Math
Imports DB.Base
Imports DB.LSBAct.DAT
Imports ToolsFun
Imports ToolsFun.MsDbFun

Public Class FrmLockData
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Call BasicData.CheckSession(Me, Session("Default_UserName"), 1)
        If Not IsPostBack Then
            ' Skipped on postback so a date the user typed is not overwritten before the button
            ' handlers read it.
            TBLockDate.Text = BIZ.BaseBiz.WDateToCDate(GetLockDate())
        End If
    End Sub

    Private Function GetLockDate() As String
        Dim sSql As String = " Select sysCloseDate From basBaseData "
        Return GetDbVal(sSql) & ""
    End Function

    Private Function CheckInput() As String
        Dim sSDate As String = WebDateFun.StrToDate(Me.TBLockDate.Text) & ""

        If sSDate = "" Then Return "日期格式不正確。"

        Return "OK"
    End Function

    Protected Sub BtnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSave.Click

        Dim sMsg As String
        sMsg = CheckInput()

        If sMsg <> "OK" Then
            WebMsgFun.Show(sMsg)
            Return
        End If

        Call UpdateData(TBLockDate.Text)
    End Sub

    Private Sub UpdateData(ByVal parDate As String)
        Dim sSql As String = " Update basBaseData Set sysCloseDate=@parDate "
        Dim cmd As New SqlCommand
        With cmd
            .CommandText = sSql
            .CommandType = Data.CommandType.Text
            .Connection = NewConn()

            Dim sDate As String = Nothing
            If parDate <> "" Then sDate = WebDateFun.StrToDate(parDate)
            .Parameters.Add(New SqlParameter("@parDate", SqlDbType.VarChar, 0))
            ' An empty or unconvertible date is written as DBNull, which is how BtnClear_Click
            ' clears the close date.
            .Parameters("@parDate").Value = IIf((sDate & "") = "", DBNull.Value, sDate)
        End With

        Try
            GetDbVal(cmd)

            ' Reading the value back keeps the session and the text box equal to what the database
            ' now holds.
            Session("LockDate") = GetLockDate()
            TBLockDate.Text = BIZ.BaseBiz.WDateToCDate(Session("LockDate"))
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
        Finally
            CloseConn(cmd.Connection)
        End Try
    End Sub

    Protected Sub BtnClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnClear.Click

        Call UpdateData("")
    End Sub
End Class
