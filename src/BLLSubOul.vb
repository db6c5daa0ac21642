' Writes and reads rows that link a code version, a sub-category code and an outlay code. Each
' method builds typed SQL parameters from its arguments and takes the SQL text from DALSubOul. The
' insert, update and delete methods pass their parameters to CheckConnection, which yields the
' command, transaction and connection to run on and reports whether it opened them itself. Only in
' that case do the write methods commit, roll back, show the error on the page and dispose. The
' three read methods build a command with SqlDBTool.CreateSqlCommand and fill a DataTable through
' MsDbFun.GetDbTable, using the caller's connection and transaction when given.
Imports System.Data
Imports DB.CDCFun.DAT
Imports MyToolFun
Imports MyToolFun.SQLDBTool
Imports MyToolFun.ValFormat
Imports ToolsFun

''' <summary>
''' Apart from objCn, the class keeps no state between calls; each write method works on its own
''' local command, connection and transaction variables.
''' </summary>
Public Class BLLSubOul
    ''' <summary>
    ''' Each instance gets its own connection from MsDbFun.NewConn when constructed; only the read
    ''' methods touch it, passing it to MsDbFun.CloseConn in their Finally blocks.
    ''' </summary>
    Dim objCn As SqlClient.SqlConnection = MsDbFun.NewConn()

    ''' <summary>
    ''' Returns "Y" once the edit command runs. Returns "N" only when the command fails on a
    ''' transaction this method started, and rethrows when it fails inside a caller's transaction.
    ''' The three optional ByRef arguments let several writes share one command, connection and
    ''' transaction.
    ''' </summary>
    Public Function UpdateData(ByVal parCodCodeVer As Integer, ByVal parSubCatCode As String, ByVal parOutlayCode As String, _
                             Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                             Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                             Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        ' The six parameters are positional: indexes 0 to 2 hold the new key, and 3 to 5 are
        ' copied from them below, so reordering this array breaks those copies.
        Dim parameter() As SqlClient.SqlParameter = New SqlClient.SqlParameter() _
                {New SqlClient.SqlParameter("@parcodCodeVer", SqlDbType.SmallInt), _
                New SqlClient.SqlParameter("@parSubCatCode", SqlDbType.VarChar), _
                New SqlClient.SqlParameter("@parOutlayCode", SqlDbType.NVarChar), _
                New SqlClient.SqlParameter("@parOldcodCodeVer", SqlDbType.SmallInt), _
                New SqlClient.SqlParameter("@parOldSubCatCode", SqlDbType.VarChar), _
                New SqlClient.SqlParameter("@parOldOutlayCode", SqlDbType.NVarChar)}

        ' A version of zero or less is sent as a SQL null rather than a number, e.g. 0 becomes
        ' SqlInt16.Null while 3 stays 3.
        parameter(0).Value = IIf(parCodCodeVer > 0, parCodCodeVer, SqlTypes.SqlInt16.Null)
        ' VB compares a string with Nothing as if it were empty, so both Nothing and "" go to the
        ' database as DBNull.
        parameter(1).Value = IIf(parSubCatCode <> Nothing, parSubCatCode, DBNull.Value)
        parameter(2).Value = IIf(parOutlayCode <> Nothing, parOutlayCode, DBNull.Value)
        ' The old-key values are the new values as mapped above, so the row is located by the same
        ' key it is written with.
        parameter(3).Value = parameter(0).Value
        parameter(4).Value = parameter(1).Value
        parameter(5).Value = parameter(2).Value


        Dim cnTmp As SqlClient.SqlConnection
        Dim cmTmp As SqlClient.SqlCommand
        Dim bolIsNewOpen As Boolean
        Dim tranTmp As SqlClient.SqlTransaction
        ' CheckConnection fills cmTmp, tranTmp and cnTmp and returns True when it opened them
        ' here; that flag decides who commits, rolls back and disposes below.
        bolIsNewOpen = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, parameter, DALSubOul.GetEditSql(), cmTmp, tranTmp, cnTmp)
        Try
            ' The value GetDbVal returns is discarded; only whether it throws decides the result.
            MsDbFun.GetDbVal(cmTmp)
            ' When the caller supplied the transaction, nothing is committed here, and the write
            ' stays pending until the caller commits.
            If bolIsNewOpen Then tranTmp.Commit()
            Return "Y"
        Catch ex As Exception
            ' When the method owns the transaction, it undoes the write, shows the message on the
            ' page and reports "N". Otherwise the exception propagates and the caller's
            ' transaction is left for the caller to handle.
            If bolIsNewOpen Then
                tranTmp.Rollback()
                WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            Return "N"
        Finally
            ' Only objects created by CheckConnection are disposed; a caller's command and
            ' connection are left open for further use.
            If bolIsNewOpen Then
                cmTmp.Dispose()

                cnTmp.Close()
                cnTmp.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Follows the same flow and "Y"/"N"/rethrow rules as UpdateData, with only the three key
    ''' parameters and the insert SQL.
    ''' </summary>
    Public Function InsertData(ByVal parCodCodeVer As Integer, ByVal parSubCatCode As String, ByVal parOutlayCode As String, _
                             Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                             Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                             Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim parameter() As SqlClient.SqlParameter = New SqlClient.SqlParameter() _
                {New SqlClient.SqlParameter("@parcodCodeVer", SqlDbType.SmallInt), _
                New SqlClient.SqlParameter("@parSubCatCode", SqlDbType.VarChar), _
                New SqlClient.SqlParameter("@parOutlayCode", SqlDbType.NVarChar)}
        ' Uses the same mapping as UpdateData: a version of 0 or less, and strings that are
        ' Nothing or empty, become database nulls.
        parameter(0).Value = IIf(parCodCodeVer > 0, parCodCodeVer, SqlTypes.SqlInt16.Null)
        parameter(1).Value = IIf(parSubCatCode <> Nothing, parSubCatCode, DBNull.Value)
        parameter(2).Value = IIf(parOutlayCode <> Nothing, parOutlayCode, DBNull.Value)

        Dim cnTmp As SqlClient.SqlConnection
        Dim cmTmp As SqlClient.SqlCommand
        Dim bolIsNewOpen As Boolean
        Dim tranTmp As SqlClient.SqlTransaction
        bolIsNewOpen = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, parameter, DALSubOul.GetInsertSql(), cmTmp, tranTmp, cnTmp)
        Try
            MsDbFun.GetDbVal(cmTmp)
            If bolIsNewOpen Then tranTmp.Commit()
            Return "Y"
        Catch ex As Exception
            If bolIsNewOpen Then
                tranTmp.Rollback()
                WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            Return "N"
        Finally
            If bolIsNewOpen Then
                cmTmp.Dispose()

                cnTmp.Close()
                cnTmp.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Unlike insert and update, a missing filter is left out of the parameter list instead of
    ''' being sent as a null, and parOutlayCode may be omitted. The commit, rollback and disposal
    ''' rules match UpdateData.
    ''' </summary>
    Public Function DeleteData(ByVal parCodCodeVer As Integer, ByVal parSubCatCode As String, Optional ByVal parOutlayCode As String = Nothing, _
                                 Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                 Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                 Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim parameters As New SqlDBTool.ParameterCollection
        Dim tParC As SqlClient.SqlParameter
        ' A version of 0 or less adds no @parCodCodeVer parameter at all.
        If parCodCodeVer > 0 Then
            tParC = New SqlClient.SqlParameter("@parCodCodeVer", SqlDbType.SmallInt)
            tParC.Value = parCodCodeVer
            parameters.Add(tParC)
        End If

        ' Nothing and "" both count as absent here, so neither adds a @parSubCatCode parameter.
        If parSubCatCode <> Nothing Then
            tParC = New SqlClient.SqlParameter("@parSubCatCode", SqlDbType.VarChar)
            tParC.Value = parSubCatCode
            parameters.Add(tParC)
        End If

        If parOutlayCode <> Nothing Then
            tParC = New SqlClient.SqlParameter("@parOutlayCode", SqlDbType.NVarChar)
            tParC.Value = parOutlayCode
            parameters.Add(tParC)
        End If

        Dim cnTmp As SqlClient.SqlConnection
        Dim cmTmp As SqlClient.SqlCommand
        Dim bolIsNewOpen As Boolean
        Dim tranTmp As SqlClient.SqlTransaction
        ' Depending on which filters passed the checks above, the parameter collection holds
        ' between zero and three entries.
        bolIsNewOpen = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, parameters, DALSubOul.GetDeleteSql(), cmTmp, tranTmp, cnTmp)
        Try
            MsDbFun.GetDbVal(cmTmp)
            If bolIsNewOpen Then tranTmp.Commit()
            Return "Y"
        Catch ex As Exception
            If bolIsNewOpen Then
                tranTmp.Rollback()
                WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            Return "N"
        Finally
            If bolIsNewOpen Then
                cmTmp.Dispose()

                cnTmp.Close()
                cnTmp.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns link rows filtered by whichever of version, sub-category and outlay are supplied.
    ''' The extra select, where and order text also goes into the SQL builder. The read runs on the
    ''' caller's command, connection and transaction when they are given.
    ''' </summary>
    Function GetSelectData(Optional ByVal parCodCodeVer As Integer = 0, Optional ByVal parSubCatCode As String = Nothing, _
                    Optional ByVal parOutlayCode As String = Nothing, _
                    Optional ByVal parSelectTxt As String = Nothing, _
                    Optional ByVal parWhereTxt As String = Nothing, _
                    Optional ByVal parOrderTxt As String = Nothing, _
                    Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                    Optional ByRef parCn As SqlClient.SqlConnection = Nothing, _
                    Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing) As DataTable

        Try
            ' Parameters are added only for supplied filters, by the same rules as DeleteData: a
            ' version above 0, and strings that are neither Nothing nor empty.
            Dim parameters As New SqlDBTool.ParameterCollection
            Dim tParC As SqlClient.SqlParameter

            If parCodCodeVer > 0 Then
                tParC = New SqlClient.SqlParameter("@parCodCodeVer", SqlDbType.SmallInt)
                tParC.Value = parCodCodeVer
                parameters.Add(tParC)
            End If

            If parSubCatCode <> Nothing Then
                tParC = New SqlClient.SqlParameter("@parSubCatCode", SqlDbType.VarChar)
                tParC.Value = parSubCatCode
                parameters.Add(tParC)
            End If

            If parOutlayCode <> Nothing Then
                tParC = New SqlClient.SqlParameter("@parOutlayCode", SqlDbType.NVarChar)
                tParC.Value = parOutlayCode
                parameters.Add(tParC)
            End If

            Dim cmTmp As SqlClient.SqlCommand
            ' The raw filter values and the extra select, where and order text all go to the SQL
            ' builder, and parSqlCm is passed on to CreateSqlCommand as well.
            cmTmp = SqlDBTool.CreateSqlCommand(DALSubOul.GetSelectSql(parCodCodeVer, parSubCatCode, parOutlayCode, parSelectTxt, parWhereTxt, parOrderTxt), parameters, , , parSqlCm)
            ' GetDbTable receives parCn and parTrans as given, which are Nothing when the caller
            ' supplied none.
            Return MsDbFun.GetDbTable(cmTmp, parCn, parTrans)
        Catch ex As Exception
            ' Read errors are never shown on the page here; they always reach the caller.
            Throw ex
        Finally
            ' Runs whether the read succeeded or failed, and closes the instance connection objCn
            ' rather than parCn.
            MsDbFun.CloseConn(objCn)
        End Try
    End Function


    ''' <summary>
    ''' Uses the same parameter rules and read path as GetSelectData, with the SQL text taken from
    ''' DALSubOul.LoadSelecteOutlaySql.
    ''' </summary>
    Function LoadSelecteOutlayData(Optional ByVal parCodCodeVer As Integer = 0, Optional ByVal parSubCatCode As String = Nothing, _
                    Optional ByVal parOutlayCode As String = Nothing, _
                    Optional ByVal parSelectTxt As String = Nothing, _
                    Optional ByVal parWhereTxt As String = Nothing, _
                    Optional ByVal parOrderTxt As String = Nothing, _
                    Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                    Optional ByRef parCn As SqlClient.SqlConnection = Nothing, _
                    Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing) As DataTable

        Try
            Dim parameters As New SqlDBTool.ParameterCollection
            Dim tParC As SqlClient.SqlParameter

            If parCodCodeVer > 0 Then
                tParC = New SqlClient.SqlParameter("@parCodCodeVer", SqlDbType.SmallInt)
                tParC.Value = parCodCodeVer
                parameters.Add(tParC)
            End If

            If parSubCatCode <> Nothing Then
                tParC = New SqlClient.SqlParameter("@parSubCatCode", SqlDbType.VarChar)
                tParC.Value = parSubCatCode
                parameters.Add(tParC)
            End If

            If parOutlayCode <> Nothing Then
                tParC = New SqlClient.SqlParameter("@parOutlayCode", SqlDbType.NVarChar)
                tParC.Value = parOutlayCode
                parameters.Add(tParC)
            End If

            Dim cmTmp As SqlClient.SqlCommand
            cmTmp = SqlDBTool.CreateSqlCommand(DALSubOul.LoadSelecteOutlaySql(parCodCodeVer, parSubCatCode, parOutlayCode, parSelectTxt, parWhereTxt, parOrderTxt), parameters, , , parSqlCm)
            Return MsDbFun.GetDbTable(cmTmp, parCn, parTrans)
        Catch ex As Exception
            Throw ex
        Finally
            MsDbFun.CloseConn(objCn)
        End Try
    End Function
    ''' <summary>
    ''' Uses the same parameter rules and read path as GetSelectData, with the SQL text taken from
    ''' DALSubOul.LoadUnSelectOutlaySql.
    ''' </summary>
    Function LoadUnSelectOutlayData(Optional ByVal parCodCodeVer As Integer = 0, Optional ByVal parSubCatCode As String = Nothing, _
                    Optional ByVal parOutlayCode As String = Nothing, _
                    Optional ByVal parSelectTxt As String = Nothing, _
                    Optional ByVal parWhereTxt As String = Nothing, _
                    Optional ByVal parOrderTxt As String = Nothing, _
                    Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                    Optional ByRef parCn As SqlClient.SqlConnection = Nothing, _
                    Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing) As DataTable

        Try
            Dim parameters As New SqlDBTool.ParameterCollection
            Dim tParC As SqlClient.SqlParameter

            If parCodCodeVer > 0 Then
                tParC = New SqlClient.SqlParameter("@parCodCodeVer", SqlDbType.SmallInt)
                tParC.Value = parCodCodeVer
                parameters.Add(tParC)
            End If

            If parSubCatCode <> Nothing Then
                tParC = New SqlClient.SqlParameter("@parSubCatCode", SqlDbType.VarChar)
                tParC.Value = parSubCatCode
                parameters.Add(tParC)
            End If

            If parOutlayCode <> Nothing Then
                tParC = New SqlClient.SqlParameter("@parOutlayCode", SqlDbType.NVarChar)
                tParC.Value = parOutlayCode
                parameters.Add(tParC)
            End If

            Dim cmTmp As SqlClient.SqlCommand
            cmTmp = SqlDBTool.CreateSqlCommand(DALSubOul.LoadUnSelectOutlaySql(parCodCodeVer, parSubCatCode, parOutlayCode, parSelectTxt, parWhereTxt, parOrderTxt), parameters, , , parSqlCm)
            Return MsDbFun.GetDbTable(cmTmp, parCn, parTrans)
        Catch ex As Exception
            Throw ex
        Finally
            ' As in the other reads, the instance connection goes to CloseConn after each call,
            ' success or failure.
            MsDbFun.CloseConn(objCn)
        End Try
    End Function
End Class
