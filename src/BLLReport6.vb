' Sends insert, update, key-update and delete commands, and runs select queries, for one record
' type, using SQL text that DALReport6 supplies for each operation. Each write method turns its
' arguments into SqlParameters, converting "not supplied" markers (zero or negative numbers,
' Nothing strings) into SQL nulls. It then gets a command, transaction and connection from
' SQLDBTool.CheckConnection. The Boolean that call returns decides ownership: when True the method
' commits or rolls back, closes everything itself and reports failure as "N" after showing the
' message; when False it leaves the caller's objects alone and rethrows. GetSelectData binds only
' the keys that were supplied and returns the query result as a DataTable.
Option Strict Off
Imports System.Data.SqlClient
Imports MyToolFun
Imports ToolsFun

''' <summary>
''' Apart from objCn, every method keeps its parameters, command, connection and transaction in
''' locals, so calls do not share state through the instance.
''' </summary>
Public Class BLLReport6
    ''' <summary>
    ''' Created once per instance by MsDbFun.NewConn with both arguments Nothing; within this class
    ''' it is referenced again only in GetSelectData's Finally block, which passes it to
    ''' MsDbFun.CloseConn.
    ''' </summary>
    Dim objCn As SqlConnection = MsDbFun.NewConn(Nothing, Nothing)

#Region "Get Data"

    ''' <summary>
    ''' Sends the twelve key values and the descriptive fields to the SQL from DALReport6.GetEditSql
    ''' and returns "Y" after error-free execution or "N" when a transaction this method owns
    ''' failed. The three ByRef arguments let a caller pass its own command, connection and
    ''' transaction so this update becomes one step of a larger unit of work; whether this method
    ''' commits and closes afterwards depends only on what CheckConnection returns.
    ''' </summary>
    Public Function UpdateData(ByVal parAcmYear As Integer, _
                                ByVal parAcmNo As Integer, _
                                ByVal parAcvNo As Integer, _
                                ByVal parAcmNo1 As Integer, _
                                ByVal parAcvNo1 As Integer, _
                                ByVal parAcmNo2 As Integer, _
                                ByVal parAcvNo2 As Integer, _
                                ByVal parAcpPayYear As Integer, _
                                ByVal parAcpPayNo As Integer, _
                                ByVal paracvSubNo As Integer, _
                                ByVal parAcpPayNo1 As Integer, _
                                ByVal paracvSubNo1 As Integer, _
                                Optional ByVal parPayName As String = Nothing, _
                                Optional ByVal parAcmMemo As String = Nothing, _
                                Optional ByVal parV2Money As Double = Nothing, _
                                Optional ByVal parContractDate As String = Nothing, _
                                Optional ByVal parContractBDate As String = Nothing, _
                                Optional ByVal parContractEDate As String = Nothing, _
                                Optional ByVal parPlanName As String = Nothing, _
                                Optional ByVal parAcpPayMoney As Double = Nothing, _
                                Optional ByVal parVisaMoney As Double = Nothing, _
                                Optional ByVal parReserveMoney As Double = Nothing, _
                                Optional ByVal parTotalMoney As Double = Nothing, _
                                Optional ByVal parGov_y As String = Nothing, _
                                Optional ByVal parGov_n As String = Nothing, _
                                Optional ByVal parAuth_a As String = Nothing, _
                                Optional ByVal parAuth_s As String = Nothing, _
                                Optional ByVal parAuth_o As String = Nothing, _
                                Optional ByVal parReport_y As String = Nothing, _
                                Optional ByVal parReport_n As String = Nothing, _
                                Optional ByVal parJudge_y As String = Nothing, _
                                Optional ByVal parJudge_n As String = Nothing, _
                                Optional ByVal parProc_s As String = Nothing, _
                                Optional ByVal parProc_p As String = Nothing, _
                                Optional ByVal parProc_o As String = Nothing, _
                                Optional ByVal parCheck_y As String = Nothing, _
                                Optional ByVal parCheck_n As String = Nothing, _
                                Optional ByVal parMemo1 As String = Nothing, _
                                Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                           ) As String

        ' Not assigned here; they are handed to CheckConnection, and the code after that call uses
        ' them as the connection, command and transaction to run on and clean up.
        Dim cn As SqlConnection
        Dim sqlComm As SqlCommand
        Dim sqlTrans As SqlTransaction

        Dim strSql As String
        ' Position matters: values are assigned below by index, so inserting or reordering an
        ' entry shifts every later assignment onto the wrong parameter. Entries 0–37 carry the new
        ' values and entries 38–49 the @parOld copies of the twelve keys. Only @paracmNo is Int;
        ' the other keys are SmallInt, so their values must fit -32,768 to 32,767 or execution
        ' fails.
        Dim aryParam As SqlParameter() = New SqlParameter() _
          {
            New SqlParameter("@paracmYear", SqlDbType.SmallInt), _
            New SqlParameter("@paracmNo", SqlDbType.Int), _
            New SqlParameter("@paracvNo", SqlDbType.SmallInt), _
            New SqlParameter("@paracmNo1", SqlDbType.SmallInt), _
            New SqlParameter("@paracvNo1", SqlDbType.SmallInt), _
            New SqlParameter("@paracmNo2", SqlDbType.SmallInt), _
            New SqlParameter("@paracvNo2", SqlDbType.SmallInt), _
            New SqlParameter("@paracpPayYear", SqlDbType.SmallInt), _
            New SqlParameter("@paracpPayNo", SqlDbType.SmallInt), _
            New SqlParameter("@paracvSubNo", SqlDbType.SmallInt), _
            New SqlParameter("@paracpPayNo1", SqlDbType.SmallInt), _
            New SqlParameter("@paracvSubNo1", SqlDbType.SmallInt), _
            New SqlParameter("@parPayName", SqlDbType.VarChar), _
            New SqlParameter("@paracmMemo", SqlDbType.VarChar), _
            New SqlParameter("@parV2Money", SqlDbType.Money), _
            New SqlParameter("@parContractDate", SqlDbType.DateTime), _
            New SqlParameter("@parContractBDate", SqlDbType.DateTime), _
            New SqlParameter("@parContractEDate", SqlDbType.VarChar), _
            New SqlParameter("@parPlanName", SqlDbType.VarChar), _
            New SqlParameter("@parAcpPayMoney", SqlDbType.Money), _
            New SqlParameter("@parVisaMoney", SqlDbType.Money), _
            New SqlParameter("@parReserveMoney", SqlDbType.Money), _
            New SqlParameter("@parTotalMoney", SqlDbType.Money), _
            New SqlParameter("@pargov_y", SqlDbType.VarChar), _
            New SqlParameter("@pargov_n", SqlDbType.VarChar), _
            New SqlParameter("@parauth_a", SqlDbType.VarChar), _
            New SqlParameter("@parauth_s", SqlDbType.VarChar), _
            New SqlParameter("@parauth_o", SqlDbType.VarChar), _
            New SqlParameter("@parreport_y", SqlDbType.VarChar), _
            New SqlParameter("@parreport_n", SqlDbType.VarChar), _
            New SqlParameter("@parjudge_y", SqlDbType.VarChar), _
            New SqlParameter("@parjudge_n", SqlDbType.VarChar), _
            New SqlParameter("@parproc_s", SqlDbType.VarChar), _
            New SqlParameter("@parproc_p", SqlDbType.VarChar), _
            New SqlParameter("@parproc_o", SqlDbType.VarChar), _
            New SqlParameter("@parcheck_y", SqlDbType.VarChar), _
            New SqlParameter("@parcheck_n", SqlDbType.VarChar), _
            New SqlParameter("@parmemo1", SqlDbType.VarChar), _
            New SqlParameter("@parOldacmYear", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacmNo", SqlDbType.Int), _
            New SqlParameter("@parOldacvNo", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacmNo1", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacvNo1", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacmNo2", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacvNo2", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacpPayYear", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacpPayNo", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacvSubNo", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacpPayNo1", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacvSubNo1", SqlDbType.SmallInt) _
           }


        ' The year and AcmNo treat 0 or less as absent: parAcmYear = 0 binds SqlInt16.Null, while
        ' 113 binds 113. IIf returns Object, which Option Strict Off lets through. It evaluates
        ' both branches before choosing, which does no harm here because neither branch has side
        ' effects.
        aryParam(0).Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        aryParam(1).Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        ' From here on the remaining keys use -1 as the absent marker instead of 0, so 0 is a real
        ' value: parAcvNo = 0 binds 0, and parAcvNo = -1 binds SqlInt16.Null.
        aryParam(2).Value = IIf(parAcvNo > -1, parAcvNo, SqlTypes.SqlInt16.Null)
        aryParam(3).Value = IIf(parAcmNo1 > -1, parAcmNo1, SqlTypes.SqlInt16.Null)
        aryParam(4).Value = IIf(parAcvNo1 > -1, parAcvNo1, SqlTypes.SqlInt16.Null)
        aryParam(5).Value = IIf(parAcmNo2 > -1, parAcmNo2, SqlTypes.SqlInt16.Null)
        aryParam(6).Value = IIf(parAcvNo2 > -1, parAcvNo2, SqlTypes.SqlInt16.Null)
        aryParam(7).Value = IIf(parAcpPayYear > -1, parAcpPayYear, SqlTypes.SqlInt16.Null)
        aryParam(8).Value = IIf(parAcpPayNo > -1, parAcpPayNo, SqlTypes.SqlInt16.Null)
        aryParam(9).Value = IIf(paracvSubNo > -1, paracvSubNo, SqlTypes.SqlInt16.Null)
        aryParam(10).Value = IIf(parAcpPayNo1 > -1, parAcpPayNo1, SqlTypes.SqlInt16.Null)
        aryParam(11).Value = IIf(paracvSubNo1 > -1, paracvSubNo1, SqlTypes.SqlInt16.Null)
        ' A string argument left at Nothing is sent as DBNull.Value; any other string is sent as
        ' given, and because no Size was set, SqlClient takes the VarChar length from the value.
        aryParam(12).Value = IIf(parPayName <> Nothing, parPayName, DBNull.Value)
        aryParam(13).Value = IIf(parAcmMemo <> Nothing, parAcmMemo, DBNull.Value)
        ' Money fields treat zero and negatives as absent. The Optional default Nothing is 0 for a
        ' Double, so an omitted amount becomes SqlMoney.Null, and so does an explicit 0; 2500.75
        ' is sent as is. A zero amount therefore cannot be stored through this method.
        aryParam(14).Value = IIf(parV2Money > 0, parV2Money, SqlTypes.SqlMoney.Null)
        ' The contract dates arrive as strings, and SqlClient converts them to DateTime when the
        ' command executes. A string it cannot convert makes execution throw, which ends in the
        ' Catch below.
        aryParam(15).Value = IIf(parContractDate <> Nothing, parContractDate, SqlTypes.SqlDateTime.Null)
        aryParam(16).Value = IIf(parContractBDate <> Nothing, parContractBDate, SqlTypes.SqlDateTime.Null)
        ' @parContractEDate is declared VarChar, so unlike the two dates above its string is sent
        ' without any date conversion; when it is Nothing the parameter gets SqlDateTime.Null.
        aryParam(17).Value = IIf(parContractEDate <> Nothing, parContractEDate, SqlTypes.SqlDateTime.Null)
        aryParam(18).Value = IIf(parPlanName <> Nothing, parPlanName, DBNull.Value)
        aryParam(19).Value = IIf(parAcpPayMoney > 0, parAcpPayMoney, SqlTypes.SqlMoney.Null)
        aryParam(20).Value = IIf(parVisaMoney > 0, parVisaMoney, SqlTypes.SqlMoney.Null)
        aryParam(21).Value = IIf(parReserveMoney > 0, parReserveMoney, SqlTypes.SqlMoney.Null)
        aryParam(22).Value = IIf(parTotalMoney > 0, parTotalMoney, SqlTypes.SqlMoney.Null)
        ' The remaining strings up to parMemo1 follow the same rule as the names above: Nothing
        ' becomes DBNull.Value, and anything else is sent verbatim.
        aryParam(23).Value = IIf(parGov_y <> Nothing, parGov_y, DBNull.Value)
        aryParam(24).Value = IIf(parGov_n <> Nothing, parGov_n, DBNull.Value)
        aryParam(25).Value = IIf(parAuth_a <> Nothing, parAuth_a, DBNull.Value)
        aryParam(26).Value = IIf(parAuth_s <> Nothing, parAuth_s, DBNull.Value)
        aryParam(27).Value = IIf(parAuth_o <> Nothing, parAuth_o, DBNull.Value)
        aryParam(28).Value = IIf(parReport_y <> Nothing, parReport_y, DBNull.Value)
        aryParam(29).Value = IIf(parReport_n <> Nothing, parReport_n, DBNull.Value)
        aryParam(30).Value = IIf(parJudge_y <> Nothing, parJudge_y, DBNull.Value)
        aryParam(31).Value = IIf(parJudge_n <> Nothing, parJudge_n, DBNull.Value)
        aryParam(32).Value = IIf(parProc_s <> Nothing, parProc_s, DBNull.Value)
        aryParam(33).Value = IIf(parProc_p <> Nothing, parProc_p, DBNull.Value)
        aryParam(34).Value = IIf(parProc_o <> Nothing, parProc_o, DBNull.Value)
        aryParam(35).Value = IIf(parCheck_y <> Nothing, parCheck_y, DBNull.Value)
        aryParam(36).Value = IIf(parCheck_n <> Nothing, parCheck_n, DBNull.Value)
        aryParam(37).Value = IIf(parMemo1 <> Nothing, parMemo1, DBNull.Value)
        ' The @parOld parameters receive the same twelve key arguments without conversion. Where
        ' the entries above turn a marker into a typed null, these send the raw number: parAcvNo =
        ' -1 binds @paracvNo as NULL but @parOldacvNo as -1.
        aryParam(38).Value = parAcmYear
        aryParam(39).Value = parAcmNo
        aryParam(40).Value = parAcvNo
        aryParam(41).Value = parAcmNo1
        aryParam(42).Value = parAcvNo1
        aryParam(43).Value = parAcmNo2
        aryParam(44).Value = parAcvNo2
        aryParam(45).Value = parAcpPayYear
        aryParam(46).Value = parAcpPayNo
        aryParam(47).Value = paracvSubNo
        aryParam(48).Value = parAcpPayNo1
        aryParam(49).Value = paracvSubNo1

        ' GetEditSql takes no arguments, so its text can only refer to parameters by the fixed
        ' names declared above; SQL Server rejects the command if the text names a parameter that
        ' is missing from the list.
        strSql = DALReport6.GetEditSql()
        ' CheckConnection receives the caller's objects, the parameter list and the SQL text, and
        ' fills in sqlComm, sqlTrans and cn. The code below treats b_CloseConn = True as "this
        ' method owns them", so commit, rollback and disposal happen here; False leaves all three
        ' to the caller.
        Dim b_CloseConn As Boolean = SQLDBTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, aryParam, strSql, sqlComm, sqlTrans, cn)

        Try
            ' Executes the command. The value MsDbFun.GetDbVal returns is ignored, so success
            ' means only that no exception was raised, not that any row changed.
            MsDbFun.GetDbVal(sqlComm, Nothing, Nothing, -1)
            If b_CloseConn Then
                ' Commits only when the transaction belongs to this method; a transaction passed
                ' in by the caller stays open so the caller can commit several operations
                ' together.
                sqlTrans.Commit()
            End If

            Return "Y"

        Catch ex As Exception
            ' In the owned case the work is rolled back, the message is shown through
            ' WebMsgFun.Show, and the caller sees only the "N" below. Otherwise the exception
            ' propagates so the caller can roll back its own transaction.
            If b_CloseConn Then
                sqlTrans.Rollback()

                WebMsgFun.Show(ex.Message)
            Else
                Throw ex

            End If

            ' Reached only from the owned branch, because the other branch throws; at this point
            ' the rollback has already happened.
            Return "N"

        Finally
            ' Runs on success and on failure, but touches only objects this method owns. Disposing
            ' a caller's command or connection here would break the rest of the caller's unit of
            ' work.
            If b_CloseConn Then
                sqlComm.Dispose()
                cn.Close()
                cn.Dispose()

            End If

        End Try

    End Function

    Public Function InsertData(ByVal parAcmYear As Integer, _
                               ByVal parAcmNo As Integer, _
                               ByVal parAcmNoPrv As Integer, _
                               ByVal parAcvNo As Integer, _
                               ByVal parAcmNo1 As Integer, _
                               ByVal parAcvNo1 As Integer, _
                               ByVal parAcmNo2 As Integer, _
                               ByVal parAcvNo2 As Integer, _
                               ByVal parAcpPayYear As Integer, _
                               ByVal parAcpPayNo As Integer, _
                               ByVal paracvSubNo As Integer, _
                               ByVal parAcpPayNo1 As Integer, _
                               ByVal paracvSubNo1 As Integer, _
                               Optional ByVal parPayName As String = Nothing, _
                               Optional ByVal parAcmMemo As String = Nothing, _
                               Optional ByVal parV2Money As Double = Nothing, _
                               Optional ByVal parContractDate As String = Nothing, _
                               Optional ByVal parContractBDate As String = Nothing, _
                               Optional ByVal parContractEDate As String = Nothing, _
                               Optional ByVal parPlanName As String = Nothing, _
                               Optional ByVal parAcpPayMoney As Double = Nothing, _
                               Optional ByVal parVisaMoney As Double = Nothing, _
                               Optional ByVal parReserveMoney As Double = Nothing, _
                               Optional ByVal parTotalMoney As Double = Nothing, _
                               Optional ByVal parGov_y As String = Nothing, _
                               Optional ByVal parGov_n As String = Nothing, _
                               Optional ByVal parAuth_a As String = Nothing, _
                               Optional ByVal parAuth_s As String = Nothing, _
                               Optional ByVal parAuth_o As String = Nothing, _
                               Optional ByVal parReport_y As String = Nothing, _
                               Optional ByVal parReport_n As String = Nothing, _
                               Optional ByVal parJudge_y As String = Nothing, _
                               Optional ByVal parJudge_n As String = Nothing, _
                               Optional ByVal parProc_s As String = Nothing, _
                               Optional ByVal parProc_p As String = Nothing, _
                               Optional ByVal parProc_o As String = Nothing, _
                               Optional ByVal parCheck_y As String = Nothing, _
                               Optional ByVal parCheck_n As String = Nothing, _
                               Optional ByVal parMemo1 As String = Nothing, _
                               Optional ByRef parSqlCm As SqlCommand = Nothing, _
                               Optional ByRef parSqlCn As SqlConnection = Nothing, _
                               Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                          ) As String
        Dim cn As SqlConnection
        Dim sqlComm As SqlCommand
        Dim sqlTrans As SqlTransaction

        Dim strSql As String
        ' Index order is again significant: entries 0–37 line up with UpdateData's first 38, and
        ' entry 38 is @paracmNoPrv.
        Dim aryParam As SqlParameter() = New SqlParameter() _
          {
            New SqlParameter("@paracmYear", SqlDbType.SmallInt), _
            New SqlParameter("@paracmNo", SqlDbType.Int), _
            New SqlParameter("@paracvNo", SqlDbType.SmallInt), _
            New SqlParameter("@paracmNo1", SqlDbType.SmallInt), _
            New SqlParameter("@paracvNo1", SqlDbType.SmallInt), _
            New SqlParameter("@paracmNo2", SqlDbType.SmallInt), _
            New SqlParameter("@paracvNo2", SqlDbType.SmallInt), _
            New SqlParameter("@paracpPayYear", SqlDbType.SmallInt), _
            New SqlParameter("@paracpPayNo", SqlDbType.SmallInt), _
            New SqlParameter("@paracvSubNo", SqlDbType.SmallInt), _
            New SqlParameter("@paracpPayNo1", SqlDbType.SmallInt), _
            New SqlParameter("@paracvSubNo1", SqlDbType.SmallInt), _
            New SqlParameter("@parPayName", SqlDbType.VarChar), _
            New SqlParameter("@paracmMemo", SqlDbType.VarChar), _
            New SqlParameter("@parV2Money", SqlDbType.Money), _
            New SqlParameter("@parContractDate", SqlDbType.DateTime), _
            New SqlParameter("@parContractBDate", SqlDbType.DateTime), _
            New SqlParameter("@parContractEDate", SqlDbType.VarChar), _
            New SqlParameter("@parPlanName", SqlDbType.VarChar), _
            New SqlParameter("@parAcpPayMoney", SqlDbType.Money), _
            New SqlParameter("@parVisaMoney", SqlDbType.Money), _
            New SqlParameter("@parReserveMoney", SqlDbType.Money), _
            New SqlParameter("@parTotalMoney", SqlDbType.Money), _
            New SqlParameter("@pargov_y", SqlDbType.VarChar), _
            New SqlParameter("@pargov_n", SqlDbType.VarChar), _
            New SqlParameter("@parauth_a", SqlDbType.VarChar), _
            New SqlParameter("@parauth_s", SqlDbType.VarChar), _
            New SqlParameter("@parauth_o", SqlDbType.VarChar), _
            New SqlParameter("@parreport_y", SqlDbType.VarChar), _
            New SqlParameter("@parreport_n", SqlDbType.VarChar), _
            New SqlParameter("@parjudge_y", SqlDbType.VarChar), _
            New SqlParameter("@parjudge_n", SqlDbType.VarChar), _
            New SqlParameter("@parproc_s", SqlDbType.VarChar), _
            New SqlParameter("@parproc_p", SqlDbType.VarChar), _
            New SqlParameter("@parproc_o", SqlDbType.VarChar), _
            New SqlParameter("@parcheck_y", SqlDbType.VarChar), _
            New SqlParameter("@parcheck_n", SqlDbType.VarChar), _
            New SqlParameter("@parmemo1", SqlDbType.VarChar), _
            New SqlParameter("@paracmNoPrv", SqlDbType.Int) _
           }


        aryParam(0).Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        aryParam(1).Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        aryParam(2).Value = IIf(parAcvNo > -1, parAcvNo, SqlTypes.SqlInt16.Null)
        ' Here AcmNo1, AcmNo2, AcpPayNo and AcpPayNo1 accept -1 as a real value, and only -2 or
        ' lower becomes null: parAcmNo1 = -1 binds -1, and -2 binds SqlInt16.Null. The alternating
        ' AcvNo1, AcvNo2, AcpPayYear and acvSubNo keys still treat -1 as absent.
        aryParam(3).Value = IIf(parAcmNo1 > -2, parAcmNo1, SqlTypes.SqlInt16.Null)
        aryParam(4).Value = IIf(parAcvNo1 > -1, parAcvNo1, SqlTypes.SqlInt16.Null)
        aryParam(5).Value = IIf(parAcmNo2 > -2, parAcmNo2, SqlTypes.SqlInt16.Null)
        aryParam(6).Value = IIf(parAcvNo2 > -1, parAcvNo2, SqlTypes.SqlInt16.Null)
        aryParam(7).Value = IIf(parAcpPayYear > -1, parAcpPayYear, SqlTypes.SqlInt16.Null)
        aryParam(8).Value = IIf(parAcpPayNo > -2, parAcpPayNo, SqlTypes.SqlInt16.Null)
        aryParam(9).Value = IIf(paracvSubNo > -1, paracvSubNo, SqlTypes.SqlInt16.Null)
        aryParam(10).Value = IIf(parAcpPayNo1 > -2, parAcpPayNo1, SqlTypes.SqlInt16.Null)
        aryParam(11).Value = IIf(paracvSubNo1 > -1, paracvSubNo1, SqlTypes.SqlInt16.Null)
        aryParam(12).Value = IIf(parPayName <> Nothing, parPayName, DBNull.Value)
        aryParam(13).Value = IIf(parAcmMemo <> Nothing, parAcmMemo, DBNull.Value)
        aryParam(14).Value = IIf(parV2Money > 0, parV2Money, SqlTypes.SqlMoney.Null)
        aryParam(15).Value = IIf(parContractDate <> Nothing, parContractDate, SqlTypes.SqlDateTime.Null)
        aryParam(16).Value = IIf(parContractBDate <> Nothing, parContractBDate, SqlTypes.SqlDateTime.Null)
        aryParam(17).Value = IIf(parContractEDate <> Nothing, parContractEDate, SqlTypes.SqlDateTime.Null)
        aryParam(18).Value = IIf(parPlanName <> Nothing, parPlanName, DBNull.Value)
        aryParam(19).Value = IIf(parAcpPayMoney > 0, parAcpPayMoney, SqlTypes.SqlMoney.Null)
        aryParam(20).Value = IIf(parVisaMoney > 0, parVisaMoney, SqlTypes.SqlMoney.Null)
        aryParam(21).Value = IIf(parReserveMoney > 0, parReserveMoney, SqlTypes.SqlMoney.Null)
        aryParam(22).Value = IIf(parTotalMoney > 0, parTotalMoney, SqlTypes.SqlMoney.Null)
        aryParam(23).Value = IIf(parGov_y <> Nothing, parGov_y, DBNull.Value)
        aryParam(24).Value = IIf(parGov_n <> Nothing, parGov_n, DBNull.Value)
        aryParam(25).Value = IIf(parAuth_a <> Nothing, parAuth_a, DBNull.Value)
        aryParam(26).Value = IIf(parAuth_s <> Nothing, parAuth_s, DBNull.Value)
        aryParam(27).Value = IIf(parAuth_o <> Nothing, parAuth_o, DBNull.Value)
        aryParam(28).Value = IIf(parReport_y <> Nothing, parReport_y, DBNull.Value)
        aryParam(29).Value = IIf(parReport_n <> Nothing, parReport_n, DBNull.Value)
        aryParam(30).Value = IIf(parJudge_y <> Nothing, parJudge_y, DBNull.Value)
        aryParam(31).Value = IIf(parJudge_n <> Nothing, parJudge_n, DBNull.Value)
        aryParam(32).Value = IIf(parProc_s <> Nothing, parProc_s, DBNull.Value)
        aryParam(33).Value = IIf(parProc_p <> Nothing, parProc_p, DBNull.Value)
        aryParam(34).Value = IIf(parProc_o <> Nothing, parProc_o, DBNull.Value)
        aryParam(35).Value = IIf(parCheck_y <> Nothing, parCheck_y, DBNull.Value)
        aryParam(36).Value = IIf(parCheck_n <> Nothing, parCheck_n, DBNull.Value)
        aryParam(37).Value = IIf(parMemo1 <> Nothing, parMemo1, DBNull.Value)
        ' Falls back to the record's own number when no positive previous number is given.
        ' parAcmNoPrv = 0 with parAcmNo = 57 binds 57, and parAcmNoPrv = 42 binds 42. If both are
        ' 0 this entry binds 0, not null, unlike entry 1.
        aryParam(38).Value = IIf(parAcmNoPrv > 0, parAcmNoPrv, parAcmNo)

        strSql = DALReport6.GetInsertSql()
        ' The parameter array and the GetInsertSql text go to CheckConnection exactly as in
        ' UpdateData, and the returned flag again decides who commits and disposes.
        Dim b_CloseConn As Boolean = SQLDBTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, aryParam, strSql, sqlComm, sqlTrans, cn)

        Try
            MsDbFun.GetDbVal(sqlComm, Nothing, Nothing, -1)
            If b_CloseConn Then
                sqlTrans.Commit()
            End If

            ' "Y" only confirms execution without an exception; any value the insert SQL produces
            ' is discarded by the call above.
            Return "Y"

        Catch ex As Exception
            If b_CloseConn Then
                sqlTrans.Rollback()

                WebMsgFun.Show(ex.Message)
            Else
                ' Rethrown so that a caller running this insert inside its own transaction can
                ' decide whether to roll back.
                Throw ex

            End If

            Return "N"

        Finally
            If b_CloseConn Then
                sqlComm.Dispose()
                cn.Close()
                cn.Dispose()

            End If

        End Try

    End Function

    ''' <summary>
    ''' Only parAcmYear and parAcmNo are required; each other key defaults to -1, which leaves its
    ''' parameter out entirely instead of sending null. GetDeleteSql receives every key argument,
    ''' and the parameter list below is built from the same arguments, so the two must stay in step
    ''' whenever a key rule changes. The result is "Y" or "N" under the same ownership rules as the
    ''' writers.
    ''' </summary>
    Public Function DeleteData(ByVal parAcmYear As Integer, _
                               ByVal parAcmNo As Integer, _
                               Optional ByVal parAcmNoPrv As Integer = Nothing, _
                               Optional ByVal parAcvNo As Integer = -1, _
                               Optional ByVal parAcmNo1 As Integer = -1, _
                               Optional ByVal parAcvNo1 As Integer = -1, _
                               Optional ByVal parAcmNo2 As Integer = -1, _
                               Optional ByVal parAcvNo2 As Integer = -1, _
                               Optional ByVal parAcpPayYear As Integer = -1, _
                               Optional ByVal parAcpPayNo As Integer = -1, _
                               Optional ByVal paracvSubNo As Integer = -1, _
                               Optional ByVal parAcpPayNo1 As Integer = -1, _
                               Optional ByVal paracvSubNo1 As Integer = -1, _
                               Optional ByRef parSqlCm As SqlCommand = Nothing, _
                               Optional ByRef parSqlCn As SqlConnection = Nothing, _
                               Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                          ) As String
        Dim cn As SqlConnection
        Dim sqlComm As SqlCommand
        Dim sqlTrans As SqlTransaction

        Dim strSql As String
        ' Parameters are added conditionally, so the length of this collection varies with how
        ' many keys were supplied.
        Dim aryParam As New SQLDBTool.ParameterCollection
        Dim objParam As SqlParameter

        'Add Parameter-----------------------------------------------------------------------------------------------------------
        objParam = New SqlParameter("@parAcmYear", SqlDbType.SmallInt)
        ' @parAcmYear is always bound, even when it is 0 or negative; unlike the writers, this
        ' method does not turn it into null.
        objParam.Value = parAcmYear
        aryParam.Add(objParam)

        objParam = New SqlParameter("@parAcmNoPrv", SqlDbType.Int)
        ' The Optional default Nothing makes parAcmNoPrv 0. Val of its string form yields the
        ' number again, and any value not above 0 falls back to parAcmNo: an omitted parAcmNoPrv
        ' with parAcmNo = 8 binds 8.
        objParam.Value = IIf(Val(parAcmNoPrv & "") > 0, parAcmNoPrv, parAcmNo)
        aryParam.Add(objParam)

        ' @parAcmNo is added only for values above 0, so parAcmNo = 0 leaves it unbound while
        ' @parAcmNoPrv above is still bound to 0.
        If parAcmNo > 0 Then
            objParam = New SqlParameter("@parAcmNo", SqlDbType.Int)
            objParam.Value = parAcmNo
            aryParam.Add(objParam)

        End If
        ' Each remaining key uses its default -1 as "not supplied": -1 adds nothing, and 0 or more
        ' binds the value as SmallInt.
        If parAcvNo > -1 Then
            objParam = New SqlParameter("@parAcvNo", SqlDbType.SmallInt)
            objParam.Value = parAcvNo
            aryParam.Add(objParam)

        End If
        If parAcmNo1 > -1 Then
            objParam = New SqlParameter("@parAcmNo1", SqlDbType.SmallInt)
            objParam.Value = parAcmNo1
            aryParam.Add(objParam)

        End If
        If parAcvNo1 > -1 Then
            objParam = New SqlParameter("@parAcvNo1", SqlDbType.SmallInt)
            objParam.Value = parAcvNo1
            aryParam.Add(objParam)

        End If
        If parAcmNo2 > -1 Then
            objParam = New SqlParameter("@parAcmNo2", SqlDbType.SmallInt)
            objParam.Value = parAcmNo2
            aryParam.Add(objParam)

        End If
        If parAcvNo2 > -1 Then
            objParam = New SqlParameter("@parAcvNo2", SqlDbType.SmallInt)
            objParam.Value = parAcvNo2
            aryParam.Add(objParam)

        End If
        If parAcpPayYear > -1 Then
            objParam = New SqlParameter("@parAcpPayYear", SqlDbType.SmallInt)
            objParam.Value = parAcpPayYear
            aryParam.Add(objParam)

        End If
        If parAcpPayNo > -1 Then
            objParam = New SqlParameter("@parAcpPayNo", SqlDbType.SmallInt)
            objParam.Value = parAcpPayNo
            aryParam.Add(objParam)

        End If
        If paracvSubNo > -1 Then
            objParam = New SqlParameter("@paracvSubNo", SqlDbType.SmallInt)
            objParam.Value = paracvSubNo
            aryParam.Add(objParam)

        End If
        If parAcpPayNo1 > -1 Then
            objParam = New SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt)
            objParam.Value = parAcpPayNo1
            aryParam.Add(objParam)

        End If
        If paracvSubNo1 > -1 Then
            objParam = New SqlParameter("@paracvSubNo1", SqlDbType.SmallInt)
            objParam.Value = paracvSubNo1
            aryParam.Add(objParam)

        End If

        ' GetDeleteSql receives parAcmNoPrv as passed, not the fallback value bound above. Any
        ' parameter its text refers to must have been added here, or execution fails on the
        ' missing one.
        strSql = DALReport6.GetDeleteSql(parAcmYear, parAcmNoPrv, parAcmNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcpPayYear, parAcpPayNo, paracvSubNo, parAcpPayNo1, paracvSubNo1)
        ' Same ownership handshake as the writers, but it passes the ParameterCollection instead
        ' of a fixed array.
        Dim b_CloseConn As Boolean = SQLDBTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, aryParam, strSql, sqlComm, sqlTrans, cn)

        Try
            MsDbFun.GetDbVal(sqlComm, Nothing, Nothing, -1)
            If b_CloseConn Then
                sqlTrans.Commit()
            End If

            ' "Y" is returned whether or not any record matched, because the result of the
            ' execution is not examined.
            Return "Y"

        Catch ex As Exception
            If b_CloseConn Then
                sqlTrans.Rollback()

                WebMsgFun.Show(ex.Message)
            Else
                Throw ex

            End If

            Return "N"

        Finally
            ' Only objects this method opened are disposed; on a caller's transaction the delete
            ' stays uncommitted until the caller commits.
            If b_CloseConn Then
                sqlComm.Dispose()
                cn.Close()
                cn.Dispose()

            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns the rows produced by the SQL that DALReport6.GetSelectSql builds from the key
    ''' filters and the optional select, where and order fragments. Keys left at their defaults bind
    ''' nothing. Errors reach the caller as exceptions, with no "Y"/"N" result and no message shown.
    ''' </summary>
    Public Function GetSelectData(Optional ByVal parAcmYear As Integer = Nothing, _
                                  Optional ByVal parAcmNo As Integer = Nothing, _
                                  Optional ByVal parAcvNo As Integer = Nothing, _
                                  Optional ByVal parAcmNo1 As Integer = -1, _
                                  Optional ByVal parAcvNo1 As Integer = -1, _
                                  Optional ByVal parAcmNo2 As Integer = -1, _
                                  Optional ByVal parAcvNo2 As Integer = -1, _
                                  Optional ByVal parAcpPayYear As Integer = -1, _
                                  Optional ByVal parAcpPayNo As Integer = -1, _
                                  Optional ByVal paracvSubNo As Integer = -1, _
                                  Optional ByVal parAcpPayNo1 As Integer = -1, _
                                  Optional ByVal paracvSubNo1 As Integer = -1, _
                                  Optional ByVal parSelectTxt As String = Nothing, _
                                  Optional ByVal parWhereTxt As String = Nothing, _
                                  Optional ByVal parOrderTxt As String = Nothing, _
                                  Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                  Optional ByRef parCn As SqlConnection = Nothing, _
                                  Optional ByRef parTrans As SqlTransaction = Nothing _
                             ) As DataTable
        ' Parameter building sits inside the Try as well, so the Finally below runs on every path
        ' out of the method.
        Try

            'Add Parameter
            '-----------------------------------------------------------------------------------------------------------
            Dim aryParam As New SQLDBTool.ParameterCollection
            Dim objParam As SqlParameter

            ' parAcmYear, parAcmNo and parAcvNo default to Nothing, which is 0 for Integer, and
            ' each is bound only when above 0.
            If parAcmYear > 0 Then
                objParam = New SqlParameter("@parAcmYear", SqlDbType.SmallInt)
                objParam.Value = parAcmYear
                aryParam.Add(objParam)

            End If

            If parAcmNo > 0 Then
                objParam = New SqlParameter("@parAcmNo", SqlDbType.Int)
                objParam.Value = parAcmNo
                aryParam.Add(objParam)

            End If

            ' parAcvNo uses > 0 here, whereas the writers and DeleteData accept 0 for it:
            ' GetSelectData(2023, 5, 0) does not bind @parAcvNo at all.
            If parAcvNo > 0 Then
                objParam = New SqlParameter("@parAcvNo", SqlDbType.SmallInt)
                objParam.Value = parAcvNo
                aryParam.Add(objParam)

            End If

            ' From AcmNo1 onward the defaults are -1, so 0 can be bound and -1 means not supplied.
            If parAcmNo1 > -1 Then
                objParam = New SqlParameter("@parAcmNo1", SqlDbType.SmallInt)
                objParam.Value = parAcmNo1
                aryParam.Add(objParam)

            End If

            If parAcvNo1 > -1 Then
                objParam = New SqlParameter("@parAcvNo1", SqlDbType.SmallInt)
                objParam.Value = parAcvNo1
                aryParam.Add(objParam)

            End If

            If parAcmNo2 > -1 Then
                objParam = New SqlParameter("@parAcmNo2", SqlDbType.SmallInt)
                objParam.Value = parAcmNo2
                aryParam.Add(objParam)

            End If

            If parAcvNo2 > -1 Then
                objParam = New SqlParameter("@parAcvNo2", SqlDbType.SmallInt)
                objParam.Value = parAcvNo2
                aryParam.Add(objParam)

            End If

            If parAcpPayYear > -1 Then
                objParam = New SqlParameter("@parAcpPayYear", SqlDbType.SmallInt)
                objParam.Value = parAcpPayYear
                aryParam.Add(objParam)

            End If

            If parAcpPayNo > -1 Then
                objParam = New SqlParameter("@parAcpPayNo", SqlDbType.SmallInt)
                objParam.Value = parAcpPayNo
                aryParam.Add(objParam)

            End If

            If paracvSubNo > -1 Then
                objParam = New SqlParameter("@paracvSubNo", SqlDbType.SmallInt)
                objParam.Value = paracvSubNo
                aryParam.Add(objParam)

            End If

            If parAcpPayNo1 > -1 Then
                objParam = New SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt)
                objParam.Value = parAcpPayNo1
                aryParam.Add(objParam)

            End If

            If paracvSubNo1 > -1 Then
                objParam = New SqlParameter("@paracvSubNo1", SqlDbType.SmallInt)
                objParam.Value = paracvSubNo1
                aryParam.Add(objParam)

            End If

            'Start Connection, Execute SQL...
            '-----------------------------------------------------------------------------------------------------------
            Dim objCm As SqlCommand = SQLDBTool.CreateSqlCommand( _
                 DALReport6.GetSelectSql(parAcmYear, parAcmNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcpPayYear, parAcpPayNo, paracvSubNo, parAcpPayNo1, paracvSubNo1, parSelectTxt, parWhereTxt, parOrderTxt), _
                 aryParam, Nothing, Nothing, Nothing _
            )

            ' The command comes from SQLDBTool.CreateSqlCommand, built from the GetSelectSql text,
            ' the collected parameters and Nothing for its last three arguments.
            ' MsDbFun.GetDbTable runs it, and its DataTable is returned directly. The select,
            ' where and order strings become part of the SQL text, not parameters.
            Return MsDbFun.GetDbTable(objCm, Nothing, Nothing, -1)

        Catch ex As Exception
            ' Rethrown without handling, so the caller deals with every query error.
            Throw ex

        Finally
            ' Runs on success and on error alike, passing the instance's objCn to
            ' MsDbFun.CloseConn.
            MsDbFun.CloseConn(objCn)

        End Try

    End Function

    ''' <summary>
    ''' Sends twelve new key values and twelve old key values to the SQL from
    ''' DALReport6.GetEditKeySql and returns "Y" or "N" under the same ownership rules as
    ''' UpdateData. Unlike UpdateData, the old values come from separate arguments rather than
    ''' copies of the new ones.
    ''' </summary>
    Public Function UpdateKeyData(ByVal parAcmYear As Integer, _
                                   ByVal parAcmNo As Integer, _
                                   ByVal parAcvNo As Integer, _
                                   ByVal parAcmNo1 As Integer, _
                                   ByVal parAcvNo1 As Integer, _
                                   ByVal parAcmNo2 As Integer, _
                                   ByVal parAcvNo2 As Integer, _
                                   ByVal parAcpPayYear As Integer, _
                                   ByVal parAcpPayNo As Integer, _
                                   ByVal paracvSubNo As Integer, _
                                   ByVal parAcpPayNo1 As Integer, _
                                   ByVal paracvSubNo1 As Integer, _
                                   ByVal parOldAcmYear As Integer, _
                                   ByVal parOldAcmNo As Integer, _
                                   ByVal parOldAcvNo As Integer, _
                                   ByVal parOldAcmNo1 As Integer, _
                                   ByVal parOldAcvNo1 As Integer, _
                                   ByVal parOldAcmNo2 As Integer, _
                                   ByVal parOldAcvNo2 As Integer, _
                                   ByVal parOldAcpPayYear As Integer, _
                                   ByVal parOldAcpPayNo As Integer, _
                                   ByVal parOldAcvSubNo As Integer, _
                                   ByVal parOldAcpPayNo1 As Integer, _
                                   ByVal parOldAcvSubNo1 As Integer, _
                                   Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                   Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                   Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                              ) As String

        Dim cn As SqlConnection
        Dim sqlComm As SqlCommand
        Dim sqlTrans As SqlTransaction

        Dim strSql As String
        ' Entries 0–11 are the new keys and entries 12–23 the old keys in the same order, matching
        ' the index assignments below.
        Dim aryParam As SqlParameter() = New SqlParameter() _
          {
            New SqlParameter("@paracmYear", SqlDbType.SmallInt), _
            New SqlParameter("@paracmNo", SqlDbType.Int), _
            New SqlParameter("@paracvNo", SqlDbType.SmallInt), _
            New SqlParameter("@paracmNo1", SqlDbType.SmallInt), _
            New SqlParameter("@paracvNo1", SqlDbType.SmallInt), _
            New SqlParameter("@paracmNo2", SqlDbType.SmallInt), _
            New SqlParameter("@paracvNo2", SqlDbType.SmallInt), _
            New SqlParameter("@paracpPayYear", SqlDbType.SmallInt), _
            New SqlParameter("@paracpPayNo", SqlDbType.SmallInt), _
            New SqlParameter("@paracvSubNo", SqlDbType.SmallInt), _
            New SqlParameter("@paracpPayNo1", SqlDbType.SmallInt), _
            New SqlParameter("@paracvSubNo1", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacmYear", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacmNo", SqlDbType.Int), _
            New SqlParameter("@parOldacvNo", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacmNo1", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacvNo1", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacmNo2", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacvNo2", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacpPayYear", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacpPayNo", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacvSubNo", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacpPayNo1", SqlDbType.SmallInt), _
            New SqlParameter("@parOldacvSubNo1", SqlDbType.SmallInt) _
           }


        ' New keys follow UpdateData's null rules: the year and AcmNo become null at 0 or below,
        ' and the rest become null at -1 or below.
        aryParam(0).Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        aryParam(1).Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        aryParam(2).Value = IIf(parAcvNo > -1, parAcvNo, SqlTypes.SqlInt16.Null)
        aryParam(3).Value = IIf(parAcmNo1 > -1, parAcmNo1, SqlTypes.SqlInt16.Null)
        aryParam(4).Value = IIf(parAcvNo1 > -1, parAcvNo1, SqlTypes.SqlInt16.Null)
        aryParam(5).Value = IIf(parAcmNo2 > -1, parAcmNo2, SqlTypes.SqlInt16.Null)
        aryParam(6).Value = IIf(parAcvNo2 > -1, parAcvNo2, SqlTypes.SqlInt16.Null)
        aryParam(7).Value = IIf(parAcpPayYear > -1, parAcpPayYear, SqlTypes.SqlInt16.Null)
        aryParam(8).Value = IIf(parAcpPayNo > -1, parAcpPayNo, SqlTypes.SqlInt16.Null)
        aryParam(9).Value = IIf(paracvSubNo > -1, paracvSubNo, SqlTypes.SqlInt16.Null)
        aryParam(10).Value = IIf(parAcpPayNo1 > -1, parAcpPayNo1, SqlTypes.SqlInt16.Null)
        aryParam(11).Value = IIf(paracvSubNo1 > -1, paracvSubNo1, SqlTypes.SqlInt16.Null)
        ' Old keys are assigned raw, with no null conversion: parOldAcvNo = -1 binds -1, whereas
        ' parAcvNo = -1 binds SqlInt16.Null.
        aryParam(12).Value = parOldAcmYear
        aryParam(13).Value = parOldAcmNo
        aryParam(14).Value = parOldAcvNo
        aryParam(15).Value = parOldAcmNo1
        aryParam(16).Value = parOldAcvNo1
        aryParam(17).Value = parOldAcmNo2
        aryParam(18).Value = parOldAcvNo2
        aryParam(19).Value = parOldAcpPayYear
        aryParam(20).Value = parOldAcpPayNo
        aryParam(21).Value = parOldAcvSubNo
        aryParam(22).Value = parOldAcpPayNo1
        aryParam(23).Value = parOldAcvSubNo1

        ' GetEditKeySql takes no arguments, so its text must use the @par and @parOld names
        ' exactly as declared above.
        strSql = DALReport6.GetEditKeySql()
        Dim b_CloseConn As Boolean = SQLDBTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, aryParam, strSql, sqlComm, sqlTrans, cn)

        Try
            ' As in the other writers, the value returned by execution is ignored; success means
            ' only that no exception occurred.
            MsDbFun.GetDbVal(sqlComm, Nothing, Nothing, -1)
            If b_CloseConn Then
                sqlTrans.Commit()
            End If

            Return "Y"

        Catch ex As Exception
            If b_CloseConn Then
                sqlTrans.Rollback()

                WebMsgFun.Show(ex.Message)
            Else
                ' Rethrown so that a caller changing several keys in one transaction can roll them
                ' all back together.
                Throw ex

            End If

            Return "N"

        Finally
            ' Disposal is limited to the owned case, so a caller's connection stays usable for the
            ' steps that follow in its transaction.
            If b_CloseConn Then
                sqlComm.Dispose()
                cn.Close()
                cn.Dispose()

            End If

        End Try

    End Function

#End Region

End Class
