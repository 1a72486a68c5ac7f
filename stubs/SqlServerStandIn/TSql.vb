' Part of the SQL Server stand-in (a plain stand-in for SQL Server for tests and the example), not SQL Server.
' T-SQL lexer, statement parser and translation of T-SQL statements into SQLite SQL.
Imports System.Text.RegularExpressions

Friend Enum TK
    Word     ' keyword or plain name
    Quoted   ' [name] or "name" (Text holds the bare name)
    Str      ' string literal (Text holds the unquoted value)
    Num
    Hex      ' 0x... literal (Text holds the hex digits)
    Var      ' @name or @@name
    Sym
End Enum

Friend Class Tok
    Public Kind As TK
    Public Text As String

    Public Sub New(kind As TK, text As String)
        Me.Kind = kind : Me.Text = text
    End Sub

    Public Function IsWord(w As String) As Boolean
        Return Kind = TK.Word AndAlso String.Equals(Text, w, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function IsSym(s As String) As Boolean
        Return Kind = TK.Sym AndAlso Text = s
    End Function

    Public ReadOnly Property IsName As Boolean
        Get
            Return Kind = TK.Word OrElse Kind = TK.Quoted
        End Get
    End Property
End Class

' A parsed statement: a simple statement (Toks), a BEGIN...END block (Body) or an IF (Cond, ThenS, ElseS).
Friend Class Stmt
    Public Toks As List(Of Tok)
    Public Body As List(Of Stmt)
    Public Cond As List(Of Tok)
    Public ThenS, ElseS As Stmt
End Class

Friend Class TSqlException
    Inherits Exception
    Public ReadOnly Number, Severity, State As Integer

    Public Sub New(number As Integer, severity As Integer, state As Integer, message As String)
        MyBase.New(message)
        Me.Number = number : Me.Severity = severity : Me.State = state
    End Sub
End Class

Friend Module TSql

    Public Const NowSql As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"

    Private ReadOnly StmtWords As New HashSet(Of String)({"SELECT", "SET", "INSERT", "UPDATE", "DELETE", "DECLARE",
        "RAISERROR", "RETURN", "EXEC", "EXECUTE", "BEGIN", "IF"}, StringComparer.OrdinalIgnoreCase)
    Private ReadOnly CmpOps As New HashSet(Of String)({"=", "<>", "!=", "<", ">", "<=", ">="})
    Private ReadOnly DateRx As New Regex("^\d{8}( \d{1,2}:\d{2}(:\d{2}(\.\d{1,3})?)?)?$")
    Private ReadOnly DateFormats As String() = {"yyyyMMdd", "yyyyMMdd H:mm", "yyyyMMdd H:mm:ss", "yyyyMMdd H:mm:ss.FFF"}

    Public Function Lex(sql As String) As List(Of Tok)
        Dim toks As New List(Of Tok), i = 0, n = sql.Length
        While i < n
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2)
                i = If(e < 0, n, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                Dim sb As New StringBuilder : i += 1
                Do
                    If i >= n Then Throw New TSqlException(105, 15, 1, "Unclosed quotation mark after the character string.")
                    If sql(i) = "'"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "'"c Then sb.Append("'"c) : i += 2 Else i += 1 : Exit Do
                    Else
                        sb.Append(sql(i)) : i += 1
                    End If
                Loop
                toks.Add(New Tok(TK.Str, sb.ToString()))
            ElseIf c = "["c OrElse c = """"c Then
                ' A bracketed or double-quoted name ends at its first closing character, so a
                ' doubled ]] inside it is not read as an escaped bracket as SQL Server reads it.
                ' An unclosed name runs to the end of the text instead of raising an error.
                Dim close = If(c = "["c, "]"c, """"c), e = sql.IndexOf(close, i + 1)
                If e < 0 Then e = n
                toks.Add(New Tok(TK.Quoted, sql.Substring(i + 1, e - i - 1))) : i = e + 1
            ElseIf c = "0"c AndAlso i + 1 < n AndAlso (sql(i + 1) = "x"c OrElse sql(i + 1) = "X"c) Then
                Dim s = i + 2 : i = s
                While i < n AndAlso Uri.IsHexDigit(sql(i)) : i += 1 : End While
                toks.Add(New Tok(TK.Hex, sql.Substring(s, i - s)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                Dim s = i
                While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                If i < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) Then
                    i += 1
                    If i < n AndAlso (sql(i) = "+"c OrElse sql(i) = "-"c) Then i += 1
                    While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                End If
                toks.Add(New Tok(TK.Num, sql.Substring(s, i - s)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                Dim s = i : i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse "_@#$".Contains(sql(i))) : i += 1 : End While
                toks.Add(New Tok(If(c = "@"c, TK.Var, TK.Word), sql.Substring(s, i - s)))
            Else
                Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" Then
                    toks.Add(New Tok(TK.Sym, two)) : i += 2
                Else
                    toks.Add(New Tok(TK.Sym, c.ToString())) : i += 1
                End If
            End If
        End While
        Return toks
    End Function

    ' Index of the parenthesis closing the one at i.
    Public Function MatchParen(t As List(Of Tok), i As Integer) As Integer
        Dim depth = 0
        For j = i To t.Count - 1
            If t(j).IsSym("(") Then depth += 1
            If t(j).IsSym(")") Then depth -= 1 : If depth = 0 Then Return j
        Next
        Throw New TSqlException(102, 15, 1, "Incorrect syntax: missing ')'.")
    End Function

    ' Splits t(from..to-1) at commas outside parentheses.
    Public Function SplitCommas(t As List(Of Tok), from As Integer, [to] As Integer) As List(Of List(Of Tok))
        Dim parts As New List(Of List(Of Tok)), cur As New List(Of Tok), depth = 0
        For j = from To [to] - 1
            If t(j).IsSym("(") Then depth += 1
            If t(j).IsSym(")") Then depth -= 1
            If depth = 0 AndAlso t(j).IsSym(",") Then parts.Add(cur) : cur = New List(Of Tok) Else cur.Add(t(j))
        Next
        If cur.Count > 0 Then parts.Add(cur)
        Return parts
    End Function

    ' ---- statement parser (procedure bodies and batches) ----

    Public Function ParseList(t As List(Of Tok), ByRef i As Integer, untilEnd As Boolean) As List(Of Stmt)
        Dim list As New List(Of Stmt)
        Do
            While i < t.Count AndAlso t(i).IsSym(";") : i += 1 : End While
            If i >= t.Count Then
                If untilEnd Then Throw New TSqlException(102, 15, 1, "Incorrect syntax: END expected.")
                Exit Do
            End If
            If untilEnd AndAlso t(i).IsWord("END") Then i += 1 : Exit Do
            list.Add(ParseOne(t, i))
        Loop
        Return list
    End Function

    Private Function ParseOne(t As List(Of Tok), ByRef i As Integer) As Stmt
        If t(i).IsWord("BEGIN") Then
            i += 1
            Return New Stmt With {.Body = ParseList(t, i, True)}
        End If
        Dim start = i, depth = 0
        If t(i).IsWord("IF") Then
            i += 1 : start = i
            ' The IF condition ends only at a word in StmtWords, so an IF whose statement starts
            ' with another word, such as PRINT or WHILE, is not split as SQL Server splits it.
            While i < t.Count AndAlso Not (depth = 0 AndAlso i > start AndAlso t(i).Kind = TK.Word AndAlso StmtWords.Contains(t(i).Text))
                If t(i).IsSym("(") Then depth += 1
                If t(i).IsSym(")") Then depth -= 1
                i += 1
            End While
            If i >= t.Count Then Throw New TSqlException(102, 15, 1, "Incorrect syntax near IF.")
            Dim s As New Stmt With {.Cond = t.GetRange(start, i - start), .ThenS = ParseOne(t, i)}
            Dim j = i
            While j < t.Count AndAlso t(j).IsSym(";") : j += 1 : End While
            If j < t.Count AndAlso t(j).IsWord("ELSE") Then i = j + 1 : s.ElseS = ParseOne(t, i)
            Return s
        End If
        Dim caseDepth = 0
        While i < t.Count
            Dim x = t(i)
            If depth = 0 AndAlso caseDepth = 0 AndAlso (x.IsSym(";") OrElse x.IsWord("END") OrElse x.IsWord("ELSE")) Then Exit While
            If x.IsSym("(") Then depth += 1
            If x.IsSym(")") Then depth -= 1
            If x.IsWord("CASE") Then caseDepth += 1
            If x.IsWord("END") Then caseDepth -= 1
            i += 1
        End While
        If i = start Then Throw New TSqlException(102, 15, 1, "Incorrect syntax near '" & t(i).Text & "'.")
        Return New Stmt With {.Toks = t.GetRange(start, i - start)}
    End Function

    ' ---- translation to SQLite ----

    ' Translates tokens into SQLite SQL. Variables become SQLite parameters (@lowercase name, added to used);
    ' ctx (Nothing at schema time) supplies @@ROWCOUNT and SCOPE_IDENTITY().
    Public Function Translate(t As List(Of Tok), dateCols As HashSet(Of String), ctx As Ctx, used As HashSet(Of String)) As String
        Dim sb As New StringBuilder, dates = DateLiterals(t, dateCols)
        Dim limits As New Stack(Of (Depth As Integer, Sql As String)), depth = 0, i = 0
        While i < t.Count
            Dim x = t(i), nx = If(i + 1 < t.Count, t(i + 1), Nothing)
            Dim isCall = nx IsNot Nothing AndAlso nx.IsSym("(") AndAlso x.Kind = TK.Word
            If x.IsName AndAlso x.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso nx IsNot Nothing AndAlso nx.IsSym(".") Then
                i += 2 : Continue While
            ElseIf x.IsWord("WITH") AndAlso i + 3 < t.Count AndAlso nx.IsSym("(") AndAlso t(i + 2).IsWord("NOLOCK") Then
                i += 4 : Continue While
            ElseIf x.IsWord("SELECT") Then
                sb.Append("SELECT ")
                Dim j = i + 1
                If j < t.Count AndAlso (t(j).IsWord("DISTINCT") OrElse t(j).IsWord("ALL")) Then sb.Append(t(j).Text).Append(" "c) : j += 1
                ' Only TOP n or TOP (expression) becomes a LIMIT; TOP with PERCENT or WITH TIES,
                ' which SQL Server supports, is not translated.
                If j < t.Count AndAlso t(j).IsWord("TOP") Then
                    Dim e = If(t(j + 1).IsSym("("), MatchParen(t, j + 1), j + 1)
                    limits.Push((depth, Translate(t.GetRange(j + 1, e - j), dateCols, ctx, used)))
                    j = e + 1
                End If
                i = j : Continue While
            ElseIf x.IsSym("(") Then
                depth += 1
            ElseIf x.IsSym(")") Then
                If limits.Count > 0 AndAlso limits.Peek().Depth = depth Then sb.Append(" LIMIT ").Append(limits.Pop().Sql)
                depth -= 1
            ElseIf isCall AndAlso (x.IsWord("GETDATE") OrElse x.IsWord("SCOPE_IDENTITY")) Then
                ' SCOPE_IDENTITY() and @@IDENTITY give the same value here, whereas in SQL Server
                ' @@IDENTITY also sees identities made in other scopes such as triggers.
                sb.Append(If(x.IsWord("GETDATE"), NowSql, IdentitySql(ctx))).Append(" "c)
                i = MatchParen(t, i + 1) + 1 : Continue While
            ElseIf isCall AndAlso (x.IsWord("YEAR") OrElse (x.IsWord("DATEPART") AndAlso
                    (t(i + 2).IsWord("yy") OrElse t(i + 2).IsWord("yyyy") OrElse t(i + 2).IsWord("year")))) Then
                ' Only YEAR and DATEPART with a year part are rewritten; other DATEPART parts
                ' reach SQLite unchanged.
                Dim e = MatchParen(t, i + 1), s = If(x.IsWord("YEAR"), i + 2, i + 4)
                sb.Append("CAST(strftime('%Y', ").Append(Translate(t.GetRange(s, e - s), dateCols, ctx, used)).Append(") AS INTEGER) ")
                i = e + 1 : Continue While
            End If
            Select Case x.Kind
                Case TK.Word
                    ' LEN becomes SQLite LENGTH, which counts the trailing spaces that SQL
                    ' Server's LEN leaves out.
                    sb.Append(If(isCall AndAlso x.IsWord("ISNULL"), "IFNULL", If(isCall AndAlso x.IsWord("LEN"), "LENGTH", x.Text)))
                Case TK.Quoted
                    sb.Append("["c).Append(x.Text).Append("]"c)
                Case TK.Str
                    sb.Append("'"c).Append(If(dates.Contains(i), StoredDate(x.Text), x.Text).Replace("'", "''")).Append("'"c)
                Case TK.Hex
                    sb.Append("X'").Append(If(x.Text.Length Mod 2 = 1, "0", "")).Append(x.Text).Append("'"c)
                Case TK.Var
                    If x.Text.StartsWith("@@") Then
                        sb.Append(GlobalVar(x.Text, ctx))
                    Else
                        Dim name = x.Text.Substring(1).ToLowerInvariant()
                        used.Add(name) : sb.Append("@"c).Append(name)
                    End If
                Case Else
                    sb.Append(x.Text)
            End Select
            sb.Append(" "c)
            i += 1
        End While
        While limits.Count > 0 : sb.Append(" LIMIT ").Append(limits.Pop().Sql) : End While
        Return sb.ToString()
    End Function

    Private Function IdentitySql(ctx As Ctx) As String
        If ctx Is Nothing Then Return "last_insert_rowid()"
        Return If(ctx.Identity Is Nothing, "NULL", CLng(ctx.Identity).ToString(CultureInfo.InvariantCulture))
    End Function

    Private Function GlobalVar(name As String, ctx As Ctx) As String
        Select Case name.ToUpperInvariant()
            Case "@@ROWCOUNT" : Return If(ctx Is Nothing, "changes()", ctx.RowCount.ToString(CultureInfo.InvariantCulture))
            Case "@@IDENTITY" : Return IdentitySql(ctx)
            ' Only @@ROWCOUNT and @@IDENTITY are known; other SQL Server globals such as @@ERROR
            ' or @@TRANCOUNT raise error 137 here.
            Case Else : Throw New TSqlException(137, 15, 1, "Unsupported global variable " & name & ".")
        End Select
    End Function

    ' 'yyyyMMdd[ HH:mm[:ss[.fff]]]' -> the stored datetime text.
    Private Function StoredDate(s As String) As String
        Return DateTime.ParseExact(s, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None).ToString(Conv.DateFormat, CultureInfo.InvariantCulture)
    End Function

    ' Indexes of date literals compared with or assigned to a datetime/date column.
    Private Function DateLiterals(t As List(Of Tok), dateCols As HashSet(Of String)) As HashSet(Of Integer)
        Dim found As New HashSet(Of Integer)
        Dim isDate = Function(k As Integer) k >= 0 AndAlso k < t.Count AndAlso t(k).IsName AndAlso dateCols.Contains(t(k).Text)
        For i = 0 To t.Count - 1
            ' A 'yyyyMMdd' string becomes a stored date only in these shapes next to a known date
            ' column; elsewhere it stays plain text, whereas SQL Server converts it wherever it
            ' meets a datetime value.
            If t(i).Kind <> TK.Str OrElse Not DateRx.IsMatch(t(i).Text) Then Continue For
            Dim prev = If(i > 0, t(i - 1), Nothing), nx = If(i + 1 < t.Count, t(i + 1), Nothing)
            Dim ok = prev IsNot Nothing AndAlso (CmpOps.Contains(prev.Text) OrElse prev.IsWord("BETWEEN")) AndAlso isDate(i - 2)
            If Not ok AndAlso nx IsNot Nothing AndAlso CmpOps.Contains(nx.Text) Then
                Dim k = i + 2
                While k + 2 < t.Count AndAlso t(k + 1).IsSym(".") : k += 2 : End While
                ok = isDate(k)
            End If
            If Not ok AndAlso prev IsNot Nothing AndAlso prev.IsWord("AND") AndAlso i >= 4 Then ok = t(i - 3).IsWord("BETWEEN") AndAlso isDate(i - 4)
            If Not ok Then
                Dim k = i - 1
                While k >= 0 AndAlso (t(k).IsSym(",") OrElse t(k).Kind = TK.Str) : k -= 1 : End While
                ok = k >= 2 AndAlso t(k).IsSym("(") AndAlso t(k - 1).IsWord("IN") AndAlso
                     (isDate(k - 2) OrElse (t(k - 2).IsWord("NOT") AndAlso isDate(k - 3)))
            End If
            If ok Then found.Add(i)
        Next
        ' INSERT INTO t (cols) VALUES (values): by position.
        If t.Count > 0 AndAlso t(0).IsWord("INSERT") Then
            Dim open = t.FindIndex(Function(x) x.IsSym("("))
            Dim vals = t.FindIndex(Function(x) x.IsWord("VALUES"))
            If open > 0 AndAlso vals > open AndAlso vals + 1 < t.Count AndAlso t(vals + 1).IsSym("(") Then
                Dim cols = SplitCommas(t, open + 1, MatchParen(t, open))
                Dim pos = vals + 2, k = 0
                For Each v In SplitCommas(t, vals + 2, MatchParen(t, vals + 1))
                    If k < cols.Count AndAlso v.Count = 1 AndAlso v(0).Kind = TK.Str AndAlso DateRx.IsMatch(v(0).Text) AndAlso
                       cols(k).Count > 0 AndAlso dateCols.Contains(cols(k).Last().Text) Then found.Add(pos)
                    pos += v.Count + 1 : k += 1
                Next
            End If
        End If
        Return found
    End Function

End Module
