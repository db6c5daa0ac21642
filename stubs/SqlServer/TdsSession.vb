' Stand-in for SQL Server, for this module's tests and dev runs only (not part of the product).
' One client connection speaking TDS 7.4 as Mono's System.Data.SqlClient does: prelogin (no
' encryption), login, SQL batches, RPC sp_executesql, transaction-manager requests, attention and
' the reset of pooled connections. Each connection has its own PostgreSQL session (PgSession).
Imports System.Numerics

Friend Class TdsSession
    Private Const DoneMore = &H1, DoneError = &H2, DoneCount = &H10, DoneAttn = &H20
    Private Const TokDone As Byte = &HFD, TokDoneProc As Byte = &HFE, TokDoneInProc As Byte = &HFF
    ' Chinese_Taiwan_Stroke_CI_AS: LCID 0x0404, ignore case/kana/width; SqlClient then sends VarChar in code page 950.
    Private Shared ReadOnly Collation As Byte() = {&H4, &H4, &HD0, &H0, &H0}
    Private Shared ReadOnly VarCharEncoding As Encoding = Encoding.GetEncoding(950)
    Private Shared ReadOnly BaseDate As New DateTime(1900, 1, 1)
    Private Shared lastTranId As Long

    Private ReadOnly client As TcpClient
    Private ReadOnly net As NetworkStream
    Private packetSize As Integer = 4096
    Private pg As PgSession
    Private tranId As Long

    Sub New(client As TcpClient)
        Me.client = client
        client.NoDelay = True
        net = client.GetStream()
    End Sub

    Sub Run()
        Try
            Dim type As Byte, status As Byte
            Dim data = ReadMessage(type, status)
            If data IsNot Nothing AndAlso type = 18 Then
                SendPreLogin()
                data = ReadMessage(type, status)
            End If
            If data Is Nothing OrElse type <> 16 Then Return
            If Not Login(data) Then Return
            Do
                data = ReadMessage(type, status)
                If data Is Nothing Then Exit Do
                If type <> 1 AndAlso type <> 3 AndAlso type <> 6 AndAlso type <> 14 Then Exit Do
                Dim w As New TdsWriter
                Try
                    If (status And &H18) <> 0 Then ' RESETCONNECTION / RESETCONNECTIONSKIPTRAN
                        pg.Reset((status And &H10) <> 0)
                        If Not pg.InTransaction Then tranId = 0
                    End If
                    Select Case type
                        Case 1 : SqlBatch(data, w)
                        Case 3 : Rpc(data, w)
                        Case 14 : TransactionManager(data, w)
                        ' An attention is read only after the previous reply has been sent, so the
                        ' batch it targets has already run to the end; SQL Server instead cancels
                        ' the running request.
                        Case 6 : WriteDone(w, TokDone, DoneAttn, 0, 0)
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException
                    w = New TdsWriter
                    WriteError(w, 50000, "SQL Server stand-in failure: " & ex.Message)
                    WriteDone(w, TokDone, DoneError, 0, 0)
                End Try
                Send(w)
                If pg.Broken Then Exit Do ' PostgreSQL session lost: close, so the client's pool drops this connection
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As Exception
            Console.Error.WriteLine("SqlServer stand-in: session ended: " & ex.ToString())
        Finally
            If pg IsNot Nothing Then pg.Dispose()
            client.Dispose()
        End Try
    End Sub

    ' ---- packets ----

    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        Dim first = True
        Do
            If Not ReadFull(header, 8) Then Return Nothing
            Dim len = (CInt(header(2)) << 8) Or header(3)
            Dim payload(len - 9) As Byte
            If Not ReadFull(payload, len - 8) Then Return Nothing
            If first Then type = header(0) : status = header(1) : first = False
            body.Write(payload, 0, payload.Length)
            If (header(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadFull(buf As Byte(), count As Integer) As Boolean
        Dim got = 0
        While got < count
            Dim n = net.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    Private Sub Send(w As TdsWriter)
        Dim data = w.ToArray()
        Dim pos = 0, id As Byte = 1
        Do
            Dim chunk = Math.Min(packetSize - 8, data.Length - pos)
            Dim last = pos + chunk >= data.Length
            Dim total = chunk + 8
            ' Every packet of every connection carries the same fixed SPID, whereas SQL Server
            ' gives each connection its own.
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte(total >> 8), CByte(total And &HFF), 0, &H33, id, 0}
            net.Write(header, 0, 8)
            net.Write(data, pos, chunk)
            pos += chunk : id = CByte((id + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    ' ---- prelogin and login ----

    Private Sub SendPreLogin()
        ' options VERSION, ENCRYPTION (NOT_SUP), INSTOPT, THREADID, MARS, then their data
        Dim w As New TdsWriter
        Dim opts As Byte()() = {New Byte() {11, 0, 12, &H38, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim offset = opts.Length * 5 + 1
        For i = 0 To opts.Length - 1
            w.B(CByte(i)) : w.B(CByte(offset >> 8)) : w.B(CByte(offset And &HFF))
            w.B(0) : w.B(CByte(opts(i).Length))
            offset += opts(i).Length
        Next
        w.B(&HFF)
        For Each o In opts
            w.Bytes(o)
        Next
        Send(w)
    End Sub

    ''' <summary>
    ''' The user name and password in the login record are never read, so any credentials are
    ''' accepted; SQL Server checks them.
    ''' </summary>
    Private Function Login(d As Byte()) As Boolean
        packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(d, 8)))
        Dim dbOffset = BitConverter.ToUInt16(d, 68), dbLen = BitConverter.ToUInt16(d, 70)
        ' Any database name is accepted and echoed back while the session always uses one
        ' PostgreSQL database; SQL Server rejects an unknown name.
        Dim db = If(dbLen > 0, Encoding.Unicode.GetString(d, dbOffset, dbLen * 2), "master")
        Dim w As New TdsWriter
        Try
            pg = New PgSession()
        Catch ex As Exception
            WriteError(w, 4060, "Cannot open database """ & db & """ requested by the login: " & ex.Message, 11)
            WriteDone(w, TokDone, DoneError, 0, 0)
            Send(w)
            Return False
        End Try
        EnvChange(w, 1, TdsWriter.BVarChar(db), TdsWriter.BVarChar("master"))
        Dim coll As New TdsWriter : coll.B(5) : coll.Bytes(Collation)
        EnvChange(w, 7, coll.ToArray(), New Byte() {0})
        EnvChange(w, 2, TdsWriter.BVarChar("us_english"), TdsWriter.BVarChar(""))
        Dim ack As New TdsWriter
        ack.B(1) : ack.Bytes(New Byte() {&H74, 0, 0, 4}) : ack.Bytes(TdsWriter.BVarChar("Microsoft SQL Server")) : ack.Bytes(New Byte() {11, 0, 12, &H38})
        w.B(&HAD) : w.U16(ack.Length) : w.Bytes(ack.ToArray())
        EnvChange(w, 4, TdsWriter.BVarChar(packetSize.ToString()), TdsWriter.BVarChar("4096"))
        WriteDone(w, TokDone, 0, 0, 0)
        Send(w)
        Return True
    End Function

    Private Shared Sub EnvChange(w As TdsWriter, type As Byte, newValue As Byte(), oldValue As Byte())
        w.B(&HE3) : w.U16(1 + newValue.Length + oldValue.Length) : w.B(type) : w.Bytes(newValue) : w.Bytes(oldValue)
    End Sub

    ' ---- requests ----

    Private Shared Function SkipAllHeaders(d As Byte()) As Integer
        Return BitConverter.ToInt32(d, 0)
    End Function

    Private Sub SqlBatch(d As Byte(), w As TdsWriter)
        Dim pos = SkipAllHeaders(d)
        Dim sql = Encoding.Unicode.GetString(d, pos, d.Length - pos)
        WriteResults(w, pg.RunBatch(sql, Nothing), False)
    End Sub

    Private Sub Rpc(d As Byte(), w As TdsWriter)
        Dim pos = SkipAllHeaders(d)
        Dim nameLen = BitConverter.ToUInt16(d, pos) : pos += 2
        Dim procName As String
        If nameLen = &HFFFF Then
            procName = If(BitConverter.ToUInt16(d, pos) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(d, pos)) : pos += 2
        Else
            procName = Encoding.Unicode.GetString(d, pos, nameLen * 2) : pos += nameLen * 2
        End If
        pos += 2 ' option flags
        ' Only sp_executesql is served; any other procedure, named or called by a well-known ID
        ' other than 10, gets error 2812 here although SQL Server runs it.
        If Not procName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) AndAlso
           Not procName.Equals("sys.sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            WriteError(w, 2812, "Could not find stored procedure '" & procName & "'.")
            WriteDone(w, TokDone, DoneError, 0, 0)
            Return
        End If
        Dim stmt As String = Nothing
        Dim pars As New Dictionary(Of String, NpgsqlParameter)
        Dim index = 0
        Try
            While pos < d.Length AndAlso d(pos) <> &H80 AndAlso d(pos) <> &HFF
                Dim nlen = d(pos)
                Dim name = Encoding.Unicode.GetString(d, pos + 1, nlen * 2).Trim().TrimStart("@"c).ToLowerInvariant()
                ' The status flags are skipped, so output parameters are never sent back, whereas
                ' SQL Server returns their values after the call.
                pos += 1 + nlen * 2 + 1 ' name, status flags
                Dim p = ReadParam(d, pos)
                ' The declaration string is dropped; each parameter's type comes only from its TDS
                ' type info, not from the declared types as in SQL Server.
                If name = "stmt" OrElse (name = "" AndAlso index = 0) Then
                    stmt = CStr(p.Value)
                ElseIf name <> "params" AndAlso Not (name = "" AndAlso index = 1) Then
                    p.ParameterName = name
                    pars(name) = p
                End If
                index += 1
            End While
        Catch ex As Exception
            WriteError(w, 8016, "The incoming RPC request has an unsupported parameter: " & ex.Message)
            WriteDone(w, TokDoneProc, DoneError, 0, 0)
            Return
        End Try
        WriteResults(w, pg.RunBatch(If(stmt, ""), pars), True)
    End Sub

    ' Reads one RPC parameter's TYPE_INFO and value into an Npgsql parameter (strings go as "unknown" so
    ' PostgreSQL converts them to the type the context needs, as SQL Server converts implicitly).
    Private Shared Function ReadParam(d As Byte(), ByRef pos As Integer) As NpgsqlParameter
        Dim t = d(pos) : pos += 1
        Dim p As New NpgsqlParameter()
        Dim v As Object = DBNull.Value
        Select Case t
            Case &H26, &H68, &H6D, &H6E, &H6F ' INTN BITN FLTN MONEYN DATETIMN
                Dim max = d(pos), len = d(pos + 1) : pos += 2
                Dim size = If(len = 0, CInt(max), CInt(len))
                Select Case t
                    Case &H26
                        p.NpgsqlDbType = If(size <= 2, NpgsqlDbType.Smallint, If(size = 4, NpgsqlDbType.Integer, NpgsqlDbType.Bigint))
                        If len > 0 Then v = If(size = 1, CShort(d(pos)), If(size = 2, CObj(BitConverter.ToInt16(d, pos)), If(size = 4, CObj(BitConverter.ToInt32(d, pos)), BitConverter.ToInt64(d, pos))))
                    Case &H68
                        p.NpgsqlDbType = NpgsqlDbType.Boolean
                        If len > 0 Then v = d(pos) <> 0
                    Case &H6D
                        p.NpgsqlDbType = If(size = 4, NpgsqlDbType.Real, NpgsqlDbType.Double)
                        If len > 0 Then v = If(size = 4, CObj(BitConverter.ToSingle(d, pos)), BitConverter.ToDouble(d, pos))
                    Case &H6E
                        p.NpgsqlDbType = NpgsqlDbType.Numeric
                        If len > 0 Then v = If(size = 4, BitConverter.ToInt32(d, pos), (CLng(BitConverter.ToInt32(d, pos)) << 32) Or BitConverter.ToUInt32(d, pos + 4)) / 10000D
                    Case &H6F
                        p.NpgsqlDbType = NpgsqlDbType.Timestamp
                        If len = 4 Then v = BaseDate.AddDays(BitConverter.ToUInt16(d, pos)).AddMinutes(BitConverter.ToUInt16(d, pos + 2))
                        If len = 8 Then v = BaseDate.AddDays(BitConverter.ToInt32(d, pos)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(d, pos + 4) / 0.3))
                End Select
                pos += len
            Case &H6A, &H6C ' DECIMALN NUMERICN
                Dim scale = d(pos + 2), len = d(pos + 3) : pos += 4
                p.NpgsqlDbType = NpgsqlDbType.Numeric
                If len > 0 Then
                    Dim mag(len - 1) As Byte ' magnitude little-endian plus a zero sign byte
                    Array.Copy(d, pos + 1, mag, 0, len - 1)
                    Dim value = CDec(New BigInteger(mag)) / CDec(BigInteger.Pow(10, scale))
                    v = If(d(pos) = 0, -value, value)
                End If
                pos += len
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD ' (N)VARCHAR (N)CHAR VARBINARY BINARY
                Dim max = BitConverter.ToUInt16(d, pos) : pos += 2
                Dim isBinary = t = &HA5 OrElse t = &HAD
                If Not isBinary Then pos += 5 ' collation
                Dim bytes As Byte()
                If max = &HFFFF Then
                    bytes = ReadPlp(d, pos)
                Else
                    Dim len = BitConverter.ToUInt16(d, pos) : pos += 2
                    bytes = Nothing
                    If len <> &HFFFF Then bytes = New Byte(len - 1) {} : Array.Copy(d, pos, bytes, 0, len) : pos += len
                End If
                p.NpgsqlDbType = If(isBinary, NpgsqlDbType.Bytea, NpgsqlDbType.Unknown)
                If bytes IsNot Nothing Then v = If(isBinary, CObj(bytes), If(t = &HE7 OrElse t = &HEF, Encoding.Unicode, VarCharEncoding).GetString(bytes))
            Case &H23, &H63, &H22 ' TEXT NTEXT IMAGE
                pos += 4
                If t <> &H22 Then pos += 5
                Dim len = BitConverter.ToInt32(d, pos) : pos += 4
                p.NpgsqlDbType = If(t = &H22, NpgsqlDbType.Bytea, NpgsqlDbType.Unknown)
                If len >= 0 Then
                    Dim bytes(len - 1) As Byte
                    Array.Copy(d, pos, bytes, 0, len)
                    v = If(t = &H22, CObj(bytes), If(t = &H63, Encoding.Unicode, VarCharEncoding).GetString(bytes))
                    pos += len
                End If
            Case &H28 ' DATEN
                Dim len = d(pos) : pos += 1
                p.NpgsqlDbType = NpgsqlDbType.Date
                If len = 3 Then v = New DateTime(1, 1, 1).AddDays(d(pos) Or (CInt(d(pos + 1)) << 8) Or (CInt(d(pos + 2)) << 16))
                pos += len
            Case Else
                ' Types not handled above, such as uniqueidentifier, time or datetime2, make the
                ' whole call fail with error 8016, though SQL Server accepts them.
                Throw New NotSupportedException("TDS type 0x" & t.ToString("X2"))
        End Select
        p.Value = v
        Return p
    End Function

    Private Shared Function ReadPlp(d As Byte(), ByRef pos As Integer) As Byte()
        Dim total = BitConverter.ToUInt64(d, pos) : pos += 8
        If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim chunk = BitConverter.ToInt32(d, pos) : pos += 4
            If chunk = 0 Then Exit Do
            ms.Write(d, pos, chunk) : pos += chunk
        Loop
        Return ms.ToArray()
    End Function

    Private Sub TransactionManager(d As Byte(), w As TdsWriter)
        Dim pos = SkipAllHeaders(d)
        Dim request = BitConverter.ToUInt16(d, pos) : pos += 2
        Dim err As String = Nothing
        Select Case request
            Case 5 ' begin
                ' The isolation level and name in the begin request are not read, whereas SQL
                ' Server applies the requested isolation level.
                BeginTran(w)
            Case 7, 8 ' commit, rollback
                ' The name is skipped and not passed to EndTran, whereas SQL Server, given a
                ' savepoint name, rolls back only to that savepoint.
                pos += 1 + d(pos) * 2 ' name
                Dim beginNew = pos < d.Length AndAlso d(pos) = 1
                err = pg.EndTran(request = 7)
                Dim old As New TdsWriter : old.B(8) : old.I64(tranId)
                EnvChange(w, CByte(If(request = 7, 9, 10)), New Byte() {0}, old.ToArray())
                tranId = 0
                If beginNew Then BeginTran(w)
            Case 9 ' save
                pg.SaveTran(Encoding.Unicode.GetString(d, pos + 1, d(pos) * 2))
            Case Else
                err = "Transaction manager request " & request & " is not supported."
        End Select
        If err IsNot Nothing Then WriteError(w, 3902, err)
        WriteDone(w, TokDone, If(err Is Nothing, 0, DoneError), 0, 0)
    End Sub

    Private Sub BeginTran(w As TdsWriter)
        pg.BeginTran()
        tranId = Interlocked.Increment(lastTranId)
        Dim nw As New TdsWriter : nw.B(8) : nw.I64(tranId)
        EnvChange(w, 8, nw.ToArray(), New Byte() {0})
    End Sub

    ' ---- results ----

    Private Shared Sub WriteResults(w As TdsWriter, results As List(Of StmtResult), inProc As Boolean)
        Dim anyError = False
        For i = 0 To results.Count - 1
            Dim r = results(i)
            Dim status = If(inProc OrElse i < results.Count - 1, DoneMore, 0)
            Dim curCmd = &HC3
            If r.ErrMsg IsNot Nothing Then
                WriteError(w, r.ErrNo, r.ErrMsg)
                status = status Or DoneError : anyError = True
            ElseIf r.Cols IsNot Nothing Then
                WriteRows(w, r)
                status = status Or DoneCount : curCmd = &HC1
            ElseIf r.Count >= 0 Then
                status = status Or DoneCount
            End If
            WriteDone(w, If(inProc, TokDoneInProc, TokDone), status, curCmd, Math.Max(0, r.Count))
        Next
        If inProc Then
            w.B(&H79) : w.I32(If(anyError, 1, 0)) ' RETURNSTATUS
            WriteDone(w, TokDoneProc, If(anyError, DoneError, 0), &HE0, 0)
        ElseIf results.Count = 0 Then
            WriteDone(w, TokDone, 0, 0, 0)
        End If
    End Sub

    Private Shared Sub WriteDone(w As TdsWriter, token As Byte, status As Integer, curCmd As Integer, count As Long)
        w.B(token) : w.U16(status) : w.U16(curCmd) : w.I64(count)
    End Sub

    Private Shared Sub WriteError(w As TdsWriter, number As Integer, message As String, Optional cls As Byte = 16)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        Dim e As New TdsWriter
        e.I32(number) : e.B(1) : e.B(cls)
        e.U16(message.Length) : e.Bytes(Encoding.Unicode.GetBytes(message))
        ' The server name is fixed and the line number is always 1, while SQL Server reports its
        ' own name and the line within the batch.
        e.Bytes(TdsWriter.BVarChar("SqlServerStandIn")) : e.Bytes(TdsWriter.BVarChar("")) : e.I32(1)
        w.B(&HAA) : w.U16(e.Length) : w.Bytes(e.ToArray())
    End Sub

    Private Shared Sub WriteRows(w As TdsWriter, r As StmtResult)
        w.B(&H81) : w.U16(r.Cols.Count)
        For Each c In r.Cols
            ' Every column is flagged only as nullable, while SQL Server reports each column's
            ' real nullability, identity and updatability.
            w.I32(0) : w.U16(1) ' user type, flags: nullable
            Select Case c.Kind
                Case ColKind.Int16 : w.B(&H26) : w.B(2)
                Case ColKind.Int32 : w.B(&H26) : w.B(4)
                Case ColKind.Int64 : w.B(&H26) : w.B(8)
                ' Decimals always declare precision 38, whereas SQL Server sends the column's own
                ' precision.
                Case ColKind.Dec : w.B(&H6A) : w.B(17) : w.B(38) : w.B(CByte(c.Scale))
                Case ColKind.Real : w.B(&H6D) : w.B(4)
                Case ColKind.Float : w.B(&H6D) : w.B(8)
                Case ColKind.Str : w.B(&HE7) : w.U16(If(c.MaxLen > 4000, &HFFFF, 8000)) : w.Bytes(Collation)
                Case ColKind.DateTm : w.B(&H6F) : w.B(8)
                Case ColKind.Bit : w.B(&H68) : w.B(1)
                Case ColKind.Bin : w.B(&HA5) : w.U16(If(c.MaxLen > 8000, &HFFFF, 8000))
            End Select
            w.Bytes(TdsWriter.BVarChar(If(c.Name.Length > 128, c.Name.Substring(0, 128), c.Name)))
        Next
        For Each row In r.Rows
            w.B(&HD1)
            For i = 0 To row.Length - 1
                WriteValue(w, r.Cols(i), row(i))
            Next
        Next
    End Sub

    Private Shared Sub WriteValue(w As TdsWriter, c As ColInfo, v As Object)
        Select Case c.Kind
            Case ColKind.Int16, ColKind.Int32, ColKind.Int64, ColKind.Real, ColKind.Float, ColKind.DateTm, ColKind.Bit, ColKind.Dec
                If v Is Nothing Then w.B(0) : Return
        End Select
        Select Case c.Kind
            Case ColKind.Int16 : w.B(2) : w.U16(CShort(v))
            Case ColKind.Int32 : w.B(4) : w.I32(CInt(v))
            Case ColKind.Int64 : w.B(8) : w.I64(CLng(v))
            Case ColKind.Real : w.B(4) : w.Bytes(BitConverter.GetBytes(CSng(v)))
            Case ColKind.Float : w.B(8) : w.Bytes(BitConverter.GetBytes(CDbl(v)))
            Case ColKind.Bit : w.B(1) : w.B(CByte(If(CBool(v), 1, 0)))
            Case ColKind.DateTm
                Dim dt = CDate(v)
                If dt < New DateTime(1753, 1, 1) Then dt = New DateTime(1753, 1, 1)
                Dim days = (dt.Date - BaseDate).Days
                Dim ticks = CLng(Math.Round(dt.TimeOfDay.Ticks / 10000000.0 * 300.0))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                w.B(8) : w.I32(days) : w.I32(CInt(ticks))
            Case ColKind.Dec
                Dim d = Math.Round(CDec(v), c.Scale)
                Dim bits = Decimal.GetBits(d)
                Dim mag = New BigInteger(bits(0) And &HFFFFFFFFL) + (New BigInteger(bits(1) And &HFFFFFFFFL) << 32) + (New BigInteger(bits(2) And &HFFFFFFFFL) << 64)
                mag *= BigInteger.Pow(10, c.Scale - ((bits(3) >> 16) And &HFF))
                Dim b(15) As Byte
                Dim mb = mag.ToByteArray()
                Array.Copy(mb, b, Math.Min(16, mb.Length))
                w.B(17) : w.B(CByte(If(d < 0, 0, 1))) : w.Bytes(b)
            Case ColKind.Str, ColKind.Bin
                Dim bytes = If(v Is Nothing, Nothing, If(c.Kind = ColKind.Bin, CType(v, Byte()), Encoding.Unicode.GetBytes(CStr(v))))
                If (c.Kind = ColKind.Str AndAlso c.MaxLen > 4000) OrElse (c.Kind = ColKind.Bin AndAlso c.MaxLen > 8000) Then
                    If bytes Is Nothing Then w.I64(-1) : Return
                    w.I64(bytes.Length)
                    If bytes.Length > 0 Then w.I32(bytes.Length) : w.Bytes(bytes)
                    w.I32(0)
                ElseIf bytes Is Nothing Then
                    w.U16(&HFFFF)
                Else
                    w.U16(bytes.Length) : w.Bytes(bytes)
                End If
        End Select
    End Sub
End Class

' Little-endian byte buffer for TDS tokens.
Friend Class TdsWriter
    Private ReadOnly ms As New MemoryStream()

    ReadOnly Property Length As Integer
        Get
            Return CInt(ms.Length)
        End Get
    End Property

    Sub B(v As Byte)
        ms.WriteByte(v)
    End Sub

    Sub U16(v As Integer)
        ms.WriteByte(CByte(v And &HFF)) : ms.WriteByte(CByte((v >> 8) And &HFF))
    End Sub

    Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Sub I64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Sub Bytes(b As Byte())
        ms.Write(b, 0, b.Length)
    End Sub

    Function ToArray() As Byte()
        Return ms.ToArray()
    End Function

    ' B_VARCHAR: length in characters (one byte), then UCS-2.
    Shared Function BVarChar(s As String) As Byte()
        Dim w As New TdsWriter
        w.B(CByte(s.Length)) : w.Bytes(Encoding.Unicode.GetBytes(s))
        Return w.ToArray()
    End Function
End Class
