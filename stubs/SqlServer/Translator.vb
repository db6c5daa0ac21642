' Part of the SQL Server stand-in (stubs/SqlServer): turns the T-SQL batches the site sends into
' PostgreSQL statements. It is a tokenizer plus targeted rewrites over the token list (aware of
' parenthesis depth), not a parser; it covers the constructs the site's SQL uses.
' functions.sql beside this file installs what the output relies on: citext (character columns,
' so = and LIKE ignore case), the gtmp schema for ## tables, the tsql_* functions with SQL
' Server's semantics, + on text (concatenation; numbers keep +), and the varchar/number/date
' comparisons and assignment casts SQL Server does implicitly.
' Where SQL Server itself rejects a text (ORDER BY in a subquery without TOP, ORDER BY before
' UNION) Translate throws TSqlError with SQL Server's number and message.
Imports System.Text.RegularExpressions

''' <summary>
''' Turns a T-SQL batch into a list of PostgreSQL statements. Tokenize splits the text into tokens,
''' ReadStmt cuts the token list into statements (an IF with its branches, a BEGIN ... END block),
''' and TranslateStmt either expands those or runs the statement through Rewrite, a fixed series of
''' in-place passes, before Emit joins the tokens back into text. Tokens of kind Raw carry text that
''' a pass has already produced, so later passes leave them alone.
''' </summary>
Public NotInheritable Class Translator

    ''' <summary>An error SQL Server itself raises for the text, with SQL Server's number and message.</summary>
    Public Class TSqlError
        Inherits Exception
        Public ReadOnly Number As Integer
        Public Sub New(number As Integer, message As String)
            MyBase.New(message)
            Me.Number = number
        End Sub
    End Class

    Private Enum TK
        Word    ' identifier or keyword, also #temp, @param
        Name    ' [bracketed] or "quoted" identifier; Text is the bare name
        Str     ' '...' literal with its quotes (N dropped)
        Num
        Op      ' operators and punctuation
        Raw     ' produced by a rewrite; emitted as is and not rewritten again
    End Enum

    Private Class Tok
        Public Kind As TK
        Public Text As String
        Public Sub New(kind As TK, text As String)
            Me.Kind = kind
            Me.Text = text
        End Sub
    End Class

    ' PostgreSQL reserved words that T-SQL code may use as plain names: quoted (lower case) on output.
    Private Shared ReadOnly PgOnlyReserved As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "analyse", "analyze", "array", "asymmetric", "both", "concurrently", "deferrable", "do", "freeze",
        "ilike", "initially", "lateral", "leading", "limit", "localtime", "localtimestamp", "notnull",
        "only", "overlaps", "placing", "returning", "similar", "symmetric", "tablesample", "trailing",
        "variadic", "verbose", "window", "collation", "current_catalog", "current_role"}
    ' Bracketed names that are keywords in PostgreSQL are quoted (lower case) on output.
    Private Shared ReadOnly PgKeywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "all", "and", "any", "as", "asc", "authorization", "binary", "case", "cast", "check", "collate",
        "column", "constraint", "create", "cross", "current_date", "current_time", "current_timestamp",
        "current_user", "default", "desc", "distinct", "else", "end", "except", "false", "fetch", "for",
        "foreign", "from", "full", "grant", "group", "having", "in", "inner", "intersect", "into", "is",
        "isnull", "join", "left", "like", "natural", "not", "null", "offset", "on", "or", "order", "outer",
        "primary", "references", "right", "select", "session_user", "some", "table", "then", "to", "true",
        "union", "unique", "user", "using", "when", "where", "with"}
    ' Words that cannot be a column alias written without AS, nor stand right before one.
    Private Shared ReadOnly NotAlias As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "null", "end", "else", "then", "when", "case", "and", "or", "not", "is", "in", "like", "between",
        "as", "distinct", "all", "select", "escape", "from", "exists", "some", "any"}

    Public Shared Function Translate(tsql As String) As List(Of String)
        Dim t = Tokenize(tsql)
        Dim r As New List(Of String)
        Dim i = 0
        While i < t.Count
            Dim s = ReadStmt(t, i)
            If s.Count > 0 Then r.AddRange(TranslateStmt(s))
        End While
        Return r
    End Function

    Public Shared Function CreatedGlobalTemps(tsql As String) As List(Of String)
        Dim t = Tokenize(tsql)
        Dim r As New List(Of String)
        For k = 1 To t.Count - 1
            Dim x = t(k)
            If Not (x.Kind = TK.Word OrElse x.Kind = TK.Name) OrElse Not x.Text.StartsWith("##") Then Continue For
            Dim p = t(k - 1)
            If (W(p, "TABLE") AndAlso k >= 2 AndAlso W(t(k - 2), "CREATE")) OrElse
               (W(p, "INTO") AndAlso Not (k >= 2 AndAlso W(t(k - 2), "INSERT"))) Then
                Dim n = TempName(x.Text)
                If Not r.Contains(n) Then r.Add(n)
            End If
        Next
        Return r
    End Function

    ' The names in a T-SQL text as written, by their lower-case form. PostgreSQL gives back in
    ' lower case the column names a query takes from a derived table or SELECT *, where SQL Server
    ' keeps the case the query wrote.
    Public Shared Function WrittenNames(tsql As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each x In Tokenize(tsql)
            If (x.Kind = TK.Word OrElse x.Kind = TK.Name) AndAlso Not d.ContainsKey(x.Text.ToLowerInvariant()) Then d(x.Text.ToLowerInvariant()) = x.Text
        Next
        Return d
    End Function

    ' ---------------------------------------------------------------- tokens

    Private Shared Function IsWordStart(c As Char) As Boolean
        Return Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "@"c OrElse (AscW(c) > 127 AndAlso Not Char.IsWhiteSpace(c))
    End Function

    Private Shared Function Tokenize(s As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0, n = s.Length
        While i < n
            Dim c = s(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso s(i + 1) = "-"c Then
                While i < n AndAlso s(i) <> ChrW(10) : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso s(i + 1) = "*"c Then
                Dim e = s.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, n, e + 2)
            ElseIf c = "'"c Then
                r.Add(New Tok(TK.Str, ReadQuoted(s, i, "'"c, True)))
            ElseIf c = "["c Then
                r.Add(New Tok(TK.Name, ReadQuoted(s, i, "]"c, False)))
            ElseIf c = """"c Then
                r.Add(New Tok(TK.Name, ReadQuoted(s, i, """"c, False)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(s(i + 1))) Then
                Dim b = i
                If c = "0"c AndAlso i + 1 < n AndAlso (s(i + 1) = "x"c OrElse s(i + 1) = "X"c) Then
                    i += 2
                    While i < n AndAlso Uri.IsHexDigit(s(i)) : i += 1 : End While
                Else
                    While i < n AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c) : i += 1 : End While
                    If i + 1 < n AndAlso (s(i) = "e"c OrElse s(i) = "E"c) AndAlso
                       (Char.IsDigit(s(i + 1)) OrElse ((s(i + 1) = "+"c OrElse s(i + 1) = "-"c) AndAlso i + 2 < n AndAlso Char.IsDigit(s(i + 2)))) Then
                        i += 2
                        While i < n AndAlso Char.IsDigit(s(i)) : i += 1 : End While
                    End If
                End If
                r.Add(New Tok(TK.Num, s.Substring(b, i - b)))
            ElseIf IsWordStart(c) Then
                Dim b = i
                While i < n AndAlso (IsWordStart(s(i)) OrElse Char.IsDigit(s(i)) OrElse s(i) = "$"c) : i += 1 : End While
                Dim w = s.Substring(b, i - b)
                If (w = "N" OrElse w = "n") AndAlso i < n AndAlso s(i) = "'"c Then
                    r.Add(New Tok(TK.Str, ReadQuoted(s, i, "'"c, True)))
                Else
                    r.Add(New Tok(TK.Word, w))
                End If
            Else
                Dim two = If(i + 1 < n, s.Substring(i, 2), "")
                If two = "<>" OrElse two = "!=" OrElse two = "<=" OrElse two = ">=" OrElse two = "!<" OrElse two = "!>" OrElse two = "||" OrElse two = "::" Then
                    r.Add(New Tok(TK.Op, two)) : i += 2
                Else
                    r.Add(New Tok(TK.Op, c.ToString())) : i += 1
                End If
            End If
        End While
        Return r
    End Function

    ' Reads a quoted token starting at s(i) (the opening quote); a doubled closing quote stands
    ' for itself. keep: return the literal with its quotes, else the bare name.
    Private Shared Function ReadQuoted(s As String, ByRef i As Integer, close As Char, keep As Boolean) As String
        Dim sb As New StringBuilder
        i += 1
        ' An unclosed quote makes the rest of the text one token, where SQL Server rejects the
        ' batch with an unclosed quotation mark error.
        While i < s.Length
            If s(i) = close Then
                If i + 1 < s.Length AndAlso s(i + 1) = close Then
                    sb.Append(close) : i += 2 : Continue While
                End If
                i += 1
                Exit While
            End If
            sb.Append(s(i)) : i += 1
        End While
        Return If(keep, "'" & sb.ToString().Replace("'", "''") & "'", sb.ToString())
    End Function

    Private Shared Function W(t As Tok, ParamArray words() As String) As Boolean
        If t Is Nothing OrElse t.Kind <> TK.Word Then Return False
        For Each x In words
            If String.Equals(t.Text, x, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Private Shared Function IsOp(t As Tok, op As String) As Boolean
        Return t IsNot Nothing AndAlso t.Kind = TK.Op AndAlso t.Text = op
    End Function

    Private Shared Function IsRaw(t As Tok, text As String) As Boolean
        Return t IsNot Nothing AndAlso t.Kind = TK.Raw AndAlso String.Equals(t.Text, text, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function At(s As List(Of Tok), i As Integer) As Tok
        Return If(i >= 0 AndAlso i < s.Count, s(i), Nothing)
    End Function

    Private Shared Function Raw(text As String) As Tok
        Return New Tok(TK.Raw, text)
    End Function

    ' Index of the ")" matching the "(" at i (s.Count when unbalanced).
    Private Shared Function Close(s As List(Of Tok), i As Integer) As Integer
        Dim d = 0
        For k = i To s.Count - 1
            If IsOp(s(k), "(") Then d += 1
            If IsOp(s(k), ")") Then
                d -= 1
                If d = 0 Then Return k
            End If
        Next
        Return s.Count
    End Function

    ' Ranges (start, end exclusive) of the comma-separated parts of s(a) .. s(b - 1) at their own depth.
    Private Shared Function Split(s As List(Of Tok), a As Integer, b As Integer) As List(Of Integer())
        Dim r As New List(Of Integer())
        Dim d = 0, st = a
        For k = a To b - 1
            If IsOp(s(k), "(") Then d += 1
            If IsOp(s(k), ")") Then d -= 1
            If d = 0 AndAlso IsOp(s(k), ",") Then r.Add({st, k}) : st = k + 1
        Next
        r.Add({st, b})
        Return r
    End Function

    ' ---------------------------------------------------------------- statements

    Private Shared Function StartsNew(s As List(Of Tok), t As List(Of Tok), i As Integer, ByRef insertBody As Boolean) As Boolean
        Dim x = t(i), nx = At(t, i + 1), prev = s(s.Count - 1), first = s(0)
        Select Case x.Text.ToUpperInvariant()
            Case "INSERT", "DELETE", "UPDATE"
                Return Not (W(prev, "ON") AndAlso W(first, "CREATE", "ALTER"))
            Case "CREATE", "TRUNCATE", "DECLARE", "EXEC", "EXECUTE", "PRINT", "USE", "WHILE", "RETURN", "GO", "MERGE"
                Return True
            Case "IF"
                Return Not W(prev, "TABLE", "VIEW", "INDEX", "PROC", "PROCEDURE", "FUNCTION", "SCHEMA", "TRIGGER")
            Case "ALTER"
                Return Not W(nx, "COLUMN")
            Case "DROP"
                Return W(nx, "TABLE", "VIEW", "INDEX", "PROC", "PROCEDURE", "FUNCTION", "SCHEMA", "TRIGGER")
            Case "SET"
                Return Not (W(first, "UPDATE") OrElse (W(first, "ALTER") AndAlso W(s(1), "DATABASE")) OrElse (W(prev, "DELETE", "UPDATE") AndAlso W(first, "CREATE", "ALTER")))
            Case "VALUES"
                insertBody = True
                Return False
            Case "SELECT"
                If W(prev, "UNION", "ALL", "EXCEPT", "INTERSECT") Then Return False
                If W(first, "INSERT") AndAlso Not insertBody Then insertBody = True : Return False
                Return Not W(first, "CREATE", "DECLARE", "WITH")
        End Select
        Return False
    End Function

    ' Reads one statement (an IF with its branches, a BEGIN ... END block) from t at i.
    Private Shared Function ReadStmt(t As List(Of Tok), ByRef i As Integer) As List(Of Tok)
        Dim s As New List(Of Tok)
        While i < t.Count AndAlso (IsOp(t(i), ";") OrElse W(t(i), "GO")) : i += 1 : End While
        If i >= t.Count Then Return s
        If W(t(i), "IF") Then
            s.Add(t(i)) : i += 1
            Dim d = 0, dummy = False
            While i < t.Count
                If IsOp(t(i), "(") Then d += 1
                If IsOp(t(i), ")") Then d -= 1
                If d = 0 AndAlso s.Count > 1 AndAlso t(i).Kind = TK.Word AndAlso
                   (W(t(i), "BEGIN", "SELECT") OrElse StartsNew(s, t, i, dummy)) Then Exit While
                s.Add(t(i)) : i += 1
            End While
            s.AddRange(ReadStmt(t, i))
            If i < t.Count AndAlso W(t(i), "ELSE") Then
                s.Add(t(i)) : i += 1
                s.AddRange(ReadStmt(t, i))
            End If
            Return s
        End If
        If W(t(i), "BEGIN") AndAlso Not W(At(t, i + 1), "TRAN", "TRANSACTION") Then
            s.Add(t(i)) : i += 1
            While i < t.Count AndAlso Not W(t(i), "END")
                s.AddRange(ReadStmt(t, i))
                s.Add(New Tok(TK.Op, ";"))
            End While
            If i < t.Count Then s.Add(t(i)) : i += 1
            Return s
        End If
        Dim depth = 0, cases = 0, body = False
        s.Add(t(i)) : i += 1
        If W(s(0), "CASE") Then cases = 1
        While i < t.Count
            Dim x = t(i)
            If IsOp(x, "(") Then depth += 1
            If IsOp(x, ")") Then depth -= 1
            If depth <= 0 Then
                If IsOp(x, ";") Then i += 1 : Exit While
                If W(x, "CASE") Then
                    cases += 1
                ElseIf W(x, "END") Then
                    If cases = 0 Then Exit While
                    cases -= 1
                ElseIf W(x, "ELSE") AndAlso cases = 0 Then
                    Exit While
                ElseIf x.Kind = TK.Word AndAlso StartsNew(s, t, i, body) Then
                    Exit While
                End If
            End If
            s.Add(x) : i += 1
        End While
        Return s
    End Function

    Private Shared Function TranslateStmt(s As List(Of Tok)) As List(Of String)
        Dim r As New List(Of String)
        If s.Count = 0 Then Return r
        If W(s(0), "IF") Then
            r.Add(TranslateIf(s))
        ElseIf W(s(0), "BEGIN") AndAlso Not W(At(s, 1), "TRAN", "TRANSACTION") Then
            Dim inner = s.GetRange(1, s.Count - If(W(s(s.Count - 1), "END"), 2, 1))
            Dim i = 0
            While i < inner.Count
                Dim x = ReadStmt(inner, i)
                If x.Count > 0 Then r.AddRange(TranslateStmt(x))
            End While
        ElseIf W(s(0), "SET", "USE", "PRINT", "GO") OrElse
               (W(s(0), "ALTER") AndAlso s.Exists(Function(x) W(x, "NOCHECK", "CHECK")) AndAlso Not s.Exists(Function(x) W(x, "ADD", "DROP", "COLUMN"))) Then
            ' session options, messages, enabling/disabling constraint checks: nothing to run
        Else
            Rewrite(s)
            r.Add(Emit(s))
        End If
        Return r
    End Function

    ' IF OBJECT_ID('x') IS [NOT] NULL CREATE/DROP TABLE becomes CREATE TABLE IF NOT EXISTS /
    ' DROP TABLE IF EXISTS; any other IF becomes a DO block.
    Private Shared Function TranslateIf(s As List(Of Tok)) As String
        Dim t = s.GetRange(1, s.Count - 1)
        Dim d = 0, b = 0, dummy = False
        Dim probe As New List(Of Tok) From {s(0)}
        While b < t.Count
            If IsOp(t(b), "(") Then d += 1
            If IsOp(t(b), ")") Then d -= 1
            If d = 0 AndAlso b > 0 AndAlso t(b).Kind = TK.Word AndAlso
               (W(t(b), "BEGIN", "SELECT") OrElse StartsNew(probe, t, b, dummy)) Then Exit While
            probe.Add(t(b)) : b += 1
        End While
        Dim cond = t.GetRange(0, b)
        Dim i = b
        Dim body1 = ReadStmt(t, i)
        Dim body2 As List(Of Tok) = Nothing
        If i < t.Count AndAlso W(t(i), "ELSE") Then i += 1 : body2 = ReadStmt(t, i)
        If body2 Is Nothing AndAlso cond.Count >= 6 AndAlso W(cond(0), "OBJECT_ID") AndAlso W(cond(cond.Count - 1), "NULL") AndAlso
           W(At(body1, 0), "CREATE", "DROP") AndAlso W(At(body1, 1), "TABLE") Then
            Dim neg = W(cond(cond.Count - 2), "NOT")
            If neg = W(body1(0), "DROP") Then
                body1.Insert(2, Raw(If(neg, "IF EXISTS", "IF NOT EXISTS")))
                Return String.Join("; ", TranslateStmt(body1))
            End If
        End If
        cond.Insert(0, Raw("SELECT"))
        Rewrite(cond)
        cond.RemoveAt(0)
        Dim sb As New StringBuilder("DO $tsql$ BEGIN IF ")
        sb.Append(Emit(cond)).Append(" THEN ").Append(Block(body1))
        If body2 IsNot Nothing Then sb.Append(" ELSE ").Append(Block(body2))
        sb.Append(" END IF; END $tsql$")
        Return sb.ToString()
    End Function

    Private Shared Function Block(s As List(Of Tok)) As String
        Dim sb As New StringBuilder
        For Each x In TranslateStmt(s)
            ' PERFORM runs the query and discards its rows, whereas a SELECT inside an IF in SQL
            ' Server returns its rows to the client.
            If x.StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) Then x = "PERFORM " & x.Substring(7)
            sb.Append(x).Append("; ")
        Next
        Return If(sb.Length = 0, "NULL; ", sb.ToString())
    End Function

    Private Shared Sub Rewrite(s As List(Of Tok))
        Prepare(s)
        CheckOrderBy(s)
        If W(s(0), "INSERT") AndAlso Not W(At(s, 1), "INTO") Then s.Insert(1, Raw("INTO"))
        If W(s(0), "DELETE") AndAlso Not W(At(s, 1), "FROM") AndAlso W(At(s, 2), "WHERE") Then s.Insert(1, Raw("FROM"))
        If W(s(0), "CREATE") AndAlso W(At(s, 1), "TABLE") Then CreateTable(s)
        If W(s(0), "ALTER") AndAlso W(At(s, 1), "TABLE") Then AlterTable(s)
        If W(s(0), "CREATE") AndAlso W(At(s, 1), "INDEX", "UNIQUE", "CLUSTERED", "NONCLUSTERED") Then CleanDdl(s, 1, s.Count, False)
        If W(s(0), "SELECT") Then SelectInto(s)
        Functions(s)
        Hints(s)
        Tops(s)
        If W(s(0), "SELECT") Then
            NullColumns(s, 0, s.Count)
        ElseIf IsRaw(s(0), "CREATE") AndAlso s.Count > 5 Then
            Dim q = If(IsRaw(s(1), "TEMP"), 5, 4)
            If IsRaw(s(q - 1), "AS") AndAlso W(s(q), "SELECT") Then NullColumns(s, q, s.Count)
        End If
        Rollups(s)
        Likes(s)
        If W(s(0), "SELECT") Then OutputNames(s)
        OrderBys(s)
    End Sub

    ' dbo. prefixes, db..name, temp table names.
    Private Shared Sub Prepare(s As List(Of Tok))
        Dim k = 0
        While k < s.Count
            Dim x = s(k)
            If (x.Kind = TK.Word OrElse x.Kind = TK.Name) AndAlso IsOp(At(s, k + 1), ".") Then
                If String.Equals(x.Text, "dbo", StringComparison.OrdinalIgnoreCase) Then
                    Dim st = k
                    If IsOp(At(s, k - 1), ".") AndAlso k >= 2 AndAlso (s(k - 2).Kind = TK.Word OrElse s(k - 2).Kind = TK.Name) Then st = k - 2
                    s.RemoveRange(st, k + 2 - st) : k = st : Continue While
                End If
                If IsOp(At(s, k + 2), ".") Then s.RemoveRange(k, 3) : Continue While
            End If
            If (x.Kind = TK.Word OrElse x.Kind = TK.Name) AndAlso x.Text.StartsWith("#") Then s(k) = Raw(TempName(x.Text))
            k += 1
        End While
    End Sub

    ' ##x -> gtmp."##x" (a table every session sees), #x -> "#x" (a session TEMP table).
    Private Shared Function TempName(n As String) As String
        Dim q = """" & n.ToLowerInvariant().Replace("""", """""") & """"
        ' A ## name becomes an ordinary table in gtmp, which lasts until it is dropped. SQL Server
        ' drops a global temporary table once its creating session ends and no other session uses
        ' it.
        Return If(n.StartsWith("##"), "gtmp." & q, q)
    End Function

    ' ORDER BY in a subquery needs TOP (error 1033); ORDER BY before UNION is a syntax error.
    Private Shared Sub CheckOrderBy(s As List(Of Tok))
        For k = 0 To s.Count - 2
            If Not (W(s(k), "ORDER") AndAlso W(s(k + 1), "BY")) Then Continue For
            Dim d = 0
            For j = k + 2 To s.Count - 1
                If IsOp(s(j), "(") Then d += 1
                If IsOp(s(j), ")") Then d -= 1
                If d < 0 Then Exit For
                If d = 0 AndAlso W(s(j), "UNION", "EXCEPT", "INTERSECT") Then
                    Throw New TSqlError(156, "Incorrect syntax near the keyword '" & s(j).Text & "'.")
                End If
            Next
            d = 0
            Dim o = -1
            For j = k - 1 To 0 Step -1
                If IsOp(s(j), ")") Then d += 1
                If IsOp(s(j), "(") Then
                    If d = 0 Then o = j : Exit For
                    d -= 1
                End If
            Next
            If o < 0 OrElse Not W(At(s, o + 1), "SELECT") Then Continue For
            Dim hasTop = False
            d = 0
            For j = o + 1 To k - 1
                If IsOp(s(j), "(") Then d += 1
                If IsOp(s(j), ")") Then d -= 1
                If d = 0 AndAlso W(s(j), "TOP") Then hasTop = True
            Next
            If Not hasTop Then Throw New TSqlError(1033, "The ORDER BY clause is invalid in views, inline functions, derived tables, subqueries, and common table expressions, unless TOP, OFFSET or FOR XML is also specified.")
        Next
    End Sub

    ' ---------------------------------------------------------------- DDL

    ' T-SQL type (name and the text inside its parentheses) -> PostgreSQL type.
    Private Shared Function MapType(name As String, args As String) As String
        Select Case name.ToLowerInvariant()
            Case "varchar", "nvarchar", "char", "nchar", "text", "ntext", "sysname", "character", "nvarchar2"
                ' char and nchar map to citext without blank padding, whereas SQL Server pads a
                ' char(n) value with spaces to n characters.
                Return "citext"
            Case "int", "integer" : Return "integer"
            ' tinyint becomes smallint, so negative values and values above 255 are accepted,
            ' where SQL Server allows only 0 to 255.
            Case "smallint", "tinyint" : Return "smallint"
            Case "bigint" : Return "bigint"
            Case "money", "smallmoney" : Return "numeric(19,4)"
            Case "decimal", "numeric", "dec" : Return If(args = "", "numeric(18,0)", "numeric(" & args & ")")
            Case "float" : Return If(args <> "" AndAlso Val(args) <= 24, "real", "double precision")
            Case "real" : Return "real"
            Case "datetime" : Return "tsql_datetime"
            ' PostgreSQL timestamp keeps microseconds. SQL Server rounds smalldatetime to the
            ' minute and gives datetime2 a precision of 100 nanoseconds by default.
            Case "smalldatetime", "datetime2" : Return "timestamp"
            Case "date" : Return "date"
            Case "time" : Return "time"
            Case "bit" : Return "boolean"
            Case "uniqueidentifier" : Return "uuid"
            ' timestamp and rowversion become plain bytea. SQL Server fills such a column
            ' automatically on every insert and update; here it gets no value by itself.
            Case "binary", "varbinary", "image", "timestamp", "rowversion" : Return "bytea"
            Case "xml" : Return "xml"
            Case "sql_variant" : Return "text"
        End Select
        Return name & If(args = "", "", "(" & args & ")")
    End Function

    Private Shared Function IsStringType(name As String) As Boolean
        Return MapType(name, "") = "citext"
    End Function

    ' Reads a type at s(k) (name plus optional "(...)"); returns the index after it.
    Private Shared Function ReadType(s As List(Of Tok), k As Integer, ByRef name As String, ByRef args As String) As Integer
        name = s(k).Text : args = ""
        If IsOp(At(s, k + 1), "(") Then
            Dim c = Close(s, k + 1)
            Dim sb As New StringBuilder
            For j = k + 2 To c - 1 : sb.Append(s(j).Text) : Next
            args = sb.ToString()
            Return c + 1
        End If
        Return k + 1
    End Function

    Private Shared Sub CreateTable(s As List(Of Tok))
        Dim nm = If(IsRaw(At(s, 2), "IF NOT EXISTS"), 3, 2)
        If At(s, nm)?.Kind = TK.Raw AndAlso Not s(nm).Text.StartsWith("gtmp.") Then s.Insert(1, Raw("TEMP"))
        Dim o = -1
        For k = nm To s.Count - 1
            If IsOp(s(k), "(") Then o = k : Exit For
            If W(s(k), "AS") Then Exit For
        Next
        If o < 0 Then Return
        Dim c = Close(s, o)
        Dim parts = Split(s, o + 1, c)
        For p = parts.Count - 1 To 0 Step -1
            Dim a = parts(p)(0), b = parts(p)(1)
            If a >= b Then Continue For
            If W(s(a), "INDEX") Then
                s.RemoveRange(If(p > 0, a - 1, a), b - a + If(p > 0, 1, 0))
            ElseIf W(s(a), "CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK") Then
                CleanDdl(s, a, b, True)
            Else
                ColumnDef(s, a, b)
            End If
        Next
        CleanDdl(s, Close(s, o), s.Count, False)
    End Sub

    ' name type [IDENTITY(a,b)] [COLLATE x] [NULL | NOT NULL] [DEFAULT ...] [constraints] in s(a) .. s(b - 1)
    Private Shared Sub ColumnDef(s As List(Of Tok), a As Integer, b As Integer)
        If a + 1 >= b Then Return
        Dim tn As String = Nothing, ta As String = Nothing
        Dim e = ReadType(s, a + 1, tn, ta)
        Dim extra As New List(Of Tok)
        ' A character column declared without a length gets no CHECK here and so has no limit,
        ' whereas SQL Server gives it a length of 1.
        If IsStringType(tn) AndAlso ta <> "" AndAlso Not ta.Equals("max", StringComparison.OrdinalIgnoreCase) Then
            ' SQL Server refuses a longer value ("String or binary data would be truncated").
            extra.AddRange({Raw("CHECK"), New Tok(TK.Op, "("), Raw("char_length("), s(a), Raw(")"), Raw("<="), Raw(ta), New Tok(TK.Op, ")")})
        End If
        Dim mapped = MapType(tn, ta)
        s.InsertRange(b, extra)
        Dim k = e
        While k < b
            ' The seed and increment of IDENTITY(a,b) are dropped, so numbering starts at 1 and
            ' steps by 1. Because the column is BY DEFAULT, it also accepts explicit values, which
            ' SQL Server refuses unless IDENTITY_INSERT is on.
            If W(s(k), "IDENTITY") Then
                Dim n = If(IsOp(At(s, k + 1), "("), Close(s, k + 1) + 1, k + 1)
                s.RemoveRange(k, n - k) : b -= n - k
                s.Insert(k, Raw("GENERATED BY DEFAULT AS IDENTITY")) : b += 1
            End If
            k += 1
        End While
        s.RemoveRange(a + 1, e - a - 1)
        s.Insert(a + 1, Raw(mapped))
        CleanDdl(s, a + 2, a + 2 + (b - e), True)
    End Sub

    ' Drops SQL Server storage options: CLUSTERED, ON [PRIMARY], WITH NOCHECK, WITH (index options),
    ' COLLATE, ASC/DESC in key lists (keys: inside a constraint).
    Private Shared Sub CleanDdl(s As List(Of Tok), a As Integer, b As Integer, keys As Boolean)
        Dim k = a
        Dim inKey = False
        While k < Math.Min(b, s.Count)
            Dim x = s(k)
            Dim n = 0
            If W(x, "CLUSTERED", "NONCLUSTERED", "ROWGUIDCOL") Then
                n = 1
            ElseIf W(x, "ON") AndAlso String.Equals(At(s, k + 1)?.Text, "PRIMARY", StringComparison.OrdinalIgnoreCase) Then
                n = 2
            ElseIf W(x, "TEXTIMAGE_ON") Then
                n = 2
            ElseIf W(x, "COLLATE") Then
                n = 2
            ElseIf W(x, "WITH") AndAlso W(At(s, k + 1), "NOCHECK", "CHECK") Then
                n = 2
            ElseIf W(x, "WITH") AndAlso W(At(s, k + 1), "FILLFACTOR") Then
                n = 4
            ElseIf W(x, "WITH") AndAlso IsOp(At(s, k + 1), "(") Then
                n = Close(s, k + 1) + 1 - k
            ElseIf W(x, "NOT") AndAlso W(At(s, k + 1), "FOR") AndAlso W(At(s, k + 2), "REPLICATION") Then
                n = 3
            ElseIf (keys OrElse inKey) AndAlso W(x, "ASC", "DESC") Then
                n = 1
            End If
            If W(x, "KEY", "UNIQUE") Then inKey = True
            If IsOp(x, ")") Then inKey = False
            If n > 0 Then
                n = Math.Min(n, s.Count - k)
                s.RemoveRange(k, n) : b -= n
            Else
                k += 1
            End If
        End While
    End Sub

    Private Shared Sub AlterTable(s As List(Of Tok))
        CleanDdl(s, 2, s.Count, False)
        For k = 3 To s.Count - 2
            ' ADD CONSTRAINT n DEFAULT (x) FOR col -> ALTER COLUMN col SET DEFAULT (x)
            If W(s(k), "ADD") AndAlso W(s(k + 1), "CONSTRAINT") AndAlso W(At(s, k + 3), "DEFAULT") AndAlso W(At(s, s.Count - 2), "FOR") Then
                Dim col = s(s.Count - 1)
                s.RemoveRange(s.Count - 2, 2)
                s.RemoveRange(k, 3)
                s.InsertRange(k, {Raw("ALTER COLUMN"), col, Raw("SET")})
                Exit For
            End If
            If W(s(k), "ADD") AndAlso Not W(s(k + 1), "CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK") Then
                Dim parts = Split(s, k + 1, s.Count)
                For p = parts.Count - 1 To 0 Step -1
                    ColumnDef(s, parts(p)(0), parts(p)(1))
                Next
                Exit For
            End If
            If W(s(k), "ALTER") AndAlso W(s(k + 1), "COLUMN") AndAlso k + 3 < s.Count Then
                Dim tn As String = Nothing, ta As String = Nothing
                Dim e = ReadType(s, k + 3, tn, ta)
                s.RemoveRange(k + 3, e - k - 3)
                s.Insert(k + 3, Raw("TYPE " & MapType(tn, ta)))
                Exit For
            End If
        Next
    End Sub

    ' SELECT list INTO name FROM ... -> CREATE [TEMP] TABLE name AS SELECT list FROM ...
    Private Shared Sub SelectInto(s As List(Of Tok))
        Dim d = 0
        For k = 1 To s.Count - 2
            If IsOp(s(k), "(") Then d += 1
            If IsOp(s(k), ")") Then d -= 1
            If d <> 0 Then Continue For
            If W(s(k), "FROM", "UNION", "WHERE") Then Return
            If W(s(k), "INTO") Then
                Dim nm = s(k + 1)
                s.RemoveRange(k, 2)
                Dim head As New List(Of Tok) From {Raw("CREATE")}
                If nm.Kind = TK.Raw AndAlso Not nm.Text.StartsWith("gtmp.") Then head.Add(Raw("TEMP"))
                head.AddRange({Raw("TABLE"), nm, Raw("AS")})
                s.InsertRange(0, head)
                Return
            End If
        Next
    End Sub

    ' ---------------------------------------------------------------- expressions

    Private Shared Sub Functions(s As List(Of Tok))
        Dim k = 0
        While k < s.Count - 1
            Dim x = s(k)
            If x.Kind <> TK.Word OrElse Not IsOp(s(k + 1), "(") OrElse IsOp(At(s, k - 1), ".") Then k += 1 : Continue While
            Dim c = Close(s, k + 1)
            Dim args = Split(s, k + 2, c)
            Select Case x.Text.ToUpperInvariant()
                Case "ISNULL"
                    If args.Count = 2 AndAlso args(1)(1) - args(1)(0) = 1 AndAlso s(args(1)(0)).Text = "''" Then
                        s(k) = Raw("tsql_isnullblank")
                        s.RemoveRange(args(1)(0) - 1, 2)
                    Else
                        ' ISNULL keeps the type of its first argument: a number default given as
                        ' text fits a number (0) and a string ('0') alike.
                        s(k) = Raw("COALESCE")
                        Dim a = args(args.Count - 1)
                        If args.Count = 2 AndAlso a(1) - a(0) = 1 AndAlso s(a(0)).Kind = TK.Num AndAlso Not s(a(0)).Text.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then
                            s(a(0)) = Raw("'" & s(a(0)).Text & "'")
                        End If
                    End If
                Case "LTRIM", "RTRIM", "LEN", "LEFT", "RIGHT", "STR", "REPLICATE", "CHARINDEX"
                    s(k) = Raw("tsql_" & x.Text.ToLowerInvariant())
                Case "SPACE"
                    s(k) = Raw("tsql_replicate")
                    s.InsertRange(k + 2, {Raw("' '"), New Tok(TK.Op, ",")})
                Case "GETDATE", "SYSDATETIME", "CURRENT_TIMESTAMP"
                    ' LOCALTIMESTAMP stays fixed at the start of the current transaction, whereas
                    ' GETDATE and SYSDATETIME read the clock each time a statement runs.
                    If c = k + 2 Then s.RemoveRange(k, 3) : s.Insert(k, Raw("LOCALTIMESTAMP"))
                Case "YEAR", "MONTH", "DAY"
                    s.InsertRange(k + 2, {Raw("'" & x.Text.ToLowerInvariant() & "'"), New Tok(TK.Op, ",")})
                    s(k) = Raw("tsql_datepart")
                Case "DATEPART", "DATEADD", "DATEDIFF"
                    s(k) = Raw("tsql_" & x.Text.ToLowerInvariant())
                    If s(k + 2).Kind = TK.Word Then s(k + 2) = Raw("'" & s(k + 2).Text.ToLowerInvariant() & "'")
                Case "CHAR", "NCHAR"
                    ' chr takes any code point and fails on 0. SQL Server's CHAR returns NULL for
                    ' a value outside 0 to 255.
                    s(k) = Raw("chr")
                Case "DATALENGTH"
                    ' octet_length counts the bytes of the PostgreSQL encoding. SQL Server's
                    ' DATALENGTH counts two bytes per character for nvarchar values.
                    s(k) = Raw("octet_length")
                Case "NEWID"
                    s(k) = Raw("gen_random_uuid")
                Case "OBJECT_ID"
                    If args(0)(1) - args(0)(0) = 1 AndAlso s(args(0)(0)).Kind = TK.Str Then
                        Dim nm = s(args(0)(0)).Text.Trim("'"c)
                        If nm.StartsWith("tempdb..", StringComparison.OrdinalIgnoreCase) Then nm = nm.Substring(8)
                        If nm.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) Then nm = nm.Substring(4)
                        nm = If(nm.StartsWith("#"), TempName(nm), nm.Trim("["c, "]"c))
                        s.RemoveRange(k, c + 1 - k)
                        ' to_regclass finds only relations such as tables, views, indexes and
                        ' sequences, and returns a regclass rather than an int. OBJECT_ID also
                        ' finds procedures and functions.
                        s.Insert(k, Raw("to_regclass('" & nm.Replace("'", "''") & "')"))
                    End If
                Case "CONVERT"
                    If args.Count >= 2 AndAlso (s(k + 2).Kind = TK.Word OrElse s(k + 2).Kind = TK.Name) Then
                        Dim tn As String = Nothing, ta As String = Nothing
                        ReadType(s, k + 2, tn, ta)
                        Dim expr = s.GetRange(args(1)(0), args(1)(1) - args(1)(0))
                        Dim style = If(args.Count > 2, s.GetRange(args(2)(0), args(2)(1) - args(2)(0)), Nothing)
                        s.RemoveRange(k, c + 1 - k)
                        s.InsertRange(k, CastTo(expr, tn, ta, style))
                        Continue While
                    End If
                Case "CAST"
                    Dim a = -1, d = 0
                    For j = k + 2 To c - 1
                        If IsOp(s(j), "(") Then d += 1
                        If IsOp(s(j), ")") Then d -= 1
                        If d = 0 AndAlso W(s(j), "AS") Then a = j
                    Next
                    If a > 0 AndAlso a + 1 < c Then
                        Dim tn As String = Nothing, ta As String = Nothing
                        ReadType(s, a + 1, tn, ta)
                        Dim expr = s.GetRange(k + 2, a - k - 2)
                        s.RemoveRange(k, c + 1 - k)
                        s.InsertRange(k, CastTo(expr, tn, ta, Nothing))
                        Continue While
                    End If
            End Select
            k += 1
        End While
    End Sub

    ' CONVERT/CAST: to a string type through tsql_text (SQL Server's formatting, varchar without a
    ' length is varchar(30)); to any other type through CAST with the mapped type.
    Private Shared Function CastTo(expr As List(Of Tok), tn As String, ta As String, style As List(Of Tok)) As List(Of Tok)
        Dim r As New List(Of Tok)
        If IsStringType(tn) Then
            Dim len = If(ta = "", "30", ta)
            Dim cut = Not len.Equals("max", StringComparison.OrdinalIgnoreCase) AndAlso Not tn.EndsWith("text", StringComparison.OrdinalIgnoreCase)
            If cut Then r.AddRange({Raw("left"), New Tok(TK.Op, "(")})
            r.AddRange({Raw("tsql_text"), New Tok(TK.Op, "(")})
            r.AddRange(expr)
            If style IsNot Nothing Then r.Add(New Tok(TK.Op, ",")) : r.AddRange(style)
            r.Add(New Tok(TK.Op, ")"))
            If cut Then r.AddRange({New Tok(TK.Op, ","), Raw(len), New Tok(TK.Op, ")")})
        Else
            ' The style argument is used only for string targets. A CONVERT to a date or number
            ' with a style therefore reads the value without that style, unlike SQL Server.
            r.AddRange({Raw("CAST"), New Tok(TK.Op, "(")})
            r.AddRange(expr)
            r.AddRange({Raw("AS"), Raw(MapType(tn, ta)), New Tok(TK.Op, ")")})
        End If
        Return r
    End Function

    ' Table hints WITH (NOLOCK) / (NOLOCK) and COLLATE clauses have no counterpart.
    Private Shared Sub Hints(s As List(Of Tok))
        Dim k = 0
        While k < s.Count
            ' Dropping NOLOCK and READUNCOMMITTED leaves PostgreSQL's snapshot reads, which never
            ' see uncommitted rows as those hints allow in SQL Server. Lock hints such as UPDLOCK
            ' and HOLDLOCK take no locks here.
            If IsOp(s(k), "(") AndAlso W(At(s, k + 1), "NOLOCK", "READUNCOMMITTED", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "TABLOCK", "TABLOCKX", "PAGLOCK", "READPAST", "XLOCK", "NOWAIT") Then
                Dim c = Close(s, k)
                Dim st = If(W(At(s, k - 1), "WITH"), k - 1, k)
                s.RemoveRange(st, Math.Min(c + 1, s.Count) - st)
                k = st
            ElseIf W(s(k), "COLLATE") AndAlso k + 1 < s.Count Then
                ' Dropping COLLATE keeps the citext comparison, so a case-sensitive collation
                ' named in the query has no effect, unlike in SQL Server.
                s.RemoveRange(k, 2)
            Else
                k += 1
            End If
        End While
    End Sub

    ' TOP n -> LIMIT n at the end of that SELECT; TOP 100 PERCENT -> nothing.
    Private Shared Sub Tops(s As List(Of Tok))
        Dim k = 0
        While k < s.Count - 2
            k += 1
            If Not (W(s(k), "TOP") AndAlso W(s(k - 1), "SELECT", "DISTINCT", "ALL")) Then Continue While
            Dim j = k + 1
            Dim lim As List(Of Tok)
            If IsOp(s(j), "(") Then
                Dim c = Close(s, j)
                lim = s.GetRange(j, Math.Min(c + 1, s.Count) - j)
                j = c + 1
            Else
                lim = New List(Of Tok) From {s(j)}
                j += 1
            End If
            ' TOP n PERCENT is removed entirely, so the query returns all its rows rather than n
            ' percent of them.
            Dim pct = W(At(s, j), "PERCENT")
            If pct Then j += 1
            ' WITH TIES is dropped, so LIMIT returns exactly n rows, whereas SQL Server also
            ' returns rows that tie with the last one in the ORDER BY.
            If W(At(s, j), "WITH") AndAlso W(At(s, j + 1), "TIES") Then j += 2
            s.RemoveRange(k, j - k)
            If pct Then Continue While
            Dim e = k, d = 0
            While e < s.Count
                If IsOp(s(e), "(") Then d += 1
                If IsOp(s(e), ")") Then
                    If d = 0 Then Exit While
                    d -= 1
                End If
                If d = 0 AndAlso W(s(e), "UNION", "EXCEPT", "INTERSECT") Then Exit While
                e += 1
            End While
            lim.Insert(0, Raw("LIMIT"))
            s.InsertRange(e, lim)
        End While
    End Sub

    ' Ranges (start, end exclusive) of the select-list items of the SELECT at s(a).
    Private Shared Function SelectItems(s As List(Of Tok), a As Integer, b As Integer) As List(Of Integer())
        Dim i = a + 1
        If W(At(s, i), "DISTINCT", "ALL") Then i += 1
        Dim e = i, d = 0
        While e < b
            Dim x = s(e)
            If IsOp(x, "(") Then d += 1
            If IsOp(x, ")") Then d -= 1
            If d = 0 AndAlso (IsRaw(x, "LIMIT") OrElse W(x, "FROM", "INTO", "WHERE", "GROUP", "HAVING", "ORDER", "UNION", "EXCEPT", "INTERSECT")) Then Exit While
            e += 1
        End While
        Return Split(s, i, e)
    End Function

    ' A result or SELECT INTO column that is NULL in every UNION branch is int in SQL Server
    ' (PostgreSQL would make it text). Looks through SELECT * FROM (query) alias.
    Private Shared Sub NullColumns(s As List(Of Tok), a As Integer, b As Integer)
        Dim branches As New List(Of Integer)
        Dim d = 0
        branches.Add(a)
        For k = a To b - 1
            If IsOp(s(k), "(") Then d += 1
            If IsOp(s(k), ")") Then d -= 1
            If d = 0 AndAlso W(s(k), "UNION", "EXCEPT", "INTERSECT") Then branches.Add(If(W(At(s, k + 1), "ALL"), k + 2, k + 1))
        Next
        Dim lists As New List(Of List(Of Integer()))
        For Each st In branches
            If Not W(At(s, st), "SELECT") Then Return
            lists.Add(SelectItems(s, st, b))
        Next
        Dim first = lists(0)
        If branches.Count = 1 AndAlso first.Count = 1 AndAlso first(0)(1) - first(0)(0) = 1 AndAlso IsOp(s(first(0)(0)), "*") Then
            Dim f = first(0)(1)
            If W(At(s, f), "FROM") AndAlso IsOp(At(s, f + 1), "(") AndAlso W(At(s, f + 2), "SELECT") Then NullColumns(s, f + 2, Close(s, f + 1))
            Return
        End If
        For p = 0 To first.Count - 1
            Dim allNull = True
            For Each l In lists
                If p >= l.Count OrElse Not W(s(l(p)(0)), "NULL") OrElse l(p)(1) - l(p)(0) > 3 OrElse
                   (l(p)(1) - l(p)(0) = 3 AndAlso Not W(s(l(p)(0) + 1), "AS")) Then allNull = False
            Next
            If allNull Then s(first(p)(0)) = Raw("CAST(NULL AS integer)")
        Next
    End Sub

    ' GROUP BY a, b WITH ROLLUP -> GROUP BY ROLLUP (a, b) (and WITH CUBE likewise).
    Private Shared Sub Rollups(s As List(Of Tok))
        Dim k = 0
        While k < s.Count - 2
            k += 1
            If Not (W(s(k), "WITH") AndAlso W(s(k + 1), "ROLLUP", "CUBE")) Then Continue While
            Dim kind = s(k + 1).Text.ToUpperInvariant()
            Dim d = 0
            For b = k - 1 To 1 Step -1
                If IsOp(s(b), ")") Then d += 1
                If IsOp(s(b), "(") Then d -= 1
                If d = 0 AndAlso W(s(b), "BY") AndAlso W(s(b - 1), "GROUP") Then
                    s.RemoveRange(k, 2)
                    s.Insert(k, New Tok(TK.Op, ")"))
                    s.InsertRange(b + 1, {Raw(kind), New Tok(TK.Op, "(")})
                    Exit For
                End If
            Next
        End While
    End Sub

    ' LIKE ignores case (as the CI collation) and has no escape character; [..] is not translated.
    Private Shared Sub Likes(s As List(Of Tok))
        Dim k = -1
        While k < s.Count - 1
            k += 1
            If Not W(s(k), "LIKE") Then Continue While
            s(k) = Raw("ILIKE")
            Dim e = k + 1, d = 0
            While e < s.Count
                Dim x = s(e)
                If IsOp(x, "(") Then d += 1
                If IsOp(x, ")") Then
                    If d = 0 Then Exit While
                    d -= 1
                End If
                If d = 0 Then
                    If IsOp(x, ",") OrElse IsOp(x, ";") OrElse IsRaw(x, "LIMIT") Then Exit While
                    If W(x, "AND", "OR", "THEN", "WHEN", "ELSE", "END", "WHERE", "GROUP", "ORDER", "HAVING", "UNION",
                         "EXCEPT", "INTERSECT", "FROM", "JOIN", "INNER", "OUTER", "CROSS", "FULL", "ON", "ESCAPE",
                         "INTO", "AS", "IS", "NOT", "SELECT", "ASC", "DESC") Then Exit While
                    If W(x, "LEFT", "RIGHT") AndAlso Not IsOp(At(s, e + 1), "(") Then Exit While
                End If
                e += 1
            End While
            ' With ESCAPE '' the pattern has no escape character, and square brackets match
            ' themselves. In SQL Server, [abc] and [^abc] in a LIKE pattern are character sets,
            ' and [_] matches a literal underscore.
            If Not W(At(s, e), "ESCAPE") Then s.InsertRange(e, {Raw("ESCAPE"), Raw("''")})
        End While
    End Sub

    ' Items of the ORDER BY starting at s(k) ("ORDER"): ranges (start, end exclusive).
    Private Shared Function OrderItems(s As List(Of Tok), k As Integer) As List(Of Integer())
        Dim e = k + 2, d = 0
        While e < s.Count
            Dim x = s(e)
            If IsOp(x, "(") Then d += 1
            If IsOp(x, ")") Then
                If d = 0 Then Exit While
                d -= 1
            End If
            If d = 0 AndAlso (IsOp(x, ";") OrElse IsRaw(x, "LIMIT") OrElse
                W(x, "LIMIT", "OFFSET", "FOR", "OPTION", "UNION", "EXCEPT", "INTERSECT", "ROWS", "RANGE")) Then Exit While
            e += 1
        End While
        Return Split(s, k + 2, e)
    End Function

    ' SQL Server sorts NULLs first in ascending order (and last in descending order).
    Private Shared Sub OrderBys(s As List(Of Tok))
        Dim k = -1
        While k < s.Count - 2
            k += 1
            If Not (W(s(k), "ORDER") AndAlso W(s(k + 1), "BY")) Then Continue While
            Dim items = OrderItems(s, k)
            For p = items.Count - 1 To 0 Step -1
                Dim a = items(p)(0), b = items(p)(1)
                If a >= b Then Continue For
                Dim hasNulls = False
                For j = a To b - 1
                    If W(s(j), "NULLS") OrElse IsRaw(s(j), "NULLS FIRST") OrElse IsRaw(s(j), "NULLS LAST") Then hasNulls = True
                Next
                If Not hasNulls Then s.Insert(b, Raw(If(W(s(b - 1), "DESC"), "NULLS LAST", "NULLS FIRST")))
            Next
        End While
    End Sub

    ' Top-level select list of a query that returns rows: each bare column or aliased item gets a
    ' quoted alias spelled as written (PostgreSQL would fold it to lower case); ORDER BY items
    ' naming one of these aliases follow it.
    Private Shared Sub OutputNames(s As List(Of Tok))
        Dim d = 0
        Dim names As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim items = SelectItems(s, 0, s.Count)
        For p = items.Count - 1 To 0 Step -1
            Dim a = items(p)(0), b = items(p)(1), n = b - a
            If n <= 0 Then Continue For
            Dim last = s(b - 1), prev = At(s, b - 2)
            Dim nm As String = Nothing
            If n >= 3 AndAlso W(prev, "AS") AndAlso (last.Kind = TK.Word OrElse last.Kind = TK.Name OrElse last.Kind = TK.Str) Then
                nm = BareName(last) : s(b - 1) = Raw(Quote(nm))
            ElseIf n >= 2 AndAlso IsAliasWord(last) AndAlso Not IsOp(prev, ".") AndAlso
                   (prev.Kind = TK.Name OrElse prev.Kind = TK.Str OrElse prev.Kind = TK.Num OrElse prev.Kind = TK.Raw OrElse IsOp(prev, ")") OrElse
                    (prev.Kind = TK.Word AndAlso (Not NotAlias.Contains(prev.Text) OrElse W(prev, "NULL", "END")))) Then
                nm = BareName(last) : s(b - 1) = Raw(Quote(nm)) : s.Insert(b - 1, Raw("AS"))
            ElseIf n >= 3 AndAlso (s(a).Kind = TK.Word OrElse s(a).Kind = TK.Name) AndAlso IsOp(s(a + 1), "=") AndAlso Not s(a).Text.StartsWith("@") Then
                nm = BareName(s(a))
                s.InsertRange(b, {Raw("AS"), Raw(Quote(nm))})
                s.RemoveRange(a, 2)
            ElseIf IsColumnRef(s, a, b) Then
                nm = BareName(last)
                s.InsertRange(b, {Raw("AS"), Raw(Quote(nm))})
            End If
            If nm IsNot Nothing AndAlso Not names.ContainsKey(nm) Then names.Add(nm, nm)
        Next
        ' ORDER BY of this statement (depth 0)
        d = 0
        For k = 0 To s.Count - 2
            If IsOp(s(k), "(") Then d += 1
            If IsOp(s(k), ")") Then d -= 1
            If d <> 0 OrElse Not (W(s(k), "ORDER") AndAlso W(s(k + 1), "BY")) Then Continue For
            For Each it In OrderItems(s, k)
                Dim a = it(0), b = it(1)
                If b > a AndAlso W(s(b - 1), "ASC", "DESC") Then b -= 1
                If b - a = 1 AndAlso (s(a).Kind = TK.Word OrElse s(a).Kind = TK.Name) AndAlso names.ContainsKey(s(a).Text) Then
                    s(a) = Raw(Quote(names(s(a).Text)))
                End If
            Next
        Next
    End Sub

    Private Shared Function IsAliasWord(t As Tok) As Boolean
        Return t.Kind = TK.Name OrElse (t.Kind = TK.Word AndAlso Not t.Text.StartsWith("@") AndAlso Not NotAlias.Contains(t.Text))
    End Function

    ' name or q.name or q.r.name (not *, not a parameter, not NULL)
    Private Shared Function IsColumnRef(s As List(Of Tok), a As Integer, b As Integer) As Boolean
        If (b - a) Mod 2 = 0 Then Return False
        For j = a To b - 1
            If (j - a) Mod 2 = 1 Then
                If Not IsOp(s(j), ".") Then Return False
            ElseIf Not (s(j).Kind = TK.Name OrElse (s(j).Kind = TK.Word AndAlso IsAliasWord(s(j)))) Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Shared Function BareName(t As Tok) As String
        If t.Kind = TK.Str Then Return t.Text.Substring(1, t.Text.Length - 2).Replace("''", "'")
        Return t.Text
    End Function

    Private Shared Function Quote(n As String) As String
        Return """" & n.Replace("""", """""") & """"
    End Function

    ' ---------------------------------------------------------------- output

    Private Shared ReadOnly PlainName As New Regex("^[\p{L}_][\p{L}\p{N}_$]*$")

    Private Shared Function Emit(s As List(Of Tok)) As String
        Dim sb As New StringBuilder
        For k = 0 To s.Count - 1
            Dim t = s(k)
            If k > 0 AndAlso Not IsOp(t, ".") AndAlso Not IsOp(s(k - 1), ".") Then sb.Append(" "c)
            Select Case t.Kind
                Case TK.Word
                    If t.Text.StartsWith("@") AndAlso Not t.Text.StartsWith("@@") Then
                        sb.Append(t.Text.ToLowerInvariant())
                    ElseIf PgOnlyReserved.Contains(t.Text) Then
                        sb.Append(Quote(t.Text.ToLowerInvariant()))
                    Else
                        sb.Append(t.Text)
                    End If
                Case TK.Name
                    If PlainName.IsMatch(t.Text) AndAlso Not PgKeywords.Contains(t.Text) AndAlso Not PgOnlyReserved.Contains(t.Text) Then
                        sb.Append(t.Text)
                    Else
                        sb.Append(Quote(t.Text.ToLowerInvariant()))
                    End If
                Case TK.Op
                    sb.Append(If(t.Text = "!<", ">=", If(t.Text = "!>", "<=", t.Text)))
                Case Else
                    sb.Append(t.Text)
            End Select
        Next
        Return sb.ToString()
    End Function

End Class
