Imports System.Configuration

''' <summary>
''' Database helpers of the pages and BLL classes. Ownership rule of every Get* function: a
''' connection (or transaction) the caller passes is used and left as it was found, open or
''' closed; a connection the function has to open itself is closed again before it returns, on
''' success and on error. Exceptions are not caught here: the callers catch them (some test
''' SqlException.ErrorCode), so they reach the caller unwrapped.
''' </summary>
Public NotInheritable Class MsDbFun

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A new, closed connection, independent of every other one (callers keep ## temp tables on
    ''' it). connStr, when given, is used as it is; otherwise the connection string named
    ''' connName in Web.config, "ConnectionString" when connName is not given.
    ''' </summary>
    Public Shared Function NewConn(Optional ByVal connName As String = Nothing, Optional ByVal connStr As String = Nothing) As SqlConnection
        If connStr = "" Then
            If connName = "" Then connName = "ConnectionString"
            Dim cs As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(connName)
            If cs Is Nothing Then Throw New ConfigurationErrorsException("Connection string '" & connName & "' is not in the configuration file.")
            connStr = cs.ConnectionString
        End If
        Return New SqlConnection(connStr)
    End Function

    ''' <summary>Closes cn; Nothing, never opened and already closed are all accepted.</summary>
    Public Shared Sub CloseConn(ByVal cn As SqlConnection)
        If cn IsNot Nothing AndAlso cn.State <> ConnectionState.Closed Then cn.Close()
    End Sub

    ''' <summary>
    ''' Runs cmd and returns the first column of the first row (Nothing for no row or NULL). Also
    ''' used for UPDATE/INSERT/DELETE, where the result is ignored. cn/trans, when given, are set
    ''' on the command; a command without a connection gets a new one for this call. timeout is the
    ''' command timeout in seconds, -1 keeps the default.
    ''' </summary>
    Public Shared Function GetDbVal(ByVal cmd As SqlCommand, Optional ByVal cn As SqlConnection = Nothing,
                                    Optional ByVal trans As SqlTransaction = Nothing, Optional ByVal timeout As Integer = -1) As Object
        Return Run(cmd, cn, trans, timeout, Function(c) NullToNothing(c.ExecuteScalar()))
    End Function

    ''' <summary>GetDbVal for SQL text; params, when given, is a list of SqlParameter.</summary>
    Public Shared Function GetDbVal(ByVal sql As String, Optional ByVal params As IEnumerable = Nothing, Optional ByVal cn As SqlConnection = Nothing,
                                    Optional ByVal trans As SqlTransaction = Nothing, Optional ByVal timeout As Integer = -1) As Object
        Return RunText(sql, params, Function(c) GetDbVal(c, cn, trans, timeout))
    End Function

    ''' <summary>Runs cmd and returns its rows; connection, transaction and timeout as in GetDbVal.</summary>
    Public Shared Function GetDbTable(ByVal cmd As SqlCommand, Optional ByVal cn As SqlConnection = Nothing,
                                      Optional ByVal trans As SqlTransaction = Nothing, Optional ByVal timeout As Integer = -1) As DataTable
        Return Run(cmd, cn, trans, timeout,
                   Function(c)
                       Dim dt As New DataTable
                       Using da As New SqlDataAdapter(c)
                           da.Fill(dt)
                       End Using
                       Return dt
                   End Function)
    End Function

    ''' <summary>GetDbTable for SQL text; params, when given, is a list of SqlParameter.</summary>
    Public Shared Function GetDbTable(ByVal sql As String, Optional ByVal params As IEnumerable = Nothing, Optional ByVal cn As SqlConnection = Nothing,
                                      Optional ByVal trans As SqlTransaction = Nothing, Optional ByVal timeout As Integer = -1) As DataTable
        Return RunText(sql, params, Function(c) GetDbTable(c, cn, trans, timeout))
    End Function

    ''' <summary>Runs SQL text that returns no rows and gives the number of rows it affected.</summary>
    Public Shared Function GetDbExec(ByVal sql As String, Optional ByVal params As IEnumerable = Nothing, Optional ByVal cn As SqlConnection = Nothing,
                                     Optional ByVal trans As SqlTransaction = Nothing, Optional ByVal timeout As Integer = -1) As Integer
        Return RunText(sql, params, Function(c) Run(c, cn, trans, timeout, Function(x) x.ExecuteNonQuery()))
    End Function

    ''' <summary>
    ''' Builds a text command from sql and params and runs work on it. The caller's parameters are
    ''' taken off the command again afterwards, so they can be added to another command.
    ''' </summary>
    Private Shared Function RunText(Of T)(ByVal sql As String, ByVal params As IEnumerable, ByVal work As Func(Of SqlCommand, T)) As T
        Using cmd As New SqlCommand(sql)
            cmd.CommandType = CommandType.Text
            Try
                If params IsNot Nothing Then
                    For Each p As SqlParameter In params
                        If p IsNot Nothing Then cmd.Parameters.Add(p)
                    Next
                End If
                Return work(cmd)
            Finally
                cmd.Parameters.Clear()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Applies cn/trans/timeout to cmd, opens the connection only when it is closed, runs work and
    ''' closes again only what it opened. A connection it had to create is also taken off the
    ''' command, so the command is left as it came.
    ''' </summary>
    Private Shared Function Run(Of T)(ByVal cmd As SqlCommand, ByVal cn As SqlConnection, ByVal trans As SqlTransaction,
                                      ByVal timeout As Integer, ByVal work As Func(Of SqlCommand, T)) As T
        If cmd Is Nothing Then Throw New ArgumentNullException("cmd")
        If cn Is Nothing AndAlso trans IsNot Nothing Then cn = trans.Connection
        If cn IsNot Nothing Then cmd.Connection = cn
        If trans IsNot Nothing Then cmd.Transaction = trans
        If timeout >= 0 Then cmd.CommandTimeout = timeout
        Dim created As Boolean = cmd.Connection Is Nothing
        If created Then cmd.Connection = NewConn()
        Dim opened As Boolean = cmd.Connection.State = ConnectionState.Closed
        Try
            If opened Then cmd.Connection.Open()
            Return work(cmd)
        Finally
            If opened Then cmd.Connection.Close()
            If created Then
                cmd.Connection.Dispose()
                cmd.Connection = Nothing
            End If
        End Try
    End Function

    Private Shared Function NullToNothing(ByVal value As Object) As Object
        If value Is DBNull.Value Then Return Nothing
        Return value
    End Function

End Class
