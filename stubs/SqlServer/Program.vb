' Stands in for Microsoft SQL Server: speaks TDS 7.4 (MS-TDS) on a TCP port far enough for the project's
' System.Data.SqlClient callers and runs their T-SQL on PostgreSQL (see Sql.vb). Written from the project's callers.
' Settings (argument or environment variable): --listen / SQLSERVER_LISTEN (default 127.0.0.1:1433),
' --pghost / PGHOST (127.0.0.1), --pgport / PGPORT (5432), --pguser / PGUSER (postgres), --pgpassword / PGPASSWORD.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Threading

Module Program
    Public PgBase As String

    Function Setting(args As String(), name As String, env As String, def As String) As String
        Dim i = Array.IndexOf(args, "--" & name)
        If i >= 0 AndAlso i + 1 < args.Length Then Return args(i + 1)
        Return If(Environment.GetEnvironmentVariable(env), def)
    End Function

    Sub Main(args As String())
        Dim listen = Setting(args, "listen", "SQLSERVER_LISTEN", "127.0.0.1:1433").Split(":"c)
        PgBase = $"Host={Setting(args, "pghost", "PGHOST", "127.0.0.1")};Port={Setting(args, "pgport", "PGPORT", "5432")};" &
                 $"Username={Setting(args, "pguser", "PGUSER", "postgres")};Password={Setting(args, "pgpassword", "PGPASSWORD", "")}"
        Dim l As New TcpListener(IPAddress.Parse(listen(0)), CInt(listen(1)))
        l.Start()
        Console.WriteLine($"listening on {listen(0)}:{listen(1)}")
        Do
            Dim c = l.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New Session(c).Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub
End Module

