' One client session of the SQL Server stand-in: the TDS 7.4 exchange with System.Data.SqlClient,
' answered from its own PostgreSQL connection.
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports Npgsql

''' <summary>
''' Answers one SqlClient connection over TDS by running each batch on its own PostgreSQL
''' connection, opened at login, and turning the result sets back into TDS tokens; unlike SQL
''' Server, it checks no credentials, never offers encryption and serves RPC only for sp_executesql.
''' </summary>
Public Class Session
    Private ReadOnly _net As NetworkStream
    Private ReadOnly _pgConn As String
    Private _pg As NpgsqlConnection
    Private _tx As NpgsqlTransaction
    Private _txId As Long
    Private _pktSize As Integer = 4096
    Private _pktId As Byte
    Private ReadOnly _tmpTables As New List(Of String)
    ' Chinese_Taiwan_Stroke_CI_AS: LCID 0x0404, case, kana and width insensitive, sort id 0.
    Private Shared ReadOnly Collation As Byte() = {&H4, &H4, &HD0, &H0, &H0}
    Private Shared ReadOnly Cp950 As Encoding = Encoding.GetEncoding(950)
    Private Shared ReadOnly Trace As Boolean = Environment.GetEnvironmentVariable("SQLSERVER_TRACE") = "1"

    Public Sub New(client As TcpClient, pgConn As String)
        _net = client.GetStream() : _pgConn = pgConn
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                Dim o As New MemoryStream()
                ' On a reset-connection request only an open transaction is rolled back here;
                ' other session state, such as SET options, is kept, unlike SQL Server's reset,
                ' which restores it.
                If (status And &H8) <> 0 Then
                    If _tx IsNot Nothing Then _tx.Rollback() : _tx = Nothing
                    EnvChange(o, 18, {}, {})
                End If
                Try
                    Select Case type
                        Case 18 : Prelogin(o)
                        Case 16 : Login(msg, o)
                        Case 1 : Exec(Encoding.Unicode.GetString(msg, Headers(msg), msg.Length - Headers(msg)), Nothing, o)
                        Case 3 : Rpc(msg, o)
                        Case 14 : Tm(msg, o)
                        Case 6 : Done(o, &H20, 0, 0)
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException
                    o.SetLength(0) : ErrorTok(o, ex.Message) : Done(o, 2, 0, 0)
                End Try
                Send(o.ToArray())
            Loop
        Catch ex As Exception
            If Not (TypeOf ex Is IOException OrElse TypeOf ex Is SocketException) Then Console.Error.WriteLine(ex.ToString())
        Finally
            ' Global temporary tables go when the session that made them ends.
            If _tx IsNot Nothing Then Try : _tx.Rollback() : Catch : End Try
            For Each t In _tmpTables
                Try
                    Using cmd As New NpgsqlCommand("DROP TABLE IF EXISTS " & t, _pg) : cmd.ExecuteNonQuery() : End Using
                Catch
                End Try
            Next
            _pg?.Dispose()
            _net.Dispose()
        End Try
    End Sub

    ' A request: packets up to the one with END OF MESSAGE.
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream(), h(7) As Byte, first = True
        Do
            If Not Fill(h) Then Return Nothing
            If first Then type = h(0) : status = h(1) : first = False
            Dim data((CInt(h(2)) << 8 Or h(3)) - 9) As Byte
            If Not Fill(data) Then Return Nothing
            body.Write(data, 0, data.Length)
        Loop While (h(1) And 1) = 0
        Return body.ToArray()
    End Function

    Private Function Fill(b As Byte()) As Boolean
        Dim n = 0
        While n < b.Length
            Dim r = _net.Read(b, n, b.Length - n)
            If r = 0 Then Return False
            n += r
        End While
        Return True
    End Function

    Private Sub Send(data As Byte())
        Dim p = 0
        Do
            Dim n = Math.Min(_pktSize - 8, data.Length - p), last = p + n >= data.Length
            Dim h As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 51, _pktId, 0}
            _pktId = CByte((_pktId + 1) And 255)
            _net.Write(h, 0, 8) : _net.Write(data, p, n)
            p += n
        Loop While p < data.Length
    End Sub

    Private Shared Function Headers(msg As Byte()) As Integer
        Return BitConverter.ToInt32(msg, 0)
    End Function

    Private Sub Prelogin(o As MemoryStream)
        ' VERSION, ENCRYPTION = NOT_SUP, INSTOPT, THREADID, MARS off.
        Dim data As Byte()() = {New Byte() {16, 0, 3, &HE8, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim off = data.Length * 5 + 1
        For i = 0 To data.Length - 1
            o.Write({CByte(i), CByte(off >> 8), CByte(off And 255), 0, CByte(data(i).Length)}, 0, 5)
            off += data(i).Length
        Next
        o.WriteByte(&HFF)
        For Each d In data : o.Write(d, 0, d.Length) : Next
    End Sub

    Private Sub Login(msg As Byte(), o As MemoryStream)
        ' The login's database name is only echoed back, with an empty one shown as "inspect"; it
        ' does not choose the PostgreSQL database, and no user name or password is checked, where
        ' SQL Server rejects a bad login.
        Dim db = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70) * 2)
        Try
            _pg = New NpgsqlConnection(_pgConn) : _pg.Open()
        Catch ex As Exception
            ErrorTok(o, ex.Message) : Done(o, 2, 0, 0) : Return
        End Try
        EnvChange(o, 1, Uni(If(db = "", "inspect", db)), Uni("master"))
        EnvChange(o, 7, Collation, {})
        Dim w As New BinaryWriter(New MemoryStream())
        w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4})
        BVarChar(w, "Microsoft SQL Server") : w.Write(New Byte() {16, 0, 3, &HE8})
        Token(o, &HAD, w)
        Dim size = CInt(Math.Min(32767, Math.Max(512, BitConverter.ToUInt32(msg, 8))))
        EnvChange(o, 4, Uni(size.ToString()), Uni(_pktSize.ToString()))
        Done(o, 0, 0, 0)
        _pktSize = size
    End Sub

    ' TRANSACTION_MANAGER: 5 begin, 7 commit, 8 rollback.
    Private Sub Tm(msg As Byte(), o As MemoryStream)
        Dim req = BitConverter.ToUInt16(msg, Headers(msg))
        Try
            Dim id = BitConverter.GetBytes(_txId)
            If req = 5 Then
                _tx = _pg.BeginTransaction() : _txId += 1
                EnvChange(o, 8, BitConverter.GetBytes(_txId), {})
            ElseIf req = 7 OrElse req = 8 Then
                Dim t = _tx : _tx = Nothing
                If t IsNot Nothing Then If req = 7 Then t.Commit() Else t.Rollback()
                EnvChange(o, CByte(If(req = 7, 9, 10)), {}, id)
            End If
            Done(o, 0, 0, 0)
        Catch ex As Exception
            ErrorTok(o, Message(ex)) : Done(o, 2, 0, 0)
        End Try
    End Sub

    ' RPC: only sp_executesql, whose parameters become literals in the statement text.
    Private Sub Rpc(msg As Byte(), o As MemoryStream)
        ' Any procedure other than sp_executesql gets an error here, while SQL Server would run
        ' it; the second value, the parameter declaration list, is read but ignored, so declared
        ' types are never checked.
        Dim p = Headers(msg), nameLen = BitConverter.ToUInt16(msg, p), proc = ""
        p += 2
        If nameLen = &HFFFF Then
            proc = If(BitConverter.ToUInt16(msg, p) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(msg, p)) : p += 2
        Else
            proc = Encoding.Unicode.GetString(msg, p, nameLen * 2) : p += nameLen * 2
        End If
        p += 2
        Dim vals As New List(Of Object), pars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While p < msg.Length
            Dim n = msg(p), name = Encoding.Unicode.GetString(msg, p + 1, n * 2)
            p += 1 + n * 2 + 1
            Dim v = ReadValue(msg, p)
            vals.Add(v)
            If vals.Count > 2 Then pars(name) = v
        End While
        If Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse vals.Count = 0 Then
            ErrorTok(o, "Only sp_executesql is served here, not " & proc) : Done(o, 2, 0, 0) : Return
        End If
        Exec(CStr(vals(0)), pars, o)
    End Sub

    Private Function ReadValue(m As Byte(), ByRef p As Integer) As Object
        Dim t = m(p) : p += 1
        Select Case t
            Case &HA7, &HAF, &HE7, &HEF ' (N)VARCHAR, (N)CHAR with collation
                Dim max = BitConverter.ToUInt16(m, p) : p += 7
                Dim enc = If(t >= &HE7, Encoding.Unicode, Cp950), b As Byte()
                If max = &HFFFF Then
                    b = Plp(m, p)
                Else
                    Dim l = BitConverter.ToUInt16(m, p) : p += 2
                    If l = &HFFFF Then Return Nothing
                    b = New Byte(l - 1) {} : Array.Copy(m, p, b, 0, l) : p += l
                End If
                Return If(b Is Nothing, Nothing, enc.GetString(b))
            Case &H63, &H23 ' NTEXT, TEXT (a long @stmt comes as NTEXT)
                p += 9
                Dim l = BitConverter.ToInt32(m, p) : p += 4
                If l < 0 Then Return Nothing
                p += l
                Return If(t = &H63, Encoding.Unicode, Cp950).GetString(m, p - l, l)
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                Dim scale = m(p + 2), l = m(p + 3) : p += 4
                If l = 0 Then Return Nothing
                Dim mag(l - 1) As Byte : Array.Copy(m, p + 1, mag, 0, l - 1)
                Dim d = CDec(New BigInteger(mag)) / CDec(Math.Pow(10, scale))
                d = If(m(p) = 0, -d, d) : p += l
                Return d
        End Select
        Dim len = m(p + 1) : p += 2
        If len = 0 Then Return Nothing
        Dim at = p : p += len
        Select Case t
            Case &H26 ' INTN
                Return If(len = 1, CLng(m(at)), If(len = 2, CLng(BitConverter.ToInt16(m, at)), If(len = 4, CLng(BitConverter.ToInt32(m, at)), BitConverter.ToInt64(m, at))))
            Case &H68 : Return m(at) <> 0 ' BITN
            Case &H6D : Return If(len = 4, CDbl(BitConverter.ToSingle(m, at)), BitConverter.ToDouble(m, at)) ' FLTN
            Case &H6E ' MONEYN
                If len = 4 Then Return BitConverter.ToInt32(m, at) / 10000D
                Return ((CLng(BitConverter.ToInt32(m, at)) << 32) Or BitConverter.ToUInt32(m, at + 4)) / 10000D
            Case &H6F ' DATETIMN
                If len = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(m, at)).AddMinutes(BitConverter.ToUInt16(m, at + 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(m, at)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, at + 4) * 10 / 3.0))
        End Select
        ' Parameter types outside those read above fail the whole request here, though SQL Server
        ' accepts them.
        Throw New NotSupportedException("parameter type 0x" & t.ToString("X2"))
    End Function

    Private Shared Function Plp(m As Byte(), ByRef p As Integer) As Byte()
        Dim total = BitConverter.ToUInt64(m, p) : p += 8
        If total = UInt64.MaxValue Then Return Nothing
        Dim b As New MemoryStream()
        Do
            Dim l = BitConverter.ToInt32(m, p) : p += 4
            If l = 0 Then Exit Do
            b.Write(m, p, l) : p += l
        Loop
        Return b.ToArray()
    End Function

    ' Runs a batch statement by statement; a failing statement ends it with ERROR and DONE_ERROR.
    Private Sub Exec(sql As String, pars As Dictionary(Of String, Object), o As MemoryStream)
        Dim stmts As List(Of String)
        Try
            stmts = Rewrite.Statements(sql, pars)
        Catch ex As Exception
            ErrorTok(o, ex.Message) : Done(o, 2, 0, 0) : Return
        End Try
        For k = 0 To stmts.Count - 1
            Dim more = If(k < stmts.Count - 1, 1, 0), buf As New MemoryStream()
            If Trace Then Console.Error.WriteLine(stmts(k))
            Dim tmp = Text.RegularExpressions.Regex.Match(stmts(k), "INTO\s+(""##[^""]+"")", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If tmp.Success Then _tmpTables.Add(tmp.Groups(1).Value)
            Try
                Using cmd As New NpgsqlCommand(stmts(k), _pg), r = cmd.ExecuteReader()
                    If r.FieldCount > 0 Then
                        Dim kinds = ColMeta(buf, r), n = 0L
                        While r.Read() : Row(buf, r, kinds) : n += 1 : End While
                        Done(buf, more Or &H10, &HC1, n)
                    Else
                        r.Close()
                        Done(buf, more Or If(r.RecordsAffected >= 0, &H10, 0), &HC5, Math.Max(0, r.RecordsAffected))
                    End If
                End Using
            Catch ex As Exception
                ErrorTok(o, Message(ex)) : Done(o, 2, 0, 0) : Return
            End Try
            buf.WriteTo(o)
        Next
        If stmts.Count = 0 Then Done(o, 0, 0, 0)
    End Sub

    Private Shared Function Message(ex As Exception) As String
        Return If(TypeOf ex Is PostgresException, DirectCast(ex, PostgresException).MessageText, ex.Message)
    End Function

    ' Column kinds: 2/4/8 INTN, 1 BITN, 0 FLTN, 3 DATETIMN, 5 NVARCHAR.
    Private Function ColMeta(o As MemoryStream, r As NpgsqlDataReader) As Integer()
        Dim w As New BinaryWriter(o), kinds(r.FieldCount - 1) As Integer
        w.Write(CByte(&H81)) : w.Write(CUShort(r.FieldCount))
        For i = 0 To r.FieldCount - 1
            w.Write(0UI) : w.Write(CUShort(1))
            Dim ft = r.GetFieldType(i)
            If ft Is GetType(Short) OrElse ft Is GetType(Integer) OrElse ft Is GetType(Long) Then
                kinds(i) = If(ft Is GetType(Short), 2, If(ft Is GetType(Integer), 4, 8))
                w.Write(CByte(&H26)) : w.Write(CByte(kinds(i)))
            ElseIf ft Is GetType(Boolean) Then
                kinds(i) = 1 : w.Write(CByte(&H68)) : w.Write(CByte(1))
            ElseIf ft Is GetType(Decimal) OrElse ft Is GetType(Double) OrElse ft Is GetType(Single) Then
                ' Decimal columns are sent as 8-byte float, so SqlClient reads a Double where SQL
                ' Server would give a Decimal, and precision beyond a double is lost.
                kinds(i) = 0 : w.Write(CByte(&H6D)) : w.Write(CByte(8))
            ElseIf ft Is GetType(DateTime) Then
                kinds(i) = 3 : w.Write(CByte(&H6F)) : w.Write(CByte(8))
            Else
                kinds(i) = 5 : w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(Collation)
            End If
            BVarChar(w, r.GetName(i))
        Next
        Return kinds
    End Function

    Private Sub Row(o As MemoryStream, r As NpgsqlDataReader, kinds As Integer())
        Dim w As New BinaryWriter(o)
        w.Write(CByte(&HD1))
        For i = 0 To kinds.Length - 1
            Dim k = kinds(i), null = r.IsDBNull(i)
            If k = 5 Then
                If null Then w.Write(CUShort(&HFFFF)) : Continue For
                Dim s = Convert.ToString(r.GetValue(i), Globalization.CultureInfo.InvariantCulture)
                ' Text longer than 4000 characters is cut here; SQL Server sends the whole value
                ' of an nvarchar(max) column.
                If s.Length > 4000 Then s = s.Substring(0, 4000)
                w.Write(CUShort(s.Length * 2)) : w.Write(Encoding.Unicode.GetBytes(s))
                Continue For
            End If
            If null Then w.Write(CByte(0)) : Continue For
            Select Case k
                Case 2 : w.Write(CByte(2)) : w.Write(r.GetInt16(i))
                Case 4 : w.Write(CByte(4)) : w.Write(r.GetInt32(i))
                Case 8 : w.Write(CByte(8)) : w.Write(r.GetInt64(i))
                Case 1 : w.Write(CByte(1)) : w.Write(CByte(If(r.GetBoolean(i), 1, 0)))
                Case 0 : w.Write(CByte(8)) : w.Write(Convert.ToDouble(r.GetValue(i)))
                Case 3
                    Dim d = r.GetDateTime(i), days = (d.Date - New DateTime(1900, 1, 1)).Days
                    Dim ticks = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                    If ticks >= 25920000 Then days += 1 : ticks = 0
                    w.Write(CByte(8)) : w.Write(days) : w.Write(CUInt(ticks))
            End Select
        Next
    End Sub

    Private Shared Function Uni(s As String) As Byte()
        Return Encoding.Unicode.GetBytes(s)
    End Function

    Private Shared Sub BVarChar(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length)) : w.Write(Uni(s))
    End Sub

    Private Shared Sub Token(o As MemoryStream, tok As Byte, body As BinaryWriter)
        Dim b = DirectCast(body.BaseStream, MemoryStream).ToArray()
        o.WriteByte(tok) : o.Write(BitConverter.GetBytes(CUShort(b.Length)), 0, 2) : o.Write(b, 0, b.Length)
    End Sub

    ' ENVCHANGE; string values are given as UCS-2 bytes and sent with their length in characters.
    Private Shared Sub EnvChange(o As MemoryStream, type As Byte, nv As Byte(), ov As Byte())
        Dim w As New BinaryWriter(New MemoryStream()), chars = type = 1 OrElse type = 4
        w.Write(type)
        w.Write(CByte(If(chars, nv.Length \ 2, nv.Length))) : w.Write(nv)
        w.Write(CByte(If(chars, ov.Length \ 2, ov.Length))) : w.Write(ov)
        Token(o, &HE3, w)
    End Sub

    Private Shared Sub ErrorTok(o As MemoryStream, text As String)
        Dim w As New BinaryWriter(New MemoryStream())
        w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CUShort(text.Length)) : w.Write(Uni(text))
        BVarChar(w, "stand-in") : BVarChar(w, "") : w.Write(1)
        Token(o, &HAA, w)
    End Sub

    ' DONE: 1 MORE, 2 ERROR, &H10 COUNT, &H20 ATTN; curCmd &HC1 marks a SELECT.
    Private Shared Sub Done(o As MemoryStream, status As Integer, curCmd As Integer, count As Long)
        Dim w As New BinaryWriter(o)
        w.Write(CByte(&HFD)) : w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(count)
    End Sub
End Class
