' Part of the SQL Server stand-in: rewrites one T-SQL statement or expression into SQLite's dialect.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace System.Data.SqlClient

    Friend Class Translated
        Public Sql As String
        Public Vars As New List(Of String)
        Public IsQuery As Boolean
        Public IsDml As Boolean
        Public InsertTable As String
        Public Types As New Dictionary(Of Integer, String)
    End Class

    Friend Class TSqlTranslator
        Private Shared ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "LIKE", "IN", "IS", "BETWEEN", "WHEN", "THEN", "ELSE", "CASE",
            "END", "AS", "ON", "SET", "VALUES", "RETURN", "BY", "DISTINCT", "HAVING", "JOIN", "ESCAPE", "EXISTS", "LIMIT",
            "ALL", "UNION", "INTO", "TOP", "ORDER", "GROUP", "ASC", "DESC", "OVER", "INNER", "LEFT", "RIGHT", "OUTER",
            "CROSS", "FULL", "WITH", "UPDATE", "DELETE", "INSERT", "COLLATE", "PERCENT"}
        Private Shared ReadOnly ItemEnd As String() = {"FROM", "INTO", "WHERE", "GROUP", "ORDER", "UNION", "HAVING"}
        Private Shared ReadOnly CharTypes As String() = {"CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "TEXT", "NTEXT", "SYSNAME"}

        Private ReadOnly Db As Db
        Private ReadOnly VarType As Func(Of String, String)
        Private ReadOnly Used As New List(Of String)

        Public Sub New(db As Db, varType As Func(Of String, String))
            Me.Db = db
            Me.VarType = varType
        End Sub

        Public Shared Function BaseType(t As String) As String
            If t Is Nothing Then Return ""
            Dim k = t.IndexOf("("c)
            Return If(k < 0, t, t.Substring(0, k)).Trim().ToUpperInvariant()
        End Function

        Public Shared Function IsCharType(t As String) As Boolean
            Return CharTypes.Contains(BaseType(t))
        End Function

        ' The SQLite storage form wanted for a column or variable of this type, as a function name.
        Public Shared Function Normaliser(t As String) As String
            Select Case BaseType(t)
                Case "DATE" : Return "tsql_date"
                Case "DATETIME" : Return "tsql_datetime"
                Case "UNIQUEIDENTIFIER" : Return "tsql_guid"
            End Select
            Return Nothing
        End Function

        Public Shared Function SafeVar(name As String) As String
            Dim sb As New StringBuilder
            For Each c In name.ToLowerInvariant()
                sb.Append(If(Char.IsLetterOrDigit(c) OrElse c = "_"c, c, "_"c))
            Next
            Return sb.ToString()
        End Function

        Private Shared Function W(text As String) As Tok
            Return New Tok(TK.Word, text)
        End Function

        Private Shared Function CallOf(name As String, ParamArray args() As List(Of Tok)) As List(Of Tok)
            Dim kids As New List(Of Tok)
            For Each a In args
                If kids.Count > 0 Then kids.Add(New Tok(TK.Comma, ","))
                kids.AddRange(a)
            Next
            Return New List(Of Tok) From {W(name), Tok.Grp(kids)}
        End Function

        ' ---------------- statements ----------------

        Public Function Statement(toks As List(Of Tok)) As Translated
            Dim tr As New Translated
            Dim main = MainVerb(toks)
            tr.IsQuery = (main = "SELECT")
            tr.IsDml = (main = "INSERT" OrElse main = "UPDATE" OrElse main = "DELETE")
            If tr.IsQuery Then tr.Types = ResultTypes(toks)
            If main = "INSERT" Then toks = NormaliseInsert(toks, tr)
            If main = "UPDATE" Then toks = NormaliseUpdate(toks)
            tr.Sql = Render(Seq(toks))
            tr.Vars = Used.Distinct().ToList()
            Return tr
        End Function

        Private Shared Function MainVerb(toks As List(Of Tok)) As String
            For Each t In toks
                If t.IsW("SELECT", "INSERT", "UPDATE", "DELETE") Then Return t.Text.ToUpperInvariant()
            Next
            Return ""
        End Function

        Private Shared Function StripDbo(toks As IEnumerable(Of Tok)) As List(Of Tok)
            Dim l = toks.ToList(), r As New List(Of Tok)
            For i = 0 To l.Count - 1
                If l(i).IsName AndAlso l(i).Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso i + 1 < l.Count AndAlso l(i + 1).Kind = TK.Dot Then
                    i += 1
                Else
                    r.Add(l(i))
                End If
            Next
            Return r
        End Function

        ' Items of the SELECT list that starts at toks(i) (just after SELECT); i ends on the token after the list.
        Private Shared Function SelectItems(toks As List(Of Tok), ByRef i As Integer, Optional ByRef first As Integer = 0) As List(Of List(Of Tok))
            Dim items As New List(Of List(Of Tok)), cur As New List(Of Tok), depth = 0
            While i < toks.Count AndAlso toks(i).IsW("DISTINCT", "ALL") : i += 1 : End While
            If i < toks.Count AndAlso toks(i).IsW("TOP") Then
                i += 2
                If i < toks.Count AndAlso toks(i).IsW("PERCENT") Then i += 1
            End If
            first = i
            While i < toks.Count
                Dim t = toks(i)
                If t.IsW("CASE") Then depth += 1
                If t.IsW("END") Then depth -= 1
                If depth = 0 AndAlso (t.Kind = TK.Semi OrElse ItemEnd.Any(Function(x) t.IsW(x))) Then Exit While
                If depth = 0 AndAlso t.Kind = TK.Comma Then
                    items.Add(cur) : cur = New List(Of Tok)
                Else
                    cur.Add(t)
                End If
                i += 1
            End While
            items.Add(cur)
            Return items
        End Function

        ' T-SQL types of result columns whose type SQLite cannot report (variables, @@IDENTITY, CAST, ...).
        Private Function ResultTypes(toks As List(Of Tok)) As Dictionary(Of Integer, String)
            Dim d As New Dictionary(Of Integer, String)
            Dim i = toks.FindIndex(Function(t) t.IsW("SELECT"))
            If i < 0 Then Return d
            i += 1
            Dim items = SelectItems(toks, i)
            For n = 0 To items.Count - 1
                Dim it = StripDbo(items(n))
                If it.Count = 0 OrElse it.Last().IsOp("*") Then Exit For
                Dim ex = it
                If it.Count >= 3 AndAlso it(0).Kind = TK.Str AndAlso it(1).IsOp("=") Then
                    ex = it.Skip(2).ToList()
                ElseIf it.Count >= 3 AndAlso it(it.Count - 2).IsW("AS") Then
                    ex = it.Take(it.Count - 2).ToList()
                ElseIf it.Count = 2 AndAlso it(1).IsName Then
                    ex = it.Take(1).ToList()
                End If
                Dim ty = ExprType(ex)
                If ty IsNot Nothing Then d(n) = ty
            Next
            Return d
        End Function

        Private Function ExprType(ex As List(Of Tok)) As String
            If ex.Count = 1 AndAlso ex(0).Kind = TK.Var Then Return VarType(SafeVar(ex(0).Text))
            If ex.Count = 1 AndAlso ex(0).Kind = TK.SysVar AndAlso ex(0).Text.Equals("IDENTITY", StringComparison.OrdinalIgnoreCase) Then Return "DECIMAL(38,0)"
            If ex.Count = 2 AndAlso ex(0).IsName AndAlso ex(1).Kind = TK.Group Then
                Dim k = ex(1).Kids
                Select Case ex(0).Text.ToUpperInvariant()
                    Case "CAST"
                        Dim a = k.FindLastIndex(Function(t) t.IsW("AS"))
                        If a >= 0 AndAlso a + 1 < k.Count Then a += 1 : Return TypeText(k, a)
                    Case "CONVERT"
                        If k.Count > 0 Then Dim a = 0 : Return TypeText(k, a)
                    Case "GETDATE" : Return "DATETIME"
                    Case "NEWID" : Return "UNIQUEIDENTIFIER"
                End Select
                Dim def = Db.FindObject(ex(0).Text, "FN")
                If def IsNot Nothing Then Return def.RetType
            End If
            Return Nothing
        End Function

        ' INSERT: column list made explicit (SQL Server leaves out identity and computed columns),
        ' dates and uniqueidentifiers in VALUES put into their stored form.
        Private Function NormaliseInsert(toks As List(Of Tok), tr As Translated) As List(Of Tok)
            toks = StripDbo(toks)
            Dim i = toks.FindIndex(Function(t) t.IsW("INSERT")) + 1
            If i < toks.Count AndAlso toks(i).IsW("INTO") Then i += 1
            If i >= toks.Count OrElse Not toks(i).IsName Then Return toks
            tr.InsertTable = toks(i).Text
            i += 1
            Dim cols = Db.TableCols(tr.InsertTable)
            If cols Is Nothing Then Return toks
            Dim names As List(Of String)
            If i < toks.Count AndAlso toks(i).Kind = TK.Group Then
                names = SplitComma(toks(i).Kids).Select(Function(c) c.Last().Text).ToList()
                i += 1
            Else
                Dim ins = cols.Where(Function(c) Not c.Identity AndAlso Not c.Generated).ToList()
                names = ins.Select(Function(c) c.Name).ToList()
                Dim lst As New List(Of Tok)
                For Each c In names
                    If lst.Count > 0 Then lst.Add(New Tok(TK.Comma, ","))
                    lst.Add(New Tok(TK.QIdent, c))
                Next
                toks.Insert(i, Tok.Grp(lst))
                i += 1
            End If
            If i >= toks.Count OrElse Not toks(i).IsW("VALUES") Then Return toks
            For j = i + 1 To toks.Count - 1
                If toks(j).Kind <> TK.Group Then Continue For
                Dim vals = SplitComma(toks(j).Kids), kids As New List(Of Tok)
                For v = 0 To vals.Count - 1
                    If v > 0 Then kids.Add(New Tok(TK.Comma, ","))
                    Dim cname = If(v < names.Count, names(v), "")
                    Dim col = cols.FirstOrDefault(Function(c) c.Name.Equals(cname, StringComparison.OrdinalIgnoreCase))
                    Dim fn = If(col Is Nothing, Nothing, Normaliser(col.Type))
                    kids.AddRange(If(fn Is Nothing, vals(v), CallOf(fn, vals(v))))
                Next
                toks(j) = Tok.Grp(kids)
            Next
            Return toks
        End Function

        ' UPDATE t SET col = expr: the expression put into the column's stored form.
        Private Function NormaliseUpdate(toks As List(Of Tok)) As List(Of Tok)
            toks = StripDbo(toks)
            If toks.Count < 3 OrElse Not toks(1).IsName Then Return toks
            Dim cols = Db.TableCols(toks(1).Text)
            Dim s = toks.FindIndex(Function(t) t.IsW("SET"))
            If cols Is Nothing OrElse s < 0 Then Return toks
            Dim r = toks.Take(s + 1).ToList(), i = s + 1, depth = 0
            Dim item As New List(Of Tok)
            Dim flush = Sub()
                            Dim eq = item.FindIndex(Function(t) t.IsOp("="))
                            Dim col = If(eq > 0, cols.FirstOrDefault(Function(c) c.Name.Equals(item(eq - 1).Text, StringComparison.OrdinalIgnoreCase)), Nothing)
                            Dim fn = If(col Is Nothing, Nothing, Normaliser(col.Type))
                            If fn Is Nothing Then
                                r.AddRange(item)
                            Else
                                r.AddRange(item.Take(eq + 1))
                                r.AddRange(CallOf(fn, item.Skip(eq + 1).ToList()))
                            End If
                            item = New List(Of Tok)
                        End Sub
            While i < toks.Count
                Dim t = toks(i)
                If t.IsW("CASE") Then depth += 1
                If t.IsW("END") Then depth -= 1
                If depth = 0 AndAlso t.IsW("WHERE", "FROM") Then Exit While
                If depth = 0 AndAlso t.Kind = TK.Comma Then
                    flush() : r.Add(t)
                Else
                    item.Add(t)
                End If
                i += 1
            End While
            flush()
            r.AddRange(toks.Skip(i))
            Return r
        End Function

        ' ---------------- token sequences ----------------

        ' SELECT 'alias' = expr  ->  SELECT expr AS [alias]
        Private Shared Function SelectAliases(src As List(Of Tok)) As List(Of Tok)
            If Not src.Any(Function(t) t.Kind = TK.Str) Then Return src
            Dim out As New List(Of Tok), i = 0
            While i < src.Count
                out.Add(src(i))
                If src(i).IsW("SELECT") Then
                    Dim j = i + 1, first = 0
                    Dim items = SelectItems(src, j, first)
                    out.AddRange(src.GetRange(i + 1, Math.Min(first, src.Count) - i - 1))
                    For n = 0 To items.Count - 1
                        If n > 0 Then out.Add(New Tok(TK.Comma, ","))
                        Dim it = items(n)
                        If it.Count >= 3 AndAlso it(0).Kind = TK.Str AndAlso it(1).IsOp("=") Then
                            out.AddRange(it.Skip(2))
                            out.Add(W("AS"))
                            out.Add(New Tok(TK.QIdent, it(0).Text))
                        Else
                            out.AddRange(it)
                        End If
                    Next
                    i = j
                    Continue While
                End If
                i += 1
            End While
            Return out
        End Function

        Private Function Seq(input As List(Of Tok)) As List(Of Tok)
            Dim src = SelectAliases(input)
            Dim out As New List(Of Tok)
            Dim limit As List(Of Tok) = Nothing
            Dim i = 0
            While i < src.Count
                Dim t = src(i)
                Dim nx = If(i + 1 < src.Count, src(i + 1), Nothing)
                If t.IsName AndAlso t.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso nx IsNot Nothing AndAlso nx.Kind = TK.Dot Then
                    i += 2 : Continue While
                End If
                If t.IsW("TOP") AndAlso nx IsNot Nothing Then
                    limit = If(nx.Kind = TK.Group, New List(Of Tok) From {Tok.Grp(Seq(nx.Kids))}, New List(Of Tok) From {nx})
                    i += 2
                    ' TOP n PERCENT drops the limit altogether, so every row comes back, where SQL
                    ' Server returns that percentage of the rows.
                    If i < src.Count AndAlso src(i).IsW("PERCENT") Then i += 1 : limit = Nothing
                    Continue While
                End If
                If t.IsName AndAlso nx IsNot Nothing AndAlso nx.Kind = TK.Group Then
                    Dim rep = CallRewrite(t, nx, If(i + 2 < src.Count, src(i + 2), Nothing))
                    If rep IsNot Nothing Then
                        out.AddRange(rep) : i += 2 : Continue While
                    End If
                    If t.Kind = TK.QIdent AndAlso Regex.IsMatch(t.Text, "^[A-Za-z_][A-Za-z0-9_]*$") Then t = W(t.Text)
                End If
                Select Case t.Kind
                    Case TK.Str
                        out.Add(New Tok(TK.Str, t.Text))
                    Case TK.Var
                        Dim v = SafeVar(t.Text)
                        Used.Add(v)
                        out.Add(New Tok(TK.Var, v))
                    Case TK.SysVar
                        ' Only @@IDENTITY is supported. @@ROWCOUNT, @@ERROR and every other system
                        ' variable SQL Server provides raise error 102 here.
                        If Not t.Text.Equals("IDENTITY", StringComparison.OrdinalIgnoreCase) Then Throw New TSqlError(102, "@@" & t.Text & " is not supported.")
                        Used.Add("__identity")
                        out.Add(New Tok(TK.Var, "__identity"))
                    Case TK.Group
                        out.Add(Tok.Grp(Seq(t.Kids)))
                    Case Else
                        out.Add(t)
                End Select
                i += 1
            End While
            RewritePlus(out)
            If limit IsNot Nothing Then
                out.Add(W("LIMIT"))
                out.AddRange(limit)
            End If
            Return out
        End Function

        ' Built-in functions that differ, and inline table-valued functions; Nothing when the call stays as it is.
        Private Function CallRewrite(name As Tok, g As Tok, after As Tok) As List(Of Tok)
            Dim args = SplitComma(g.Kids)
            Select Case name.Text.ToUpperInvariant()
                Case "ISNULL"
                    Return New List(Of Tok) From {W("ifnull"), Tok.Grp(Seq(g.Kids))}
                Case "DATEDIFF", "DATEADD"
                    If args.Count > 0 AndAlso args(0).Count = 1 AndAlso args(0)(0).IsName Then args(0) = New List(Of Tok) From {New Tok(TK.Str, args(0)(0).Text)}
                    Return CallOf(name.Text.ToLowerInvariant(), args.Select(Function(a) Seq(a)).ToArray())
                Case "HASHBYTES"
                    If args.Count <> 2 Then Return Nothing
                    Dim a = args(1)
                    Dim ansi = a.Count = 1 AndAlso ((a(0).Kind = TK.Str AndAlso Not a(0).IsN) OrElse
                        (a(0).Kind = TK.Var AndAlso {"VARCHAR", "CHAR", "TEXT"}.Contains(BaseType(VarType(SafeVar(a(0).Text))))))
                    Return CallOf("hashbytes", Seq(args(0)), Seq(a), New List(Of Tok) From {New Tok(TK.Num, If(ansi, "0", "1"))})
                Case "CAST"
                    Dim k = g.Kids.FindLastIndex(Function(t) t.IsW("AS"))
                    If k < 0 Then Return Nothing
                    Dim p = k + 1
                    Return CastTo(Seq(g.Kids.Take(k).ToList()), TypeText(g.Kids, p), Nothing)
                Case "CONVERT"
                    If args.Count < 2 Then Return Nothing
                    Dim p = 0
                    Return CastTo(Seq(args(1)), TypeText(args(0), p), If(args.Count > 2, Seq(args(2)), Nothing))
            End Select
            Dim def = Db.FindObject(name.Text, "TF")
            If def Is Nothing Then Return Nothing
            ' inline table-valued function: FROM fn(args) -> FROM (SELECT ... with the arguments in place) AS fn
            Dim map As New Dictionary(Of String, List(Of Tok))
            For n = 0 To def.Params.Count - 1
                map(def.Params(n).Key) = If(n < args.Count, args(n), New List(Of Tok) From {W("NULL")})
            Next
            Dim r As New List(Of Tok) From {Tok.Grp(Seq(Substitute(def.BodyToks, map)))}
            Dim hasAlias = after IsNot Nothing AndAlso (after.Kind = TK.QIdent OrElse (after.Kind = TK.Word AndAlso (after.IsW("AS") OrElse Not Keywords.Contains(after.Text))))
            If Not hasAlias Then
                r.Add(W("AS"))
                r.Add(New Tok(TK.QIdent, def.Name))
            End If
            Return r
        End Function

        Private Shared Function Substitute(toks As List(Of Tok), map As Dictionary(Of String, List(Of Tok))) As List(Of Tok)
            Dim r As New List(Of Tok)
            For Each t In toks
                If t.Kind = TK.Var AndAlso map.ContainsKey(SafeVar(t.Text)) Then
                    r.Add(Tok.Grp(map(SafeVar(t.Text))))
                ElseIf t.Kind = TK.Group Then
                    r.Add(Tok.Grp(Substitute(t.Kids, map)))
                Else
                    r.Add(t)
                End If
            Next
            Return r
        End Function

        Private Function CastTo(expr As List(Of Tok), type As String, style As List(Of Tok)) As List(Of Tok)
            Dim b = BaseType(type)
            Dim norm = Normaliser(type)
            ' Date, datetime and uniqueidentifier targets go through the normaliser call alone. A
            ' CONVERT style such as 103, which SQL Server uses to read the input date, is
            ' therefore not passed on.
            If norm IsNot Nothing Then Return CallOf(norm, expr)
            Dim asType = Function(sqliteType As String) New List(Of Tok) From {W("CAST"), Tok.Grp(expr.Concat({W("AS"), W(sqliteType)}))}
            Select Case b
                Case "INT", "BIGINT"
                    Return asType("INTEGER")
                Case "BIT"
                    ' BIT becomes CAST(x AS INTEGER) <> 0, so the text 'true' gives 0 here,
                    ' whereas SQL Server converts 'TRUE' to 1.
                    Return New List(Of Tok) From {Tok.Grp(asType("INTEGER").Concat({New Tok(TK.Op, "<>"), New Tok(TK.Num, "0")}))}
                Case "FLOAT"
                    Return asType("REAL")
                Case "DECIMAL", "NUMERIC"
                    ' DECIMAL and NUMERIC become a rounded REAL, a binary floating value, so
                    ' results lose the exact decimal arithmetic and precision overflow errors of
                    ' SQL Server. For DECIMAL(10,2) the call is round(CAST(x AS REAL), 2).
                    Dim m = Regex.Match(type, ",\s*(\d+)\)")
                    Dim scale = If(m.Success, m.Groups(1).Value, "0")
                    Return CallOf("round", asType("REAL"), New List(Of Tok) From {New Tok(TK.Num, scale)})
            End Select
            If IsCharType(type) Then
                Dim m = Regex.Match(type, "\((\d+)\)")
                Return CallOf("tsql_str", expr, If(style, New List(Of Tok) From {New Tok(TK.Num, "0")}), New List(Of Tok) From {New Tok(TK.Num, If(m.Success, m.Groups(1).Value, "0"))})
            End If
            ' Any other target type, such as SMALLINT, TINYINT, MONEY or REAL, leaves the value
            ' unconverted in parentheses. CAST(1.7 AS SMALLINT) therefore stays 1.7 here, while
            ' SQL Server gives 1.
            Return New List(Of Tok) From {Tok.Grp(expr)}
        End Function

        ' ---------------- '+' : numbers add, text joins (SQLite's + is numeric only) ----------------

        Private Shared Function IsOperand(t As Tok) As Boolean
            Select Case t.Kind
                Case TK.Group, TK.Var, TK.SysVar, TK.Str, TK.Num, TK.QIdent : Return True
                Case TK.Word : Return Not Keywords.Contains(t.Text)
            End Select
            Return False
        End Function

        Private Shared Function PrimaryEnd(l As List(Of Tok), j As Integer) As Integer
            If j >= l.Count Then Return j
            If l(j).IsW("CASE") Then
                Dim depth = 0
                For k = j To l.Count - 1
                    If l(k).IsW("CASE") Then depth += 1
                    If l(k).IsW("END") Then depth -= 1 : If depth = 0 Then Return k + 1
                Next
                Return l.Count
            End If
            If Not IsOperand(l(j)) Then Return j
            Dim isName = l(j).IsName
            j += 1
            If isName Then
                While j + 1 < l.Count AndAlso l(j).Kind = TK.Dot : j += 2 : End While
                If j < l.Count AndAlso l(j).Kind = TK.Group Then j += 1
            End If
            Return j
        End Function

        Private Shared Sub RewritePlus(out As List(Of Tok))
            Do
                Dim k = -1
                For j = 1 To out.Count - 1
                    If out(j).IsOp("+") AndAlso (IsOperand(out(j - 1)) OrElse out(j - 1).IsW("END")) Then k = j : Exit For
                Next
                If k < 0 Then Return
                ' left operand: back over operands, dots, * / % - and whole CASE ... END
                Dim s = k, j2 = k - 1
                While j2 >= 0
                    Dim t = out(j2)
                    If t.IsW("END") Then
                        Dim depth = 0
                        While j2 >= 0
                            If out(j2).IsW("END") Then depth += 1
                            If out(j2).IsW("CASE") Then depth -= 1 : If depth = 0 Then Exit While
                            j2 -= 1
                        End While
                    ElseIf Not (IsOperand(t) OrElse t.Kind = TK.Dot OrElse (t.Kind = TK.Op AndAlso "*/%-".Contains(t.Text))) Then
                        Exit While
                    End If
                    s = j2 : j2 -= 1
                End While
                ' right operand: a term (factors joined by * / %)
                Dim e = k + 1
                While e < out.Count AndAlso (out(e).IsOp("-") OrElse out(e).IsOp("+")) : e += 1 : End While
                e = PrimaryEnd(out, e)
                While e < out.Count AndAlso (out(e).IsOp("*") OrElse out(e).IsOp("/") OrElse out(e).IsOp("%"))
                    e += 1
                    While e < out.Count AndAlso out(e).IsOp("-") : e += 1 : End While
                    e = PrimaryEnd(out, e)
                End While
                Dim left = out.GetRange(s, k - s), right = out.GetRange(k + 1, e - k - 1)
                out.RemoveRange(s, e - s)
                out.InsertRange(s, CallOf("tsql_add", left, right))
            Loop
        End Sub

        ' ---------------- CREATE TABLE ----------------

        ' Storage clauses SQLite has no use for: WITH (...), ON [PRIMARY].
        Private Shared Function Clean(item As List(Of Tok)) As List(Of Tok)
            Dim r As New List(Of Tok), i = 0
            While i < item.Count
                Dim t = item(i), nx = If(i + 1 < item.Count, item(i + 1), Nothing)
                If t.IsW("WITH") AndAlso nx IsNot Nothing AndAlso nx.Kind = TK.Group Then
                    i += 2
                ElseIf t.IsW("ON") AndAlso nx IsNot Nothing AndAlso nx.IsName AndAlso nx.Text.Equals("PRIMARY", StringComparison.OrdinalIgnoreCase) Then
                    i += 2
                Else
                    r.Add(t) : i += 1
                End If
            End While
            Return r
        End Function

        ' Declared types keep their T-SQL names (the reader maps them back); text is compared case-insensitively.
        Public Function CreateTable(name As String, body As List(Of Tok)) As String
            Dim cols As New List(Of String), tail As New List(Of String)
            Dim pk As List(Of String) = Nothing, identity As String = Nothing
            Dim types As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each raw In SplitComma(body)
                Dim item = Clean(raw)
                If item.Count = 0 Then Continue For
                Dim i = If(item(0).IsW("CONSTRAINT"), 2, 0)
                If item(i).IsW("PRIMARY") Then
                    pk = SplitComma(item.First(Function(t) t.Kind = TK.Group).Kids).Select(Function(c) c(0).Text).ToList()
                    Continue For
                End If
                If item(i).IsW("FOREIGN", "UNIQUE", "CHECK") Then
                    tail.Add(Render(Seq(item.Skip(i).ToList())))
                    Continue For
                End If
                Dim cname = item(0).Text
                If item(1).IsW("AS") Then
                    ' computed column: typed like the column it repeats
                    Dim expr = item.Skip(2).ToList(), ref = expr, ty As String = Nothing
                    While ref.Count = 1 AndAlso ref(0).Kind = TK.Group : ref = ref(0).Kids : End While
                    If ref.Count = 1 AndAlso ref(0).IsName Then types.TryGetValue(ref(0).Text, ty)
                    cols.Add("[" & cname & "] " & If(ty, "") & " GENERATED ALWAYS AS (" & Render(Seq(expr)) & ")")
                    Continue For
                End If
                i = 1
                Dim type = TypeText(item, i)
                types(cname) = type
                Dim extra As New StringBuilder, isId = False, notNull = False
                While i < item.Count
                    Dim t = item(i)
                    If t.IsW("IDENTITY") Then
                        ' The seed and increment in IDENTITY(seed, increment) are skipped, so
                        ' numbering follows SQLite's AUTOINCREMENT. In SQL Server, IDENTITY(100,5)
                        ' would give 100, 105, 110.
                        isId = True : i += If(i + 1 < item.Count AndAlso item(i + 1).Kind = TK.Group, 2, 1)
                    ElseIf t.IsW("NOT") Then
                        notNull = True : i += 2
                    ElseIf t.IsW("CONSTRAINT", "COLLATE") Then
                        i += 2
                    ElseIf t.IsW("DEFAULT") Then
                        ' DEFAULT takes one token, or a minus sign and one token. DEFAULT
                        ' GETDATE() without outer parentheses keeps only the word getdate and
                        ' skips its argument group, although SQL Server accepts that form. Written
                        ' as DEFAULT (GETDATE()), the whole group is one token and is kept.
                        Dim n = If(item(i + 1).IsOp("-"), 2, 1)
                        Dim ex = Render(Seq(item.GetRange(i + 1, n)))
                        Dim norm = Normaliser(type)
                        extra.Append(" DEFAULT (").Append(If(norm Is Nothing, ex, norm & "(" & ex & ")")).Append(")")
                        i += 1 + n
                    ElseIf t.IsW("PRIMARY") Then
                        pk = New List(Of String) From {cname} : i += 2
                    ElseIf t.IsW("UNIQUE") Then
                        extra.Append(" UNIQUE") : i += 1
                    ElseIf t.IsW("REFERENCES", "CHECK") Then
                        extra.Append(" ").Append(Render(Seq(item.Skip(i).ToList()))) : Exit While
                    Else
                        i += 1
                    End If
                End While
                If isId Then identity = cname
                Dim decl = If(isId, "INTEGER PRIMARY KEY AUTOINCREMENT", type & If(IsCharType(type) OrElse BaseType(type) = "UNIQUEIDENTIFIER", " COLLATE NOCASE", ""))
                cols.Add("[" & cname & "] " & decl & If(notNull, " NOT NULL", "") & extra.ToString())
            Next
            ' Suppose a table has an identity column and its declared primary key is a different
            ' column or set of columns. The identity column then becomes SQLite's primary key, and
            ' the declared key becomes only UNIQUE. Unlike SQL Server's key, that lets its columns
            ' hold NULL unless they are declared NOT NULL.
            If pk IsNot Nothing AndAlso Not (identity IsNot Nothing AndAlso pk.Count = 1 AndAlso pk(0).Equals(identity, StringComparison.OrdinalIgnoreCase)) Then
                tail.Insert(0, If(identity Is Nothing, "PRIMARY KEY (", "UNIQUE (") & String.Join(", ", pk.Select(Function(c) "[" & c & "]")) & ")")
            End If
            Return "CREATE TABLE [" & name & "] (" & String.Join(", ", cols.Concat(tail)) & ")"
        End Function

        ' ---------------- rendering ----------------

        Public Shared Function Render(toks As List(Of Tok)) As String
            Dim sb As New StringBuilder
            Dim prev As Tok = Nothing
            For Each t In toks
                If prev IsNot Nothing AndAlso Not (t.Kind = TK.Dot OrElse prev.Kind = TK.Dot OrElse t.Kind = TK.Comma OrElse
                        (t.Kind = TK.Group AndAlso prev.Kind = TK.Word AndAlso Not Keywords.Contains(prev.Text))) Then sb.Append(" "c)
                Select Case t.Kind
                    Case TK.QIdent : sb.Append("[").Append(t.Text).Append("]")
                    Case TK.Var : sb.Append("@").Append(t.Text)
                    Case TK.Str : sb.Append("'").Append(t.Text.Replace("'", "''")).Append("'")
                    Case TK.Group : sb.Append("(").Append(Render(t.Kids)).Append(")")
                    Case TK.SysVar : sb.Append("@@").Append(t.Text)
                    Case Else : sb.Append(t.Text)
                End Select
                prev = t
            Next
            Return sb.ToString()
        End Function

    End Class

End Namespace
