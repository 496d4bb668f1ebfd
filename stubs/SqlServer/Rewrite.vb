' The T-SQL rewrite of the SQL Server stand-in: turns the T-SQL this project sends into PostgreSQL,
' one statement at a time. Only the constructs that the project's SQL uses are handled.
Imports System.Globalization
Imports System.Text

Public Module Rewrite
    ' Helper objects made in the PostgreSQL database: text + text (NULL gives NULL), unary + on text,
    ' LTRIM(numeric), STR(numeric) and the comparisons between text and timestamp.
    Public Function HelperSql() As List(Of String)
        Dim l As New List(Of String) From {
            "CREATE OR REPLACE FUNCTION tsql_cat(text, text) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 || $2'",
            "CREATE OR REPLACE FUNCTION tsql_pos(text) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1'",
            "CREATE OR REPLACE FUNCTION ltrim(numeric) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1::text'",
            "CREATE OR REPLACE FUNCTION str(numeric) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS 'SELECT lpad(round($1)::text, 10)'",
            "CREATE OR REPLACE FUNCTION tsql_ts(text) RETURNS timestamp LANGUAGE sql STABLE STRICT AS " &
                "$$SELECT CASE WHEN btrim($1) = '' THEN timestamp '1900-01-01' ELSE $1::timestamp END$$",
            Op("+", "LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_cat"),
            Op("+", "RIGHTARG = text, FUNCTION = tsql_pos")}
        Dim ops = {"=", "<>", "<", "<=", ">", ">="}
        For k = 0 To ops.Length - 1
            l.Add($"CREATE OR REPLACE FUNCTION tsql_tt{k}(text, timestamp) RETURNS boolean LANGUAGE sql STABLE STRICT AS 'SELECT tsql_ts($1) {ops(k)} $2'")
            l.Add($"CREATE OR REPLACE FUNCTION tsql_tt{k}(timestamp, text) RETURNS boolean LANGUAGE sql STABLE STRICT AS 'SELECT $1 {ops(k)} tsql_ts($2)'")
            l.Add(Op(ops(k), $"LEFTARG = text, RIGHTARG = timestamp, FUNCTION = tsql_tt{k}"))
            l.Add(Op(ops(k), $"LEFTARG = timestamp, RIGHTARG = text, FUNCTION = tsql_tt{k}"))
        Next
        Return l
    End Function

    Private Function Op(name As String, def As String) As String
        Return $"DO $$ BEGIN CREATE OPERATOR {name} ({def}); EXCEPTION WHEN duplicate_function THEN NULL; END $$"
    End Function

    ' Splits a batch at its semicolons and rewrites each statement; pars maps @names to values.
    Public Function Statements(sql As String, pars As Dictionary(Of String, Object)) As List(Of String)
        Dim all = Tokenize(sql), res As New List(Of String), cur As New List(Of String)
        all.Add(";")
        For Each tok In all
            ' Only ";" tokens split statements. A batch whose statements are separated only by
            ' whitespace goes over as one statement, whereas SQL Server would run each of them.
            If tok <> ";" Then cur.Add(tok) : Continue For
            If cur.Exists(Function(x) Not IsWs(x)) Then res.Add(Translate(cur, pars))
            cur = New List(Of String)
        Next
        Return res
    End Function

    Private Function IsWs(t As String) As Boolean
        Return t.Trim().Length = 0
    End Function

    Private Function Kw(t As String, w As String) As Boolean
        Return String.Equals(t, w, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c OrElse c = "$"c
    End Function

    ' Tokens: whitespace, 'strings', "identifiers", words (with @ and #), numbers, single characters.
    ' Comments become a space; [name] becomes name.
    Private Function Tokenize(s As String) As List(Of String)
        Dim t As New List(Of String), i = 0
        While i < s.Length
            Dim c = s(i), j = i + 1
            If Char.IsWhiteSpace(c) Then
                While j < s.Length AndAlso Char.IsWhiteSpace(s(j)) : j += 1 : End While
            ElseIf c = "-"c AndAlso j < s.Length AndAlso s(j) = "-"c Then
                While j < s.Length AndAlso s(j) <> vbLf : j += 1 : End While
                t.Add(" ") : i = j : Continue While
            ElseIf c = "/"c AndAlso j < s.Length AndAlso s(j) = "*"c Then
                j = s.IndexOf("*/", j + 1, StringComparison.Ordinal)
                j = If(j < 0, s.Length, j + 2)
                t.Add(" ") : i = j : Continue While
            ElseIf c = "'"c Then
                Do
                    While j < s.Length AndAlso s(j) <> "'"c : j += 1 : End While
                    j += 1
                    If j < s.Length AndAlso s(j) = "'"c Then j += 1 Else Exit Do
                Loop
            ElseIf c = "["c Then
                ' The name ends at the first "]", so a doubled "]]" inside a bracketed name is not
                ' read as one "]", as SQL Server reads it.
                j = s.IndexOf("]"c, j) : j = If(j < 0, s.Length, j + 1)
                t.Add(s.Substring(i + 1, Math.Max(0, j - i - 2))) : i = j : Continue While
            ElseIf c = """"c Then
                j = s.IndexOf(""""c, j) : j = If(j < 0, s.Length, j + 1)
            ElseIf Char.IsDigit(c) Then
                While j < s.Length AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c) : j += 1 : End While
            ElseIf IsWordChar(c) Then
                While j < s.Length AndAlso IsWordChar(s(j)) : j += 1 : End While
            End If
            t.Add(s.Substring(i, Math.Min(j, s.Length) - i)) : i = j
        End While
        Return t
    End Function

    Private Function Nx(t As List(Of String), i As Integer) As Integer
        i += 1
        While i < t.Count AndAlso IsWs(t(i)) : i += 1 : End While
        Return i
    End Function

    Private Function Pv(t As List(Of String), i As Integer) As Integer
        i -= 1
        While i >= 0 AndAlso IsWs(t(i)) : i -= 1 : End While
        Return i
    End Function

    Private Function At(t As List(Of String), i As Integer) As String
        Return If(i >= 0 AndAlso i < t.Count, t(i), "")
    End Function

    Private Function Close(t As List(Of String), p As Integer) As Integer
        Dim d = 0
        For k = p To t.Count - 1
            If t(k) = "(" Then d += 1
            If t(k) = ")" Then d -= 1 : If d = 0 Then Return k
        Next
        Return t.Count - 1
    End Function

    ' The end of the query that holds position i: the ")" closing its parenthesis, or the end.
    Private Function ScopeEnd(t As List(Of String), i As Integer) As Integer
        Dim d = 0
        For k = i To t.Count - 1
            If t(k) = "(" Then d += 1
            If t(k) = ")" Then
                If d = 0 Then Return k
                d -= 1
            End If
        Next
        Return t.Count
    End Function

    Public Function Literal(v As Object) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return "NULL"
        If TypeOf v Is String Then Return "'" & CStr(v).Replace("'", "''") & "'"
        If TypeOf v Is DateTime Then Return "CAST('" & CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) & "' AS timestamp)"
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        Dim s = System.Convert.ToString(v, CultureInfo.InvariantCulture)
        Return If(s.StartsWith("-"), "(" & s & ")", s)
    End Function

    Private ReadOnly Words As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"isnull", "COALESCE"}, {"like", "ILIKE"}, {"datetime", "timestamp"}, {"smalldatetime", "timestamp"},
        {"money", "numeric(19,4)"}, {"nvarchar", "varchar"}, {"nchar", "char"}, {"ntext", "text"}, {"tinyint", "smallint"}}

    Private Function Translate(t As List(Of String), pars As Dictionary(Of String, Object)) As String
        ' Words: @parameters as literals, ##tables quoted, ISNULL, LIKE and types renamed, N'' prefix dropped.
        For i = 0 To t.Count - 1
            Dim w = t(i), r As String = Nothing, v As Object = Nothing
            If w.StartsWith("@") AndAlso Not w.StartsWith("@@") Then
                If pars IsNot Nothing AndAlso pars.TryGetValue(w, v) Then t(i) = Literal(v)
            ElseIf w.StartsWith("##") Then
                t(i) = """" & w & """"
            ElseIf Words.TryGetValue(w, r) Then
                t(i) = r
            ElseIf Kw(w, "N") AndAlso At(t, i + 1).StartsWith("'") Then
                t(i) = ""
            End If
        Next
        ' CONVERT(type, x) as CAST(x AS type), innermost last.
        For i = t.Count - 1 To 0 Step -1
            Dim p = Nx(t, i)
            If Not Kw(t(i), "convert") OrElse At(t, p) <> "(" Then Continue For
            Dim q = Close(t, p), c = p + 1, d = 0
            While c < q AndAlso Not (d = 0 AndAlso t(c) = ",")
                If t(c) = "(" Then d += 1
                If t(c) = ")" Then d -= 1
                c += 1
            End While
            Dim n As New List(Of String) From {"CAST", "("}
            n.AddRange(t.GetRange(c + 1, q - c - 1)) : n.Add(" AS ")
            n.AddRange(t.GetRange(p + 1, c - p - 1)) : n.Add(")")
            t.RemoveRange(i, q - i + 1) : t.InsertRange(i, n)
        Next
        ' GROUP BY list WITH ROLLUP as GROUP BY ROLLUP(list).
        For i = 0 To t.Count - 1
            Dim r = Nx(t, i)
            If Not (Kw(t(i), "with") AndAlso Kw(At(t, r), "rollup")) Then Continue For
            Dim d = 0
            For k = i - 1 To 0 Step -1
                If t(k) = ")" Then d += 1
                If t(k) = "(" Then d -= 1
                If d = 0 AndAlso Kw(t(k), "by") AndAlso Kw(At(t, Pv(t, k)), "group") Then
                    t(k) = "BY ROLLUP (" : t(i) = ")" : t(r) = "" : Exit For
                End If
            Next
        Next
        ' ORDER BY items sort NULL first when ascending and last when descending.
        Dim ob = 0
        While ob < t.Count
            Dim b = Nx(t, ob)
            If Kw(t(ob), "order") AndAlso Kw(At(t, b), "by") Then
                Dim e = ScopeEnd(t, b + 1), d = 0, k = b + 1
                While k <= e
                    If k < e AndAlso t(k) = "(" Then d += 1
                    If k < e AndAlso t(k) = ")" Then d -= 1
                    If k = e OrElse (d = 0 AndAlso t(k) = ",") Then
                        Dim l = Pv(t, k)
                        If Not Kw(t(l), "first") AndAlso Not Kw(t(l), "last") Then
                            t.Insert(l + 1, If(Kw(t(l), "desc"), " NULLS LAST", " NULLS FIRST"))
                            k += 1 : e += 1
                        End If
                    End If
                    k += 1
                End While
                ob = e
            End If
            ob += 1
        End While
        ' TOP 100 PERCENT dropped; TOP n as LIMIT n at the end of its query.
        For i = 0 To t.Count - 1
            Dim p = Pv(t, i)
            If Not Kw(t(i), "top") OrElse Not (Kw(At(t, p), "select") OrElse Kw(At(t, p), "distinct")) Then Continue For
            Dim n = Nx(t, i), last = n, num = At(t, n)
            If num = "(" Then last = Close(t, n) : num = String.Concat(t.GetRange(n, last - n + 1))
            Dim pc = Nx(t, last)
            Dim percent = Kw(At(t, pc), "percent")
            ' Any TOP n PERCENT, not only 100, is blanked with no LIMIT added, so every row comes
            ' back, whereas SQL Server returns n percent of them.
            If percent Then last = pc
            For k = i To last : t(k) = "" : Next
            If Not percent Then
                Dim e = ScopeEnd(t, last + 1)
                t.Insert(e, " LIMIT " & num & " ")
            End If
        Next
        Return String.Concat(t)
    End Function
End Module
