''' <summary>
''' Runs the commands of this library. A connection the caller passes is used as it is and left
''' as it was found (SqlDataAdapter opens a closed one only for the fill); without one, a new
''' connection from ToolsFun.MsDbFun.NewConn is used and closed again.
''' </summary>
Friend Module DbRun

    Friend Function RunTable(ByVal sql As String, ByVal params As List(Of SqlParameter), _
                             Optional ByVal cn As SqlConnection = Nothing, _
                             Optional ByVal trans As SqlTransaction = Nothing) As DataTable
        Dim own As Boolean = cn Is Nothing
        If own Then cn = ToolsFun.MsDbFun.NewConn()
        Try
            Using cmd As New SqlCommand(sql, cn, trans)
                If params IsNot Nothing Then cmd.Parameters.AddRange(params.ToArray())
                Dim dt As New DataTable
                Using da As New SqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
                cmd.Parameters.Clear()
                Return dt
            End Using
        Finally
            If own Then cn.Dispose()
        End Try
    End Function

    ''' <summary>A parameter with its SQL type; Nothing or "" goes as NULL.</summary>
    Friend Function Par(ByVal name As String, ByVal type As SqlDbType, ByVal value As Object) As SqlParameter
        Dim p As New SqlParameter(name, type)
        p.Value = If(value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value) = ""), DBNull.Value, value)
        Return p
    End Function

    ''' <summary>The code part of a list value "version:code"; a value without ':' is the code itself.</summary>
    Friend Function CodeOf(ByVal value As String, Optional ByVal sep As String = ":") As String
        value = value & ""
        If sep <> "" AndAlso value.IndexOf(sep) > 0 Then Return value.Substring(value.IndexOf(sep) + sep.Length)
        Return value
    End Function

End Module
