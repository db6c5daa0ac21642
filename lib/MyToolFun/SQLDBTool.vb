Imports System.Configuration

''' <summary>
''' Connection, transaction and command set-up for the BLL writes and reads. A write either joins
''' the caller's connection and transaction or opens and owns its own; CheckConnection says which.
''' </summary>
Public NotInheritable Class SQLDBTool

    Private Sub New()
    End Sub

    ''' <summary>A list of SqlParameter that grows as the optional filters are supplied.</summary>
    Public Class ParameterCollection
        Inherits CollectionBase

        Public Sub Add(ByVal parameter As SqlParameter)
            List.Add(parameter)
        End Sub
    End Class

    ''' <summary>
    ''' Page form: when cn is Nothing, opens a new connection (Web.config "ConnectionString"),
    ''' begins a transaction on it and creates a command bound to both, and returns them in cm,
    ''' trans and cn; the caller commits or rolls back and closes them. When cn is given, the
    ''' caller's objects are kept (trans taken from cm when not given; a missing command is created
    ''' on cn and trans). True means this call opened the connection and transaction.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef cm As SqlCommand, ByRef trans As SqlTransaction, ByRef cn As SqlConnection) As Boolean
        Return Prepare(cm, trans, cn, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' The page form with output arguments: as the three-argument form, and the command,
    ''' transaction and connection are also returned in outCm, outTrans and outCn.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef cm As SqlCommand, ByRef trans As SqlTransaction, ByRef cn As SqlConnection,
                                           ByRef outCm As SqlCommand, ByRef outTrans As SqlTransaction, ByRef outCn As SqlConnection) As Boolean
        Dim c As SqlCommand = cm, t As SqlTransaction = trans, n As SqlConnection = cn
        Dim owner As Boolean = Prepare(c, t, n, Nothing, Nothing)
        cm = c : trans = t : cn = n
        outCm = c : outTrans = t : outCn = n
        Return owner
    End Function

    ''' <summary>
    ''' BLL form. Caller's-transaction path - the caller passed a connection (cn, or the connection
    ''' of cm or trans): the command to run is the caller's cm (a new one on that connection when cm
    ''' is Nothing), with sql and params put on it and the caller's transaction; it is returned in
    ''' outCm with the connection and transaction in outCn and outTrans, and the result is False:
    ''' the caller commits and closes. Own-transaction path - nothing passed: a new connection is
    ''' opened, a transaction begun and a command with sql and params created on them; the result
    ''' is True and the calling method commits or rolls back and closes them. params is a
    ''' SqlParameter array or a ParameterCollection.
    ''' </summary>
    Public Shared Function CheckConnection(ByVal cm As SqlCommand, ByVal trans As SqlTransaction, ByVal cn As SqlConnection,
                                           ByVal params As IEnumerable, ByVal sql As String,
                                           ByRef outCm As SqlCommand, ByRef outTrans As SqlTransaction, ByRef outCn As SqlConnection) As Boolean
        Dim owner As Boolean = Prepare(cm, trans, cn, params, sql)
        outCm = cm : outTrans = trans : outCn = cn
        Return owner
    End Function

    ''' <summary>
    ''' A text command for sql with params. cn, trans and an existing command cm to reuse may be
    ''' given; without a connection, MsDbFun.GetDbTable/GetDbVal supply one when it runs.
    ''' </summary>
    Public Shared Function CreateSqlCommand(ByVal sql As String, ByVal params As IEnumerable, Optional ByVal cn As SqlConnection = Nothing,
                                            Optional ByVal trans As SqlTransaction = Nothing, Optional ByVal cm As SqlCommand = Nothing) As SqlCommand
        If cm Is Nothing Then cm = New SqlCommand()
        If cn IsNot Nothing Then cm.Connection = cn
        If trans IsNot Nothing Then cm.Transaction = trans
        SetText(cm, sql, params)
        Return cm
    End Function

    ''' <summary>The shared part of the CheckConnection forms; True when it opened cn and trans.</summary>
    Private Shared Function Prepare(ByRef cm As SqlCommand, ByRef trans As SqlTransaction, ByRef cn As SqlConnection,
                                    ByVal params As IEnumerable, ByVal sql As String) As Boolean
        If cn Is Nothing AndAlso cm IsNot Nothing Then cn = cm.Connection
        If cn Is Nothing AndAlso trans IsNot Nothing Then cn = trans.Connection
        Dim owner As Boolean = cn Is Nothing
        If owner Then
            Dim cs As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("ConnectionString")
            If cs Is Nothing Then Throw New ConfigurationErrorsException("Connection string 'ConnectionString' is not in the configuration file.")
            cn = New SqlConnection(cs.ConnectionString)
            cn.Open()
            Try
                trans = cn.BeginTransaction()
            Catch
                cn.Close()
                Throw
            End Try
            cm = Nothing
        Else
            If trans Is Nothing AndAlso cm IsNot Nothing Then trans = cm.Transaction
        End If
        If cm Is Nothing Then cm = New SqlCommand()
        cm.Connection = cn
        cm.Transaction = trans
        If sql IsNot Nothing Then SetText(cm, sql, params)
        Return owner
    End Function

    Private Shared Sub SetText(ByVal cm As SqlCommand, ByVal sql As String, ByVal params As IEnumerable)
        cm.CommandText = sql
        cm.CommandType = CommandType.Text
        cm.Parameters.Clear()
        If params IsNot Nothing Then
            For Each p As SqlParameter In params
                If p IsNot Nothing Then cm.Parameters.Add(p)
            Next
        End If
    End Sub

End Class
