' Stand-in for SQL Server, for this module's tests and dev runs only (not part of the product).
' Listens on 127.0.0.1, speaks the TDS of Mono's System.Data.SqlClient and hands each T-SQL batch,
' through Translator, to PostgreSQL. Settings: the key=value file "appsettings" beside the dll,
' or --port N --pg "<Npgsql connection string>". With --load file.sql it runs a T-SQL script
' (batches split on GO lines) and exits.
Imports System.Text.RegularExpressions

Module Program
    Friend SessionConnString As String

    Function Main(args As String()) As Integer
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim settings = ReadSettings(args)
        Dim csb As New NpgsqlConnectionStringBuilder(settings("pg")) With {.Pooling = False, .CommandTimeout = 0, .Enlist = False}
        SessionConnString = csb.ConnectionString
        Try
            EnsureDatabase(csb)
        Catch ex As Exception
            Console.Error.WriteLine("SqlServer stand-in: cannot prepare the PostgreSQL database: " & ex.Message)
            Return 1
        End Try
        If settings.ContainsKey("load") Then Return LoadScript(settings("load"))

        Dim port = CInt(settings("port"))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SqlServer stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New TdsSession(client)
            Dim t As New Thread(AddressOf session.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    Private Function ReadSettings(args As String()) As Dictionary(Of String, String)
        Dim settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"port", "14330"}}
        Dim file = Path.Combine(AppContext.BaseDirectory, "appsettings")
        If Not IO.File.Exists(file) Then file = Path.Combine(AppContext.BaseDirectory, "..", "appsettings")
        If IO.File.Exists(file) Then
            For Each line In IO.File.ReadAllLines(file)
                Dim eq = line.IndexOf("="c)
                If line.TrimStart().StartsWith("#") OrElse eq <= 0 Then Continue For
                settings(line.Substring(0, eq).Trim()) = line.Substring(eq + 1).Trim()
            Next
        End If
        For i = 0 To args.Length - 2
            If args(i).StartsWith("--") Then settings(args(i).Substring(2)) = args(i + 1) : i += 1
        Next
        Return settings
    End Function

    ' Creates the database if missing and installs the helper SQL functions (functions.sql, if present).
    Private Sub EnsureDatabase(csb As NpgsqlConnectionStringBuilder)
        Dim admin As New NpgsqlConnectionStringBuilder(csb.ConnectionString) With {.Database = "postgres"}
        Using c As New NpgsqlConnection(admin.ConnectionString)
            c.Open()
            Using cmd As New NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname = @d", c)
                cmd.Parameters.AddWithValue("d", csb.Database)
                If cmd.ExecuteScalar() Is Nothing Then
                    Try
                        Using create As New NpgsqlCommand("CREATE DATABASE """ & csb.Database.Replace("""", """""") & """", c)
                            create.ExecuteNonQuery()
                        End Using
                    Catch ex As PostgresException When ex.SqlState = "42P04" ' created meanwhile by another start
                    End Try
                End If
            End Using
        End Using
        Dim functions = Path.Combine(AppContext.BaseDirectory, "functions.sql")
        If Not File.Exists(functions) Then functions = Path.Combine(AppContext.BaseDirectory, "..", "functions.sql")
        If Not File.Exists(functions) Then Return
        Using c As New NpgsqlConnection(csb.ConnectionString)
            c.Open()
            Using cmd As New NpgsqlCommand(File.ReadAllText(functions), c)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' --load: runs each GO-separated batch of a T-SQL script the way a client batch is run.
    Private Function LoadScript(file As String) As Integer
        Dim failed = False
        Dim batches = Regex.Split(IO.File.ReadAllText(file), "^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
        Using pg As New PgSession()
            For n = 0 To batches.Length - 1
                If batches(n).Trim() = "" Then Continue For
                For Each r In pg.RunBatch(batches(n), Nothing)
                    If r.ErrMsg IsNot Nothing Then
                        failed = True
                        Console.Error.WriteLine($"{file}: batch {n + 1}: error {r.ErrNo}: {r.ErrMsg}")
                    End If
                Next
            Next
        End Using
        Return If(failed, 1, 0)
    End Function
End Module
