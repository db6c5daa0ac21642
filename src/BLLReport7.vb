' Runs insert, update, key-change, delete and select commands against SQL Server for records
' identified by a twelve-part composite key (year, number and sub-number fields). Each write
' method turns its arguments into SqlParameter values, replacing sentinel inputs (0, -1, Nothing
' or empty string, money of 0 or less) with SQL NULL or leaving the parameter out, and takes its
' SQL text from DALReport7. It then hands both to CheckConnection to get the command, transaction
' and connection to use. The Boolean CheckConnection returns decides who finishes the work: when
' True the method commits or rolls back and closes the connection itself, when False it does
' neither and rethrows errors. Write methods return "Y" or "N", while GetSelectData returns a
' DataTable and closes the class-level connection afterwards.
Imports MyToolFun.SQLDBTool
Imports DB.DALRIVIKFun.DAT

''' <summary>
''' The only state kept between calls is objCn; every method builds its parameters, and each write
''' method its command objects, inside the call.
''' </summary>
Public Class BLLReport7
    ''' <summary>
    ''' Created once per instance by NewConn with both arguments Nothing. Of the methods shown, only
    ''' GetSelectData refers to it, closing it in its Finally block on every call whether the query
    ''' succeeded or threw.
    ''' </summary>
    Private objCn As SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)


    Public Function UpdateData(ByVal parAcmYear As Integer _
                               , ByVal parAcmNo As Integer _
                               , ByVal parAcvNo As Integer _
                               , ByVal parAcmNo1 As Integer _
                               , ByVal parAcvNo1 As Integer _
                               , ByVal parAcmNo2 As Integer _
                               , ByVal parAcvNo2 As Integer _
                               , ByVal parAcpPayYear As Integer _
                               , ByVal parAcpPayNo As Integer _
                               , ByVal paracvSubNo As Integer _
                               , ByVal parAcpPayNo1 As Integer _
                               , ByVal paracvSubNo1 As Integer _
                                , Optional ByVal parOulName As String = Nothing _
                                , Optional ByVal parAcmMemo As String = Nothing _
                                , Optional ByVal parPlanName As String = Nothing _
                                , Optional ByVal parSubsidy_y As String = Nothing _
                                , Optional ByVal parSubsidy_n As String = Nothing _
                                , Optional ByVal parPayMoney As Double = 0 _
                                , Optional ByVal parKeepMoney As Double = 0 _
                                , Optional ByVal parTotalMoney As Double = 0 _
                                , Optional ByVal parFinish_y As String = Nothing _
                                , Optional ByVal parFinish_n As String = Nothing _
                                , Optional ByVal parBgt_y As String = Nothing _
                                , Optional ByVal parBgt_n As String = Nothing _
                                , Optional ByVal parUnfinishmemo As String = Nothing _
                                , Optional ByVal parReturnMoney As Double = 0 _
                                , Optional ByVal parMarkdate As String = Nothing _
                                , Optional ByVal parCheck_y As String = Nothing _
                                , Optional ByVal parCheck_n As String = Nothing _
                                , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                ) As String

        ' Nothing in this method assigns these three before they are used, so they receive their
        ' objects from the CheckConnection call below; myCheck then records whether this method or
        ' its caller finishes the transaction.
        Dim tmpSqlCm As SqlClient.SqlCommand
        Dim tmpCn As SqlClient.SqlConnection
        Dim tmpTrans As SqlClient.SqlTransaction
        Dim myReturn As String
        ' Dim paras(40) declares 41 slots, indices 0 to 40: 29 column and key values at 0 to 28,
        ' then the 12 old-key values at 29 to 40. SqlClient binds parameters by name, so the slot
        ' order matters only to the code that fills the array.
        Dim paras(40) As SqlClient.SqlParameter '參數

        ' The key parts are declared SmallInt except the main number (@paracmNo, Int); the
        ' matching NULL values below use SqlInt16 and SqlInt32 to follow the same split.
        paras(0) = New SqlClient.SqlParameter("@paracmYear", SqlDbType.SmallInt, 0)
        paras(1) = New SqlClient.SqlParameter("@paracmNo", SqlDbType.Int, 0)
        paras(2) = New SqlClient.SqlParameter("@paracvNo", SqlDbType.SmallInt, 0)
        paras(3) = New SqlClient.SqlParameter("@paracmNo1", SqlDbType.SmallInt, 0)
        paras(4) = New SqlClient.SqlParameter("@paracvNo1", SqlDbType.SmallInt, 0)
        paras(5) = New SqlClient.SqlParameter("@paracmNo2", SqlDbType.SmallInt, 0)
        paras(6) = New SqlClient.SqlParameter("@paracvNo2", SqlDbType.SmallInt, 0)

        paras(7) = New SqlClient.SqlParameter("@paracpPayYear", SqlDbType.SmallInt, 0)
        paras(8) = New SqlClient.SqlParameter("@paracpPayNo", SqlDbType.SmallInt, 0)
        paras(9) = New SqlClient.SqlParameter("@paracvSubNo", SqlDbType.SmallInt, 0)
        paras(10) = New SqlClient.SqlParameter("@paracpPayNo1", SqlDbType.SmallInt, 0)
        paras(11) = New SqlClient.SqlParameter("@paracvSubNo1", SqlDbType.SmallInt, 0)
        paras(12) = New SqlClient.SqlParameter("@parOulName", SqlDbType.VarChar, 0)
        paras(13) = New SqlClient.SqlParameter("@paracmMemo", SqlDbType.VarChar, 0)
        paras(14) = New SqlClient.SqlParameter("@parPlanName", SqlDbType.VarChar, 0)
        paras(15) = New SqlClient.SqlParameter("@parsubsidy_y", SqlDbType.VarChar, 0)
        paras(16) = New SqlClient.SqlParameter("@parsubsidy_n", SqlDbType.VarChar, 0)
        paras(17) = New SqlClient.SqlParameter("@parPayMoney", SqlDbType.Money, 0)
        paras(18) = New SqlClient.SqlParameter("@parKeepMoney", SqlDbType.Money, 0)
        paras(19) = New SqlClient.SqlParameter("@parTotalMoney", SqlDbType.Money, 0)
        paras(20) = New SqlClient.SqlParameter("@parfinish_y", SqlDbType.VarChar, 0)
        paras(21) = New SqlClient.SqlParameter("@parfinish_n", SqlDbType.VarChar, 0)
        paras(22) = New SqlClient.SqlParameter("@parbgt_y", SqlDbType.VarChar, 0)
        paras(23) = New SqlClient.SqlParameter("@parbgt_n", SqlDbType.VarChar, 0)
        paras(24) = New SqlClient.SqlParameter("@parunfinishmemo", SqlDbType.VarChar, 0)
        paras(25) = New SqlClient.SqlParameter("@parReturnMoney", SqlDbType.Money, 0)
        paras(26) = New SqlClient.SqlParameter("@parmarkdate", SqlDbType.DateTime, 0)
        paras(27) = New SqlClient.SqlParameter("@parcheck_y", SqlDbType.VarChar, 0)
        paras(28) = New SqlClient.SqlParameter("@parcheck_n", SqlDbType.VarChar, 0)

        paras(29) = New SqlClient.SqlParameter("@parOldacmYear", SqlDbType.SmallInt, 0)
        paras(30) = New SqlClient.SqlParameter("@parOldacmNo", SqlDbType.Int, 0)
        paras(31) = New SqlClient.SqlParameter("@parOldacvNo", SqlDbType.SmallInt, 0)
        paras(32) = New SqlClient.SqlParameter("@parOldacmNo1", SqlDbType.SmallInt, 0)
        paras(33) = New SqlClient.SqlParameter("@parOldacvNo1", SqlDbType.SmallInt, 0)
        paras(34) = New SqlClient.SqlParameter("@parOldacmNo2", SqlDbType.SmallInt, 0)
        paras(35) = New SqlClient.SqlParameter("@parOldacvNo2", SqlDbType.SmallInt, 0)
        paras(36) = New SqlClient.SqlParameter("@parOldacpPayYear", SqlDbType.SmallInt, 0)
        paras(37) = New SqlClient.SqlParameter("@parOldacpPayNo", SqlDbType.SmallInt, 0)
        paras(38) = New SqlClient.SqlParameter("@parOldacvSubNo", SqlDbType.SmallInt, 0)
        paras(39) = New SqlClient.SqlParameter("@parOldacpPayNo1", SqlDbType.SmallInt, 0)
        paras(40) = New SqlClient.SqlParameter("@parOldacvSubNo1", SqlDbType.SmallInt, 0)

        ' Year and main number use > 0, so both 0 and negatives become NULL: parAcmYear = 0 sends
        ' SqlInt16.Null, while parAcmYear = 105 sends 105. IIf evaluates both branches and returns
        ' Object, so either result is boxed before it is stored in Value.
        paras(0).Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        paras(1).Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        ' The other key parts use > -1, so 0 is a real value and only negatives become NULL:
        ' parAcvNo = 0 sends 0, parAcvNo = -1 sends SqlInt16.Null. These are Integer arguments
        ' bound to SmallInt parameters, so only values up to 32767 fit the declared type.
        paras(2).Value = IIf(parAcvNo > -1, parAcvNo, SqlTypes.SqlInt16.Null)
        paras(3).Value = IIf(parAcmNo1 > -1, parAcmNo1, SqlTypes.SqlInt16.Null)
        paras(4).Value = IIf(parAcvNo1 > -1, parAcvNo1, SqlTypes.SqlInt16.Null)
        paras(5).Value = IIf(parAcmNo2 > -1, parAcmNo2, SqlTypes.SqlInt16.Null)
        paras(6).Value = IIf(parAcvNo2 > -1, parAcvNo2, SqlTypes.SqlInt16.Null)

        ' The payment-side key parts follow the same > -1 rule as the sub-numbers above, so 0 is
        ' kept and -1 is the NULL marker.
        paras(7).Value = IIf(parAcpPayYear > -1, parAcpPayYear, SqlTypes.SqlInt16.Null)
        paras(8).Value = IIf(parAcpPayNo > -1, parAcpPayNo, SqlTypes.SqlInt16.Null)
        paras(9).Value = IIf(paracvSubNo > -1, paracvSubNo, SqlTypes.SqlInt16.Null)
        paras(10).Value = IIf(parAcpPayNo1 > -1, parAcpPayNo1, SqlTypes.SqlInt16.Null)
        paras(11).Value = IIf(paracvSubNo1 > -1, paracvSubNo1, SqlTypes.SqlInt16.Null)


        ' For strings, VB's <> Nothing compares against the empty string, so both Nothing and ""
        ' fail the test and are sent as DBNull.Value. A string made only of spaces passes and is
        ' sent as text.
        paras(12).Value = IIf(parOulName <> Nothing, parOulName, DBNull.Value)
        paras(13).Value = IIf(parAcmMemo <> Nothing, parAcmMemo, DBNull.Value)
        paras(14).Value = IIf(parPlanName <> Nothing, parPlanName, DBNull.Value)
        paras(15).Value = IIf(parSubsidy_y <> Nothing, parSubsidy_y, DBNull.Value)
        paras(16).Value = IIf(parSubsidy_n <> Nothing, parSubsidy_n, DBNull.Value)
        ' Money columns take only positive amounts. 0 or a negative Double becomes SqlMoney.Null,
        ' so a real zero amount is stored as NULL through this method: parPayMoney = 0 sends NULL,
        ' and parPayMoney = 1500.5 sends 1500.5.
        paras(17).Value = IIf(parPayMoney > 0, parPayMoney, SqlTypes.SqlMoney.Null)
        paras(18).Value = IIf(parKeepMoney > 0, parKeepMoney, SqlTypes.SqlMoney.Null)
        paras(19).Value = IIf(parTotalMoney > 0, parTotalMoney, SqlTypes.SqlMoney.Null)
        paras(20).Value = IIf(parFinish_y <> Nothing, parFinish_y, DBNull.Value)
        paras(21).Value = IIf(parFinish_n <> Nothing, parFinish_n, DBNull.Value)
        paras(22).Value = IIf(parBgt_y <> Nothing, parBgt_y, DBNull.Value)
        paras(23).Value = IIf(parBgt_n <> Nothing, parBgt_n, DBNull.Value)
        paras(24).Value = IIf(parUnfinishmemo <> Nothing, parUnfinishmemo, DBNull.Value)
        paras(25).Value = IIf(parReturnMoney > 0, parReturnMoney, SqlTypes.SqlMoney.Null)
        ' The mark date arrives as a String and goes into a DateTime parameter. Nothing or ""
        ' becomes SqlDateTime.Null; any other text is passed as is, and no parsing happens in this
        ' method.
        paras(26).Value = IIf(parMarkdate <> Nothing, parMarkdate, SqlTypes.SqlDateTime.Null)
        paras(27).Value = IIf(parCheck_y <> Nothing, parCheck_y, DBNull.Value)
        paras(28).Value = IIf(parCheck_n <> Nothing, parCheck_n, DBNull.Value)

        ' Old-key slots receive the raw arguments with no sentinel test, so -1 or 0 is sent as
        ' that number rather than NULL. For example, parAcvNo = -1 gives @paracvNo = NULL but
        ' @parOldacvNo = -1.
        paras(29).Value = parAcmYear
        paras(30).Value = parAcmNo
        paras(31).Value = parAcvNo
        paras(32).Value = parAcmNo1
        paras(33).Value = parAcvNo1
        paras(34).Value = parAcmNo2
        paras(35).Value = parAcvNo2
        paras(36).Value = parAcpPayYear
        paras(37).Value = parAcpPayNo
        paras(38).Value = paracvSubNo
        paras(39).Value = parAcpPayNo1
        paras(40).Value = paracvSubNo1

        ' CheckConnection receives the caller's command, transaction and connection, the parameter
        ' array and the update SQL text, and yields the objects used below. It runs before the
        ' Try, so an exception it raises reaches the caller directly, with none of the rollback,
        ' message or cleanup steps.
        Dim myCheck As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, paras, DALReport7.GetEditSql(), tmpSqlCm, tmpTrans, tmpCn)

        Try

            ' GetDbVal executes the prepared command. Its return value is discarded, so success
            ' here means only that no exception was raised.
            ToolsFun.MsDbFun.GetDbVal(tmpSqlCm)

            ' Commit happens only when myCheck is True; otherwise this method leaves committing to
            ' the code that called it, so several calls can share one transaction.
            If myCheck Then
                tmpTrans.Commit()
            End If

            myReturn = "Y"


        Catch ex As Exception
            ' With myCheck True the failure is absorbed: the transaction is rolled back, the
            ' exception text is shown through WebMsgFun.Show, and execution goes on to return "N"
            ' instead of throwing.
            If myCheck Then
                tmpTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                ' With myCheck False the exception is rethrown, so in that mode the method never
                ' returns "N": it either returns "Y" or throws.
                Throw ex
            End If
            myReturn = "N"
        Finally

            ' Cleanup follows the same rule as commit: the command is disposed and the connection
            ' closed and disposed only when myCheck is True. When it is False, nothing is closed
            ' here.
            If myCheck Then
                tmpSqlCm.Dispose()
                tmpCn.Close()
                tmpCn.Dispose()
            End If

        End Try

        ' Worked trace for myCheck True with a failing execute: Rollback, message shown, myReturn
        ' = "N", Finally disposes and closes, then "N" is returned.
        Return myReturn

    End Function


    ''' <summary>
    ''' Inserts one record. Compared with UpdateData it adds parAcmNoPrv, parMemo1 and
    ''' parSubsidyKind and sends no old-key parameters. Key and column arguments follow the same
    ''' sentinel rules, and commit, rollback and cleanup follow the same myCheck pattern.
    ''' </summary>
    Public Function InsertData(ByVal parAcmYear As Integer _
                               , ByVal parAcmNoPrv As Integer _
                               , ByVal parAcmNo As Integer _
                               , ByVal parAcvNo As Integer _
                               , ByVal parAcmNo1 As Integer _
                               , ByVal parAcvNo1 As Integer _
                               , ByVal parAcmNo2 As Integer _
                               , ByVal parAcvNo2 As Integer _
                               , ByVal parAcpPayYear As Integer _
                               , ByVal parAcpPayNo As Integer _
                               , ByVal paracvSubNo As Integer _
                               , ByVal parAcpPayNo1 As Integer _
                               , ByVal paracvSubNo1 As Integer _
                               , Optional ByVal parOulName As String = Nothing _
                                , Optional ByVal parAcmMemo As String = Nothing _
                                , Optional ByVal parPlanName As String = Nothing _
                                , Optional ByVal parSubsidy_y As String = Nothing _
                                , Optional ByVal parSubsidy_n As String = Nothing _
                                , Optional ByVal parPayMoney As Double = 0 _
                                , Optional ByVal parKeepMoney As Double = 0 _
                                , Optional ByVal parTotalMoney As Double = 0 _
                                , Optional ByVal parFinish_y As String = Nothing _
                                , Optional ByVal parFinish_n As String = Nothing _
                                , Optional ByVal parBgt_y As String = Nothing _
                                , Optional ByVal parBgt_n As String = Nothing _
                                , Optional ByVal parUnfinishmemo As String = Nothing _
                                , Optional ByVal parReturnMoney As Double = 0 _
                                , Optional ByVal parMarkdate As String = Nothing _
                                , Optional ByVal parCheck_y As String = Nothing _
                                , Optional ByVal parCheck_n As String = Nothing _
                                , Optional ByVal parMemo1 As String = Nothing _
                                , Optional ByVal parSubsidyKind As String = Nothing _
                                , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                ) As String

        ' Filled by the CheckConnection call further down, exactly as in UpdateData; nothing else
        ' assigns them.
        Dim tmpSqlCm As SqlClient.SqlCommand
        Dim tmpCn As SqlClient.SqlConnection
        Dim tmpTrans As SqlClient.SqlTransaction
        Dim myReturn As String
        ' paras(31) declares 32 slots: the same 29 key and column values as UpdateData at 0 to 28,
        ' then @parMemo1, @paracmNoPrv and @parSubsidyKind at 29 to 31.
        Dim paras(31) As SqlClient.SqlParameter '參數

        paras(0) = New SqlClient.SqlParameter("@paracmYear", SqlDbType.SmallInt, 0)
        paras(1) = New SqlClient.SqlParameter("@paracmNo", SqlDbType.Int, 0)
        paras(2) = New SqlClient.SqlParameter("@paracvNo", SqlDbType.SmallInt, 0)
        paras(3) = New SqlClient.SqlParameter("@paracmNo1", SqlDbType.SmallInt, 0)
        paras(4) = New SqlClient.SqlParameter("@paracvNo1", SqlDbType.SmallInt, 0)
        paras(5) = New SqlClient.SqlParameter("@paracmNo2", SqlDbType.SmallInt, 0)
        paras(6) = New SqlClient.SqlParameter("@paracvNo2", SqlDbType.SmallInt, 0)

        paras(7) = New SqlClient.SqlParameter("@paracpPayYear", SqlDbType.SmallInt, 0)
        paras(8) = New SqlClient.SqlParameter("@paracpPayNo", SqlDbType.SmallInt, 0)
        paras(9) = New SqlClient.SqlParameter("@paracvSubNo", SqlDbType.SmallInt, 0)
        paras(10) = New SqlClient.SqlParameter("@paracpPayNo1", SqlDbType.SmallInt, 0)
        paras(11) = New SqlClient.SqlParameter("@paracvSubNo1", SqlDbType.SmallInt, 0)
        paras(12) = New SqlClient.SqlParameter("@parOulName", SqlDbType.VarChar, 0)
        paras(13) = New SqlClient.SqlParameter("@paracmMemo", SqlDbType.VarChar, 0)
        paras(14) = New SqlClient.SqlParameter("@parPlanName", SqlDbType.VarChar, 0)
        paras(15) = New SqlClient.SqlParameter("@parsubsidy_y", SqlDbType.VarChar, 0)
        paras(16) = New SqlClient.SqlParameter("@parsubsidy_n", SqlDbType.VarChar, 0)
        paras(17) = New SqlClient.SqlParameter("@parPayMoney", SqlDbType.Money, 0)
        paras(18) = New SqlClient.SqlParameter("@parKeepMoney", SqlDbType.Money, 0)
        paras(19) = New SqlClient.SqlParameter("@parTotalMoney", SqlDbType.Money, 0)
        paras(20) = New SqlClient.SqlParameter("@parfinish_y", SqlDbType.VarChar, 0)
        paras(21) = New SqlClient.SqlParameter("@parfinish_n", SqlDbType.VarChar, 0)
        paras(22) = New SqlClient.SqlParameter("@parbgt_y", SqlDbType.VarChar, 0)
        paras(23) = New SqlClient.SqlParameter("@parbgt_n", SqlDbType.VarChar, 0)
        paras(24) = New SqlClient.SqlParameter("@parunfinishmemo", SqlDbType.VarChar, 0)
        paras(25) = New SqlClient.SqlParameter("@parReturnMoney", SqlDbType.Money, 0)
        paras(26) = New SqlClient.SqlParameter("@parmarkdate", SqlDbType.DateTime, 0)
        paras(27) = New SqlClient.SqlParameter("@parcheck_y", SqlDbType.VarChar, 0)
        paras(28) = New SqlClient.SqlParameter("@parcheck_n", SqlDbType.VarChar, 0)
        paras(29) = New SqlClient.SqlParameter("@parMemo1", SqlDbType.VarChar, 0)
        paras(30) = New SqlClient.SqlParameter("@paracmNoPrv", SqlDbType.VarChar, 0)
        paras(31) = New SqlClient.SqlParameter("@parSubsidyKind", SqlDbType.VarChar, 0)

        ' Key sentinels match UpdateData: year and main number must be above 0, the other parts
        ' above -1, so 0 is kept for every part from parAcvNo onward.
        paras(0).Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        paras(1).Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        paras(2).Value = IIf(parAcvNo > -1, parAcvNo, SqlTypes.SqlInt16.Null)
        paras(3).Value = IIf(parAcmNo1 > -1, parAcmNo1, SqlTypes.SqlInt16.Null)
        paras(4).Value = IIf(parAcvNo1 > -1, parAcvNo1, SqlTypes.SqlInt16.Null)
        paras(5).Value = IIf(parAcmNo2 > -1, parAcmNo2, SqlTypes.SqlInt16.Null)
        paras(6).Value = IIf(parAcvNo2 > -1, parAcvNo2, SqlTypes.SqlInt16.Null)

        paras(7).Value = IIf(parAcpPayYear > -1, parAcpPayYear, SqlTypes.SqlInt16.Null)
        paras(8).Value = IIf(parAcpPayNo > -1, parAcpPayNo, SqlTypes.SqlInt16.Null)
        paras(9).Value = IIf(paracvSubNo > -1, paracvSubNo, SqlTypes.SqlInt16.Null)
        paras(10).Value = IIf(parAcpPayNo1 > -1, parAcpPayNo1, SqlTypes.SqlInt16.Null)
        paras(11).Value = IIf(paracvSubNo1 > -1, paracvSubNo1, SqlTypes.SqlInt16.Null)

        ' Column values map as in UpdateData: Nothing or "" becomes DBNull.Value, and money of 0
        ' or less becomes SqlMoney.Null.
        paras(12).Value = IIf(parOulName <> Nothing, parOulName, DBNull.Value)
        paras(13).Value = IIf(parAcmMemo <> Nothing, parAcmMemo, DBNull.Value)
        paras(14).Value = IIf(parPlanName <> Nothing, parPlanName, DBNull.Value)
        paras(15).Value = IIf(parSubsidy_y <> Nothing, parSubsidy_y, DBNull.Value)
        paras(16).Value = IIf(parSubsidy_n <> Nothing, parSubsidy_n, DBNull.Value)
        paras(17).Value = IIf(parPayMoney > 0, parPayMoney, SqlTypes.SqlMoney.Null)
        paras(18).Value = IIf(parKeepMoney > 0, parKeepMoney, SqlTypes.SqlMoney.Null)
        paras(19).Value = IIf(parTotalMoney > 0, parTotalMoney, SqlTypes.SqlMoney.Null)
        paras(20).Value = IIf(parFinish_y <> Nothing, parFinish_y, DBNull.Value)
        paras(21).Value = IIf(parFinish_n <> Nothing, parFinish_n, DBNull.Value)
        paras(22).Value = IIf(parBgt_y <> Nothing, parBgt_y, DBNull.Value)
        paras(23).Value = IIf(parBgt_n <> Nothing, parBgt_n, DBNull.Value)
        paras(24).Value = IIf(parUnfinishmemo <> Nothing, parUnfinishmemo, DBNull.Value)
        paras(25).Value = IIf(parReturnMoney > 0, parReturnMoney, SqlTypes.SqlMoney.Null)
        paras(26).Value = IIf(parMarkdate <> Nothing, parMarkdate, SqlTypes.SqlDateTime.Null)
        paras(27).Value = IIf(parCheck_y <> Nothing, parCheck_y, DBNull.Value)
        paras(28).Value = IIf(parCheck_n <> Nothing, parCheck_n, DBNull.Value)
        ' parMemo1 follows the same string rule, so an empty memo is stored as NULL rather than as
        ' an empty string.
        paras(29).Value = IIf(parMemo1 <> Nothing, parMemo1, DBNull.Value)
        ' parAcmNoPrv uses the main-number test: parAcmNoPrv = 7 sends 7, while 0 or a negative
        ' sends SqlInt32.Null.
        paras(30).Value = IIf(parAcmNoPrv > 0, parAcmNoPrv, SqlTypes.SqlInt32.Null)
        ' Nothing or "" for the subsidy kind becomes SqlChars.Null here, where the other string
        ' columns use DBNull.Value.
        paras(31).Value = IIf(parSubsidyKind <> Nothing, parSubsidyKind, SqlTypes.SqlChars.Null)

        ' Same contract as in UpdateData, with DALReport7.GetInsertSql as the command text. An
        ' exception from CheckConnection again escapes before the Try.
        Dim myCheck As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, paras, DALReport7.GetInsertSql(), tmpSqlCm, tmpTrans, tmpCn)

        Try

            ' Executes the insert. Any error the database raises during execution, such as a key
            ' conflict, takes the Catch path below.
            ToolsFun.MsDbFun.GetDbVal(tmpSqlCm)

            If myCheck Then
                tmpTrans.Commit()
            End If

            myReturn = "Y"

        Catch ex As Exception
            ' Self-managed mode rolls back, shows the message and returns "N". In caller-managed
            ' mode the exception propagates, and this method neither rolls back nor closes
            ' anything.
            If myCheck Then
                tmpTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            myReturn = "N"

        Finally

            ' Because this runs in Finally, disposal happens after both commit and rollback, but
            ' only when myCheck is True.
            If myCheck Then
                tmpSqlCm.Dispose()
                tmpCn.Close()
                tmpCn.Dispose()
            End If

        End Try

        Return myReturn

    End Function


    '[刪除資料]
    Public Function DeleteData(ByVal parAcmYear As Integer _
        , ByVal parAcmNoPrv As Integer _
                            , Optional ByVal parAcmNo As Integer = 0 _
                            , Optional ByVal parAcvNo As Integer = -1 _
                               , Optional ByVal parAcmNo1 As Integer = -1 _
                               , Optional ByVal parAcvNo1 As Integer = -1 _
                               , Optional ByVal parAcmNo2 As Integer = -1 _
                               , Optional ByVal parAcvNo2 As Integer = -1 _
                               , Optional ByVal parAcpPayYear As Integer = -1 _
                               , Optional ByVal parAcpPayNo As Integer = -1 _
                               , Optional ByVal parAcvSubNo As Integer = -1 _
                               , Optional ByVal parAcpPayNo1 As Integer = -1 _
                               , Optional ByVal parAcvSubNo1 As Integer = -1 _
                                , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                                , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                                , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                ) As String


        ' Deletes records matched by whichever key parts are supplied. Only parAcmYear and
        ' parAcmNoPrv are required; the optional parts default to their sentinels (0 for parAcmNo,
        ' -1 for the rest). A call such as DeleteData(12, 5) therefore adds just @parAcmYear and
        ' @parAcmNoPrv.
        Dim tmpSqlCm As SqlClient.SqlCommand
        Dim tmpCn As SqlClient.SqlConnection
        Dim tmpTrans As SqlClient.SqlTransaction
        Dim myReturn As String


        ' Unlike the fixed arrays in the update and insert methods, a parameter is added only when
        ' its value passes its test, so the collection holds anywhere from 0 to 13 entries.
        Dim paras As New ParameterCollection()
        Dim myPara As SqlClient.SqlParameter

        ' Year, previous number and main number must be above 0. An argument of 0 leaves the
        ' parameter out entirely rather than sending NULL.
        If parAcmYear > 0 Then
            myPara = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
            myPara.Value = parAcmYear
            paras.Add(myPara)
        End If

        ' The previous number gets the same above-0 test as the year; with parAcmNoPrv = 0 no
        ' @parAcmNoPrv is added.
        If parAcmNoPrv > 0 Then
            myPara = New SqlClient.SqlParameter("@parAcmNoPrv", SqlDbType.Int, 0)
            myPara.Value = parAcmNoPrv
            paras.Add(myPara)
        End If

        ' parAcmNo defaults to 0, so the main number becomes a parameter only when the caller
        ' supplies a positive value.
        If parAcmNo > 0 Then
            myPara = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int, 0)
            myPara.Value = parAcmNo
            paras.Add(myPara)
        End If

        ' From here on the test is > -1, so 0 is a real value: parAcvNo = 0 adds @parAcvNo = 0,
        ' while the default -1 adds nothing.
        If parAcvNo > -1 Then
            myPara = New SqlClient.SqlParameter("@parAcvNo", SqlDbType.SmallInt, 0)
            myPara.Value = parAcvNo
            paras.Add(myPara)
        End If

        If parAcmNo1 > -1 Then
            myPara = New SqlClient.SqlParameter("@parAcmNo1", SqlDbType.SmallInt, 0)
            myPara.Value = parAcmNo1
            paras.Add(myPara)
        End If

        If parAcvNo1 > -1 Then
            myPara = New SqlClient.SqlParameter("@parAcvNo1", SqlDbType.SmallInt, 0)
            myPara.Value = parAcvNo1
            paras.Add(myPara)
        End If

        If parAcmNo2 > -1 Then
            myPara = New SqlClient.SqlParameter("@parAcmNo2", SqlDbType.SmallInt, 0)
            myPara.Value = parAcmNo2
            paras.Add(myPara)
        End If

        If parAcvNo2 > -1 Then
            myPara = New SqlClient.SqlParameter("@parAcvNo2", SqlDbType.SmallInt, 0)
            myPara.Value = parAcvNo2
            paras.Add(myPara)
        End If

        ' The payment-side parts follow the same rule: any value from 0 upward is added, and -1
        ' leaves the parameter out.
        If parAcpPayYear > -1 Then
            myPara = New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0)
            myPara.Value = parAcpPayYear
            paras.Add(myPara)
        End If

        If parAcpPayNo > -1 Then
            myPara = New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0)
            myPara.Value = parAcpPayNo
            paras.Add(myPara)
        End If

        If parAcvSubNo > -1 Then
            myPara = New SqlClient.SqlParameter("@parAcvSubNo", SqlDbType.SmallInt, 0)
            myPara.Value = parAcvSubNo
            paras.Add(myPara)
        End If

        If parAcpPayNo1 > -1 Then
            myPara = New SqlClient.SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt, 0)
            myPara.Value = parAcpPayNo1
            paras.Add(myPara)
        End If

        If parAcvSubNo1 > -1 Then
            myPara = New SqlClient.SqlParameter("@parAcvSubNo1", SqlDbType.SmallInt, 0)
            myPara.Value = parAcvSubNo1
            paras.Add(myPara)
        End If

        ' GetDeleteSql receives the same thirteen arguments that decided which parameters were
        ' added, so the SQL text and the parameter collection come from identical inputs. CStr
        ' turns its result into the String handed to CheckConnection.
        Dim myCheck As Boolean = CheckConnection( _
                                parSqlCm, parSqlTrans, parSqlCn, _
                                paras, _
                                CStr(DALReport7.GetDeleteSql(parAcmYear, parAcmNoPrv, parAcmNo, parAcvNo, _
                                                        parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, _
                                                        parAcpPayYear, parAcpPayNo, parAcvSubNo, _
                                                        parAcpPayNo1, parAcvSubNo1)), _
                                tmpSqlCm, tmpTrans, tmpCn)


        Try

            ' The value returned by GetDbVal is ignored, so this method does not check how many
            ' rows the delete removed.
            ToolsFun.MsDbFun.GetDbVal(tmpSqlCm)

            ' As in the other writers, a commit happens only when myCheck is True; otherwise the
            ' delete stays inside the caller's transaction until that code commits it.
            If myCheck Then
                tmpTrans.Commit()
            End If

            myReturn = "Y"

        Catch ex As Exception
            ' Rolls back and shows the message in self-managed mode, and rethrows otherwise,
            ' matching the other write methods.
            If myCheck Then
                tmpTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            ' Reached only when myCheck is True, because the Else branch above leaves by throwing.
            myReturn = "N"
        Finally
            ' Cleanup runs for both the committed and the rolled-back outcome, and only for
            ' objects this method finishes itself.
            If myCheck Then
                tmpSqlCm.Dispose()
                tmpCn.Close()
                tmpCn.Dispose()
            End If
        End Try

        Return myReturn

    End Function

    '2.查詢資料
    Public Function GetSelectData( _
                               Optional ByVal parAcmYear As Integer = 0 _
                               , Optional ByVal parAcmNo As Integer = 0 _
                               , Optional ByVal parAcvNo As Integer = 0 _
                               , Optional ByVal parAcmNo1 As Integer = 0 _
                               , Optional ByVal parAcvNo1 As Integer = 0 _
                               , Optional ByVal parAcmNo2 As Integer = 0 _
                               , Optional ByVal parAcvNo2 As Integer = 0 _
                               , Optional ByVal parAcpPayYear As Integer = 0 _
                               , Optional ByVal parAcpPayNo As Integer = 0 _
                               , Optional ByVal paracvSubNo As Integer = 0 _
                               , Optional ByVal parAcpPayNo1 As Integer = 0 _
                               , Optional ByVal paracvSubNo1 As Integer = 0 _
                               , Optional ByVal parSelectTxt As String = Nothing _
                               , Optional ByVal parWhereTxt As String = Nothing _
                               , Optional ByVal parOrderTxt As String = Nothing _
                               , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                               , Optional ByRef parCn As SqlClient.SqlConnection = Nothing _
                               , Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing _
                                ) As DataTable
        ' Returns the rows matched by the supplied key parts plus optional select, where and order
        ' text, all given to DALReport7.GetSelectSql. Every key part here uses > 0, including the
        ' sub-numbers, so 0 means no filter. Calling GetSelectData(parAcvNo:=0) adds no @parAcvNo,
        ' whereas DeleteData with parAcvNo = 0 does add one.
        Try

            ' Parameters are collected only for positive arguments, so a call that leaves every
            ' argument at its default yields an empty collection.
            Dim paras As New ParameterCollection()
            Dim myPara As SqlClient.SqlParameter

            If parAcmYear > 0 Then
                myPara = New SqlClient.SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
                myPara.Value = parAcmYear
                paras.Add(myPara)
            End If

            ' The main number is an Int parameter while the other key parts are SmallInt, matching
            ' the types used by the write methods.
            If parAcmNo > 0 Then
                myPara = New SqlClient.SqlParameter("@parAcmNo", SqlDbType.Int, 0)
                myPara.Value = parAcmNo
                paras.Add(myPara)
            End If

            If parAcvNo > 0 Then
                myPara = New SqlClient.SqlParameter("@parAcvNo", SqlDbType.SmallInt, 0)
                myPara.Value = parAcvNo
                paras.Add(myPara)
            End If

            If parAcmNo1 > 0 Then
                myPara = New SqlClient.SqlParameter("@parAcmNo1", SqlDbType.SmallInt, 0)
                myPara.Value = parAcmNo1
                paras.Add(myPara)
            End If

            If parAcvNo1 > 0 Then
                myPara = New SqlClient.SqlParameter("@parAcvNo1", SqlDbType.SmallInt, 0)
                myPara.Value = parAcvNo1
                paras.Add(myPara)
            End If

            If parAcmNo2 > 0 Then
                myPara = New SqlClient.SqlParameter("@parAcmNo2", SqlDbType.SmallInt, 0)
                myPara.Value = parAcmNo2
                paras.Add(myPara)
            End If

            If parAcvNo2 > 0 Then
                myPara = New SqlClient.SqlParameter("@parAcvNo2", SqlDbType.SmallInt, 0)
                myPara.Value = parAcvNo2
                paras.Add(myPara)
            End If

            ' The payment year and the remaining parts use the same > 0 test as the earlier key
            ' parts, so -1 and 0 are both treated as absent.
            If parAcpPayYear > 0 Then
                myPara = New SqlClient.SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0)
                myPara.Value = parAcpPayYear
                paras.Add(myPara)
            End If

            If parAcpPayNo > 0 Then
                myPara = New SqlClient.SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0)
                myPara.Value = parAcpPayNo
                paras.Add(myPara)
            End If

            If paracvSubNo > 0 Then
                myPara = New SqlClient.SqlParameter("@paracvSubNo", SqlDbType.SmallInt, 0)
                myPara.Value = paracvSubNo
                paras.Add(myPara)
            End If

            If parAcpPayNo1 > 0 Then
                myPara = New SqlClient.SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt, 0)
                myPara.Value = parAcpPayNo1
                paras.Add(myPara)
            End If

            If paracvSubNo1 > 0 Then
                myPara = New SqlClient.SqlParameter("@paracvSubNo1", SqlDbType.SmallInt, 0)
                myPara.Value = paracvSubNo1
                paras.Add(myPara)
            End If

            ' The command is built on each call from the generated SQL text and the collected
            ' parameters, with Nothing for the three trailing arguments of CreateSqlCommand.
            Dim SqlCm As SqlClient.SqlCommand = _
                MyToolFun.SQLDBTool.CreateSqlCommand( _
                                CStr(DALReport7.GetSelectSql(parAcmYear, parAcmNo, parAcvNo _
                                , parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2 _
                               , parAcpPayYear, parAcpPayNo, paracvSubNo _
                               , parAcpPayNo1, paracvSubNo1 _
                               , parSelectTxt, parWhereTxt, parOrderTxt)), _
                                    paras, Nothing, Nothing, Nothing)

            ' GetDbTable runs the command and its DataTable is returned directly. The Finally
            ' block still runs before control leaves the method.
            Return ToolsFun.MsDbFun.GetDbTable(SqlCm)


        Catch ex As Exception
            ' Errors are passed to the caller unchanged in kind; this method has no "N" result, no
            ' message display and no rollback.
            Throw ex
        Finally
            ' Closes objCn on both success and failure, so the class-level connection is closed
            ' after every select.
            ToolsFun.MsDbFun.CloseConn(objCn)
        End Try
    End Function

    '4.修改主資料鍵值
    Public Function UpdateKeyData(ByVal parAcmYear As Integer _
                               , ByVal parAcmNo As Integer _
                               , ByVal parAcvNo As Integer _
                               , ByVal parAcmNo1 As Integer _
                               , ByVal parAcvNo1 As Integer _
                               , ByVal parAcmNo2 As Integer _
                               , ByVal parAcvNo2 As Integer _
                               , ByVal parAcpPayYear As Integer _
                               , ByVal parAcpPayNo As Integer _
                               , ByVal paracvSubNo As Integer _
                               , ByVal parAcpPayNo1 As Integer _
                               , ByVal paracvSubNo1 As Integer _
                               , ByVal parOldAcmYear As Integer _
                               , ByVal parOldAcmNo As Integer _
                               , ByVal parOldAcvNo As Integer _
                               , ByVal parOldAcmNo1 As Integer _
                               , ByVal parOldAcvNo1 As Integer _
                               , ByVal parOldAcmNo2 As Integer _
                               , ByVal parOldAcvNo2 As Integer _
                               , ByVal parOldAcpPayYear As Integer _
                               , ByVal parOldAcpPayNo As Integer _
                               , ByVal parOldAcvSubNo As Integer _
                               , ByVal parOldAcpPayNo1 As Integer _
                               , ByVal parOldAcvSubNo1 As Integer _
                               , Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing _
                               , Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing _
                               , Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                               ) As String

        ' Moves a record from one composite key to another: the twelve new key parts come first,
        ' followed by the twelve old ones in matching order. Only the new parts get sentinel
        ' handling, and the old parts are sent exactly as given.
        Dim tmpSqlCm As SqlClient.SqlCommand
        Dim tmpCn As SqlClient.SqlConnection
        Dim tmpTrans As SqlClient.SqlTransaction
        Dim myReturn As String
        ' paras(23) declares 24 slots: new key values at 0 to 11 and old key values at 12 to 23,
        ' with index i + 12 holding the old counterpart of index i.
        Dim paras(23) As SqlClient.SqlParameter '參數

        paras(0) = New SqlClient.SqlParameter("@paracmYear", SqlDbType.SmallInt, 0)
        paras(1) = New SqlClient.SqlParameter("@paracmNo", SqlDbType.Int, 0)
        paras(2) = New SqlClient.SqlParameter("@paracvNo", SqlDbType.SmallInt, 0)
        paras(3) = New SqlClient.SqlParameter("@paracmNo1", SqlDbType.SmallInt, 0)
        paras(4) = New SqlClient.SqlParameter("@paracvNo1", SqlDbType.SmallInt, 0)
        paras(5) = New SqlClient.SqlParameter("@paracmNo2", SqlDbType.SmallInt, 0)
        paras(6) = New SqlClient.SqlParameter("@paracvNo2", SqlDbType.SmallInt, 0)

        paras(7) = New SqlClient.SqlParameter("@paracpPayYear", SqlDbType.SmallInt, 0)
        paras(8) = New SqlClient.SqlParameter("@paracpPayNo", SqlDbType.SmallInt, 0)
        paras(9) = New SqlClient.SqlParameter("@paracvSubNo", SqlDbType.SmallInt, 0)
        paras(10) = New SqlClient.SqlParameter("@paracpPayNo1", SqlDbType.SmallInt, 0)
        paras(11) = New SqlClient.SqlParameter("@paracvSubNo1", SqlDbType.SmallInt, 0)

        paras(12) = New SqlClient.SqlParameter("@parOldacmYear", SqlDbType.SmallInt, 0)
        paras(13) = New SqlClient.SqlParameter("@parOldacmNo", SqlDbType.Int, 0)
        paras(14) = New SqlClient.SqlParameter("@parOldacvNo", SqlDbType.SmallInt, 0)
        paras(15) = New SqlClient.SqlParameter("@parOldacmNo1", SqlDbType.SmallInt, 0)
        paras(16) = New SqlClient.SqlParameter("@parOldacvNo1", SqlDbType.SmallInt, 0)
        paras(17) = New SqlClient.SqlParameter("@parOldacmNo2", SqlDbType.SmallInt, 0)
        paras(18) = New SqlClient.SqlParameter("@parOldacvNo2", SqlDbType.SmallInt, 0)

        paras(19) = New SqlClient.SqlParameter("@parOldacpPayYear", SqlDbType.SmallInt, 0)
        paras(20) = New SqlClient.SqlParameter("@parOldacpPayNo", SqlDbType.SmallInt, 0)
        paras(21) = New SqlClient.SqlParameter("@parOldacvSubNo", SqlDbType.SmallInt, 0)
        paras(22) = New SqlClient.SqlParameter("@parOldacpPayNo1", SqlDbType.SmallInt, 0)
        paras(23) = New SqlClient.SqlParameter("@parOldacvSubNo1", SqlDbType.SmallInt, 0)


        ' New key sentinels follow the same split as the other writers: year and main number above
        ' 0, every other part above -1. For example, parAcpPayYear = 0 is sent as 0, while -1
        ' becomes NULL.
        paras(0).Value = IIf(parAcmYear > 0, parAcmYear, SqlTypes.SqlInt16.Null)
        paras(1).Value = IIf(parAcmNo > 0, parAcmNo, SqlTypes.SqlInt32.Null)
        paras(2).Value = IIf(parAcvNo > -1, parAcvNo, SqlTypes.SqlInt16.Null)
        paras(3).Value = IIf(parAcmNo1 > -1, parAcmNo1, SqlTypes.SqlInt16.Null)
        paras(4).Value = IIf(parAcvNo1 > -1, parAcvNo1, SqlTypes.SqlInt16.Null)
        paras(5).Value = IIf(parAcmNo2 > -1, parAcmNo2, SqlTypes.SqlInt16.Null)
        paras(6).Value = IIf(parAcvNo2 > -1, parAcvNo2, SqlTypes.SqlInt16.Null)

        paras(7).Value = IIf(parAcpPayYear > -1, parAcpPayYear, SqlTypes.SqlInt16.Null)
        paras(8).Value = IIf(parAcpPayNo > -1, parAcpPayNo, SqlTypes.SqlInt16.Null)
        paras(9).Value = IIf(paracvSubNo > -1, paracvSubNo, SqlTypes.SqlInt16.Null)
        paras(10).Value = IIf(parAcpPayNo1 > -1, parAcpPayNo1, SqlTypes.SqlInt16.Null)
        paras(11).Value = IIf(paracvSubNo1 > -1, paracvSubNo1, SqlTypes.SqlInt16.Null)

        ' Old key values are assigned without any test, so a -1 or 0 passed for an old part is
        ' sent as that number, not NULL; the old values are taken literally.
        paras(12).Value = parOldAcmYear
        paras(13).Value = parOldAcmNo
        paras(14).Value = parOldAcvNo
        paras(15).Value = parOldAcmNo1
        paras(16).Value = parOldAcvNo1
        paras(17).Value = parOldAcmNo2
        paras(18).Value = parOldAcvNo2

        paras(19).Value = parOldAcpPayYear
        paras(20).Value = parOldAcpPayNo
        paras(21).Value = parOldAcvSubNo
        paras(22).Value = parOldAcpPayNo1
        paras(23).Value = parOldAcvSubNo1


        ' Uses GetEditKeySql. The rest of the flow matches the other write methods:
        ' CheckConnection runs before the Try, and commit or rollback happens only when myCheck is
        ' True.
        Dim myCheck As Boolean = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, paras, DALReport7.GetEditKeySql(), tmpSqlCm, tmpTrans, tmpCn)

        Try

            ' The execution result is discarded; success is judged only by the absence of an
            ' exception.
            ToolsFun.MsDbFun.GetDbVal(tmpSqlCm)

            If myCheck Then
                tmpTrans.Commit()
            End If

            myReturn = "Y"


        Catch ex As Exception
            ' In self-managed mode a failed key change is rolled back and reported through
            ' WebMsgFun.Show, and the method returns "N". In caller-managed mode the exception is
            ' rethrown instead.
            If myCheck Then
                tmpTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            myReturn = "N"
        Finally

            ' As elsewhere, only a self-managed call disposes the command and closes the
            ' connection.
            If myCheck Then
                tmpSqlCm.Dispose()
                tmpCn.Close()
                tmpCn.Dispose()
            End If

        End Try

        ' Returns "Y" after a successful execute, or "N" only when myCheck was True and the change
        ' was rolled back.
        Return myReturn

    End Function
End Class
