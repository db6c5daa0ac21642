' Stand-in for SQL Server, for this module's tests and dev runs only (not part of the product).
' One client session on PostgreSQL: runs translated T-SQL batches, client transactions and the
' reset of a pooled connection, and hands back the results (rows buffered) for the TDS side.
Imports System.Globalization
Imports System.Text.RegularExpressions

Friend Enum ColKind
    Int16
    Int32
    Int64
    Dec
    Real
    Float
    Str
    DateTm
    Bit
    Bin
End Enum

Friend Class ColInfo
    Public Name As String
    Public Kind As ColKind
    Public Scale As Integer         ' Dec: digits after the point
    Public IntDigits As Integer     ' Dec: most digits before the point
    Public MaxLen As Integer        ' Str: chars, Bin: bytes
End Class

Friend Class StmtResult
    Public Cols As List(Of ColInfo)  ' Nothing when the statement gives no result set
    Public Rows As New List(Of Object())
    Public Count As Long = -1        ' rows affected, -1 when none
    Public ErrNo As Integer
    Public ErrMsg As String          ' Nothing when the statement succeeded
    Public ErrContinues As Boolean   ' SQL Server goes on with the batch after this error
End Class

Friend Class PgSession
    Implements IDisposable

    Private Shared ReadOnly LogOn As Boolean = Environment.GetEnvironmentVariable("SQLSTANDIN_LOG") = "1"
    Private ReadOnly conn As NpgsqlConnection
    Private tx As NpgsqlTransaction
    Private ReadOnly globalTemps As New List(Of String)
    ' The session that made each ## table now there: a session ending drops only its own, not a
    ' table of the same name that another session made after dropping this one's.
    Private Shared ReadOnly globalOwners As New Dictionary(Of String, PgSession)

    Sub New()
        conn = New NpgsqlConnection(Program.SessionConnString)
        conn.Open()
    End Sub

    ReadOnly Property Broken As Boolean
        Get
            Return (conn.FullState And System.Data.ConnectionState.Broken) <> 0 OrElse conn.State = System.Data.ConnectionState.Closed
        End Get
    End Property

    ReadOnly Property InTransaction As Boolean
        Get
            Return tx IsNot Nothing
        End Get
    End Property

    ' Runs one T-SQL batch; pars (RPC only) maps lower-cased names without "@" to typed values.
    Function RunBatch(tsql As String, pars As Dictionary(Of String, NpgsqlParameter)) As List(Of StmtResult)
        Dim results As New List(Of StmtResult)
        Dim stmts As List(Of String)
        Try
            stmts = Translator.Translate(tsql)
        Catch ex As Exception
            Dim te = TryCast(ex, Translator.TSqlError) ' an error SQL Server itself gives for this text
            results.Add(New StmtResult With {.ErrNo = If(te Is Nothing, 50000, te.Number), .ErrMsg = ex.Message})
            Log(tsql, Nothing, results)
            Return results
        End Try
        Dim written = Translator.WrittenNames(tsql)
        For Each sql In stmts
            Dim r = RunOne(sql, pars)
            If r.Cols IsNot Nothing Then
                For Each c In r.Cols
                    If c.Name = c.Name.ToLowerInvariant() AndAlso written.ContainsKey(c.Name) Then c.Name = written(c.Name)
                Next
            End If
            results.Add(r)
            If r.ErrMsg IsNot Nothing AndAlso Not r.ErrContinues Then Exit For
        Next
        ' ## tables this session made (not those it failed to make because another session has them)
        If Not results.Any(Function(x) x.ErrNo = 2714) Then
            For Each g In Translator.CreatedGlobalTemps(tsql)
                If Not globalTemps.Contains(g) Then globalTemps.Add(g)
                SyncLock globalOwners
                    globalOwners(g) = Me
                End SyncLock
            Next
        End If
        Log(tsql, stmts, results)
        Return results
    End Function

    Private Function RunOne(sql As String, pars As Dictionary(Of String, NpgsqlParameter)) As StmtResult
        Dim r As StmtResult
        Dim names = If(pars Is Nothing, New List(Of String), ReferencedParams(sql))
        For Each name In names
            If Not pars.ContainsKey(name) Then Return New StmtResult With {.ErrNo = 137, .ErrMsg = $"Must declare the scalar variable ""@{name}""."}
        Next
        Dim asText As New HashSet(Of Integer) ' string parameters whose type PostgreSQL could not infer
        Do
            r = New StmtResult
            Using cmd As New NpgsqlCommand(sql, conn, tx)
                cmd.CommandTimeout = 0
                ' added in order of first use, so that Npgsql's $n is names(n - 1)
                For i = 0 To names.Count - 1
                    Dim p = pars(names(i)).Clone()
                    If asText.Contains(i) Then p.NpgsqlDbType = NpgsqlDbType.Text
                    cmd.Parameters.Add(p)
                Next
                If tx IsNot Nothing Then tx.Save("tds_stmt")
                Try
                    Using rd = cmd.ExecuteReader()
                        If rd.FieldCount > 0 Then ReadRows(rd, r)
                        r.Count = If(r.Cols IsNot Nothing, r.Rows.Count, rd.RecordsAffected)
                    End Using
                    If tx IsNot Nothing Then tx.Release("tds_stmt")
                    Return r
                Catch ex As Exception
                    If tx IsNot Nothing Then
                        Try
                            tx.Rollback("tds_stmt")
                        Catch
                        End Try
                    End If
                    r.ErrNo = 50000 : r.ErrMsg = ex.Message
                    Dim pe = TryCast(ex, PostgresException)
                    If pe IsNot Nothing Then
                        Dim m = Regex.Match(pe.MessageText, "\$(\d+)")
                        If (pe.SqlState = "42P18" OrElse pe.SqlState = "42P08") AndAlso m.Success AndAlso CInt(m.Groups(1).Value) <= names.Count AndAlso
                           asText.Add(CInt(m.Groups(1).Value) - 1) Then Continue Do ' e.g. "@p IS NULL": retry it as text
                        r.ErrMsg = pe.MessageText : r.ErrNo = ErrorNumber(pe.SqlState)
                        r.ErrContinues = pe.SqlState.StartsWith("23") ' constraint violations end the statement only
                        If pe.ConstraintName = "tsql_datetime_check" Then
                            r.ErrNo = 242 : r.ErrContinues = False
                            r.ErrMsg = "The conversion of a varchar data type to a datetime data type resulted in an out-of-range value."
                        End If
                    End If
                    Return r
                End Try
            End Using
        Loop
    End Function

    Private Shared Function ErrorNumber(state As String) As Integer
        Select Case state
            Case "42P01" : Return 208   ' Invalid object name
            Case "42703" : Return 207   ' Invalid column name
            Case "42601" : Return 102   ' Incorrect syntax
            Case "42883" : Return 195   ' not a recognized function
            Case "42P07" : Return 2714  ' There is already an object named
            Case "42702" : Return 209   ' Ambiguous column name
            Case "42803" : Return 8120  ' not in the GROUP BY
            Case "23505" : Return 2627  ' duplicate key
            Case "23503" : Return 547   ' foreign key conflict
            Case "23502" : Return 515   ' cannot insert NULL
            Case "22012" : Return 8134  ' divide by zero
            Case "22P02", "22007", "22008" : Return 245 ' conversion failed
            Case "22003" : Return 8115  ' arithmetic overflow
            Case "22001" : Return 8152  ' string would be truncated
        End Select
        Return 50000
    End Function

    Private Shared Sub ReadRows(rd As NpgsqlDataReader, r As StmtResult)
        r.Cols = New List(Of ColInfo)
        For i = 0 To rd.FieldCount - 1
            Dim c As New ColInfo With {.Name = rd.GetName(i)}
            If c.Name = "?column?" Then c.Name = ""
            Dim t = rd.GetFieldType(i)
            c.Kind = If(t Is GetType(Short), ColKind.Int16, If(t Is GetType(Integer), ColKind.Int32, If(t Is GetType(Long), ColKind.Int64,
                     If(t Is GetType(Decimal), ColKind.Dec, If(t Is GetType(Single), ColKind.Real, If(t Is GetType(Double), ColKind.Float,
                     If(t Is GetType(Boolean), ColKind.Bit, If(t Is GetType(DateTime) OrElse t Is GetType(DateOnly) OrElse t Is GetType(DateTimeOffset), ColKind.DateTm,
                     If(t Is GetType(Byte()), ColKind.Bin, ColKind.Str)))))))))
            r.Cols.Add(c)
        Next
        While rd.Read()
            Dim vals(rd.FieldCount - 1) As Object
            For i = 0 To vals.Length - 1
                If rd.IsDBNull(i) Then Continue For
                Dim c = r.Cols(i)
                Dim v = rd.GetValue(i)
                Select Case c.Kind
                    Case ColKind.Dec
                        Dim d = CDec(v)
                        c.Scale = Math.Max(c.Scale, (Decimal.GetBits(d)(3) >> 16) And &HFF)
                        c.IntDigits = Math.Max(c.IntDigits, Decimal.Truncate(Math.Abs(d)).ToString(CultureInfo.InvariantCulture).Length)
                    Case ColKind.DateTm
                        If TypeOf v Is DateOnly Then v = CType(v, DateOnly).ToDateTime(TimeOnly.MinValue)
                        If TypeOf v Is DateTimeOffset Then v = CType(v, DateTimeOffset).LocalDateTime
                        If CDate(v).Kind = DateTimeKind.Utc Then v = CDate(v).ToLocalTime()
                    Case ColKind.Str
                        v = If(TypeOf v Is String, v, Convert.ToString(v, CultureInfo.InvariantCulture))
                        c.MaxLen = Math.Max(c.MaxLen, CStr(v).Length)
                    Case ColKind.Bin
                        c.MaxLen = Math.Max(c.MaxLen, CType(v, Byte()).Length)
                End Select
                vals(i) = v
            Next
            r.Rows.Add(vals)
        End While
        ' SqlClient turns DECIMAL into System.Decimal, which holds 28 digits: keep the scale within that.
        For Each c In r.Cols
            If c.Kind = ColKind.Dec Then c.Scale = Math.Max(0, Math.Min(c.Scale, 28 - c.IntDigits))
        Next
    End Sub

    ' Lower-cased names (no "@") of the @parameters a translated statement refers to, outside quotes and comments.
    Private Shared Function ReferencedParams(sql As String) As List(Of String)
        Dim names As New List(Of String)
        Dim i = 0
        While i < sql.Length
            Dim ch = sql(i)
            If ch = "'"c OrElse ch = """"c Then
                Dim j = sql.IndexOf(ch, i + 1)
                While j >= 0 AndAlso j + 1 < sql.Length AndAlso sql(j + 1) = ch
                    j = sql.IndexOf(ch, j + 2)
                End While
                i = If(j < 0, sql.Length, j + 1)
            ElseIf ch = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                Dim j = sql.IndexOf(vbLf, i)
                i = If(j < 0, sql.Length, j + 1)
            ElseIf ch = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                Dim j = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(j < 0, sql.Length, j + 2)
            ElseIf ch = "@"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "@"c Then
                i += 2
            ElseIf ch = "@"c AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(sql(i - 1)) OrElse sql(i - 1) = "_"c)) Then
                Dim j = i + 1
                While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c)
                    j += 1
                End While
                Dim name = sql.Substring(i + 1, j - i - 1).ToLowerInvariant()
                If name <> "" AndAlso Not names.Contains(name) Then names.Add(name)
                i = j
            Else
                i += 1
            End If
        End While
        Return names
    End Function

    Sub BeginTran()
        If tx Is Nothing Then tx = conn.BeginTransaction()
    End Sub

    ' Returns an error message, or Nothing.
    Function EndTran(commit As Boolean) As String
        If tx Is Nothing Then Return Nothing
        Try
            If commit Then tx.Commit() Else tx.Rollback()
            Return Nothing
        Catch ex As Exception
            Return ex.Message
        Finally
            tx.Dispose() : tx = Nothing
        End Try
    End Function

    Sub SaveTran(name As String)
        If tx IsNot Nothing Then tx.Save(name)
    End Sub

    ' sp_reset_connection: drops local temp tables and this session's ## tables, ends an open transaction.
    Sub Reset(keepTran As Boolean)
        If Not keepTran Then EndTran(False)
        Using cmd As New NpgsqlCommand("DISCARD TEMP", conn, tx)
            cmd.ExecuteNonQuery()
        End Using
        DropGlobalTemps()
    End Sub

    Private Sub DropGlobalTemps()
        For Each g In globalTemps
            SyncLock globalOwners
                Dim owner As PgSession = Nothing
                If Not globalOwners.TryGetValue(g, owner) OrElse owner IsNot Me Then Continue For
                globalOwners.Remove(g)
            End SyncLock
            Try
                Using cmd As New NpgsqlCommand("DROP TABLE IF EXISTS " & g, conn, tx)
                    cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                If tx Is Nothing Then Log("drop " & g, Nothing, New List(Of StmtResult) From {New StmtResult With {.ErrMsg = ex.Message}})
            End Try
        Next
        globalTemps.Clear()
    End Sub

    Private Shared Sub Log(tsql As String, stmts As List(Of String), results As List(Of StmtResult))
        If Not LogOn Then Return
        Dim line As New StringBuilder(If(stmts Is Nothing, "T-SQL: " & tsql, "SQL: " & String.Join(" ;; ", stmts)))
        For Each r In results
            If r.ErrMsg IsNot Nothing Then line.Append($" || ERROR {r.ErrNo}: {r.ErrMsg}")
        Next
        Console.Error.WriteLine(line.ToString().Replace(vbCr, " ").Replace(vbLf, " "))
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        Try
            If conn.State = System.Data.ConnectionState.Open Then
                EndTran(False)
                DropGlobalTemps()
            End If
        Catch
        End Try
        conn.Dispose()
    End Sub
End Class
