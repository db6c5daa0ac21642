''' <summary>
''' Runs the commands of this library through ToolsFun.MsDbFun: a connection the caller passes is
''' left as it was found; without one, a new connection is used and closed again.
''' </summary>
Friend Module DbRun

    Friend Function RunTable(ByVal sql As String, ByVal params As List(Of SqlParameter), _
                             Optional ByVal cn As SqlConnection = Nothing, _
                             Optional ByVal trans As SqlTransaction = Nothing) As DataTable
        Return ToolsFun.MsDbFun.GetDbTable(sql, params, cn, trans)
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