' One client connection: TDS packets in, token streams out.
Partial Class Session
    ReadOnly client As TcpClient, net As NetworkStream
    Dim packetSize As Integer = 4096, packetId As Byte
    Dim outBuf As New MemoryStream
    Dim w As New BinaryWriter(outBuf, Encoding.Unicode)
    Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub New(c As TcpClient)
        client = c : net = c.GetStream()
    End Sub

    Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                ' A reset-connection flag gets only the ENVCHANGE acknowledgement here and nothing
                ' in the session is reset, whereas SQL Server resets the session's state before
                ' running the request that carries the flag.
                If (status And &H18) <> 0 Then w.Write(CByte(&HE3)) : w.Write(CUShort(3)) : w.Write(New Byte() {18, 0, 0}) ' reset ack
                Select Case type
                    Case &H12 : Prelogin()
                    Case &H10 : Login(msg)
                    Case 1 : Batch(Encoding.Unicode.GetString(msg, HeadersLen(msg), msg.Length - HeadersLen(msg)))
                    Case 3 : Rpc(New BinaryReader(New MemoryStream(msg, HeadersLen(msg), msg.Length - HeadersLen(msg)), Encoding.Unicode))
                    Case 6 : Done(&HFD, &H20, 0)
                End Select
                Flush()
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            pg?.Dispose()
            client.Close()
        End Try
    End Sub

    Shared Function HeadersLen(m As Byte()) As Integer
        Return BitConverter.ToInt32(m, 0)
    End Function

    Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim all As New MemoryStream, h(7) As Byte, first = True
        Do
            If Not ReadFull(h) Then Return Nothing
            If first Then type = h(0) : status = h(1) : first = False
            Dim body((h(2) * 256 + h(3)) - 9) As Byte
            If Not ReadFull(body) Then Return Nothing
            all.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return all.ToArray()
        Loop
    End Function

    Function ReadFull(b As Byte()) As Boolean
        Dim n = 0
        While n < b.Length
            Dim k = net.Read(b, n, b.Length - n)
            If k = 0 Then Return False
            n += k
        End While
        Return True
    End Function

    ' Sends the buffered token stream as tabular-result packets (type 4).
    Sub Flush(Optional size As Integer = 0)
        Dim data = outBuf.ToArray(), max = If(size > 0, size, packetSize) - 8, pos = 0
        outBuf.SetLength(0)
        If data.Length = 0 Then Return
        Do
            Dim n = Math.Min(max, data.Length - pos)
            Dim last = pos + n >= data.Length
            Dim h As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 51, packetId, 0}
            packetId = CByte((packetId + 1) And 255)
            net.Write(h, 0, 8) : net.Write(data, pos, n)
            pos += n
        Loop Until pos >= data.Length
    End Sub

    ''' <summary>
    ''' Encryption is always refused, so a client that requires it cannot connect, while SQL Server
    ''' can negotiate TLS during prelogin.
    ''' </summary>
    Sub Prelogin()
        ' options VERSION, ENCRYPTION (ENCRYPT_NOT_SUP = 2), INSTOPT, MARS; then terminator
        w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                            16, 0, 3, &HE8, 0, 0, 2, 0, 0})
    End Sub

    ''' <summary>
    ''' Only the packet size and the database name are read from the login packet; the user name and
    ''' password are never checked, whereas SQL Server rejects bad credentials with error 18456.
    ''' </summary>
    Sub Login(m As Byte())
        packetSize = Math.Min(32767, Math.Max(512, BitConverter.ToInt32(m, 8)))
        Dim db = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2)
        ' An empty database name opens postgres and any name is lowercased, where SQL Server would
        ' use the login's default database.
        If db = "" Then db = "postgres"
        Try
            OpenDb(db.ToLowerInvariant())
        Catch ex As Exception
            ErrorToken(ex, 18456) : Done(&HFD, 2, 0) : Flush(4096) : Return
        End Try
        EnvChange(1, db, "master")
        w.Write(CByte(&HE3)) : w.Write(CUShort(8)) : w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
        Dim prog = "SqlServer"
        w.Write(CByte(&HAD)) : w.Write(CUShort(1 + 4 + 1 + prog.Length * 2 + 4)) : w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4}) : BVarChar(prog) : w.Write(New Byte() {16, 0, 3, &HE8})
        EnvChange(4, packetSize.ToString(), "4096")
        Done(&HFD, 0, 0)
        Flush(4096)
    End Sub

    Sub EnvChange(type As Byte, nv As String, ov As String)
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + (nv.Length + ov.Length) * 2)) : w.Write(type) : BVarChar(nv) : BVarChar(ov)
    End Sub

    Sub BVarChar(s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub Done(token As Byte, status As Integer, count As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(&HC1)) : w.Write(count)
    End Sub

    ''' <summary>
    ''' Every failure after login carries number 50000, class 16 and state 1, so a caller testing
    ''' SqlException.Number sees 50000 rather than SQL Server's own error numbers.
    ''' </summary>
    Sub ErrorToken(ex As Exception, Optional number As Integer = 50000)
        Dim msg = If(TryCast(ex, Npgsql.PostgresException)?.MessageText, ex.Message)
        If msg.Length > 4000 Then msg = msg.Substring(0, 4000)
        Dim srv = "SqlServer"
        w.Write(CByte(&HAA)) : w.Write(CUShort(4 + 1 + 1 + 2 + msg.Length * 2 + 1 + srv.Length * 2 + 1 + 4))
        w.Write(number) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CUShort(msg.Length)) : w.Write(Encoding.Unicode.GetBytes(msg)) : BVarChar(srv) : BVarChar("") : w.Write(1)
    End Sub

    ' ---- value encoding. Kinds: i2 i4 i8 b f4 f8 d dt s (nvarchar(max), PLP) ----
    Shared Function KindOf(t As Type) As String
        Select Case t
            Case GetType(Integer) : Return "i4"
            Case GetType(Long) : Return "i8"
            Case GetType(Short) : Return "i2"
            Case GetType(Boolean) : Return "b"
            Case GetType(Decimal) : Return "d"
            Case GetType(Double) : Return "f8"
            Case GetType(Single) : Return "f4"
            Case GetType(DateTime), GetType(DateOnly) : Return "dt"
            Case Else : Return "s"
        End Select
    End Function

    Sub TypeInfo(kind As String, scale As Integer)
        Select Case kind
            Case "i2", "i4", "i8" : w.Write(CByte(&H26)) : w.Write(CByte(CInt(kind.Substring(1))))
            Case "b" : w.Write(CByte(&H68)) : w.Write(CByte(1))
            Case "f4", "f8" : w.Write(CByte(&H6D)) : w.Write(CByte(CInt(kind.Substring(1))))
            ' Decimal columns always report precision 38 and the largest scale found among the
            ' rows, not a declared precision as SQL Server reports.
            Case "d" : w.Write(New Byte() {&H6C, 17, 38, CByte(scale)})
            ' Every DateTime or DateOnly value goes out as an 8-byte datetime rounded to 1/300
            ' second, so a date-only value arrives as datetime at midnight, unlike SQL Server's
            ' date and datetime2 types.
            Case "dt" : w.Write(CByte(&H6F)) : w.Write(CByte(8))
            ' Any other .NET type, GUIDs and byte arrays included, is sent as nvarchar(max) text
            ' made by Convert.ToString, where SQL Server would send uniqueidentifier or varbinary.
            Case Else : w.Write(CByte(&HE7)) : w.Write(CUShort(&HFFFF)) : w.Write(Collation)
        End Select
    End Sub

    Shared Function ScaleOf(v As Object) As Integer
        Return If(TypeOf v Is Decimal, (Decimal.GetBits(CDec(v))(3) >> 16) And 255, 0)
    End Function

    Sub Value(kind As String, scale As Integer, v As Object)
        If v Is Nothing OrElse v Is DBNull.Value Then
            If kind = "s" Then w.Write(ULong.MaxValue) Else w.Write(CByte(0))
            Return
        End If
        Select Case kind
            Case "i2" : w.Write(CByte(2)) : w.Write(CShort(v))
            Case "i4" : w.Write(CByte(4)) : w.Write(CInt(v))
            Case "i8" : w.Write(CByte(8)) : w.Write(CLng(v))
            Case "b" : w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
            Case "f4" : w.Write(CByte(4)) : w.Write(CSng(v))
            Case "f8" : w.Write(CByte(8)) : w.Write(CDbl(v))
            Case "d"
                Dim d = CDec(v), bits = Decimal.GetBits(d)
                Dim mant = New BigInteger(New Decimal(bits(0), bits(1), bits(2), False, 0)) * BigInteger.Pow(10, scale - ScaleOf(d))
                Dim b = mant.ToByteArray()
                w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1))) : w.Write(b) : w.Write(New Byte(15 - b.Length) {})
            Case "dt"
                Dim dt = If(TypeOf v Is DateOnly, CType(v, DateOnly).ToDateTime(TimeOnly.MinValue), CDate(v))
                If dt.Kind = DateTimeKind.Utc Then dt = dt.ToLocalTime()
                Dim days = (dt.Date - New DateTime(1900, 1, 1)).Days, t = CLng(Math.Round((dt - dt.Date).Ticks * 300.0 / 10000000.0))
                If t >= 25920000 Then days += 1 : t = 0
                w.Write(CByte(8)) : w.Write(days) : w.Write(CUInt(t))
            Case Else
                Dim b = Encoding.Unicode.GetBytes(If(TypeOf v Is DateTime, CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff"), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
                w.Write(CULng(b.Length))
                If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                w.Write(0)
        End Select
    End Sub

    ' A result set: COLMETADATA + ROWs (kinds from the .NET types PostgreSQL's values map to).
    Sub ResultSet(names As List(Of String), types As List(Of Type), rows As List(Of Object()))
        Dim kinds = types.Select(Function(t) KindOf(t)).ToArray()
        Dim scales = Enumerable.Range(0, kinds.Length).Select(Function(i) If(rows.Count = 0, 0, rows.Max(Function(r) ScaleOf(r(i))))).ToArray()
        w.Write(CByte(&H81)) : w.Write(CUShort(names.Count))
        For i = 0 To names.Count - 1
            w.Write(0) : w.Write(CUShort(1)) : TypeInfo(kinds(i), scales(i)) : BVarChar(names(i))
        Next
        For Each r In rows
            w.Write(CByte(&HD1))
            For i = 0 To r.Length - 1 : Value(kinds(i), scales(i), r(i)) : Next
        Next
    End Sub

    ' ---- request decoding ----
    Class Param
        Public Name As String, Output As Boolean, Type As Byte, Len As Integer, Value As Object
    End Class

    Shared Function Plp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim m As New MemoryStream
        Do
            Dim n = r.ReadInt32()
            If n = 0 Then Return m.ToArray()
            m.Write(r.ReadBytes(n), 0, n)
        Loop
    End Function

    Shared Function ReadParam(r As BinaryReader) As Param
        Dim p As New Param With {.Name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))}
        p.Output = (r.ReadByte() And 1) <> 0
        p.Type = r.ReadByte()
        Select Case p.Type
            Case &H26, &H68, &H6E, &H6D, &H6F ' INTN BITN MONEYN FLTN DATETIMN
                p.Len = r.ReadByte()
                Dim n = r.ReadByte(), b = r.ReadBytes(n)
                If n = 0 Then Return p
                Select Case p.Type
                    Case &H26 : p.Value = If(n = 1, CObj(CInt(b(0))), If(n = 2, BitConverter.ToInt16(b, 0), If(n = 4, BitConverter.ToInt32(b, 0), BitConverter.ToInt64(b, 0))))
                    Case &H68 : p.Value = b(0) <> 0
                    Case &H6E : p.Value = If(n = 4, BitConverter.ToInt32(b, 0), (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000D
                    Case &H6D : p.Value = If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case &H6F : p.Value = If(n = 4, New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2)),
                                              New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddTicks(CLng(BitConverter.ToUInt32(b, 4) * 10000000.0 / 300)))
                End Select
            Case &H6A, &H6C ' DECIMALN NUMERICN
                p.Len = r.ReadByte() : r.ReadByte()
                Dim scale = r.ReadByte(), n = r.ReadByte()
                If n = 0 Then Return p
                Dim sign = r.ReadByte(), m = New BigInteger(r.ReadBytes(n - 1).Concat({CByte(0)}).ToArray())
                p.Value = CType(m, Decimal) / CDec(Math.Pow(10, scale)) * If(sign = 0, -1, 1)
            Case &H28 ' DATEN
                Dim n = r.ReadByte(), b = r.ReadBytes(n)
                If n = 3 Then p.Value = New DateTime(1, 1, 1).AddDays(b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16))
            Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR NCHAR BIGVARCHAR BIGCHAR
                p.Len = r.ReadUInt16() : r.ReadBytes(5)
                Dim enc = If(p.Type = &HE7 OrElse p.Type = &HEF, Encoding.Unicode, Encoding.Latin1)
                If p.Len = &HFFFF Then
                    Dim b = Plp(r)
                    If b IsNot Nothing Then p.Value = enc.GetString(b)
                Else
                    Dim n = r.ReadUInt16()
                    If n <> &HFFFF Then p.Value = enc.GetString(r.ReadBytes(n))
                End If
            Case &H63, &H23 ' NTEXT TEXT
                p.Len = r.ReadInt32() : r.ReadBytes(5)
                Dim n = r.ReadInt32()
                If n >= 0 Then p.Value = If(p.Type = &H63, Encoding.Unicode, Encoding.Latin1).GetString(r.ReadBytes(n))
            Case Else
                ' Parameter types not listed, such as uniqueidentifier, varbinary, datetime2 or
                ' time, are refused here, where SQL Server accepts them.
                Throw New NotSupportedException($"parameter type 0x{p.Type:X2}")
        End Select
        Return p
    End Function

    ' Kind for a RETURNVALUE, from the type the client declared for the parameter.
    Shared Function KindOfParam(p As Param) As String
        Select Case p.Type
            Case &H26 : Return If(p.Len = 8, "i8", If(p.Len = 4, "i4", "i2"))
            Case &H68 : Return "b"
            Case &H6E, &H6A, &H6C : Return "d"
            Case &H6D : Return "f8"
            Case &H6F, &H28 : Return "dt"
            Case Else : Return "s"
        End Select
    End Function

    Sub ReturnValue(ordinal As Integer, p As Param, v As Object)
        Dim kind = KindOfParam(p)
        w.Write(CByte(&HAC)) : w.Write(CUShort(ordinal)) : BVarChar(p.Name) : w.Write(CByte(1)) : w.Write(0) : w.Write(CUShort(1))
        TypeInfo(kind, ScaleOf(v)) : Value(kind, ScaleOf(v), v)
    End Sub

    Sub Rpc(r As BinaryReader)
        Dim nameLen = r.ReadUInt16(), proc As String = Nothing, procId = 0
        If nameLen = &HFFFF Then procId = r.ReadUInt16() Else proc = Encoding.Unicode.GetString(r.ReadBytes(nameLen * 2))
        r.ReadUInt16()
        Dim ps As New List(Of Param)
        While r.BaseStream.Position < r.BaseStream.Length
            ps.Add(ReadParam(r))
        End While
        Dim mark = outBuf.Length
        Try
            If procId = 10 Then ' sp_executesql: @stmt, @params, then the values
                Dim vals = ps.Skip(2).ToList()
                Dim count = RunSql(Rewrite(CStr(ps(0).Value), vals.Select(Function(p) p.Name).ToList()), vals.Select(Function(p) p.Value).ToList(), &HFF)
                w.Write(CByte(&H79)) : w.Write(0) : Done(&HFE, &H10, count)
            ElseIf proc IsNot Nothing Then
                CallProc(proc, ps, Nothing)
            Else
                ' Of the numbered system procedures only sp_executesql is served; any other id,
                ' such as sp_prepare or sp_execute, ends in an error token.
                Throw New NotSupportedException($"procedure id {procId}")
            End If
        Catch ex As Exception
            outBuf.SetLength(mark) : ErrorToken(ex) : Done(&HFE, 2, 0)
        End Try
    End Sub

    Sub Batch(sql As String)
        Dim mark = outBuf.Length
        Try
            Dim m = RegularExpressions.Regex.Match(sql, "^\s*(EXEC(?:UTE)?\s+)?([A-Za-z_][\w]*)(?:\s+(.*?))?\s*;?\s*$", RegularExpressions.RegexOptions.IgnoreCase Or RegularExpressions.RegexOptions.Singleline)
            If m.Success AndAlso (m.Groups(1).Success OrElse Not IsKeyword(m.Groups(2).Value)) AndAlso FindProc(m.Groups(2).Value) IsNot Nothing Then
                CallProc(m.Groups(2).Value, New List(Of Param), RegularExpressions.Regex.Replace(Rewrite(m.Groups(3).Value, Nothing), "@(\w+)\s*=(?!>)", "$1 =>"))
            Else
                RunSql(Rewrite(sql, Nothing), New List(Of Object), &HFD)
            End If
        Catch ex As Exception
            outBuf.SetLength(mark) : ErrorToken(ex) : Done(&HFD, 2, 0)
        End Try
    End Sub
End Class
