' Stand-in for SQL Server: speaks TDS 7.4 (with MARS) as Mono's System.Data.SqlClient does and hands every statement to PostgreSQL.
' Each SQL Server database is the PostgreSQL database of the same name in lowercase; master is PostgreSQL's postgres.
' Usage: dotnet SqlServer.dll --port 14330 --password secret [--version 15.0.2000] [--pg "Host=/var/run/postgresql;Username=root"] (or env SQLSERVER_PG)
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Npgsql
Imports NpgsqlTypes

Module Program
    Public Pwd As String = "", PgBase As String = "Host=/var/run/postgresql;Username=root"
    Public Ver As Version = Reflection.Assembly.GetExecutingAssembly().GetName().Version

    Sub Main(args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim port = 14330
        PgBase = If(Environment.GetEnvironmentVariable("SQLSERVER_PG"), PgBase)
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--password" : Pwd = args(i + 1)
                Case "--pg" : PgBase = args(i + 1)
                Case "--version" : Ver = New Version(args(i + 1))
            End Select
        Next
        Dim l As New TcpListener(IPAddress.Loopback, port)
        l.Start()
        Console.WriteLine($"SQL Server stand-in {Ver.ToString(3)} listening on 127.0.0.1:{port}")
        Do
            Dim c = l.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New Conn(c).Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub
End Module

' TYPE_INFO of a parameter or column: token, max length, scale
Class TI
    Public Tok As Byte, Len As Integer, Sc As Byte
    Sub New(t As Byte, l As Integer, Optional s As Integer = 0)
        Tok = t : Len = l : Sc = CByte(s)
    End Sub
End Class

Class Prm
    Public Name As String, Out As Boolean, T As TI, V As Object
End Class

' A MARS session (or the plain connection, id -1): the request being received and the SMUX counters
Class Sess
    Public Msg As New MemoryStream, Seq As UInteger, Sent As UInteger
End Class

Class Conn
    Shared ReadOnly Coll As Byte() = {9, 4, &HD0, 0, &H34} ' SQL_Latin1_General_CP1_CI_AS
    Const OQ = "(?=(?:[^']*'[^']*')*[^']*$)" ' outside string literals
    Const RO As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    ReadOnly Tcp As TcpClient, S As NetworkStream, Ss As New Dictionary(Of Integer, Sess)
    Dim Pg As NpgsqlConnection, Pkt As Integer = 4096, PktId As Byte, Closing As Boolean

    Sub New(c As TcpClient)
        Tcp = c : S = c.GetStream() : Ss(-1) = New Sess
    End Sub

    Function Rd(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        S.ReadExactly(b, 0, n)
        Return b
    End Function

    Sub Run()
        Try
            Do Until Closing
                Dim h = Rd(8)
                If h(0) = &H53 Then ' SMUX
                    Dim h2 = Rd(8), sid = BitConverter.ToUInt16(h, 2)
                    Dim d = Rd(BitConverter.ToInt32(h, 4) - 16)
                    Select Case h(1)
                        Case 1 : Ss(sid) = New Sess
                        Case 4 : Ss.Remove(sid)
                        Case 8
                            Ss(sid).Seq = BitConverter.ToUInt32(h2, 0)
                            Dim o = 0
                            While o < d.Length
                                Dim n = d(o + 2) * 256 + d(o + 3)
                                Take(sid, d, o, n)
                                o += n
                            End While
                    End Select
                Else
                    Dim n = h(2) * 256 + h(3)
                    Take(-1, h.Concat(Rd(n - 8)).ToArray(), 0, n)
                End If
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is EndOfStreamException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            Tcp.Close()
            Pg?.Dispose()
        End Try
    End Sub

    ' One TDS packet of session sid: collects the message, answers it once complete
    Sub Take(sid As Integer, b As Byte(), o As Integer, n As Integer)
        Dim se = Ss(sid)
        se.Msg.Write(b, o + 8, n - 8)
        If (b(o + 1) And 1) = 0 Then
            If sid >= 0 Then Smux(sid, 2, {})
            Return
        End If
        Dim p = se.Msg.ToArray()
        se.Msg.SetLength(0)
        Dim m As New MemoryStream, w As New BinaryWriter(m)
        Try
            Handle(b(o), p, w)
        Catch ex As Exception
            m.SetLength(0)
            Err(w, 50000, 16, ex.Message)
            Done(w, &HFD, 2, 0, 0)
        End Try
        Send(sid, m.ToArray())
    End Sub

    Sub Send(sid As Integer, d As Byte())
        Dim o = 0
        Do
            Dim n = Math.Min(Pkt - 8, d.Length - o)
            Dim f(n + 7) As Byte
            f(0) = 4 : f(1) = CByte(If(o + n = d.Length, 1, 0)) : f(2) = CByte((n + 8) >> 8) : f(3) = CByte((n + 8) And 255)
            f(5) = 51 : f(6) = PktId : PktId = CByte((PktId + 1) And 255)
            Buffer.BlockCopy(d, o, f, 8, n)
            If sid >= 0 Then Smux(sid, 8, f) Else S.Write(f, 0, f.Length)
            o += n
        Loop While o < d.Length
    End Sub

    ' SMUX packet; its window lets the client send 8 more packets on that session
    Sub Smux(sid As Integer, flags As Byte, d As Byte())
        Dim se = Ss(sid), m As New MemoryStream, w As New BinaryWriter(m)
        w.Write(CByte(&H53)) : w.Write(flags) : w.Write(CUShort(sid)) : w.Write(16 + d.Length)
        w.Write(se.Sent) : w.Write(se.Seq + 8UI) : w.Write(d)
        If flags = 8 Then se.Sent += 1UI
        S.Write(m.ToArray())
    End Sub

    Sub Handle(typ As Byte, p As Byte(), w As BinaryWriter)
        Select Case typ
            Case &H12 ' PRELOGIN: no encryption, MARS as asked
                Dim o = 0, mars As Byte = 0
                While p(o) <> &HFF
                    If p(o) = 4 Then mars = p(p(o + 1) * 256 + p(o + 2))
                    o += 5
                End While
                w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                        CByte(Ver.Major), CByte(Ver.Minor), CByte(Ver.Build >> 8), CByte(Ver.Build And 255), 0, 0, 2, 0, mars})
            Case &H10 : Login(p, w)
            Case 1 : Exec(Encoding.Unicode.GetString(p, BitConverter.ToInt32(p, 0), p.Length - BitConverter.ToInt32(p, 0)), New List(Of Prm), w, False)
            Case 3 : Rpc(p, w)
            Case 6 : Done(w, &HFD, &H20, 0, 0) ' attention: everything was already sent
            Case Else : Throw New NotSupportedException($"TDS message type {typ} is not supported")
        End Select
    End Sub

    Sub Login(p As Byte(), w As BinaryWriter)
        Dim F = Function(at As Integer) p.Skip(BitConverter.ToUInt16(p, at)).Take(BitConverter.ToUInt16(p, at + 2) * 2).ToArray()
        Pkt = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(p, 8)))
        Dim user = Encoding.Unicode.GetString(F(40)), db = Encoding.Unicode.GetString(F(68))
        Dim pw = Encoding.Unicode.GetString(F(44).Select(Function(b) CByte(((b Xor &HA5) >> 4) Or (((b Xor &HA5) And 15) << 4))).ToArray())
        Closing = True
        ' Only the sa login with the configured password gets in, where SQL Server would check any
        ' login it knows.
        If Not user.Equals("sa", StringComparison.OrdinalIgnoreCase) OrElse pw <> Pwd Then
            Err(w, 18456, 14, $"Login failed for user '{user}'.")
            Done(w, &HFD, 2, 0, 0)
            Return
        End If
        If db = "" Then db = "master"
        Dim pgdb = db.ToLowerInvariant()
        Try
            Pg = New NpgsqlConnection($"{PgBase};Pooling=false;Database={If(pgdb = "master", "postgres", pgdb)}")
            Pg.Open()
            ' Of SQL Server's system views only sysdatabases is made, and it has only the name and
            ' dbid columns.
            Using c As New NpgsqlCommand("SET DateStyle='ISO, MDY'; CREATE TEMP VIEW sysdatabases AS SELECT (CASE datname WHEN 'postgres' THEN 'master' ELSE datname END)::text AS name, oid::int AS dbid FROM pg_database WHERE NOT datistemplate", Pg)
                c.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Err(w, 4060, 11, $"Cannot open database ""{db}"" requested by the login. The login failed. ({ex.Message})")
            Done(w, &HFD, 2, 0, 0)
            Return
        End Try
        Closing = False
        Tok(w, &HE3, CByte(1), db, "master")
        Tok(w, &HE3, CByte(7), CByte(5), Coll, CByte(0))
        Tok(w, &HE3, CByte(4), Pkt.ToString(), "4096")
        Tok(w, &HAD, CByte(1), New Byte() {&H74, 0, 0, 4}, "SQL Server stand-in",
            New Byte() {CByte(Ver.Major), CByte(Ver.Minor), CByte(Ver.Build >> 8), CByte(Ver.Build And 255)})
        Done(w, &HFD, 0, 0, 0)
    End Sub

    Sub Rpc(p As Byte(), w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(p))
        r.BaseStream.Position = BitConverter.ToInt32(p, 0)
        Dim nl = r.ReadUInt16(), proc = If(nl = &HFFFF, r.ReadUInt16().ToString(), Encoding.Unicode.GetString(r.ReadBytes(nl * 2)))
        r.ReadUInt16()
        Dim ps As New List(Of Prm)
        While r.BaseStream.Position < p.Length AndAlso p(CInt(r.BaseStream.Position)) < &H80
            Dim x As New Prm With {.Name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))}
            x.Out = (r.ReadByte() And 1) = 1
            x.T = RdTI(r)
            x.V = RdV(r, x.T)
            ps.Add(x)
        End While
        ' Any procedure other than sp_executesql, by name or as id 10, is refused, where SQL
        ' Server would run it.
        If proc <> "10" AndAlso Not proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException($"Procedure {proc} is not supported")
        Dim sql = CStr(ps(0).V)
        ps.RemoveRange(0, Math.Min(2, ps.Count))
        Exec(sql, ps, w, True)
    End Sub

    Shared Function RdTI(r As BinaryReader) As TI
        Dim t As New TI(r.ReadByte(), 0)
        Select Case t.Tok
            Case &H26, &H68, &H6D, &H6F : t.Len = r.ReadByte()
            Case &H6A, &H6C : t.Len = r.ReadByte() : r.ReadByte() : t.Sc = r.ReadByte()
            Case &HE7, &HA7, &HEF, &HAF : t.Len = r.ReadUInt16() : r.ReadBytes(5)
            Case &HA5, &HAD : t.Len = r.ReadUInt16()
            Case &H63, &H23 : t.Len = r.ReadInt32() : r.ReadBytes(5)
            Case &H22 : t.Len = r.ReadInt32()
            ' Parameters of types such as uniqueidentifier, date, time, datetime2 or
            ' datetimeoffset are refused here, though SQL Server accepts them.
            Case Else : Throw New NotSupportedException($"Parameter type 0x{t.Tok:X2} is not supported")
        End Select
        Return t
    End Function

    Shared Function RdV(r As BinaryReader, t As TI) As Object
        Dim d As Byte(), n As Integer
        Select Case t.Tok
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD
                If t.Len = &HFFFF Then ' PLP
                    If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                    Dim m As New MemoryStream
                    n = r.ReadInt32()
                    While n > 0
                        m.Write(r.ReadBytes(n))
                        n = r.ReadInt32()
                    End While
                    d = m.ToArray()
                Else
                    n = r.ReadUInt16()
                    If n = &HFFFF Then Return DBNull.Value
                    d = r.ReadBytes(n)
                End If
            Case &H63, &H23, &H22
                n = r.ReadInt32()
                If n = -1 Then Return DBNull.Value
                d = r.ReadBytes(n)
            Case Else
                n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                d = r.ReadBytes(n)
        End Select
        Select Case t.Tok
            Case &H26
                Select Case n
                    Case 1, 2 : Return If(n = 1, CShort(d(0)), BitConverter.ToInt16(d, 0))
                    Case 4 : Return BitConverter.ToInt32(d, 0)
                    Case Else : Return BitConverter.ToInt64(d, 0)
                End Select
            Case &H68 : Return CShort(d(0)) ' bit columns are smallint in PostgreSQL
            Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(d, 0)), BitConverter.ToDouble(d, 0))
            Case &H6F
                If n = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(d, 0)).AddMinutes(BitConverter.ToUInt16(d, 2))
                Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(d, 0)).AddMilliseconds(Math.Floor(BitConverter.ToUInt32(d, 4) / 0.3 + 0.5))
            Case &H6A, &H6C
                Dim v = CType(New BigInteger(d.Skip(1).Concat({CByte(0)}).ToArray()), Decimal) * New Decimal(1, 0, 0, False, t.Sc)
                Return If(d(0) = 0, -v, v)
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(d)
            Case &HA7, &HAF, &H23 : Return Encoding.GetEncoding(1252).GetString(d)
        End Select
        Return d
    End Function

    ' Runs a batch statement by statement; an error stops it (as a batch-aborting error would)
    Sub Exec(sql As String, ps As List(Of Prm), w As BinaryWriter, rpc As Boolean)
        Dim tk As Byte = CByte(If(rpc, &HFF, &HFD)), st = 0
        For Each q In SplitSql(sql)
            Try
                RunStmt(q, ps, w, tk)
            Catch ex As Exception
                ' Every failure is reported as error 50000 with severity 16 and PostgreSQL's
                ' message text, not with SQL Server's own numbers and wording.
                Err(w, 50000, 16, If(TryCast(ex, PostgresException)?.MessageText, ex.Message))
                Done(w, tk, 3, 0, 0)
                st = 2
                Exit For
            End Try
        Next
        If rpc Then
            w.Write(CByte(&H79)) : w.Write(0)
            For i = 0 To ps.Count - 1
                If Not ps(i).Out Then Continue For
                Dim t = ps(i).T
                If t.Tok = &H6F Then t.Len = 8
                If Array.IndexOf(New Byte() {&H26, &H68, &H6D, &H6F, &H6A, &H6C, &HE7, &HA7, &HEF, &HAF}, t.Tok) < 0 Then t = New TI(&HE7, 8000)
                w.Write(CByte(&HAC)) : w.Write(CUShort(i + 2)) : BV(w, ps(i).Name) : w.Write(CByte(1)) : w.Write(0) : w.Write(0US)
                WTI(w, t)
                WV(w, t, ps(i).V)
            Next
            Done(w, &HFE, st, 0, 0)
        Else
            Done(w, &HFD, st, 0, 0)
        End If
    End Sub

    Sub RunStmt(q As String, ps As List(Of Prm), w0 As BinaryWriter, tk As Byte)
        Dim tgt As Prm = Nothing
        Dim m = Regex.Match(q, "^\s*(?:SELECT|SET)\s+@(\w+)\s*=(.*)$", RO) ' SELECT @x = expr: sets a variable
        If m.Success Then
            ' Only the first variable named is assigned, from the first column of the last row,
            ' where SQL Server assigns each variable in the list.
            tgt = Find(ps, m.Groups(1).Value)
            If tgt Is Nothing Then Throw New ArgumentException($"Must declare the scalar variable ""@{m.Groups(1).Value}"".")
            q = "SELECT " & m.Groups(2).Value
        End If
        q = Rewrite(q)
        Dim ms As New MemoryStream, w As New BinaryWriter(ms)
        Using c As New NpgsqlCommand(q, Pg)
            For Each n In Regex.Matches(q, "(?<![@\w])@(\w+)").Select(Function(x) x.Groups(1).Value).Distinct(StringComparer.OrdinalIgnoreCase)
                Dim p = Find(ps, n)
                If p Is Nothing Then Continue For
                Dim np As New NpgsqlParameter(n, If(p.V, DBNull.Value))
                If TypeOf np.Value Is String OrElse TypeOf np.Value Is DBNull Then np.NpgsqlDbType = NpgsqlDbType.Unknown
                If TypeOf np.Value Is Date Then np.NpgsqlDbType = NpgsqlDbType.Timestamp
                c.Parameters.Add(np)
            Next
            Dim rows As New List(Of Object())
            Using r = c.ExecuteReader()
                Dim nf = r.FieldCount
                While r.Read()
                    Dim v(nf - 1) As Object
                    r.GetValues(v)
                    rows.Add(v)
                End While
                If tgt IsNot Nothing Then
                    If rows.Count > 0 Then tgt.V = rows.Last()(0)
                    Done(w, tk, 1, 0, 0)
                ElseIf nf > 0 Then
                    Dim ts(nf - 1) As TI
                    w.Write(CByte(&H81)) : w.Write(CUShort(nf))
                    For i = 0 To nf - 1
                        Dim k = i
                        ts(i) = ColTI(r.GetFieldType(i), rows.Select(Function(x) x(k)))
                        w.Write(0) : w.Write(1US)
                        WTI(w, ts(i))
                        BV(w, r.GetName(i))
                    Next
                    For Each v In rows
                        w.Write(CByte(&HD1))
                        For i = 0 To nf - 1
                            WV(w, ts(i), v(i))
                        Next
                    Next
                    Done(w, tk, &H11, &HC1, rows.Count)
                Else
                    r.Close()
                    Done(w, tk, If(r.RecordsAffected >= 0, &H11, 1), 0, Math.Max(0, r.RecordsAffected))
                End If
            End Using
        End Using
        w0.Write(ms.ToArray())
    End Sub

    Shared Function Find(ps As List(Of Prm), n As String) As Prm
        Return ps.FirstOrDefault(Function(x) x.Name.TrimStart("@"c).Equals(n, StringComparison.OrdinalIgnoreCase))
    End Function

    ' Statements of a batch, split on ; outside literals and comments
    Shared Function SplitSql(s As String) As List(Of String)
        ' Statements are split only at semicolons, so two statements with none between them reach
        ' PostgreSQL as one command, although SQL Server needs no separator.
        Dim l As New List(Of String), b = 0, q = ChrW(0), i = 0
        While i < s.Length
            Dim c = s(i)
            If q <> ChrW(0) Then
                If c = q Then q = ChrW(0)
            ElseIf c = "'"c OrElse c = """"c Then
                q = c
            ElseIf c = "-"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "-"c Then
                i = s.IndexOf(ChrW(10), i)
                If i < 0 Then i = s.Length
            ElseIf c = ";"c Then
                l.Add(s.Substring(b, i - b)) : b = i + 1
            End If
            i += 1
        End While
        l.Add(s.Substring(Math.Min(b, s.Length)))
        Return l.Select(Function(x) Regex.Replace(x, "^(\s*--[^\n]*)+", "")).Where(Function(x) x.Trim() <> "").ToList()
    End Function

    ' T-SQL that PostgreSQL lacks, rewritten
    Shared Function Rewrite(q As String) As String
        Dim RX = Function(s As String, p As String, r As String) Regex.Replace(s, p, r, RO)
        ' Database and dbo prefixes are dropped, so db.dbo.t or db..t names the table in the
        ' connected database, not in db as SQL Server would.
        q = RX(q, "(?:\b\w+\.dbo\.|\bdbo\.|\b\w+\.\.)" & OQ, "")
        ' lastval() is the last sequence value drawn anywhere in the PostgreSQL session, so unlike
        ' SCOPE_IDENTITY it also reflects sequences advanced by triggers or for other tables.
        q = RX(q, "(?:@@IDENTITY\b|\bSCOPE_IDENTITY\s*\(\s*\))" & OQ, "lastval()")
        ' Only ProductVersion gives a value, the configured version, and every other property
        ' reads as NULL.
        q = Regex.Replace(q, "\bSERVERPROPERTY\s*\(\s*'(\w+)'\s*\)", Function(m As Match) If(m.Groups(1).Value.ToLower() = "productversion", $"'{Ver.ToString(3)}'", "NULL"), RO)
        q = RX(q, "\bDESC\b(?!\s+NULLS)" & OQ, "DESC NULLS LAST") ' NULLs sort first in SQL Server
        q = RX(q, "^\s*DELETE\s+(?:FROM\s+)?(\w+)\s+(FROM\b.*)$", "DELETE FROM $1 WHERE ctid IN (SELECT $1.ctid $2)")
        ' WITH (FORCE) ends other connections to the database, where SQL Server refuses to drop
        ' one that is in use.
        q = RX(q, "^\s*DROP\s+DATABASE\s+(\w+)\s*$", "DROP DATABASE $1 WITH (FORCE)")
        If Regex.IsMatch(q, "^\s*(CREATE|ALTER)\s+TABLE\b", RO) Then
            ' tinyint and smallint columns become integer, so they read back as INT rather than as
            ' their declared type.
            q = RX(q, "\b(tiny|small)int\b" & OQ, "integer")
            q = RX(q, "\bbit\b" & OQ, "smallint") ' smallint is what comes back as BIT
            ' datetime2 and smalldatetime become timestamp and read back as datetime, in its
            ' 1/300-second steps.
            q = RX(q, "\b(?:small)?datetime2?\b" & OQ, "timestamp")
            q = RX(q, "\b(?:n?varchar\s*\(\s*max\s*\)|ntext)" & OQ, "text")
            q = RX(q, "\bnvarchar\b" & OQ, "varchar")
            q = RX(q, "\bnchar\b" & OQ, "char")
            ' money columns therefore read back as decimal rather than as money.
            q = RX(q, "\b(?:small)?money\b" & OQ, "numeric(19,4)")
            ' GENERATED BY DEFAULT lets an insert give an explicit identity value without SET
            ' IDENTITY_INSERT, which SQL Server requires.
            q = RX(q, "\bIDENTITY\s*\(\s*(-?\d+)\s*,\s*(-?\d+)\s*\)" & OQ, "GENERATED BY DEFAULT AS IDENTITY (START WITH $1 INCREMENT BY $2)")
            q = RX(q, "\bIDENTITY\b(?!\s*\()" & OQ, "GENERATED BY DEFAULT AS IDENTITY")
        End If
        Return q
    End Function

    ' Column type sent for a .NET type coming from PostgreSQL
    Shared Function ColTI(t As Type, vs As IEnumerable(Of Object)) As TI
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Int16, TypeCode.Boolean : Return New TI(&H68, 1)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int32 : Return New TI(&H26, 4)
            Case TypeCode.Int64 : Return New TI(&H26, 8)
            Case TypeCode.Single, TypeCode.Double : Return New TI(&H6D, 8)
            Case TypeCode.Decimal : Return New TI(&H6A, 17, Math.Min(38, vs.OfType(Of Decimal).Select(Function(d) d.Scale).DefaultIfEmpty().Max()))
            Case TypeCode.DateTime : Return New TI(&H6F, 8)
        End Select
        ' time and datetimeoffset values are sent as datetime: a time lands on 1900-01-01 and an
        ' offset value is turned into local time.
        If t Is GetType(TimeSpan) OrElse t Is GetType(DateTimeOffset) Then Return New TI(&H6F, 8)
        ' Every other value, char and varchar included, is sent as nvarchar, of length 8000 or
        ' max.
        Return New TI(&HE7, If(vs.Any(Function(v) Convert.ToString(v, CultureInfo.InvariantCulture).Length > 4000), &HFFFF, 8000))
    End Function

    Shared Sub WTI(w As BinaryWriter, t As TI)
        w.Write(t.Tok)
        Select Case t.Tok
            Case &H6A, &H6C : w.Write(CByte(17)) : w.Write(CByte(38)) : w.Write(t.Sc)
            Case &HE7, &HA7, &HEF, &HAF : w.Write(CUShort(t.Len)) : w.Write(Coll)
            Case Else : w.Write(CByte(t.Len))
        End Select
    End Sub

    Shared Sub WV(w As BinaryWriter, t As TI, v As Object)
        Dim chr = t.Tok = &HE7 OrElse t.Tok = &HA7 OrElse t.Tok = &HEF OrElse t.Tok = &HAF, plp = chr AndAlso t.Len = &HFFFF
        If v Is Nothing OrElse TypeOf v Is DBNull Then
            If plp Then
                w.Write(ULong.MaxValue)
            ElseIf chr Then
                w.Write(UShort.MaxValue)
            Else
                w.Write(CByte(0))
            End If
            Return
        End If
        Select Case t.Tok
            Case &H26
                Dim l = Convert.ToInt64(v)
                w.Write(CByte(t.Len))
                Select Case t.Len
                    Case 1 : w.Write(CByte(l))
                    Case 2 : w.Write(CShort(l))
                    Case 4 : w.Write(CInt(l))
                    Case Else : w.Write(l)
                End Select
            Case &H68 : w.Write(CByte(1)) : w.Write(Convert.ToBoolean(v))
            Case &H6D
                w.Write(CByte(t.Len))
                If t.Len = 4 Then w.Write(Convert.ToSingle(v)) Else w.Write(Convert.ToDouble(v))
            Case &H6F
                Dim d As Date
                If TypeOf v Is TimeSpan Then
                    d = New Date(1900, 1, 1) + CType(v, TimeSpan)
                ElseIf TypeOf v Is DateTimeOffset Then
                    d = CType(v, DateTimeOffset).LocalDateTime
                Else
                    d = Convert.ToDateTime(v)
                    If d.Kind = DateTimeKind.Utc Then d = d.ToLocalTime()
                End If
                Dim days = (d.Date - New Date(1900, 1, 1)).Days, tt = CLng(Math.Round(d.TimeOfDay.Ticks * 3 / 100000.0))
                If tt >= 25920000 Then days += 1 : tt = 0
                w.Write(CByte(8)) : w.Write(days) : w.Write(CUInt(tt))
            Case &H6A, &H6C
                Dim dv = Math.Round(Convert.ToDecimal(v), t.Sc)
                Dim b = (BigInteger.Parse(Math.Abs(dv).ToString(CultureInfo.InvariantCulture).Replace(".", "")) * BigInteger.Pow(10, t.Sc - dv.Scale)).ToByteArray()
                w.Write(CByte(17)) : w.Write(CByte(If(dv < 0, 0, 1))) : w.Write(b.Concat(New Byte(15) {}).Take(16).ToArray())
            Case Else
                Dim b = If(t.Tok = &HA7 OrElse t.Tok = &HAF, Encoding.GetEncoding(1252), Encoding.Unicode).GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture))
                If plp Then
                    w.Write(CULng(b.Length))
                    If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                    w.Write(0)
                Else
                    w.Write(CUShort(b.Length)) : w.Write(b)
                End If
        End Select
    End Sub

    Shared Sub BV(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ' A token with a length: parts are bytes, byte arrays or B_VARCHAR strings
    Shared Sub Tok(w As BinaryWriter, code As Byte, ParamArray a As Object())
        Dim m As New MemoryStream, b As New BinaryWriter(m)
        For Each x In a
            If TypeOf x Is String Then BV(b, CStr(x)) Else If TypeOf x Is Byte Then b.Write(CByte(x)) Else b.Write(CType(x, Byte()))
        Next
        w.Write(code) : w.Write(CUShort(m.Length)) : w.Write(m.ToArray())
    End Sub

    Shared Sub Err(w As BinaryWriter, num As Integer, cls As Byte, msg As String)
        Dim b = BitConverter.GetBytes(num).Concat({CByte(1), cls}).Concat(BitConverter.GetBytes(CUShort(msg.Length))).Concat(Encoding.Unicode.GetBytes(msg))
        Tok(w, &HAA, b.ToArray(), "SqlServer", "", BitConverter.GetBytes(1))
    End Sub

    Shared Sub Done(w As BinaryWriter, tk As Byte, st As Integer, cmd As Integer, n As Long)
        w.Write(tk) : w.Write(CUShort(st)) : w.Write(CUShort(cmd)) : w.Write(n)
    End Sub
End Class
