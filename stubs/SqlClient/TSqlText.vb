' Part of the SQL Server stand-in: T-SQL text into token trees (parentheses nested) and statements.
Imports System.Text

Namespace System.Data.SqlClient

    Friend Enum TK
        Word
        QIdent
        Var
        SysVar
        Str
        Num
        Op
        Comma
        Dot
        Semi
        Group
    End Enum

    Friend Class Tok
        Public Kind As TK
        Public Text As String
        Public IsN As Boolean
        Public Kids As List(Of Tok)
        Public Pos As Integer
        Public EndPos As Integer

        Public Sub New(kind As TK, text As String)
            Me.Kind = kind
            Me.Text = text
        End Sub

        Public Shared Function Grp(kids As IEnumerable(Of Tok)) As Tok
            Return New Tok(TK.Group, "") With {.Kids = kids.ToList()}
        End Function

        Public Function IsW(ParamArray words() As String) As Boolean
            If Kind <> TK.Word Then Return False
            For Each w In words
                If String.Equals(Text, w, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function

        Public Function IsOp(o As String) As Boolean
            Return Kind = TK.Op AndAlso Text = o
        End Function

        Public ReadOnly Property IsName As Boolean
            Get
                Return Kind = TK.Word OrElse Kind = TK.QIdent
            End Get
        End Property
    End Class

    Friend Class TSqlError
        Inherits Exception
        Public ReadOnly Number As Integer
        Public Sub New(number As Integer, message As String)
            MyBase.New(message)
            Me.Number = number
        End Sub
    End Class

    Friend Module TSqlLexer

        Private Function IsWordChar(c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "$"c OrElse c = "#"c OrElse c = "@"c
        End Function

        ' Tokens of the text, each parenthesised part nested as one Group token.
        Public Function Lex(sql As String) As List(Of Tok)
            Dim root As New List(Of Tok), cur = root
            Dim stack As New Stack(Of List(Of Tok)), opens As New Stack(Of Tok)
            Dim i = 0, n = sql.Length
            While i < n
                Dim c = sql(i), start = i
                Dim t As Tok
                If Char.IsWhiteSpace(c) Then
                    i += 1 : Continue While
                ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                    While i < n AndAlso sql(i) <> ChrW(10) : i += 1 : End While
                    Continue While
                ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                    Dim e = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                    i = If(e < 0, n, e + 2) : Continue While
                ElseIf c = "["c OrElse c = """"c OrElse c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                    Dim isN = (c = "N"c OrElse c = "n"c)
                    If isN Then i += 1
                    Dim close = If(sql(i) = "["c, "]"c, sql(i))
                    Dim sb As New StringBuilder
                    i += 1
                    Do
                        If i >= n Then Throw New TSqlError(105, "Unclosed quotation mark after the character string '" & sb.ToString() & "'.")
                        If sql(i) = close Then
                            If i + 1 < n AndAlso sql(i + 1) = close Then
                                sb.Append(close) : i += 2 : Continue Do
                            End If
                            i += 1 : Exit Do
                        End If
                        sb.Append(sql(i)) : i += 1
                    Loop
                    t = New Tok(If(close = "'"c, TK.Str, TK.QIdent), sb.ToString()) With {.IsN = isN}
                ElseIf c = "@"c Then
                    Dim sys = i + 1 < n AndAlso sql(i + 1) = "@"c
                    i += If(sys, 2, 1)
                    Dim s = i
                    While i < n AndAlso IsWordChar(sql(i)) : i += 1 : End While
                    t = New Tok(If(sys, TK.SysVar, TK.Var), sql.Substring(s, i - s))
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                    While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                    If i + 1 < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) AndAlso (Char.IsDigit(sql(i + 1)) OrElse sql(i + 1) = "-"c OrElse sql(i + 1) = "+"c) Then
                        i += 2
                        While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                    End If
                    t = New Tok(TK.Num, sql.Substring(start, i - start))
                ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                    While i < n AndAlso IsWordChar(sql(i)) : i += 1 : End While
                    t = New Tok(TK.Word, sql.Substring(start, i - start))
                ElseIf c = "("c Then
                    Dim g = Tok.Grp(New List(Of Tok))
                    g.Pos = i : cur.Add(g) : stack.Push(cur) : opens.Push(g) : cur = g.Kids
                    i += 1 : Continue While
                ElseIf c = ")"c Then
                    If stack.Count = 0 Then Throw New TSqlError(102, "Incorrect syntax near ')'.")
                    opens.Pop().EndPos = i + 1 : cur = stack.Pop()
                    i += 1 : Continue While
                ElseIf c = ","c Then
                    t = New Tok(TK.Comma, ",") : i += 1
                ElseIf c = "."c Then
                    t = New Tok(TK.Dot, ".") : i += 1
                ElseIf c = ";"c Then
                    t = New Tok(TK.Semi, ";") : i += 1
                Else
                    Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                    If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" OrElse two = "!<" OrElse two = "!>" Then
                        t = New Tok(TK.Op, two) : i += 2
                    Else
                        t = New Tok(TK.Op, c.ToString()) : i += 1
                    End If
                End If
                t.Pos = start : t.EndPos = i
                cur.Add(t)
            End While
            If stack.Count > 0 Then Throw New TSqlError(102, "Incorrect syntax near '('.")
            Return root
        End Function

        ' Splits a token list on its top-level commas.
        Public Function SplitComma(toks As List(Of Tok)) As List(Of List(Of Tok))
            Dim r As New List(Of List(Of Tok))
            If toks.Count = 0 Then Return r
            Dim cur As New List(Of Tok)
            For Each t In toks
                If t.Kind = TK.Comma Then
                    r.Add(cur) : cur = New List(Of Tok)
                Else
                    cur.Add(t)
                End If
            Next
            r.Add(cur)
            Return r
        End Function

        ' "NVARCHAR(200)" from a type name token and its optional argument group.
        Public Function TypeText(toks As List(Of Tok), ByRef i As Integer) As String
            Dim s = toks(i).Text.ToUpperInvariant()
            i += 1
            If i < toks.Count AndAlso toks(i).Kind = TK.Group Then
                ' (MAX) is left out: SQLite takes numbers only
                If toks(i).Kids.All(Function(k) k.Kind = TK.Num OrElse k.Kind = TK.Comma) Then s &= "(" & String.Join(",", toks(i).Kids.Where(Function(k) k.Kind = TK.Num).Select(Function(k) k.Text)) & ")"
                i += 1
            End If
            Return s
        End Function
    End Module

    Friend Enum SK
        Sql
        [Declare]
        SetVar
        [If]
        Block
        Exec
        [Return]
        Create
        Nop
    End Enum

    Friend Class Stmt
        Public Kind As SK
        Public Toks As List(Of Tok)
        Public Name As String
        Public TypeName As String
        Public Target As String
        Public Kids As New List(Of Stmt)
        Public Source As String
        Public Cache As Translated
    End Class

    ' Splits a batch into statements: with or without ';', BEGIN/END blocks, IF/ELSE.
    Friend Class TSqlParser
        Private Shared ReadOnly StmtWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "BEGIN", "END", "ELSE", "IF", "DECLARE", "SET", "EXEC", "EXECUTE", "RETURN", "SELECT", "INSERT",
            "UPDATE", "DELETE", "WITH", "CREATE", "GO"}
        Private ReadOnly L As List(Of Tok)
        Private ReadOnly Src As String
        Private P As Integer

        Private Sub New(toks As List(Of Tok), src As String)
            L = toks
            Me.Src = src
        End Sub

        Public Shared Function ParseBatch(sql As String) As List(Of Stmt)
            Dim ps As New TSqlParser(Lex(sql), sql)
            Dim list As New List(Of Stmt)
            While ps.SkipSemis()
                list.Add(ps.ParseStmt())
            End While
            Return list
        End Function

        Private Function SkipSemis() As Boolean
            While P < L.Count AndAlso L(P).Kind = TK.Semi : P += 1 : End While
            Return P < L.Count
        End Function

        Private Function Peek(Optional k As Integer = 0) As Tok
            Return If(P + k < L.Count, L(P + k), New Tok(TK.Semi, ""))
        End Function

        Private Function Syntax(t As Tok) As TSqlError
            Return New TSqlError(102, "Incorrect syntax near '" & t.Text & "'.")
        End Function

        Private Function ParseStmt() As Stmt
            Dim t = L(P)
            If t.Kind <> TK.Word Then Throw Syntax(t)
            ' Only the keywords listed below start a statement. MERGE, WHILE, PRINT, TRUNCATE and
            ' the other statements SQL Server runs reach Case Else and raise error 102 here.
            Select Case t.Text.ToUpperInvariant()
                Case "BEGIN"
                    P += 1
                    Dim b As New Stmt With {.Kind = SK.Block}
                    Do
                        If Not SkipSemis() Then Throw New TSqlError(102, "Incorrect syntax: END expected.")
                        If L(P).IsW("END") Then P += 1 : Exit Do
                        b.Kids.Add(ParseStmt())
                    Loop
                    Return b
                Case "IF"
                    P += 1
                    Dim s As New Stmt With {.Kind = SK.If, .Toks = ReadExpr(False)}
                    SkipSemis()
                    s.Kids.Add(ParseStmt())
                    Dim save = P
                    SkipSemis()
                    If P < L.Count AndAlso L(P).IsW("ELSE") Then
                        P += 1 : SkipSemis()
                        s.Kids.Add(ParseStmt())
                    Else
                        P = save
                    End If
                    Return s
                Case "DECLARE"
                    P += 1
                    Dim b As New Stmt With {.Kind = SK.Block}
                    Do
                        Dim v = Peek()
                        If v.Kind <> TK.Var Then Throw Syntax(v)
                        P += 1
                        If Peek().IsW("AS") Then P += 1
                        Dim d As New Stmt With {.Kind = SK.Declare, .Name = v.Text, .TypeName = TypeText(L, P)}
                        If Peek().IsOp("=") Then P += 1 : d.Toks = ReadExpr(True)
                        b.Kids.Add(d)
                        If Peek().Kind <> TK.Comma Then Exit Do
                        P += 1
                    Loop
                    Return If(b.Kids.Count = 1, b.Kids(0), b)
                ' Any SET other than SET @var = expr, such as SET NOCOUNT ON, becomes a Nop and
                ' has no effect here, where SQL Server applies it. SET @var += expr also ends up
                ' here, because '+' and '=' are lexed as two tokens.
                Case "SET"
                    P += 1
                    If Peek().Kind = TK.Var AndAlso Peek(1).IsOp("=") Then
                        Dim s As New Stmt With {.Kind = SK.SetVar, .Name = L(P).Text}
                        P += 2
                        s.Toks = ReadExpr(False)
                        Return s
                    End If
                    Return New Stmt With {.Kind = SK.Nop, .Toks = ReadExpr(False)}
                Case "EXEC", "EXECUTE"
                    P += 1
                    Dim s As New Stmt With {.Kind = SK.Exec}
                    If Peek().Kind = TK.Var AndAlso Peek(1).IsOp("=") Then s.Target = L(P).Text : P += 2
                    s.Name = ReadName()
                    s.Toks = ReadExpr(False)
                    Return s
                Case "RETURN"
                    P += 1
                    Return New Stmt With {.Kind = SK.Return, .Toks = ReadExpr(False)}
                Case "SELECT", "INSERT", "UPDATE", "DELETE", "WITH"
                    Return New Stmt With {.Kind = SK.Sql, .Toks = ReadSql()}
                ' Only TABLE, VIEW, FUNCTION and PROCEDURE are accepted after CREATE. CREATE INDEX
                ' and the other object kinds SQL Server can create raise error 102 here.
                Case "CREATE"
                    Dim what = Peek(1)
                    P += 2
                    Dim s As New Stmt With {.Kind = SK.Create, .TypeName = what.Text.ToUpperInvariant(), .Name = ReadName(), .Source = Src}
                    If s.TypeName = "PROC" Then s.TypeName = "PROCEDURE"
                    If what.IsW("TABLE") Then
                        If Peek().Kind <> TK.Group Then Throw Syntax(Peek())
                        s.Toks = L(P).Kids
                        P += 1
                        ' storage clause: ON [PRIMARY]
                        While Peek().IsW("ON") : P += 2 : End While
                    ElseIf what.IsW("VIEW", "FUNCTION", "PROCEDURE", "PROC") Then
                        s.Toks = L.GetRange(P, L.Count - P)
                        P = L.Count
                    Else
                        Throw Syntax(what)
                    End If
                    Return s
                ' GO is only a batch separator for client tools, so SQL Server rejects it with
                ' error 102 when it is sent through SqlCommand. Here it becomes a Nop, and the
                ' tokens after it are dropped up to the next statement keyword.
                Case "GO"
                    P += 1
                    Return New Stmt With {.Kind = SK.Nop, .Toks = ReadExpr(False)}
                Case Else
                    Throw Syntax(t)
            End Select
        End Function

        ' [dbo].[name] or name: the last part.
        Private Function ReadName() As String
            Dim name = Peek()
            If Not name.IsName Then Throw Syntax(name)
            P += 1
            ' Schema parts are discarded, so [sales].[Orders] and [dbo].[Orders] both name Orders
            ' here, where SQL Server resolves each schema separately.
            While Peek().Kind = TK.Dot AndAlso Peek(1).IsName
                name = L(P + 1) : P += 2
            End While
            Return name.Text
        End Function

        ' An expression or condition: up to ';', a statement keyword (outside CASE) or, for DECLARE lists, a comma.
        Private Function ReadExpr(stopAtComma As Boolean) As List(Of Tok)
            Dim r As New List(Of Tok), caseDepth = 0
            While P < L.Count
                Dim t = L(P)
                If t.Kind = TK.Semi Then Exit While
                If t.Kind = TK.Comma AndAlso stopAtComma AndAlso caseDepth = 0 Then Exit While
                If t.IsW("CASE") Then
                    caseDepth += 1
                ElseIf t.IsW("END") AndAlso caseDepth > 0 Then
                    caseDepth -= 1
                ElseIf t.Kind = TK.Word AndAlso caseDepth = 0 AndAlso StmtWords.Contains(t.Text) Then
                    Exit While
                End If
                r.Add(t) : P += 1
            End While
            Return r
        End Function

        ' One SELECT/INSERT/UPDATE/DELETE/WITH statement: ends at ';' or where the next statement starts.
        Private Function ReadSql() As List(Of Tok)
            Dim start = P
            Dim main = L(P).Text.ToUpperInvariant()
            If main = "WITH" Then main = ""
            Dim seenSelect = (main = "SELECT"), seenValues = False, seenSet = False, caseDepth = 0
            P += 1
            While P < L.Count
                Dim t = L(P)
                If t.Kind = TK.Semi Then Exit While
                If t.Kind = TK.Word AndAlso t.IsW("CASE") Then
                    caseDepth += 1
                ElseIf t.IsW("END") AndAlso caseDepth > 0 Then
                    caseDepth -= 1
                ElseIf t.Kind = TK.Word AndAlso caseDepth = 0 Then
                    Select Case t.Text.ToUpperInvariant()
                        Case "BEGIN", "END", "IF", "DECLARE", "EXEC", "EXECUTE", "RETURN", "ELSE", "CREATE", "GO"
                            Exit While
                        Case "SET"
                            If main <> "UPDATE" OrElse seenSet Then Exit While
                            seenSet = True
                        Case "INSERT", "UPDATE", "DELETE"
                            If main <> "" Then Exit While
                            main = t.Text.ToUpperInvariant()
                        Case "SELECT"
                            If main = "" Then
                                main = "SELECT" : seenSelect = True
                            ElseIf L(P - 1).IsW("UNION", "ALL") Then
                            ElseIf main = "INSERT" AndAlso Not seenSelect AndAlso Not seenValues Then
                                seenSelect = True
                            Else
                                Exit While
                            End If
                        Case "VALUES"
                            seenValues = True
                        Case "WITH"
                            If main <> "" AndAlso Peek(1).Kind <> TK.Group Then Exit While
                    End Select
                End If
                P += 1
            End While
            Return L.GetRange(start, P - start)
        End Function
    End Class

End Namespace
