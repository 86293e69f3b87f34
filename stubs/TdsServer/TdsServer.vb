' Stand-in for SQL Server: a minimal TDS 7.4 listener that hands each statement to PostgreSQL (used because SQL Server can't be had on these machines).
' Settings: port = first argument or env TDS_PORT (default 14330, bound to 127.0.0.1 only);
' PostgreSQL connection string = second argument or env PG_CONN. One thread and one NpgsqlConnection per client.
Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Threading
Imports Npgsql
Imports NpgsqlTypes

Module Program
    Public Cs As String

    Sub Main(args As String())
        Dim port = CInt(If(args.Length > 0, args(0), If(Environment.GetEnvironmentVariable("TDS_PORT"), "14330")))
        Cs = If(args.Length > 1, args(1), If(Environment.GetEnvironmentVariable("PG_CONN"), "Host=127.0.0.1;Username=act;Password=act;Database=actmix"))
        Try ' T-SQL's IsNull and GetDate for PostgreSQL
            Using c As New NpgsqlConnection(Cs)
                c.Open()
                Using k As New NpgsqlCommand("CREATE OR REPLACE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1,$2)';" &
                                             "CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT now()::timestamp'", c)
                    k.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("warning: PostgreSQL setup failed: " & ex.Message)
        End Try
        Dim l As New TcpListener(IPAddress.Loopback, port)
        l.Start()
        Console.WriteLine("TDS stand-in listening on 127.0.0.1:" & port)
        Do
            Dim s As New Session(l.AcceptTcpClient())
            Dim t As New Thread(AddressOf s.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub
End Module

Class Session
    ReadOnly tcp As TcpClient, s As NetworkStream, o As New MemoryStream, w As BinaryWriter
    Private pg As NpgsqlConnection, tx As NpgsqlTransaction, txId As Long
    Shared ReadOnly Coll As Byte() = {9, 4, &HD0, 0, &H34}, E As Byte() = {}

    Sub New(c As TcpClient)
        tcp = c : c.NoDelay = True : s = c.GetStream() : w = New BinaryWriter(o)
    End Sub

    Sub Run()
        Try
            Do
                Dim typ, st As Integer
                Dim m = ReadMsg(typ, st)
                If m Is Nothing Then Exit Do
                ' On a reset flag only the open transaction is rolled back here; SQL Server also
                ' resets other session state such as SET options and temporary tables.
                If (st And &H18) <> 0 Then EndTx(False) : Env(18, E, E) ' pooled connection reset
                Select Case typ
                    Case &H12 : w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2}) ' PRELOGIN: version, encryption not supported
                    Case &H10 : Login()
                    Case 1 : Exec(Encoding.Unicode.GetString(m, Hdr(m), m.Length - Hdr(m)), Nothing, False)
                    Case 3 : Rpc(m)
                    Case &HE : Tm(m)
                    Case 6 : Done(&HFD, &H20, 0, 0) ' attention
                End Select
                Send()
            Loop
        Catch ex As Exception
            Console.Error.WriteLine("connection dropped: " & ex.Message)
        Finally
            Try : EndTx(False) : pg?.Dispose() : Catch : End Try
            tcp.Close()
        End Try
    End Sub

    Function ReadMsg(ByRef typ As Integer, ByRef st As Integer) As Byte()
        Dim ms As New MemoryStream, h(7) As Byte
        typ = -1
        Do
            If Not Fill(h, 8) Then Return Nothing
            If typ < 0 Then typ = h(0) : st = h(1)
            Dim b(((CInt(h(2)) << 8) Or h(3)) - 9) As Byte
            If Not Fill(b, b.Length) Then Return Nothing
            ms.Write(b, 0, b.Length)
        Loop Until (h(1) And 1) = 1
        Return ms.ToArray()
    End Function

    Function Fill(b As Byte(), n As Integer) As Boolean
        Dim p = 0
        While p < n
            Dim k = s.Read(b, p, n - p)
            If k <= 0 Then Return False
            p += k
        End While
        Return True
    End Function

    Sub Send() ' response as type 4 packets of at most 4096 bytes
        w.Flush()
        Dim d = o.ToArray(), p = 0, id = 1
        Do
            Dim n = Math.Min(4088, d.Length - p)
            Dim pk(n + 7) As Byte
            pk(0) = 4 : pk(1) = If(p + n >= d.Length, 1, 0) : pk(2) = (n + 8) >> 8 : pk(3) = (n + 8) And 255 : pk(6) = id And 255
            Array.Copy(d, p, pk, 8, n) : s.Write(pk, 0, pk.Length) : p += n : id += 1
        Loop While p < d.Length
        o.SetLength(0)
    End Sub

    Shared Function Hdr(m As Byte()) As Integer ' ALL_HEADERS length
        Return BitConverter.ToInt32(m, 0)
    End Function

    Shared Function ReadBV(r As BinaryReader) As String
        Return Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
    End Function

    Sub B(x As Integer)
        w.Write(CByte(x And 255))
    End Sub

    Sub BV(x As String)
        B(x.Length) : w.Write(Encoding.Unicode.GetBytes(x))
    End Sub

    Sub Done(tok As Integer, st As Integer, cmd As Integer, n As Long)
        B(tok) : w.Write(CShort(st)) : w.Write(CShort(cmd)) : w.Write(n)
    End Sub

    Sub Env(t As Integer, nv As Byte(), ov As Byte(), Optional u As Integer = 1)
        B(&HE3) : w.Write(CShort(3 + nv.Length + ov.Length)) : B(t) : B(nv.Length \ u) : w.Write(nv) : B(ov.Length \ u) : w.Write(ov)
    End Sub

    Sub Err(msg As String, Optional num As Integer = 50000)
        If msg.Length > 4000 Then msg = msg.Substring(0, 4000)
        B(&HAA) : w.Write(CShort(18 + 2 * msg.Length)) : w.Write(num) : B(1) : B(16)
        w.Write(CShort(msg.Length)) : w.Write(Encoding.Unicode.GetBytes(msg)) : BV("PG") : BV("") : w.Write(1)
    End Sub

    ''' <summary>
    ''' The login packet is never read: any user name and password are accepted and the session runs
    ''' as the PostgreSQL account in Cs, whereas SQL Server checks the credentials.
    ''' </summary>
    Sub Login()
        Try
            pg = New NpgsqlConnection(Cs) : pg.Open()
        Catch ex As Exception
            Err("Login failed: " & ex.Message, 18456) : Done(&HFD, 2, 0, 0) : Return
        End Try
        Const pn = "PostgreSQL"
        B(&HAD) : w.Write(CShort(10 + 2 * pn.Length)) : B(1) : w.Write(New Byte() {&H74, 0, 0, 4}) : BV(pn) : w.Write(New Byte() {15, 0, 7, &HD0})
        Env(1, Encoding.Unicode.GetBytes(pg.Database), E, 2)
        Env(7, Coll, E)
        Done(&HFD, 0, 0, 0)
    End Sub

    Sub EndTx(commit As Boolean)
        If tx Is Nothing Then Return
        Dim t = tx : tx = Nothing
        If commit Then t.Commit() Else t.Rollback()
        t.Dispose()
    End Sub

    Sub Tm(m As Byte()) ' transaction manager request
        Dim r As New BinaryReader(New MemoryStream(m)) : r.BaseStream.Position = Hdr(m)
        Dim rq = r.ReadUInt16()
        Try
            ' Requests other than begin, commit, rollback and save get a plain success DONE here
            ' without being carried out, unlike SQL Server.
            Select Case rq
                Case 5 ' begin
                    Dim iso = r.ReadByte()
                    ' Snapshot (5) runs as PostgreSQL repeatable read, and read uncommitted or an
                    ' unspecified level runs as read committed.
                    tx = pg.BeginTransaction(If(iso = 4, IsolationLevel.Serializable, If(iso = 3 OrElse iso = 5, IsolationLevel.RepeatableRead, IsolationLevel.ReadCommitted)))
                    txId += 1 : Env(8, BitConverter.GetBytes(txId), E)
                Case 7, 8 ' commit, rollback (a named rollback goes to that savepoint)
                    Dim nm = ReadBV(r)
                    If rq = 8 AndAlso nm <> "" AndAlso tx IsNot Nothing Then
                        tx.Rollback(nm)
                    Else
                        EndTx(rq = 7) : Env(If(rq = 7, 9, 10), E, BitConverter.GetBytes(txId))
                    End If
                Case 9 : tx?.Save(ReadBV(r))
            End Select
            Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            Err(ex.Message) : Done(&HFD, 2, 0, 0)
        End Try
    End Sub

    Sub Rpc(m As Byte()) ' only sp_executesql (proc id 10): statement, declarations, then the parameters
        Dim r As New BinaryReader(New MemoryStream(m)) : r.BaseStream.Position = Hdr(m)
        Dim nl As Integer = r.ReadUInt16(), id = 0, i = 0, sql As String = Nothing
        Dim ps As New List(Of NpgsqlParameter)
        Try
            If nl = &HFFFF Then id = r.ReadUInt16() Else r.ReadBytes(nl * 2)
            r.ReadUInt16()
            Do While r.BaseStream.Position < m.Length
                Dim nm = ReadBV(r).TrimStart("@"c)
                r.ReadByte()
                Dim v As Object = ReadVal(r)
                i += 1
                If i = 1 Then
                    sql = CStr(v)
                ElseIf i > 2 Then
                    Dim p As New NpgsqlParameter(nm, v)
                    If TypeOf v Is String OrElse v Is DBNull.Value Then p.NpgsqlDbType = NpgsqlDbType.Unknown
                    ps.Add(p)
                End If
            Loop
            If id <> 10 OrElse sql Is Nothing Then Throw New NotSupportedException("only sp_executesql is supported")
        Catch ex As Exception
            Err(ex.Message) : B(&H79) : w.Write(0) : Done(&HFE, 2, 0, 0) : Return
        End Try
        Exec(sql, ps, True)
    End Sub

    Shared Function ReadVal(r As BinaryReader) As Object
        Dim t As Integer = r.ReadByte(), n As Integer
        Select Case t
            Case &H26, &H68, &H6D, &H6F, &H24, &H6E ' INTN BITN FLTN DATETIMN GUID MONEYN
                r.ReadByte() : n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim b = r.ReadBytes(n)
                Select Case t
                    Case &H26
                        If n = 8 Then Return BitConverter.ToInt64(b, 0)
                        If n = 4 Then Return BitConverter.ToInt32(b, 0)
                        If n = 2 Then Return BitConverter.ToInt16(b, 0)
                        Return CShort(b(0))
                    Case &H68 : Return b(0) <> 0
                    Case &H6D : Return If(n = 8, BitConverter.ToDouble(b, 0), BitConverter.ToSingle(b, 0))
                    Case &H24 : Return New Guid(b)
                    Case &H6E : Return If(n = 8, (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4), BitConverter.ToInt32(b, 0)) / 10000D
                End Select
                If n = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3))
            Case &H6A, &H6C ' DECIMALN NUMERICN
                r.ReadByte() : r.ReadByte()
                Dim sc = r.ReadByte() : n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim g = r.ReadBytes(n), mg(11) As Byte
                Array.Copy(g, 1, mg, 0, Math.Min(n - 1, 12))
                Return New Decimal(BitConverter.ToInt32(mg, 0), BitConverter.ToInt32(mg, 4), BitConverter.ToInt32(mg, 8), g(0) = 0, sc)
            Case &H28, &H29, &H2A, &H2B ' DATEN TIMEN DATETIME2N DATETIMEOFFSETN
                Dim sc = If(t = &H28, 7, CInt(r.ReadByte())) : n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim b = r.ReadBytes(n), tl = n - If(t = &H29, 0, 3) - If(t = &H2B, 2, 0), tk = 0L
                For j = tl - 1 To 0 Step -1 : tk = tk * 256 + b(j) : Next
                tk *= CLng(10 ^ (7 - sc))
                If t = &H29 Then Return New TimeSpan(tk)
                Return New DateTime((b(tl) Or (CInt(b(tl + 1)) << 8) Or (CInt(b(tl + 2)) << 16)) * TimeSpan.TicksPerDay + tk)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' (N)VARCHAR (N)CHAR VARBINARY BINARY, short or PLP (max)
                Dim ml = r.ReadUInt16()
                If t <> &HA5 AndAlso t <> &HAD Then r.ReadBytes(5)
                If ml <> &HFFFF Then
                    Dim l = r.ReadUInt16()
                    Return If(l = &HFFFF, DBNull.Value, Str(t, r.ReadBytes(l)))
                End If
                If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                Dim ms As New MemoryStream
                Do
                    Dim cl = r.ReadInt32()
                    If cl = 0 Then Exit Do
                    ms.Write(r.ReadBytes(cl), 0, cl)
                Loop
                Return Str(t, ms.ToArray())
            Case &H63, &H23, &H22 ' NTEXT TEXT IMAGE
                r.ReadInt32() : If t <> &H22 Then r.ReadBytes(5)
                n = r.ReadInt32()
                Return If(n = -1, DBNull.Value, Str(t, r.ReadBytes(n)))
        End Select
        Throw New NotSupportedException("parameter type 0x" & t.ToString("X2") & " not supported")
    End Function

    Shared Function Str(t As Integer, d As Byte()) As Object
        If t = &HE7 OrElse t = &HEF OrElse t = &H63 Then Return Encoding.Unicode.GetString(d)
        If t = &HA5 OrElse t = &HAD OrElse t = &H22 Then Return d
        Return Encoding.Latin1.GetString(d)
    End Function

    Sub Exec(sql As String, ps As List(Of NpgsqlParameter), rpc As Boolean)
        Dim dn = If(rpc, &HFF, &HFD), more = If(rpc, 1, 0), bad = False, mark = o.Length
        Try
            ' The statement text reaches PostgreSQL unchanged; apart from the isnull and getdate
            ' functions created in Main, T-SQL that PostgreSQL does not accept fails here, though
            ' SQL Server would run it.
            Using c As New NpgsqlCommand(sql, pg, tx)
                If ps IsNot Nothing Then c.Parameters.AddRange(ps.ToArray())
                Using r = c.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then Result(r, dn) : mark = o.Length
                    Loop While r.NextResult()
                    Dim n = r.RecordsAffected
                    Done(dn, If(n >= 0, &H10, 0) Or more, 0, Math.Max(n, 0))
                End Using
            End Using
        Catch ex As Exception
            o.SetLength(mark) : Err(If(TryCast(ex, PostgresException)?.MessageText, ex.Message)) : Done(dn, 2 Or more, 0, 0) : bad = True
        End Try
        If rpc Then B(&H79) : w.Write(0) : Done(&HFE, If(bad, 2, 0), 0, 0)
    End Sub

    Shared Function Kind(t As Type) As Integer
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32 : Return 1
            Case TypeCode.Int64, TypeCode.UInt32 : Return 2
            Case TypeCode.Decimal : Return 3
            Case TypeCode.Double, TypeCode.Single : Return 4
            Case TypeCode.Boolean : Return 5
            Case TypeCode.DateTime : Return 6
        End Select
        If t Is GetType(DateOnly) Then Return 6
        Return If(t Is GetType(Byte()), 8, If(t Is GetType(Guid), 9, 7)) ' 7: anything else as text
    End Function

    Sub Result(r As NpgsqlDataReader, dn As Integer) ' one result set: COLMETADATA, ROWs, DONE
        Dim n = r.FieldCount, rows As New List(Of Object())
        Dim k(n - 1) As Integer, sc(n - 1) As Integer, big(n - 1) As Boolean
        While r.Read()
            Dim v(n - 1) As Object : r.GetValues(v) : rows.Add(v)
        End While
        For i = 0 To n - 1 ' decimal scale and string size are taken from the values
            k(i) = Kind(r.GetFieldType(i))
            For Each v In rows
                If v(i) Is DBNull.Value Then Continue For
                Select Case k(i)
                    Case 3 : sc(i) = Math.Max(sc(i), (Decimal.GetBits(v(i))(3) >> 16) And 255)
                    Case 7 : v(i) = v(i).ToString() : big(i) = big(i) OrElse CStr(v(i)).Length > 4000
                    Case 8 : big(i) = big(i) OrElse CType(v(i), Byte()).Length > 8000
                    Case 6 : If TypeOf v(i) Is DateOnly Then v(i) = CType(v(i), DateOnly).ToDateTime(TimeOnly.MinValue)
                End Select
            Next
        Next
        ' Unlike SQL Server, the columns' declared types are not sent: any type outside numbers,
        ' bit, dates, binary and GUID goes out as nvarchar text, and every decimal as precision
        ' 38.
        B(&H81) : w.Write(CShort(n))
        For i = 0 To n - 1
            w.Write(0) : w.Write(CShort(1))
            Select Case k(i)
                Case 1 : B(&H26) : B(4)
                Case 2 : B(&H26) : B(8)
                Case 3 : B(&H6A) : B(17) : B(38) : B(sc(i))
                Case 4 : B(&H6D) : B(8)
                Case 5 : B(&H68) : B(1)
                ' Dates, including PostgreSQL date columns, always go out as datetime2(7), so
                ' date-only values arrive as DateTime at midnight.
                Case 6 : B(&H2A) : B(7)
                Case 9 : B(&H24) : B(16)
                Case Else : B(If(k(i) = 7, &HE7, &HA5)) : w.Write(CUShort(If(big(i), &HFFFF, 8000))) : If k(i) = 7 Then w.Write(Coll)
            End Select
            BV(r.GetName(i))
        Next
        For Each v In rows
            B(&HD1)
            For i = 0 To n - 1
                Dim x = v(i), nul = x Is DBNull.Value
                If nul AndAlso (k(i) < 7 OrElse k(i) = 9) Then B(0) : Continue For
                Select Case k(i)
                    Case 1 : B(4) : w.Write(CInt(x))
                    Case 2 : B(8) : w.Write(CLng(x))
                    Case 3 : Dec(x, sc(i))
                    Case 4 : B(8) : w.Write(CDbl(x))
                    Case 5 : B(1) : B(If(CBool(x), 1, 0))
                    Case 6 : B(8) : w.Write(BitConverter.GetBytes(CDate(x).Ticks Mod TimeSpan.TicksPerDay), 0, 5) : w.Write(BitConverter.GetBytes(CDate(x).Ticks \ TimeSpan.TicksPerDay), 0, 3)
                    Case 9 : B(16) : w.Write(CType(x, Guid).ToByteArray())
                    Case Else : Var(x, big(i), k(i) = 7)
                End Select
            Next
        Next
        Done(dn, &H11, &HC1, rows.Count)
    End Sub

    Sub Dec(d As Decimal, s As Integer) ' 17 bytes: sign, 16-byte little-endian magnitude at scale s
        d = Math.Round(d, s)
        Dim g = Decimal.GetBits(d), t(12) As Byte, m(15) As Byte
        Buffer.BlockCopy(g, 0, t, 0, 12)
        Dim a = (New BigInteger(t) * BigInteger.Pow(10, s - ((g(3) >> 16) And 255))).ToByteArray()
        Array.Copy(a, m, Math.Min(a.Length, 16))
        B(17) : B(If(g(3) < 0, 0, 1)) : w.Write(m)
    End Sub

    Sub Var(x As Object, big As Boolean, str As Boolean) ' NVARCHAR/VARBINARY value, short or PLP
        If x Is DBNull.Value Then
            If big Then w.Write(-1L) Else w.Write(CUShort(&HFFFF))
            Return
        End If
        Dim b As Byte() = If(str, Encoding.Unicode.GetBytes(CStr(x)), CType(x, Byte()))
        If Not big Then w.Write(CUShort(b.Length)) : w.Write(b) : Return
        w.Write(CLng(b.Length))
        If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
        w.Write(0)
    End Sub
End Class
