Imports System.Data.SqlClient
Imports System.Web.UI.Page
Imports ToolsFun
Imports ToolsFun.MsDbFun

''' <summary>
''' Wraps insert, update, delete and select for one table around DALSubsidy's SQL text. Each write
''' builds a SqlParameter array, hands it with the SQL to CheckConnection and runs the command
''' through GetDbVal. It commits, rolls back and disposes only when CheckConnection reports that the
''' method owns the transaction. Callers that pass their own command, connection or transaction get
''' exceptions back instead of an "N" result, so several calls can share one outer transaction.
''' </summary>
Public Class BLLSubsidy

   ''' <summary>
   ''' Default connection for UpdateData and InsertData, which seed their local connection variable
   ''' with it; GetSelectData closes it when isOwnCn is set.
   ''' </summary>
   Private objCn As SqlConnection
   ''' <summary>
   ''' Fallback transaction for GetSelectData when the caller passes none; only the second
   ''' constructor sets it, so it stays Nothing after New().
   ''' </summary>
   Private objTrans As SqlTransaction
   Private objCm As SqlCommand
   ''' <summary>
   ''' True only after the parameterless constructor; then GetSelectData closes objCn in its Finally
   ''' block after every query, while a connection handed in by a caller is never closed here.
   ''' </summary>
   Private isOwnCn As Boolean

   ''' <summary>
   ''' Takes its connection from NewConn and marks it as owned, so reads release it themselves.
   ''' </summary>
   Public Sub New()
      objCn = NewConn()
      isOwnCn = True
   End Sub

   ''' <summary>
   ''' Shares a caller's connection and optional transaction; isOwnCn keeps its default False, so
   ''' GetSelectData leaves the connection open for the caller.
   ''' </summary>
   Public Sub New(ByVal parCn As SqlConnection, _
                  Optional ByVal parTrans As SqlTransaction = Nothing, _
                  Optional ByVal parCm As SqlCommand = Nothing)
      objCn = parCn
      objTrans = parTrans
      objCm = parCm
   End Sub

   ''' <summary>
   ''' Returns "Y" when the command ran, or "N" when a locally owned transaction failed, after
   ''' rollback and showing the message. When the caller's command, connection or transaction is
   ''' used, the exception is rethrown and nothing is returned. parCodCodeVer and parSubCatCode
   ''' serve both as the new values and as the old-key values.
   ''' </summary>
   Public Overloads Function UpdateData(ByVal parCodCodeVer As Integer, _
                                        ByVal parSubCatCode As String, _
                                        Optional ByVal parSubCatName As String = Nothing, _
                                        Optional ByVal parSubCatLevel As String = Nothing, _
                                        Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                        Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                        Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

      '固定的
      Dim cmdPara(5) As SqlParameter

      ' SmallInt holds -32768 to 32767, so a code version outside that range cannot be carried by
      ' this parameter even though the argument is an Integer.
      cmdPara(0) = New SqlParameter("@parcodCodeVer", SqlDbType.SmallInt)
      cmdPara(1) = New SqlParameter("@parSubCatCode", SqlDbType.VarChar)
      cmdPara(2) = New SqlParameter("@parSubCatName", SqlDbType.VarChar)
      cmdPara(3) = New SqlParameter("@parSubCatLevel", SqlDbType.VarChar)

      ' A version of 0 or less is sent as SQL NULL, e.g. 0 becomes NULL and 3 stays 3.
      cmdPara(0).Value = IIf(parCodCodeVer > 0, parCodCodeVer, System.Data.SqlTypes.SqlInt16.Null)
      ' In Visual Basic a string compared with Nothing is treated as empty, so both Nothing and ""
      ' become DBNull here and in the two lines below.
      cmdPara(1).Value = IIf(parSubCatCode <> Nothing, parSubCatCode, DBNull.Value)
      cmdPara(2).Value = IIf(parSubCatName <> Nothing, parSubCatName, DBNull.Value)
      cmdPara(3).Value = IIf(parSubCatLevel <> Nothing, parSubCatLevel, DBNull.Value)

      ' The old-key parameters get the raw inputs with no NULL mapping, so a version of 0 is sent
      ' as 0 here while @parcodCodeVer above carries NULL.
      cmdPara(4) = New SqlParameter("@parOldcodCodeVer", SqlDbType.SmallInt)
      cmdPara(5) = New SqlParameter("@parOldSubCatCode", SqlDbType.VarChar)

      cmdPara(4).Value = parCodCodeVer
      cmdPara(5).Value = parSubCatCode

      Dim strExc As String
      Dim objSqlCm As SqlCommand
      Dim objTransaction As SqlTransaction
      ' objSqlCm and objTransaction get their values only through CheckConnection's output
      ' arguments; the connection starts as the instance connection.
      Dim objSqlCn As SqlConnection = objCn

      ' True means this method owns the transaction and must commit, roll back and dispose; False
      ' means those steps belong to whoever supplied the command, connection or transaction.
      Dim isLocalTrans As Boolean = MyToolFun.SQLDBTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, cmdPara, _
                                                    DALSubsidy.GetEditSql(), objSqlCm, objTransaction, objSqlCn)
      Try
         ' GetDbVal's return value is discarded; only whether it throws decides the outcome.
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
         ' Cleanup is skipped for borrowed objects so the caller can keep issuing commands on the
         ' same connection and transaction; the command is disposed before its connection is
         ' closed.
         If isLocalTrans Then
            objSqlCm.Dispose()
            objSqlCn.Close()
            objSqlCn.Dispose()
         End If
      End Try

      Return strExc
   End Function

   ''' <summary>
   ''' Same flow as UpdateData but with only the four new-value parameters, since the insert needs
   ''' no old key; returns "Y", returns "N" or rethrows under the same rules.
   ''' </summary>
   Public Overloads Function InsertData(ByVal parCodCodeVer As Integer, _
                                        ByVal parSubCatCode As String, _
                                        Optional ByVal parSubCatName As String = Nothing, _
                                        Optional ByVal parSubCatLevel As String = Nothing, _
                                        Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                        Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                        Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

      Dim cmdPara(3) As SqlParameter

      cmdPara(0) = New SqlParameter("@parcodCodeVer", SqlDbType.SmallInt)
      cmdPara(1) = New SqlParameter("@parSubCatCode", SqlDbType.VarChar)
      cmdPara(2) = New SqlParameter("@parSubCatName", SqlDbType.VarChar)
      cmdPara(3) = New SqlParameter("@parSubCatLevel", SqlDbType.VarChar)

      ' Same mapping as in UpdateData: a version of 0 or less and an empty or missing string are
      ' sent as NULL.
      cmdPara(0).Value = IIf(parCodCodeVer > 0, parCodCodeVer, System.Data.SqlTypes.SqlInt16.Null)
      cmdPara(1).Value = IIf(parSubCatCode <> Nothing, parSubCatCode, DBNull.Value)
      cmdPara(2).Value = IIf(parSubCatName <> Nothing, parSubCatName, DBNull.Value)
      cmdPara(3).Value = IIf(parSubCatLevel <> Nothing, parSubCatLevel, DBNull.Value)

      Dim strExc As String
      Dim objSqlCm As SqlCommand
      Dim objTransaction As SqlTransaction
      Dim objSqlCn As SqlConnection = objCn

      Dim isLocalTrans As Boolean = MyToolFun.SQLDBTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, cmdPara, _
                                                    DALSubsidy.GetInsertSql(), objSqlCm, objTransaction, objSqlCn)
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
   ''' Same flow as the other writes, but the two key values go out exactly as given, so a version
   ''' of 0 is sent as 0 rather than NULL.
   ''' </summary>
   Public Overloads Function DeleteData(ByVal parCodCodeVer As Integer, _
                                        ByVal parSubCatCode As String, _
                                        Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                        Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                        Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

      Dim cmdPara(1) As SqlParameter
      cmdPara(0) = New SqlParameter("@parcodCodeVer", SqlDbType.SmallInt)
      cmdPara(1) = New SqlParameter("@parSubCatCode", SqlDbType.VarChar)

      cmdPara(0).Value = parCodCodeVer
      cmdPara(1).Value = parSubCatCode

      Dim strExc As String
      Dim objSqlCm As SqlCommand
      Dim objTransaction As SqlTransaction
      ' Not seeded from objCn as in the other writes, so the connection used is whatever
      ' CheckConnection hands back.
      Dim objSqlCn As SqlConnection

      Dim isLocalTrans As Boolean = MyToolFun.SQLDBTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, cmdPara, _
                                                    DALSubsidy.GetDeleteSql(), objSqlCm, objTransaction, objSqlCn)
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
   ''' Returns a DataTable instead of a status. Every error is rethrown, and the instance connection
   ''' is closed afterwards when the object owns it. parSelectTxt, parWhereTxt and parOrderTxt go to
   ''' GetSelectSql as text, while the values they refer to travel as parSqlCm's parameters.
   ''' </summary>
   Public Overloads Function GetSelectData(Optional ByVal parCodCodeVer As Integer = 0, _
                                           Optional ByVal parSubCatCode As String = Nothing, _
                                           Optional ByVal parSelectTxt As String = Nothing, _
                                           Optional ByVal parWhereTxt As String = Nothing, _
                                           Optional ByVal parOrderTxt As String = Nothing, _
                                           Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                           Optional ByRef parCn As SqlConnection = Nothing, _
                                           Optional ByRef parTrans As SqlTransaction = Nothing _
                                           ) As DataTable

      Dim dtRtn As DataTable

      Try

         Dim arrPara As New MyToolFun.SQLDBTool.ParameterCollection()
         Dim cmdPara As SqlParameter

         ' A parameter is added only for a version above 0 and, below, only for a non-empty code;
         ' the same arguments go to GetSelectSql, so its filters and these parameters must agree.
         If parCodCodeVer > 0 Then
            cmdPara = New SqlParameter("@parCodCodeVer", SqlDbType.SmallInt)
            cmdPara.Value = parCodCodeVer
            arrPara.Add(cmdPara)
         End If

         If parSubCatCode <> Nothing Then
            cmdPara = New SqlParameter("@parSubCatCode", SqlDbType.VarChar)
            cmdPara.Value = parSubCatCode
            arrPara.Add(cmdPara)
         End If

         ' The values that parWhereTxt names come as the parameters of parSqlCm.
         If parSqlCm IsNot Nothing Then
            ' Each parameter is cloned because a SqlParameter can belong to only one
            ' SqlParameterCollection at a time, and adding the caller's object itself would fail
            ' while it still sits in parSqlCm. The loop reuses cmdPara as its iteration variable.
            For Each cmdPara In parSqlCm.Parameters
               arrPara.Add(CType(cmdPara, ICloneable).Clone())
            Next
         End If

         ' The command is built from SQL text and parameters only; no connection is attached at
         ' this point.
         Dim objSqlCm As SqlCommand = MyToolFun.SQLDBTool.CreateSqlCommand( _
                                     DALSubsidy.GetSelectSql(parCodCodeVer, parSubCatCode, parSelectTxt, _
                                     parWhereTxt, parOrderTxt), arrPara)

         ' The caller's transaction wins over the instance one; with neither, Nothing is passed,
         ' and the connection argument is always Nothing.
         dtRtn = GetDbTable(objSqlCm, Nothing, If(parTrans, objTrans))
      Catch ex As Exception
         Throw ex
      Finally
         ' Runs after success and failure alike, so an owned connection is closed even when the
         ' query throws.
         If isOwnCn Then
            CloseConn(objCn)
         End If
      End Try
      Return dtRtn
   End Function

End Class
'-------------------------------------------------------------------------------
#Region " DAL codReportMemo "
'-------------------------------------------------------------------------------
Public Class DALcodReportMemo
   Public Shared Function GetDeleteSql()
      Dim strSql As String = " Delete From  codReportMemo" & vbCrLf & _
                             "                                Where 1=1 " & vbCrLf & _
                             "    And RptYear = @parRptYear And RptCode = @parRptCode " & vbCrLf & _
                             " " & vbCrLf
      Return strSql
   End Function

   Public Shared Function GetEditSql() As String
      Dim strSql As String = " Update codReportMemo Set " & vbCrLf & _
                             "   RptYear = @parRptYear, RptCode = @parRptCode, RptMemo = @parRptMemo " & vbCrLf & _
                             "                             Where 1=1 " & vbCrLf & _
                             " And RptYear = @parOldRptYear And RptCode = @parOldRptCode"

      Return strSql
   End Function

   Public Shared Function GetInsertSql() As String
      Dim strSql As String = " Insert Into codReportMemo ( " & vbCrLf & _
                             "RptYear , RptCode , RptMemo" & vbCrLf & _
                             "                                  ) Values (" & vbCrLf & _
                             "@parRptYear , @parRptCode , @parRptMemo" & vbCrLf & _
                             "                            )"

      Return strSql
   End Function

   Public Shared Function GetSelectSql(Optional ByVal parRptYear As Integer = 0, _
                                       Optional ByVal parRptCode As String = Nothing, _
                                       Optional ByVal parSelectTxt As String = Nothing, _
                                       Optional ByVal parWhereTxt As String = Nothing, _
                                       Optional ByVal parOrderTxt As String = Nothing)
      Dim strSql As String

      ' A custom select list replaces the default one entirely and must include the Select keyword
      ' itself, since only the From part is appended after it.
      If parSelectTxt <> Nothing Then
         strSql = parSelectTxt
      Else
         ' The computed RptName column holds a fixed label for report codes '06' and '07' and an
         ' empty string for every other code.
         strSql = " Select *, (Case When RptCode='06' Then '委託辦理計畫（事項）經費報告表' When  RptCode='07' Then ' 補、捐（獎）助其他政府機關或團體私人經費報告表' Else '' End ) As RptName "
      End If

      strSql &= "  From  codReportMemo" & vbCrLf & _
                "                                Where 1=1 " & vbCrLf

      If parRptYear > 0 Then strSql &= " And RptYear =  @parRptYear"
      If parRptCode <> Nothing Then strSql &= " And RptCode =  @parRptCode"

      ' Appended verbatim after a fragment that can end without a space, so the text must start
      ' with a space, e.g. " And RptMemo Like @parMemo".
      If parWhereTxt <> Nothing Then strSql &= parWhereTxt
      strSql &= "  Order By  "
      If parOrderTxt <> Nothing Then
         strSql &= parOrderTxt
      Else
         ' With no order given, sorting falls on the first column of the select list, and "Order
         ' By" is never left without a term.
         strSql &= "  1  "
      End If
      Return strSql
   End Function
End Class
#End Region

#Region " DALReport6 "
'-------------------------------------------------------------------------------
Public Class DALReport6
   Public Shared Function GetDeleteSql(ByVal parAcmYear As Integer, _
                                       ByVal parAcmNoPrv As Integer, _
                                       Optional ByVal parAcmNo As Integer = 0, _
                                       Optional ByVal parAcvNo As Integer = -1, _
                                       Optional ByVal parAcmNo1 As Integer = -1, _
                                       Optional ByVal parAcvNo1 As Integer = -1, _
                                       Optional ByVal parAcmNo2 As Integer = -1, _
                                       Optional ByVal parAcvNo2 As Integer = -1, _
                                       Optional ByVal parAcpPayYear As Integer = -1, _
                                       Optional ByVal parAcpPayNo As Integer = -1, _
                                       Optional ByVal parAcvSubNo As Integer = -1, _
                                       Optional ByVal parAcpPayNo1 As Integer = -1, _
                                       Optional ByVal parAcvSubNo1 As Integer = -1)
      Dim strSql As String = " Delete From  Report6" & vbCrLf & _
                      "                                Where 1=1 " & vbCrLf & _
                      "    And acmYear = @paracmYear  And IsNull(acmNoPrv, acmNo)=@parAcmNoPrv " & vbCrLf
      If parAcmNo > 0 Then strSql &= " And acmNo = @paracmNo " & vbCrLf
      If parAcvNo > -1 Then strSql &= " And acvNo = @paracvNo  " & vbCrLf
      If parAcmNo1 > -1 Then strSql &= " And acmNo1 = @paracmNo1 " & vbCrLf
      If parAcvNo1 > -1 Then strSql &= "  And acvNo1 = @paracvNo1 " & vbCrLf
      If parAcmNo2 > -1 Then strSql &= " And acmNo2 = @paracmNo2 " & vbCrLf
      If parAcvNo2 > -1 Then strSql &= " And acvNo2 = @paracvNo2 " & vbCrLf
      If parAcpPayYear > -1 Then strSql &= " And acpPayYear = @paracpPayYear " & vbCrLf
      If parAcpPayNo > -1 Then strSql &= " And acpPayNo = @paracpPayNo " & vbCrLf
      If parAcvSubNo > -1 Then strSql &= " And acvSubNo = @parAcvSubNo " & vbCrLf
      If parAcpPayNo1 > -1 Then strSql &= " And acpPayNo1 = @paracpPayNo1 " & vbCrLf
      If parAcvSubNo1 > -1 Then strSql &= " And acvSubNo1 = @parAcvSubNo1 " & vbCrLf
      Return strSql
   End Function

   Public Shared Function GetEditSql() As String
      Dim strSql As String = " Update Report6 Set " & vbCrLf & _
                            "   acmYear = @paracmYear, acmNo = @paracmNo " & vbCrLf & _
                            ", acvNo = @paracvNo, acmNo1 = @paracmNo1 " & vbCrLf & _
                            ", acvNo1 = @paracvNo1, acmNo2 = @paracmNo2 " & vbCrLf & _
                            ", acvNo2 = @paracvNo2, acpPayYear = @paracpPayYear " & vbCrLf & _
                            ", acpPayNo = @paracpPayNo, acvSubNo = @paracvSubNo " & vbCrLf & _
                            ", acpPayNo1 = @paracpPayNo1, acvSubNo1 = @paracvSubNo1 " & vbCrLf & _
                            ", PayName = @parPayName, acmMemo = @paracmMemo " & vbCrLf & _
                            ", V2Money = @parV2Money, ContractDate = @parContractDate " & vbCrLf & _
                            ", ContractBDate = @parContractBDate, ContractEDate = @parContractEDate " & vbCrLf & _
                            ", PlanName = @parPlanName, AcpPayMoney = @parAcpPayMoney " & vbCrLf & _
                            ", VisaMoney = @parVisaMoney, ReserveMoney = @parReserveMoney " & vbCrLf & _
                            ", TotalMoney = @parTotalMoney, gov_y = @pargov_y " & vbCrLf & _
                            ", gov_n = @pargov_n, auth_a = @parauth_a " & vbCrLf & _
                            ", auth_s = @parauth_s, auth_o = @parauth_o " & vbCrLf & _
                            ", report_y = @parreport_y, report_n = @parreport_n " & vbCrLf & _
                            ", judge_y = @parjudge_y, judge_n = @parjudge_n " & vbCrLf & _
                            ", proc_s = @parproc_s, proc_p = @parproc_p " & vbCrLf & _
                            ", proc_o = @parproc_o, check_y = @parcheck_y " & vbCrLf & _
                            ", check_n = @parcheck_n, memo1 = @parmemo1 " & vbCrLf & _
                            "                             Where 1=1 " & vbCrLf & _
                            " And acmYear = @parOldacmYear And acmNo = @parOldacmNo" & vbCrLf & _
                            " And acvNo = @parOldacvNo And acmNo1 = @parOldacmNo1" & vbCrLf & _
                            " And acvNo1 = @parOldacvNo1 And acmNo2 = @parOldacmNo2" & vbCrLf & _
                            " And acvNo2 = @parOldacvNo2 And acpPayYear = @parOldacpPayYear" & vbCrLf & _
                            " And acpPayNo = @parOldacpPayNo And acvSubNo = @parOldacvSubNo" & vbCrLf & _
                            " And acpPayNo1 = @parOldacpPayNo1 And acvSubNo1 = @parOldacvSubNo1" & vbCrLf

      Return strSql
   End Function

   ''' <summary>
   ''' Writes the same columns as the edit SQL plus acmNoPrv; when acmNoPrv is left NULL, the
   ''' delete's IsNull(acmNoPrv, acmNo) test falls back to acmNo.
   ''' </summary>
   Public Shared Function GetInsertSql() As String
      Dim strSql As String = " Insert Into Report6 ( " & vbCrLf & _
                            "acmYear , acmNo , acvNo" & vbCrLf & _
                            " , acmNo1 , acvNo1 , acmNo2" & vbCrLf & _
                            " , acvNo2 , acpPayYear , acpPayNo" & vbCrLf & _
                            " , acvSubNo , acpPayNo1 , acvSubNo1" & vbCrLf & _
                            " , PayName , acmMemo , V2Money" & vbCrLf & _
                            " , ContractDate , ContractBDate , ContractEDate" & vbCrLf & _
                            " , PlanName , AcpPayMoney , VisaMoney" & vbCrLf & _
                            " , ReserveMoney , TotalMoney , gov_y" & vbCrLf & _
                            " , gov_n , auth_a , auth_s" & vbCrLf & _
                            " , auth_o , report_y , report_n" & vbCrLf & _
                            " , judge_y , judge_n , proc_s" & vbCrLf & _
                            " , proc_p , proc_o , check_y" & vbCrLf & _
                            " , check_n , memo1, acmNoPrv   " & vbCrLf & _
                            "                                  ) Values (" & vbCrLf & _
                            "@paracmYear , @paracmNo , @paracvNo" & vbCrLf & _
                            " , @paracmNo1 , @paracvNo1 , @paracmNo2" & vbCrLf & _
                            " , @paracvNo2 , @paracpPayYear , @paracpPayNo" & vbCrLf & _
                            " , @paracvSubNo , @paracpPayNo1 , @paracvSubNo1" & vbCrLf & _
                            " , @parPayName , @paracmMemo , @parV2Money" & vbCrLf & _
                            " , @parContractDate , @parContractBDate , @parContractEDate" & vbCrLf & _
                            " , @parPlanName , @parAcpPayMoney , @parVisaMoney" & vbCrLf & _
                            " , @parReserveMoney , @parTotalMoney , @pargov_y" & vbCrLf & _
                            " , @pargov_n , @parauth_a , @parauth_s" & vbCrLf & _
                            " , @parauth_o , @parreport_y , @parreport_n" & vbCrLf & _
                            " , @parjudge_y , @parjudge_n , @parproc_s" & vbCrLf & _
                            " , @parproc_p , @parproc_o , @parcheck_y" & vbCrLf & _
                            " , @parcheck_n , @parmemo1, @parAcmNoPrv                       " & vbCrLf & _
                            "                            )"

      Return strSql
   End Function

   ''' <summary>
   ''' acmYear, acmNo and acvNo filter only when above 0; the nine later keys filter from 0 up and
   ''' treat a stored 0 or NULL as matching any value.
   ''' </summary>
   Public Shared Function GetSelectSql(Optional ByVal paracmYear As Integer = 0, _
                                        Optional ByVal paracmNo As Integer = 0, _
                                        Optional ByVal paracvNo As Integer = 0, _
                                        Optional ByVal paracmNo1 As Integer = -1, _
                                        Optional ByVal paracvNo1 As Integer = -1, _
                                        Optional ByVal paracmNo2 As Integer = -1, _
                                        Optional ByVal paracvNo2 As Integer = -1, _
                                        Optional ByVal paracpPayYear As Integer = -1, _
                                        Optional ByVal paracpPayNo As Integer = -1, _
                                        Optional ByVal paracvSubNo As Integer = -1, _
                                        Optional ByVal paracpPayNo1 As Integer = -1, _
                                        Optional ByVal paracvSubNo1 As Integer = -1, _
                                        Optional ByVal parSelectTxt As String = Nothing, _
                                        Optional ByVal parWhereTxt As String = Nothing, _
                                        Optional ByVal parOrderTxt As String = Nothing)
      Dim strSql As String

      If parSelectTxt <> Nothing Then
         strSql = parSelectTxt
      Else
         strSql = " Select * "
      End If

      strSql &= "  From  Report6" & vbCrLf _
                & "                                Where 1=1 " & vbCrLf
      If paracmYear > 0 Then strSql &= " And acmYear =  @paracmYear"
      If paracmNo > 0 Then strSql &= " And acmNo =  @paracmNo"
      If paracvNo > 0 Then strSql &= " And acvNo =  @paracvNo"
      ' NullIf turns a stored 0 into NULL and IsNull then replaces it with the parameter, so such
      ' a row always matches. With @paracmNo1 = 4, a stored 0 gives 4 = 4 and matches, while a
      ' stored 3 gives 3 = 4 and does not.
      If paracmNo1 > -1 Then strSql &= " And IsNull(NullIF(acmNo1,0),  @paracmNo1)  =  @paracmNo1"
      If paracvNo1 > -1 Then strSql &= " And IsNull(NullIF(acvNo1,0),  @paracvNo1)  =  @paracvNo1"
      If paracmNo2 > -1 Then strSql &= " And IsNull(NullIF(acmNo2,0),  @paracmNo2)  =  @paracmNo2"
      If paracvNo2 > -1 Then strSql &= " And IsNull(NullIF(acvNo2,0),  @paracvNo2)  =  @paracvNo2"
      If paracpPayYear > -1 Then strSql &= " And IsNull(NullIF(acpPayYear,0),  @paracpPayYear)  =  @paracpPayYear"
      If paracpPayNo > -1 Then strSql &= " And IsNull(NullIF(acpPayNo,0),  @paracpPayNo)  =  @paracpPayNo"
      If paracvSubNo > -1 Then strSql &= " And IsNull(NullIF(acvSubNo,0),  @paracvSubNo)  =  @paracvSubNo"
      If paracpPayNo1 > -1 Then strSql &= " And IsNull(NullIF(acpPayNo1,0),  @parAcpPayNo1)  =  @parAcpPayNo1"
      If paracvSubNo1 > -1 Then strSql &= " And IsNull(NullIF(acvSubNo1,0),  @paracvSubNo1)  =  @paracvSubNo1"

      ' Appended verbatim after a fragment that ends without a space, so the text must start with
      ' one.
      If parWhereTxt <> Nothing Then strSql &= parWhereTxt
      strSql &= "  Order By  "
      If parOrderTxt <> Nothing Then
         strSql &= parOrderTxt
      Else
         strSql &= "  1  "
      End If

      Return strSql
   End Function

   ''' <summary>
   ''' Changes only the twelve key columns and leaves the data columns alone, matching the row by
   ''' all twelve old key values.
   ''' </summary>
   Public Shared Function GetEditKeySql() As String
      Dim strSql As String = " Update Report6 Set " & vbCrLf & _
               "                   acmYear = @paracmYear, acmNo = @paracmNo " & vbCrLf & _
               "                   , acvNo = @paracvNo, acmNo1 = @paracmNo1 " & vbCrLf & _
               "                   , acvNo1 = @paracvNo1, acmNo2 = @paracmNo2 " & vbCrLf & _
               "                   , acvNo2 = @paracvNo2, acpPayYear = @paracpPayYear " & vbCrLf & _
               "                   , acpPayNo = @paracpPayNo, acvSubNo = @paracvSubNo " & vbCrLf & _
               "                   , acpPayNo1 = @paracpPayNo1, acvSubNo1 = @paracvSubNo1 " & vbCrLf & _
               "           Where 1=1 " & vbCrLf & _
               "                   And acmYear = @parOldacmYear And acmNo = @parOldacmNo" & vbCrLf & _
               "                   And acvNo = @parOldacvNo And acmNo1 = @parOldacmNo1" & vbCrLf & _
               "                   And acvNo1 = @parOldacvNo1 And acmNo2 = @parOldacmNo2" & vbCrLf & _
               "                   And acvNo2 = @parOldacvNo2 And acpPayYear = @parOldacpPayYear" & vbCrLf & _
               "                   And acpPayNo = @parOldacpPayNo And acvSubNo = @parOldacvSubNo" & vbCrLf & _
               "                   And acpPayNo1 = @parOldacpPayNo1 And acvSubNo1 = @parOldacvSubNo1" & vbCrLf

      Return strSql
   End Function

   ''' <summary>
   ''' Sets eight key columns and leaves acvNo1, acvNo2, acvSubNo and acvSubNo1 unchanged, while
   ''' still matching on all twelve old key values; callers supply eight new-value and twelve
   ''' old-key parameters.
   ''' </summary>
   Public Shared Function GetEditMainKeySql() As String
      Dim strSql As String = " Update Report6 Set " & vbCrLf & _
               "                   acmYear = @paracmYear, acmNo = @paracmNo " & vbCrLf & _
               "                   , acvNo = @paracvNo, acmNo1 = @paracmNo1 " & vbCrLf & _
               "                   , acmNo2 = @paracmNo2 " & vbCrLf & _
               "                   , acpPayYear = @paracpPayYear " & vbCrLf & _
               "                   , acpPayNo = @paracpPayNo " & vbCrLf & _
               "                   , acpPayNo1 = @paracpPayNo1 " & vbCrLf & _
               "           Where 1=1 " & vbCrLf & _
               "                   And acmYear = @parOldacmYear And acmNo = @parOldacmNo" & vbCrLf & _
               "                   And acvNo = @parOldacvNo " & vbCrLf & _
               "                   And acmNo1 = @parOldacmNo1 And acvNo1 = @parOldacvNo1 " & vbCrLf & _
               "                   And acmNo2 = @parOldacmNo2 And acvNo2 = @parOldacvNo2 " & vbCrLf & _
               "                   And acpPayYear = @parOldacpPayYear " & vbCrLf & _
               "                   And acpPayNo = @parOldacpPayNo And acvSubNo = @parOldacvSubNo" & vbCrLf & _
               "                   And acpPayNo1 = @parOldacpPayNo1 And acvSubNo1 = @parOldacvSubNo1" & vbCrLf

      Return strSql
   End Function
End Class
#End Region
