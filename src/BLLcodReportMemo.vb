Imports System.Data.SqlClient
Imports ToolsFun
Imports ToolsFun.MsDbFun

''' <summary>
''' Business half of DALcodReportMemo (Subsidy.DAO.vb): the foot memo of reports 06 and 07 per
''' year (codReportMemo), in the pattern of BLLSubsidy. The write methods join the caller's
''' command, connection and transaction when given (the caller commits), and otherwise run in a
''' transaction of their own. They return "Y" on success and "N" on failure.
''' </summary>
Public Class BLLcodReportMemo

   Private objCn As SqlConnection
   Private objTrans As SqlTransaction
   Private objCm As SqlCommand

   Public Sub New()
      objCn = NewConn()
   End Sub

   Public Sub New(ByVal parCn As SqlConnection, _
                  Optional ByVal parTrans As SqlTransaction = Nothing, _
                  Optional ByVal parCm As SqlCommand = Nothing)
      objCn = parCn
      objTrans = parTrans
      objCm = parCm
   End Sub

   Public Function UpdateData(ByVal parRptYear As Integer, _
                              ByVal parRptCode As String, _
                              ByVal parRptMemo As String, _
                              ByVal parOldRptYear As Integer, _
                              ByVal parOldRptCode As String, _
                              Optional ByRef parSqlCm As SqlCommand = Nothing, _
                              Optional ByRef parSqlCn As SqlConnection = Nothing, _
                              Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

      Dim cmdPara(4) As SqlParameter
      cmdPara(0) = New SqlParameter("@parRptYear", SqlDbType.SmallInt)
      cmdPara(1) = New SqlParameter("@parRptCode", SqlDbType.VarChar)
      ' The memo is free Chinese text, so it goes as NVarChar.
      cmdPara(2) = New SqlParameter("@parRptMemo", SqlDbType.NVarChar)
      cmdPara(3) = New SqlParameter("@parOldRptYear", SqlDbType.SmallInt)
      cmdPara(4) = New SqlParameter("@parOldRptCode", SqlDbType.VarChar)

      cmdPara(0).Value = parRptYear
      cmdPara(1).Value = parRptCode
      cmdPara(2).Value = IIf(parRptMemo <> Nothing, parRptMemo, DBNull.Value)
      cmdPara(3).Value = parOldRptYear
      cmdPara(4).Value = parOldRptCode

      Return RunWrite(cmdPara, DALcodReportMemo.GetEditSql(), parSqlCm, parSqlCn, parSqlTrans)
   End Function

   Public Function InsertData(ByVal parRptYear As Integer, _
                              ByVal parRptCode As String, _
                              ByVal parRptMemo As String, _
                              Optional ByRef parSqlCm As SqlCommand = Nothing, _
                              Optional ByRef parSqlCn As SqlConnection = Nothing, _
                              Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

      Dim cmdPara(2) As SqlParameter
      cmdPara(0) = New SqlParameter("@parRptYear", SqlDbType.SmallInt)
      cmdPara(1) = New SqlParameter("@parRptCode", SqlDbType.VarChar)
      cmdPara(2) = New SqlParameter("@parRptMemo", SqlDbType.NVarChar)

      cmdPara(0).Value = parRptYear
      cmdPara(1).Value = parRptCode
      cmdPara(2).Value = IIf(parRptMemo <> Nothing, parRptMemo, DBNull.Value)

      Return RunWrite(cmdPara, DALcodReportMemo.GetInsertSql(), parSqlCm, parSqlCn, parSqlTrans)
   End Function

   Public Function DeleteData(ByVal parRptYear As Integer, _
                              ByVal parRptCode As String, _
                              Optional ByRef parSqlCm As SqlCommand = Nothing, _
                              Optional ByRef parSqlCn As SqlConnection = Nothing, _
                              Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

      Dim cmdPara(1) As SqlParameter
      cmdPara(0) = New SqlParameter("@parRptYear", SqlDbType.SmallInt)
      cmdPara(1) = New SqlParameter("@parRptCode", SqlDbType.VarChar)

      cmdPara(0).Value = parRptYear
      cmdPara(1).Value = parRptCode

      Return RunWrite(cmdPara, DALcodReportMemo.GetDeleteSql(), parSqlCm, parSqlCn, parSqlTrans)
   End Function

   ''' <summary>
   ''' Runs one write as BLLSubsidy does: inside the caller's transaction a failure is thrown on
   ''' to the caller; in its own transaction it is rolled back and shown to the user.
   ''' </summary>
   Private Function RunWrite(ByVal cmdPara() As SqlParameter, ByVal strSql As String, _
                             ByRef parSqlCm As SqlCommand, ByRef parSqlCn As SqlConnection, _
                             ByRef parSqlTrans As SqlTransaction) As String
      Dim strExc As String
      Dim objSqlCm As SqlCommand
      Dim objTransaction As SqlTransaction
      Dim objSqlCn As SqlConnection = objCn

      Dim isLocalTrans As Boolean = MyToolFun.SQLDBTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, cmdPara, _
                                                    strSql, objSqlCm, objTransaction, objSqlCn)
      Try
         MsDbFun.GetDbVal(objSqlCm)

         If isLocalTrans Then
            objTransaction.Commit()
         End If

         strExc = "Y"
      Catch sqlE As Exception
         If isLocalTrans Then
            objTransaction.Rollback()

            WebMsgFun.Show(sqlE.Message)
         Else
            Throw sqlE
         End If

         strExc = "N"
      Finally
         If isLocalTrans Then
            objSqlCm.Dispose()
            objSqlCn.Close()
            objSqlCn.Dispose()
         End If
      End Try

      Return strExc
   End Function

   ''' <summary>
   ''' The memo rows, with RptName, filtered by year and report code when given; parWhereTxt is
   ''' appended to the WHERE and parOrderTxt is the ORDER BY list (see DALcodReportMemo).
   ''' </summary>
   Public Function GetSelectData(Optional ByVal parRptYear As Integer = 0, _
                                 Optional ByVal parRptCode As String = Nothing, _
                                 Optional ByVal parSelectTxt As String = Nothing, _
                                 Optional ByVal parWhereTxt As String = Nothing, _
                                 Optional ByVal parOrderTxt As String = Nothing, _
                                 Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                 Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                 Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                 ) As DataTable

      Dim dtRtn As DataTable

      Try
         Dim arrPara As New MyToolFun.SQLDBTool.ParameterCollection()
         Dim cmdPara As SqlParameter

         If parRptYear > 0 Then
            cmdPara = New SqlParameter("@parRptYear", SqlDbType.SmallInt)
            cmdPara.Value = parRptYear
            arrPara.Add(cmdPara)
         End If

         If parRptCode <> Nothing Then
            cmdPara = New SqlParameter("@parRptCode", SqlDbType.VarChar)
            cmdPara.Value = parRptCode
            arrPara.Add(cmdPara)
         End If

         ' The values that parWhereTxt names come as the parameters of parSqlCm.
         If parSqlCm IsNot Nothing Then
            For Each cmdPara In parSqlCm.Parameters
               arrPara.Add(CType(cmdPara, ICloneable).Clone())
            Next
         End If

         Dim objSqlCm As SqlCommand = MyToolFun.SQLDBTool.CreateSqlCommand( _
                                     DALcodReportMemo.GetSelectSql(parRptYear, parRptCode, parSelectTxt, _
                                     parWhereTxt, parOrderTxt), arrPara)

         dtRtn = GetDbTable(objSqlCm)
      Catch ex As Exception
         Throw ex
      Finally
         CloseConn(objCn)
      End Try
      Return dtRtn
   End Function

End Class
