' Part of the SQL Server stand-in (a plain stand-in for SQL Server for tests and the example), not SQL Server.
' The database (SQLite), the schema loader and the interpreter of batches and procedure bodies.
Imports System.Buffers.Binary
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

' State of one batch or procedure run; Out collects ResultSets and DML row counts (Long) for the client.
Friend Class Ctx
    Public Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public Out As List(Of Object)
    Public RowCount As Long
    Public Identity As Object
    Public NoCount As Boolean
    Public Status As Integer

    Public Sub New(Optional out As List(Of Object) = Nothing)
        Me.Out = If(out, New List(Of Object))
    End Sub
End Class

Friend Class ResultSet
    Public Names As New List(Of String)
    Public Types As New List(Of String)   ' declared T-SQL type per column
    Public Rows As New List(Of Object())
End Class

Friend Class ProcParam
    Public Name As String
    Public DefaultExpr As List(Of Tok)
End Class

Friend Class Proc
    Public Name As String
    Public Params As New List(Of ProcParam)
    Public Body As List(Of Stmt)
End Class

Friend Class Engine
    Implements IDisposable

    Public ReadOnly Gate As New Object
    Private ReadOnly Conn As SqliteConnection
    Private ReadOnly Fresh As Boolean
    ' table -> column -> declared T-SQL type (lower case, e.g. "decimal(18,4)")
    Private ReadOnly Tables As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly DateCols As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Procs As New Dictionary(Of String, Proc)(StringComparer.OrdinalIgnoreCase)
    Private RowVersion As Long

    Public Sub New(databaseFile As String)
        Fresh = databaseFile Is Nothing OrElse Not File.Exists(databaseFile)
        Conn = New SqliteConnection("Pooling=False;Data Source=" & If(databaseFile, ":memory:"))
        Conn.Open()
        Conn.CreateFunction(Of Byte())("standin_rowversion", AddressOf NextRowVersion, False)
        ' SQL Server's default collation: case and trailing blanks ignored.
        Conn.CreateCollation("SQLSERVER_CI", Function(x, y) String.CompareOrdinal(x.TrimEnd(" "c).ToLowerInvariant(), y.TrimEnd(" "c).ToLowerInvariant()))
        If databaseFile IsNot Nothing Then Run("PRAGMA journal_mode=WAL; PRAGMA synchronous=NORMAL;")
    End Sub

    ' Ever increasing 8-byte big-endian value, also across restarts on a kept file.
    Private Function NextRowVersion() As Byte()
        RowVersion = Math.Max(RowVersion + 1, DateTime.UtcNow.Ticks)
        Dim b(7) As Byte
        BinaryPrimitives.WriteInt64BigEndian(b, RowVersion)
        Return b
    End Function

    Private Sub Run(sql As String)
        Using c = Conn.CreateCommand()
            c.CommandText = sql
            c.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn.Dispose()
    End Sub

    ' ---- schema ----

    Public Sub LoadSchema(path As String)
        Dim files = If(Directory.Exists(path), Directory.GetFiles(path, "*.sql").OrderBy(Function(f) f, StringComparer.Ordinal).ToArray(), {path})
        For Each f In files
            For Each batch In Regex.Split(File.ReadAllText(f), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                Try
                    LoadBatch(Lex(batch))
                Catch ex As Exception
                    Throw New InvalidOperationException($"{IO.Path.GetFileName(f)}: {ex.Message}{vbLf}{batch.Trim()}", ex)
                End Try
            Next
        Next
    End Sub

    Private Sub LoadBatch(t As List(Of Tok))
        If t.Count = 0 Then Return
        If t(0).IsWord("CREATE") AndAlso t.Count > 2 Then
            If t(1).IsWord("TABLE") Then CreateTable(t) : Return
            If t(1).IsWord("VIEW") Then CreateView(t) : Return
            If t(1).IsWord("PROCEDURE") OrElse t(1).IsWord("PROC") Then CreateProc(t) : Return
        End If
        ' Other batches run only on a new database (in memory, or a file not there yet); SQL
        ' Server would run them on every load.
        If Fresh Then RunBatch(t, New Ctx)
    End Sub

    ' Object name at i ([dbo].[Name] or Name); i moves past it.
    Private Shared Function ObjectName(t As List(Of Tok), ByRef i As Integer) As String
        If i + 1 < t.Count AndAlso t(i + 1).IsSym(".") Then i += 2
        i += 1
        Return t(i - 1).Text
    End Function

    Private Shared Function Base(decl As String) As String
        Dim p = decl.IndexOf("("c)
        Return If(p < 0, decl, decl.Substring(0, p)).Trim()
    End Function

    Private Sub CreateTable(t As List(Of Tok))
        Dim i = 2, name = ObjectName(t, i), open = i
        Dim cols As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim defs As New List(Of String), pk As String = Nothing, hasIdentity = False, rvCols As New List(Of String)
        For Each item In SplitCommas(t, open + 1, MatchParen(t, open))
            ' Table constraints other than PRIMARY KEY, such as FOREIGN KEY, UNIQUE or CHECK, are
            ' skipped here and never enforced, unlike SQL Server.
            If item(0).IsWord("CONSTRAINT") OrElse item(0).IsWord("PRIMARY") Then
                Dim k = item.FindIndex(Function(x) x.IsSym("("))
                If item.Any(Function(x) x.IsWord("PRIMARY")) AndAlso k > 0 Then
                    pk = "PRIMARY KEY (" & String.Join(", ", SplitCommas(item, k + 1, MatchParen(item, k)).Select(Function(c) "[" & c(0).Text & "]")) & ")"
                End If
                Continue For
            End If
            Dim col = item(0).Text, j = 2, decl = item(1).Text.ToLowerInvariant()
            If j < item.Count AndAlso item(j).IsSym("(") Then
                Dim e = MatchParen(item, j)
                decl &= "(" & String.Join(",", item.GetRange(j + 1, e - j - 1).Where(Function(x) Not x.IsSym(",")).Select(Function(x) x.Text.ToLowerInvariant())) & ")"
                j = e + 1
            End If
            cols(col) = decl
            Dim b = Base(decl), identity = False, notNull = False, isPk = False, dflt As String = Nothing
            ' Of the column options only IDENTITY, NOT NULL, PRIMARY and DEFAULT take effect; a
            ' column UNIQUE, CHECK or REFERENCES is ignored, where SQL Server enforces it.
            While j < item.Count
                Dim x = item(j)
                If x.IsWord("IDENTITY") Then
                    identity = True
                    ' The IDENTITY seed and increment are skipped, so values come from SQLite
                    ' AUTOINCREMENT as 1, 2, 3 and on, whatever seed and increment SQL Server
                    ' would use.
                    If j + 1 < item.Count AndAlso item(j + 1).IsSym("(") Then j = MatchParen(item, j + 1)
                ElseIf x.IsWord("CONSTRAINT") Then
                    j += 1
                ElseIf x.IsWord("PRIMARY") Then
                    isPk = True
                ElseIf x.IsWord("NOT") AndAlso j + 1 < item.Count AndAlso item(j + 1).IsWord("NULL") Then
                    notNull = True : j += 1
                ElseIf x.IsWord("DEFAULT") Then
                    Dim e = If(item(j + 1).IsSym("("), MatchParen(item, j + 1), j + 1)
                    dflt = Translate(item.GetRange(j + 1, e - j), DateCols, Nothing, New HashSet(Of String))
                    j = e
                End If
                j += 1
            End While
            If b = "datetime" OrElse b = "date" OrElse b = "smalldatetime" OrElse b = "datetime2" Then DateCols.Add(col)
            If identity Then
                hasIdentity = True
                defs.Add($"[{col}] INTEGER PRIMARY KEY AUTOINCREMENT")
            ElseIf b = "rowversion" OrElse b = "timestamp" Then
                rvCols.Add(col)
                defs.Add($"[{col}] BLOB")
            Else
                Dim text = {"nvarchar", "varchar", "nchar", "char", "text", "ntext"}.Contains(b)
                defs.Add($"[{col}] {decl.Replace("(max)", "")}{If(text, " COLLATE SQLSERVER_CI", "")}{If(notNull, " NOT NULL", "")}{If(isPk, " PRIMARY KEY", "")}{If(dflt Is Nothing, "", " DEFAULT (" & dflt & ")")}")
            End If
        Next
        ' With an IDENTITY column the declared table primary key is dropped and the identity
        ' column is the only key, where SQL Server keeps both.
        If pk IsNot Nothing AndAlso Not hasIdentity Then defs.Add(pk)
        Tables(name) = cols
        ' IF NOT EXISTS leaves a table already in the file as it is, even if its definition
        ' changed; SQL Server fails when the table exists.
        Run($"CREATE TABLE IF NOT EXISTS [{name}] ({String.Join(", ", defs)})")
        For Each rv In rvCols
            For Each ev In {"INSERT", "UPDATE"}
                Run($"CREATE TRIGGER IF NOT EXISTS [{name}_{rv}_{ev}] AFTER {ev} ON [{name}] BEGIN " &
                    $"UPDATE [{name}] SET [{rv}] = standin_rowversion() WHERE rowid = NEW.rowid; END")
            Next
        Next
    End Sub

    Private Sub CreateView(t As List(Of Tok))
        Dim i = 2, name = ObjectName(t, i)
        Run($"DROP VIEW IF EXISTS [{name}]")
        Run($"CREATE VIEW [{name}] AS {Translate(t.GetRange(i + 1, t.Count - i - 1), DateCols, Nothing, New HashSet(Of String))}")
    End Sub

    Private Sub CreateProc(t As List(Of Tok))
        Dim i = 2, p As New Proc With {.Name = ObjectName(t, i)}
        Dim asAt = t.FindIndex(i, Function(x) x.IsWord("AS"))
        For Each part In SplitCommas(t, i, asAt)
            If part.Count > 0 AndAlso part(0).IsSym("(") Then part.RemoveAt(0)
            If part.Count = 0 OrElse part(0).Kind <> TK.Var Then Continue For
            Dim pp As New ProcParam With {.Name = part(0).Text}, eq = part.FindIndex(Function(x) x.IsSym("="))
            If eq > 0 Then pp.DefaultExpr = part.Skip(eq + 1).TakeWhile(Function(x) Not (x.IsWord("OUTPUT") OrElse x.IsWord("OUT") OrElse x.IsSym(")"))).ToList()
            p.Params.Add(pp)
        Next
        Dim k = asAt + 1
        p.Body = ParseList(t, k, False)
        Procs(p.Name) = p
    End Sub

    ' ---- running ----

    Public Sub RunBatch(text As String, ctx As Ctx)
        RunBatch(Lex(text), ctx)
    End Sub

    Private Sub RunBatch(t As List(Of Tok), ctx As Ctx)
        Dim i = 0
        For Each s In ParseList(t, i, False)
            If Exec(s, ctx) Then Exit For
        Next
    End Sub

    ' Runs a procedure; ctx.Vars holds the arguments by name, missing ones take their default.
    Public Sub RunProc(name As String, ctx As Ctx)
        Dim bare = name.Substring(name.LastIndexOf("."c) + 1).Trim("["c, "]"c)
        Dim p As Proc = Nothing
        If Not Procs.TryGetValue(bare, p) Then Throw New TSqlException(2812, 16, 62, $"Could not find stored procedure '{name}'.")
        For Each pp In p.Params
            ' An argument missing with no default becomes NULL; SQL Server fails instead, with
            ' error 201, saying the parameter was not supplied.
            If Not ctx.Vars.ContainsKey(pp.Name) Then ctx.Vars(pp.Name) = If(pp.DefaultExpr Is Nothing, Nothing, Eval(pp.DefaultExpr, ctx))
        Next
        For Each s In p.Body
            If Exec(s, ctx) Then Exit For
        Next
    End Sub

    ' Runs one statement; True when RETURN ended the run.
    Private Function Exec(s As Stmt, ctx As Ctx) As Boolean
        If s.Body IsNot Nothing Then Return s.Body.Any(Function(c) Exec(c, ctx))
        If s.Cond IsNot Nothing Then
            If CLng(Scalar(Cmd(ctx, "SELECT CASE WHEN ", s.Cond, " THEN 1 ELSE 0 END"))) = 1 Then Return Exec(s.ThenS, ctx)
            Return s.ElseS IsNot Nothing AndAlso Exec(s.ElseS, ctx)
        End If
        Dim t = s.Toks, w = t(0).Text.ToUpperInvariant(), rest = t.Skip(1).ToList()
        Select Case If(t(0).Kind = TK.Word, w, "")
            Case "SET"
                If t(1).Kind = TK.Var AndAlso t.Count > 2 AndAlso t(2).IsSym("=") Then
                    ctx.Vars(t(1).Text) = Eval(t.Skip(3).ToList(), ctx)
                ElseIf t(1).IsWord("NOCOUNT") Then
                    ctx.NoCount = t(2).IsWord("ON")
                End If
            Case "DECLARE"
                For Each d In SplitCommas(t, 1, t.Count)
                    Dim eq = d.FindIndex(Function(x) x.IsSym("="))
                    ctx.Vars(d(0).Text) = If(eq > 0, Eval(d.Skip(eq + 1).ToList(), ctx), Nothing)
                Next
            Case "SELECT", "WITH"
                If Not SelectAssign(t, ctx) Then
                    Dim rs = Query(Cmd(ctx, t))
                    ctx.RowCount = rs.Rows.Count
                    ctx.Out.Add(rs)
                End If
            Case "RAISERROR"
                Dim args = SplitCommas(t, 2, MatchParen(t, 1))
                ' The message is used as is, without printf-style substitution, and any severity
                ' throws, while SQL Server treats severity 10 or less as a message only.
                Throw New TSqlException(50000, CInt(Eval(args(1), ctx)), CInt(Eval(args(2), ctx)), CStr(Eval(args(0), ctx)))
            Case "RETURN"
                ctx.Status = If(rest.Count = 0, 0, CInt(Eval(rest, ctx)))
                Return True
            Case "EXEC", "EXECUTE"
                CallProc(t, ctx)
            Case Else
                Using c = Cmd(ctx, t)
                    ctx.RowCount = c.ExecuteNonQuery()
                End Using
                If w = "INSERT" Then ctx.Identity = Scalar(Cmd(ctx, "SELECT last_insert_rowid()"))
                If Not ctx.NoCount AndAlso (w = "INSERT" OrElse w = "UPDATE" OrElse w = "DELETE") Then ctx.Out.Add(ctx.RowCount)
        End Select
        Return False
    End Function

    ' SELECT @a = x, @b = y FROM ...: runs SELECT x, y FROM ... and assigns from the first row.
    Private Function SelectAssign(t As List(Of Tok), ctx As Ctx) As Boolean
        Dim i = 1
        If t(i).IsWord("TOP") Then i = If(t(i + 1).IsSym("("), MatchParen(t, i + 1), i + 1) + 1
        If Not (t(i).Kind = TK.Var AndAlso i + 1 < t.Count AndAlso t(i + 1).IsSym("=")) Then Return False
        Dim vars As New List(Of String), q = t.Take(i).ToList(), depth = 0, itemStart = True
        While i < t.Count
            Dim x = t(i)
            If depth = 0 AndAlso {"FROM", "WHERE", "GROUP", "ORDER", "UNION", "HAVING"}.Any(Function(k) x.IsWord(k)) Then q.AddRange(t.Skip(i)) : Exit While
            If itemStart AndAlso x.Kind = TK.Var AndAlso i + 1 < t.Count AndAlso t(i + 1).IsSym("=") Then
                vars.Add(x.Text) : i += 2 : itemStart = False : Continue While
            End If
            If x.IsSym("(") Then depth += 1
            If x.IsSym(")") Then depth -= 1
            itemStart = depth = 0 AndAlso x.IsSym(",")
            q.Add(x) : i += 1
        End While
        Dim rs = Query(Cmd(ctx, q))
        ctx.RowCount = rs.Rows.Count
        If rs.Rows.Count > 0 Then
            ' Variables take the first row's values, where SQL Server leaves those of the last
            ' row; with no row they keep their values, as there.
            For k = 0 To vars.Count - 1 : ctx.Vars(vars(k)) = rs.Rows(0)(k) : Next
        End If
        Return True
    End Function

    ' EXEC name @p = expr, ... | EXEC name expr, ...
    Private Sub CallProc(t As List(Of Tok), ctx As Ctx)
        ' The callee's Ctx shares only Out with the caller, so OUTPUT parameters never flow back,
        ' unlike SQL Server.
        Dim i = 1, name = ObjectName(t, i), p As Proc = Nothing, callee As New Ctx(ctx.Out)
        Procs.TryGetValue(name, p)
        Dim k = 0
        For Each a In SplitCommas(t, i, t.Count)
            If a.Count > 2 AndAlso a(0).Kind = TK.Var AndAlso a(1).IsSym("=") Then
                callee.Vars(a(0).Text) = Eval(a.Skip(2).ToList(), ctx)
            ElseIf p IsNot Nothing AndAlso k < p.Params.Count Then
                callee.Vars(p.Params(k).Name) = Eval(a, ctx)
            End If
            k += 1
        Next
        RunProc(name, callee)
    End Sub

    Private Function Eval(expr As List(Of Tok), ctx As Ctx) As Object
        Return Scalar(Cmd(ctx, "SELECT ", expr))
    End Function

    Private Function Scalar(c As SqliteCommand) As Object
        Dim rs = Query(c)
        Return If(rs.Rows.Count = 0, Nothing, rs.Rows(0)(0))
    End Function

    ' A command from SQL text parts and translated token lists, with every @variable bound from ctx.Vars.
    Private Function Cmd(ctx As Ctx, ParamArray parts As Object()) As SqliteCommand
        Dim used As New HashSet(Of String), sb As New StringBuilder
        For Each p In parts
            sb.Append(If(TypeOf p Is String, p, TSql.Translate(p, DateCols, ctx, used)))
        Next
        Dim c = Conn.CreateCommand()
        c.CommandText = sb.ToString()
        For Each name In used
            Dim v As Object = Nothing
            If Not ctx.Vars.TryGetValue("@" & name, v) Then
                c.Dispose()
                Throw New TSqlException(137, 15, 2, $"Must declare the scalar variable ""@{name}"".")
            End If
            c.Parameters.AddWithValue("@" & name, Conv.ToDb(v))
        Next
        Return c
    End Function

    Private Function Query(c As SqliteCommand) As ResultSet
        Dim rs As New ResultSet
        Using c
            Using rd = c.ExecuteReader()
                Dim st = rd.GetSchemaTable()
                For i = 0 To rd.FieldCount - 1
                    rs.Names.Add(rd.GetName(i))
                    Dim cols As Dictionary(Of String, String) = Nothing, decl As String = Nothing
                    Dim bt = TryCast(st.Rows(i)("BaseTableName"), String), bc = TryCast(st.Rows(i)("BaseColumnName"), String)
                    If bt IsNot Nothing AndAlso bc IsNot Nothing AndAlso Tables.TryGetValue(bt, cols) Then cols.TryGetValue(bc, decl)
                    rs.Types.Add(decl)
                Next
                While rd.Read()
                    Dim row(rd.FieldCount - 1) As Object
                    For i = 0 To row.Length - 1 : row(i) = If(rd.IsDBNull(i), Nothing, rd.GetValue(i)) : Next
                    rs.Rows.Add(row)
                End While
            End Using
        End Using
        ' Columns without a declared origin: from the first non-null value.
        For i = 0 To rs.Types.Count - 1
            If rs.Types(i) IsNot Nothing Then Continue For
            Dim col = i, v = rs.Rows.Select(Function(r) r(col)).FirstOrDefault(Function(x) x IsNot Nothing)
            ' Here the type comes from the data, e.g. a computed 5 gives int and 3000000000
            ' bigint; SQL Server types such a column from its expression.
            rs.Types(i) = If(TypeOf v Is Long, If(CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue, "bigint", "int"),
                          If(TypeOf v Is Double, "float", If(TypeOf v Is Byte(), "varbinary(max)", "nvarchar(max)")))
        Next
        Return rs
    End Function

End Class
