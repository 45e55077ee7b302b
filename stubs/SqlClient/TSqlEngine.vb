' Part of the SQL Server stand-in: runs translated batches on SQLite (values, T-SQL functions, sessions, transactions).
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Transactions
Imports Microsoft.Data.Sqlite

Namespace System.Data.SqlClient

    ' Values are stored as SQLite sees them: integers, doubles, text ('yyyy-MM-dd HH:mm:ss.fff' dates,
    ' upper-case Guids), blobs. These convert between that form, T-SQL types and .NET values.
    Friend Module TSqlValues
        Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
        ''' <summary>
        ''' Every millisecond is kept here, while SQL Server's datetime rounds to steps of .000,
        ''' .003 and .007 seconds. A value of 12:00:00.001 stays .001 here, where SQL Server stores
        ''' .000.
        ''' </summary>
        Private Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
        Private ReadOnly Canonical As New Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$")
        Private ReadOnly Formats As String() = {DateFormat, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyyMMdd",
            "yyyyMMdd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss.FFFFFFF"}

        Public Function IsNull(v As Object) As Boolean
            Return v Is Nothing OrElse TypeOf v Is DBNull
        End Function

        Public Function Fmt(d As Date) As String
            Return d.ToString(DateFormat, Inv)
        End Function

        Public Function IsDateText(v As Object) As Boolean
            Return TypeOf v Is String AndAlso Canonical.IsMatch(CStr(v))
        End Function

        Public Function ToDate(v As Object) As Date
            If TypeOf v Is Date Then Return CDate(v)
            If TypeOf v Is Long OrElse TypeOf v Is Double Then Return New Date(1900, 1, 1).AddDays(Convert.ToDouble(v))
            Dim s = Convert.ToString(v, Inv).Trim(), d As Date
            If Date.TryParseExact(s, Formats, Inv, DateTimeStyles.None, d) OrElse Date.TryParse(s, Inv, DateTimeStyles.None, d) Then Return d
            Throw New TSqlError(241, "Conversion failed when converting date and/or time from character string.")
        End Function

        Public Function ToLong(v As Object) As Long
            If TypeOf v Is Long Then Return CLng(v)
            If TypeOf v Is Double Then Return CLng(Math.Truncate(CDbl(v)))
            Dim s = Convert.ToString(v, Inv).Trim(), l As Long, d As Decimal
            If Long.TryParse(s, NumberStyles.Integer, Inv, l) Then Return l
            If Decimal.TryParse(s, NumberStyles.Float, Inv, d) Then Return CLng(Math.Truncate(d))
            If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1
            If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return 0
            Throw New TSqlError(245, "Conversion failed when converting the value '" & s & "' to data type int.")
        End Function

        Public Function ToDouble(v As Object) As Double
            If TypeOf v Is String Then
                Dim d As Double
                If Double.TryParse(CStr(v).Trim(), NumberStyles.Float, Inv, d) Then Return d
                Throw New TSqlError(8114, "Error converting data type nvarchar to float.")
            End If
            Return Convert.ToDouble(v, Inv)
        End Function

        Public Function ToText(v As Object) As String
            If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
            Return Convert.ToString(v, Inv)
        End Function

        Private Function GuidText(v As Object) As String
            Dim g As Guid
            If TypeOf v Is Byte() AndAlso CType(v, Byte()).Length = 16 Then
                g = New Guid(CType(v, Byte()))
            ElseIf Not Guid.TryParse(ToText(v).Trim(), g) Then
                Throw New TSqlError(8169, "Conversion failed when converting from a character string to uniqueidentifier.")
            End If
            Return g.ToString("D").ToUpperInvariant()
        End Function

        ' A command parameter's .NET value in stored form.
        Public Function FromParam(v As Object) As Object
            If TypeOf v Is DBNull OrElse TypeOf v Is String OrElse TypeOf v Is Byte() Then Return v
            If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
            If TypeOf v Is Date Then Return Fmt(CDate(v))
            If TypeOf v Is DateTimeOffset Then Return Fmt(CType(v, DateTimeOffset).DateTime)
            If TypeOf v Is Guid Then Return CType(v, Guid).ToString("D").ToUpperInvariant()
            If TypeOf v Is [Enum] Then Return Convert.ToInt64(v)
            If TypeOf v Is Single OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal Then Return Convert.ToDouble(v)
            If TypeOf v Is Char Then Return v.ToString()
            If TypeOf v Is IConvertible Then Return Convert.ToInt64(v)
            Return v.ToString()
        End Function

        ' The T-SQL type SqlClient infers for a parameter value.
        Public Function SqlTypeOf(v As Object) As String
            ' The inference differs from SqlClient in places. SqlClient infers SMALLINT for Short,
            ' TINYINT for Byte, REAL for Single and DATETIMEOFFSET for DateTimeOffset, and an Enum
            ' takes its underlying type. Here those give INT, FLOAT and Nothing.
            If TypeOf v Is String Then Return "NVARCHAR"
            If TypeOf v Is Boolean Then Return "BIT"
            If TypeOf v Is Date Then Return "DATETIME"
            If TypeOf v Is Guid Then Return "UNIQUEIDENTIFIER"
            If TypeOf v Is Decimal Then Return "DECIMAL"
            If TypeOf v Is Double OrElse TypeOf v Is Single Then Return "FLOAT"
            If TypeOf v Is Long Then Return "BIGINT"
            If TypeOf v Is Byte() Then Return "VARBINARY"
            If TypeOf v Is [Enum] OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return "INT"
            Return Nothing
        End Function

        ' A value assigned to something of a T-SQL type (variable, column, function result), in stored form.
        Public Function Coerce(v As Object, type As String) As Object
            If IsNull(v) Then Return DBNull.Value
            Dim b = TSqlTranslator.BaseType(type)
            Select Case b
                Case "INT", "BIGINT" : Return ToLong(v)
                Case "BIT" : Return If(ToLong(v) <> 0, 1L, 0L)
                Case "FLOAT" : Return ToDouble(v)
                Case "DECIMAL", "NUMERIC"
                    Dim m = Regex.Match(type, ",\s*(\d+)\)")
                    Return Math.Round(ToDouble(v), If(m.Success, CInt(m.Groups(1).Value), 0))
                Case "DATE" : Return Fmt(ToDate(v).Date)
                Case "DATETIME" : Return Fmt(ToDate(v))
                Case "UNIQUEIDENTIFIER" : Return GuidText(v)
            End Select
            If TSqlTranslator.IsCharType(type) Then
                Dim s = If(TypeOf v Is Byte(), Encoding.Unicode.GetString(CType(v, Byte())), ToText(v))
                Dim m = Regex.Match(type, "\((\d+)\)")
                If m.Success AndAlso s.Length > CInt(m.Groups(1).Value) Then s = s.Substring(0, CInt(m.Groups(1).Value))
                Return s
            End If
            Return v
        End Function

        ' A stored value as SqlClient returns it for a column of the T-SQL (or SQLite) type.
        Public Function ToNet(v As Object, type As String) As Object
            If IsNull(v) Then Return DBNull.Value
            Select Case TSqlTranslator.BaseType(type)
                Case "BIT" : Return ToLong(v) <> 0
                Case "INT", "INTEGER"
                    Dim l = ToLong(v)
                    Return If(l >= Integer.MinValue AndAlso l <= Integer.MaxValue, CObj(CInt(l)), CObj(l))
                Case "BIGINT" : Return ToLong(v)
                Case "FLOAT", "REAL", "DOUBLE" : Return ToDouble(v)
                Case "DECIMAL", "NUMERIC" : Return If(TypeOf v Is Long, CDec(CLng(v)), Convert.ToDecimal(ToDouble(v)))
                Case "DATE", "DATETIME" : Return ToDate(v)
                Case "UNIQUEIDENTIFIER" : Return Guid.Parse(GuidText(v))
                Case "BLOB", "VARBINARY", "BINARY" : Return v
                Case "TEXT", ""
                    If IsDateText(v) Then Return ToDate(v)
            End Select
            If TSqlTranslator.IsCharType(type) Then Return ToText(v)
            If TypeOf v Is Long Then Return ToNet(v, "INT")
            Return v
        End Function
    End Module

    ' T-SQL's built-in functions that SQLite lacks, plus the helpers the translation calls.
    Friend Module TSqlFunctions

        Private Sub Fn(c As SqliteConnection, name As String, deterministic As Boolean, f As Func(Of Object(), Object))
            c.CreateFunction(Of Object)(name, f, deterministic)
        End Sub

        Public Sub Register(c As SqliteConnection)
            Fn(c, "getdate", False, Function(a) Fmt(Date.Now))
            Fn(c, "newid", False, Function(a) Guid.NewGuid().ToString("D").ToUpperInvariant())
            Fn(c, "datediff", True, Function(a) If(IsNull(a(1)) OrElse IsNull(a(2)), DBNull.Value, CObj(Diff(Unit(a(0)), ToDate(a(1)), ToDate(a(2))))))
            Fn(c, "dateadd", True, Function(a) If(IsNull(a(1)) OrElse IsNull(a(2)), DBNull.Value, CObj(Fmt(Add(Unit(a(0)), ToLong(a(1)), ToDate(a(2)))))))
            Fn(c, "hashbytes", True, AddressOf HashBytes)
            Fn(c, "tsql_add", True, Function(a) Plus(a(0), a(1)))
            Fn(c, "tsql_date", True, Function(a) Coerce(a(0), "DATE"))
            Fn(c, "tsql_datetime", True, Function(a) Coerce(a(0), "DATETIME"))
            Fn(c, "tsql_guid", True, Function(a) Coerce(a(0), "UNIQUEIDENTIFIER"))
            Fn(c, "tsql_str", True, AddressOf ToStr)
        End Sub

        Private Function Unit(u As Object) As String
            ' Only year, month, day, hour, minute and second are known here. Week, quarter,
            ' dayofyear, weekday and millisecond raise error 155 in this stub, though SQL Server
            ' accepts them in DATEDIFF and DATEADD.
            Select Case CStr(u).ToLowerInvariant()
                Case "yy", "yyyy", "year" : Return "year"
                Case "mm", "m", "month" : Return "month"
                Case "dd", "d", "day" : Return "day"
                Case "hh", "hour" : Return "hour"
                Case "mi", "n", "minute" : Return "minute"
                Case "ss", "s", "second" : Return "second"
            End Select
            Throw New TSqlError(155, "'" & CStr(u) & "' is not a recognized datepart option.")
        End Function

        ' DATEDIFF counts the unit's boundaries crossed between the two dates.
        Private Function Diff(u As String, a As Date, b As Date) As Long
            Select Case u
                Case "year" : Return b.Year - a.Year
                Case "month" : Return (b.Year * 12 + b.Month) - (a.Year * 12 + a.Month)
                Case "hour" : Return b.Ticks \ TimeSpan.TicksPerHour - a.Ticks \ TimeSpan.TicksPerHour
                Case "minute" : Return b.Ticks \ TimeSpan.TicksPerMinute - a.Ticks \ TimeSpan.TicksPerMinute
                Case "second" : Return b.Ticks \ TimeSpan.TicksPerSecond - a.Ticks \ TimeSpan.TicksPerSecond
            End Select
            Return CLng((b.Date - a.Date).TotalDays)
        End Function

        Private Function Add(u As String, n As Long, d As Date) As Date
            Select Case u
                Case "year" : Return d.AddYears(CInt(n))
                Case "month" : Return d.AddMonths(CInt(n))
                Case "hour" : Return d.AddHours(n)
                Case "minute" : Return d.AddMinutes(n)
                Case "second" : Return d.AddSeconds(n)
            End Select
            Return d.AddDays(n)
        End Function

        ' HASHBYTES(algorithm, value, unicode): nvarchar values hash their UTF-16LE bytes, varchar ones single bytes.
        Private Function HashBytes(a As Object()) As Object
            If IsNull(a(1)) Then Return DBNull.Value
            Dim data = If(TypeOf a(1) Is Byte(), CType(a(1), Byte()),
                If(ToLong(a(2)) = 1, Encoding.Unicode, Encoding.Latin1).GetBytes(ToText(a(1))))
            ' Only MD5 is supported here. SQL Server's HASHBYTES also accepts MD2, MD4, SHA, SHA1,
            ' SHA2_256 and SHA2_512, and each of those throws 8117 in this stub.
            Select Case CStr(a(0)).ToUpperInvariant()
                Case "MD5" : Return MD5.HashData(data)
            End Select
            Throw New TSqlError(8117, "HASHBYTES algorithm '" & CStr(a(0)) & "' is not supported.")
        End Function

        ' T-SQL '+': text joins (either side text), datetime + number adds days, otherwise numbers add.
        Private Function Plus(a As Object, b As Object) As Object
            If IsNull(a) OrElse IsNull(b) Then Return DBNull.Value
            ' This join differs from SQL Server, which converts the text to the number's type by
            ' data type precedence. There, '2' + 1 gives 3 and 'a' + 1 fails with a conversion
            ' error. Here they give '21' and 'a1'.
            If TypeOf a Is String OrElse TypeOf b Is String Then
                If IsDateText(a) AndAlso Not TypeOf b Is String Then Return Fmt(ToDate(a).AddDays(ToDouble(b)))
                If IsDateText(b) AndAlso Not TypeOf a Is String Then Return Fmt(ToDate(b).AddDays(ToDouble(a)))
                Return ToText(a) & ToText(b)
            End If
            If TypeOf a Is Byte() AndAlso TypeOf b Is Byte() Then Return CType(a, Byte()).Concat(CType(b, Byte())).ToArray()
            If TypeOf a Is Long AndAlso TypeOf b Is Long Then Return CLng(a) + CLng(b)
            Return ToDouble(a) + ToDouble(b)
        End Function

        ' CAST/CONVERT to a character type: tsql_str(value, style, length); binary style 1 = '0x' + hex, 2 = hex.
        Private Function ToStr(a As Object()) As Object
            If IsNull(a(0)) Then Return DBNull.Value
            Dim style = ToLong(a(1)), n = ToLong(a(2))
            Dim s As String
            If TypeOf a(0) Is Byte() Then
                Dim bytes = CType(a(0), Byte())
                s = If(style = 1, "0x" & Convert.ToHexString(bytes), If(style = 2, Convert.ToHexString(bytes), Encoding.Unicode.GetString(bytes)))
            Else
                s = ToText(a(0))
            End If
            Return If(n > 0 AndAlso s.Length > n, s.Substring(0, CInt(n)), s)
        End Function
    End Module

    Friend Class ColInfo
        Public Name As String
        Public Type As String
        Public Identity As Boolean
        Public Generated As Boolean
    End Class

    ' A function or procedure of the schema, kept in the table __tsql_objects of the database file.
    Friend Class DbObject
        Public Name As String
        Public Kind As String ' FN scalar function, TF inline table-valued function, P procedure
        Public ParamText As String = ""
        Public RetType As String
        Public Body As String
        Public Params As New List(Of KeyValuePair(Of String, String))
        Private _stmts As List(Of Stmt)
        Private _toks As List(Of Tok)

        Public Sub ParseParams()
            Dim toks = Lex(ParamText)
            If toks.Count = 1 AndAlso toks(0).Kind = TK.Group Then toks = toks(0).Kids
            For Each p In SplitComma(toks)
                If p.Count < 2 OrElse p(0).Kind <> TK.Var Then Continue For
                Dim i = If(p(1).IsW("AS"), 2, 1)
                Params.Add(New KeyValuePair(Of String, String)(TSqlTranslator.SafeVar(p(0).Text), TypeText(p, i)))
            Next
        End Sub

        Public ReadOnly Property Statements As List(Of Stmt)
            Get
                If _stmts Is Nothing Then _stmts = TSqlParser.ParseBatch(Body)
                Return _stmts
            End Get
        End Property

        Public ReadOnly Property BodyToks As List(Of Tok)
            Get
                If _toks Is Nothing Then
                    _toks = Lex(Body)
                    If _toks.Count = 1 AndAlso _toks(0).Kind = TK.Group Then _toks = _toks(0).Kids
                End If
                Return _toks
            End Get
        End Property
    End Class

    ' One SQLite connection: what SQL Server calls a session (its @@IDENTITY, its functions).
    Friend Class Db
        Public ReadOnly Conn As SqliteConnection
        Public Identity As Object = DBNull.Value
        Private ReadOnly Objects As New Dictionary(Of String, DbObject)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly Tables As New Dictionary(Of String, List(Of ColInfo))(StringComparer.OrdinalIgnoreCase)

        Public Sub New(dataSource As String)
            Conn = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = dataSource}.ToString())
            Conn.Open()
            Exec("PRAGMA foreign_keys = ON; PRAGMA busy_timeout = 30000; PRAGMA journal_mode = WAL;")
            TSqlFunctions.Register(Conn)
            If CLng(Scalar("SELECT count(*) FROM sqlite_master WHERE name = '__tsql_objects'")) > 0 Then
                Using cmd = Conn.CreateCommand()
                    cmd.CommandText = "SELECT name, kind, params, rettype, body FROM __tsql_objects"
                    Using r = cmd.ExecuteReader()
                        While r.Read()
                            AddObject(New DbObject With {.Name = r.GetString(0), .Kind = r.GetString(1), .ParamText = r.GetString(2),
                                      .RetType = If(r.IsDBNull(3), Nothing, r.GetString(3)), .Body = r.GetString(4)})
                        End While
                    End Using
                End Using
            End If
        End Sub

        Public Sub Close()
            Conn.Dispose()
        End Sub

        Public Function Exec(sql As String) As Integer
            Using cmd = Conn.CreateCommand()
                cmd.CommandText = sql
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function Scalar(sql As String) As Object
            Using cmd = Conn.CreateCommand()
                cmd.CommandText = sql
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function FindObject(name As String, kind As String) As DbObject
            Dim d As DbObject = Nothing
            Return If(Objects.TryGetValue(name, d) AndAlso d.Kind = kind, d, Nothing)
        End Function

        ' Columns of a table (Nothing when there is no such table); identity = INTEGER PRIMARY KEY.
        Public Function TableCols(name As String) As List(Of ColInfo)
            Dim cols As List(Of ColInfo) = Nothing
            If Tables.TryGetValue(name, cols) Then Return cols
            cols = New List(Of ColInfo)
            Using cmd = Conn.CreateCommand()
                cmd.CommandText = "PRAGMA table_xinfo([" & name & "])"
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        cols.Add(New ColInfo With {.Name = r.GetString(1), .Type = r.GetString(2),
                                 .Identity = r.GetString(2).Equals("INTEGER", StringComparison.OrdinalIgnoreCase) AndAlso r.GetInt64(5) = 1,
                                 .Generated = r.GetInt64(6) >= 2})
                    End While
                End Using
            End Using
            If cols.Count = 0 Then cols = Nothing
            Tables(name) = cols
            Return cols
        End Function

        Private Sub AddObject(def As DbObject)
            def.ParseParams()
            Objects(def.Name) = def
            If def.Kind = "FN" Then Conn.CreateFunction(Of Object)(def.Name, Function(a As Object()) CallScalar(def, a), False)
        End Sub

        ' A scalar function called from SQLite: its body runs as a batch on this same connection.
        Private Function CallScalar(def As DbObject, args As Object()) As Object
            Dim r As New Runner(Me, New Dictionary(Of String, Object), New Outcome, 30)
            For n = 0 To def.Params.Count - 1
                r.DeclareVar(def.Params(n).Key, def.Params(n).Value, If(n < args.Length, args(n), Nothing))
            Next
            Try
                r.RunList(def.Statements)
            Catch ex As ReturnSignal
                Return Coerce(ex.Value, def.RetType)
            End Try
            Return DBNull.Value
        End Function

        Public Sub Create(s As Stmt)
            Dim tr As New TSqlTranslator(Me, Function(v) Nothing)
            Select Case s.TypeName
                Case "TABLE"
                    Exec(tr.CreateTable(s.Name, s.Toks))
                    Tables.Clear()
                Case "VIEW"
                    Dim a = s.Toks.FindIndex(Function(t) t.IsW("AS"))
                    Exec("CREATE VIEW [" & s.Name & "] AS " & tr.Statement(s.Toks.Skip(a + 1).ToList()).Sql)
                Case "FUNCTION", "PROCEDURE"
                    Dim def As New DbObject With {.Name = s.Name, .Kind = "P"}
                    Dim t = s.Toks, i = 0
                    If s.TypeName = "FUNCTION" Then
                        If t(i).Kind = TK.Group Then def.ParamText = s.Source.Substring(t(i).Pos, t(i).EndPos - t(i).Pos) : i += 1
                        If t(i).IsW("RETURNS") Then i += 1
                        If t(i).IsW("TABLE") Then
                            def.Kind = "TF" : i += 1
                        Else
                            def.Kind = "FN" : def.RetType = TypeText(t, i)
                        End If
                        While t(i).IsW("AS", "WITH", "SCHEMABINDING") OrElse (def.Kind = "TF" AndAlso t(i).IsW("RETURN")) : i += 1 : End While
                    Else
                        i = t.FindIndex(Function(x) x.IsW("AS"))
                        If i > 0 Then def.ParamText = s.Source.Substring(t(0).Pos, t(i).Pos - t(0).Pos)
                        i += 1
                    End If
                    def.Body = s.Source.Substring(t(i).Pos)
                    Exec("CREATE TABLE IF NOT EXISTS __tsql_objects (name TEXT PRIMARY KEY COLLATE NOCASE, kind TEXT, params TEXT, rettype TEXT, body TEXT)")
                    Using cmd = Conn.CreateCommand()
                        cmd.CommandText = "INSERT OR REPLACE INTO __tsql_objects VALUES (@n, @k, @p, @r, @b)"
                        cmd.Parameters.AddWithValue("@n", def.Name)
                        cmd.Parameters.AddWithValue("@k", def.Kind)
                        cmd.Parameters.AddWithValue("@p", def.ParamText)
                        cmd.Parameters.AddWithValue("@r", If(def.RetType, CObj(DBNull.Value)))
                        cmd.Parameters.AddWithValue("@b", def.Body)
                        cmd.ExecuteNonQuery()
                    End Using
                    AddObject(def)
            End Select
        End Sub
    End Class

    Friend Class ReturnSignal
        Inherits Exception
        Public ReadOnly Value As Object
        Public Sub New(value As Object)
            Me.Value = value
        End Sub
    End Class

    Friend Class ResultSet
        Public Names As New List(Of String)
        Public Rows As New List(Of Object())
    End Class

    Friend Class Outcome
        Public Result As ResultSet
        Public Affected As Integer = -1
        Public NoCount As Boolean
    End Class

    Friend Class VarSlot
        Public Type As String
        Public Value As Object
    End Class

    ' Runs the statements of a batch (or of a procedure or scalar function body) one by one.
    Friend Class Runner
        Private ReadOnly Db As Db
        Private ReadOnly Params As Dictionary(Of String, Object)
        Private ReadOnly Vars As New Dictionary(Of String, VarSlot)
        Private ReadOnly Timeout As Integer
        Public ReadOnly Out As Outcome

        Public Sub New(db As Db, params As Dictionary(Of String, Object), out As Outcome, timeout As Integer)
            Me.Db = db
            Me.Params = params
            Me.Out = out
            Me.Timeout = timeout
        End Sub

        Public Shared Function Execute(db As Db, text As String, params As Dictionary(Of String, Object), timeout As Integer) As Outcome
            Dim r As New Runner(db, params, New Outcome, timeout)
            Try
                r.RunList(TSqlParser.ParseBatch(If(text, "")))
            Catch ex As ReturnSignal
            End Try
            Return r.Out
        End Function

        Public Sub DeclareVar(name As String, type As String, value As Object)
            Vars(TSqlTranslator.SafeVar(name)) = New VarSlot With {.Type = type, .Value = Coerce(value, type)}
        End Sub

        Private Function Slot(name As String) As VarSlot
            Dim s As VarSlot = Nothing
            If Vars.TryGetValue(TSqlTranslator.SafeVar(name), s) Then Return s
            Throw New TSqlError(137, "Must declare the scalar variable ""@" & name & """.")
        End Function

        Private Function VarType(name As String) As String
            Dim s As VarSlot = Nothing, p As Object = Nothing
            If Vars.TryGetValue(name, s) Then Return s.Type
            If Params.TryGetValue(name, p) Then Return SqlTypeOf(p)
            Return Nothing
        End Function

        Private Function Lookup(name As String) As Object
            If name = "__identity" Then Return Db.Identity
            Dim p As Object = Nothing
            If Params.TryGetValue(name, p) AndAlso Not Vars.ContainsKey(name) Then Return FromParam(p)
            Return Slot(name).Value
        End Function

        Private Function Translate(s As Stmt, toks As List(Of Tok)) As Translated
            If s.Cache Is Nothing Then s.Cache = New TSqlTranslator(Db, AddressOf VarType).Statement(toks)
            Return s.Cache
        End Function

        Private Function Command(tr As Translated) As SqliteCommand
            Dim cmd = Db.Conn.CreateCommand()
            cmd.CommandText = tr.Sql
            cmd.CommandTimeout = Timeout
            For Each v In tr.Vars
                cmd.Parameters.AddWithValue("@" & v, Lookup(v))
            Next
            Return cmd
        End Function

        ' The value of an expression: SELECT <expr>.
        Private Function Eval(s As Stmt, toks As List(Of Tok)) As Object
            Dim tr = Translate(s, New Tok() {New Tok(TK.Word, "SELECT")}.Concat(toks).ToList())
            Using cmd = Command(tr)
                Return If(cmd.ExecuteScalar(), DBNull.Value)
            End Using
        End Function

        Private Shared Function Cond(toks As List(Of Tok)) As List(Of Tok)
            Return New Tok() {New Tok(TK.Word, "CASE"), New Tok(TK.Word, "WHEN")}.Concat(toks).Concat(
                {New Tok(TK.Word, "THEN"), New Tok(TK.Num, "1"), New Tok(TK.Word, "ELSE"), New Tok(TK.Num, "0"), New Tok(TK.Word, "END")}).ToList()
        End Function

        Public Sub RunList(list As List(Of Stmt))
            For Each s In list
                Run(s)
            Next
        End Sub

        Private Sub Run(s As Stmt)
            Select Case s.Kind
                Case SK.Sql
                    Dim tr = Translate(s, s.Toks)
                    Using cmd = Command(tr)
                        If tr.IsQuery Then
                            Dim rs = Materialise(cmd, tr)
                            If Out.Result Is Nothing Then Out.Result = rs
                        Else
                            Dim n = cmd.ExecuteNonQuery()
                            If tr.IsDml AndAlso Not Out.NoCount Then Out.Affected = Math.Max(Out.Affected, 0) + n
                            If tr.InsertTable IsNot Nothing AndAlso n > 0 AndAlso If(Db.TableCols(tr.InsertTable)?.Any(Function(c) c.Identity), False) Then
                                Db.Identity = Db.Scalar("SELECT last_insert_rowid()")
                            End If
                        End If
                    End Using
                Case SK.Declare
                    DeclareVar(s.Name, s.TypeName, If(s.Toks Is Nothing, DBNull.Value, Eval(s, s.Toks)))
                Case SK.SetVar
                    Dim v = Slot(s.Name)
                    v.Value = Coerce(Eval(s, s.Toks), v.Type)
                Case SK.If
                    If ToLong(Eval(s, Cond(s.Toks))) <> 0 Then
                        Run(s.Kids(0))
                    ElseIf s.Kids.Count > 1 Then
                        Run(s.Kids(1))
                    End If
                Case SK.Block
                    RunList(s.Kids)
                Case SK.Exec
                    Dim def = Db.FindObject(s.Name, "P")
                    If def Is Nothing Then Throw New TSqlError(2812, "Could not find stored procedure '" & s.Name & "'.")
                    If s.Toks.Count > 0 OrElse def.Params.Count > 0 Then Throw New TSqlError(8144, "Procedure parameters are not supported by this stand-in.")
                    Dim rv As Object = 0L, noCount = Out.NoCount
                    Try
                        Call New Runner(Db, New Dictionary(Of String, Object), Out, Timeout).RunList(def.Statements)
                    Catch ex As ReturnSignal
                        If Not IsNull(ex.Value) Then rv = ex.Value
                    End Try
                    Out.NoCount = noCount ' SET NOCOUNT inside a procedure ends with it
                    If s.Target IsNot Nothing Then
                        Dim v = Slot(s.Target)
                        v.Value = Coerce(rv, v.Type)
                    End If
                Case SK.Return
                    Throw New ReturnSignal(If(s.Toks.Count = 0, CObj(0L), Eval(s, s.Toks)))
                Case SK.Create
                    Db.Create(s)
                Case SK.Nop
                    If s.Toks.Count = 2 AndAlso s.Toks(0).IsW("NOCOUNT") Then Out.NoCount = s.Toks(1).IsW("ON")
            End Select
        End Sub

        ' The whole result set, converted to the .NET types SqlClient gives for the columns' types.
        Private Shared Function Materialise(cmd As SqliteCommand, tr As Translated) As ResultSet
            Dim rs As New ResultSet
            Using rd = cmd.ExecuteReader()
                For i = 0 To rd.FieldCount - 1
                    rs.Names.Add(rd.GetName(i))
                Next
                While rd.Read()
                    Dim row(rd.FieldCount - 1) As Object
                    For i = 0 To row.Length - 1
                        Dim v = rd.GetValue(i), t As String = Nothing
                        If Not IsNull(v) AndAlso Not tr.Types.TryGetValue(i, t) Then t = rd.GetDataTypeName(i)
                        row(i) = ToNet(v, t)
                    Next
                    rs.Rows.Add(row)
                End While
            End Using
            Return rs
        End Function
    End Class

    ' Connections opened inside one ambient transaction share one SQLite connection, whose
    ' BEGIN IMMEDIATE ... COMMIT/ROLLBACK follows the transaction's outcome.
    Friend Module Sessions
        Private ReadOnly Joined As New Dictionary(Of String, Db)

        Public Function Acquire(dataSource As String, ByRef owned As Boolean) As Db
            Dim tx = Transaction.Current
            owned = tx Is Nothing
            If owned Then Return New Db(dataSource)
            Dim key = tx.TransactionInformation.LocalIdentifier & "|" & dataSource
            SyncLock Joined
                Dim db As Db = Nothing
                If Joined.TryGetValue(key, db) Then Return db
                db = New Db(dataSource)
                Try
                    db.Exec("BEGIN IMMEDIATE")
                    tx.EnlistVolatile(New TxLink(key, db), EnlistmentOptions.None)
                Catch
                    db.Close()
                    Throw
                End Try
                Joined(key) = db
                Return db
            End SyncLock
        End Function

        Public Sub Release(key As String)
            SyncLock Joined
                Joined.Remove(key)
            End SyncLock
        End Sub
    End Module

    Friend Class TxLink
        Implements IEnlistmentNotification
        Private ReadOnly Key As String
        Private ReadOnly Db As Db
        Private Committed As Boolean
        Private Finished As Boolean

        Public Sub New(key As String, db As Db)
            Me.Key = key
            Me.Db = db
        End Sub

        Public Sub Prepare(pe As PreparingEnlistment) Implements IEnlistmentNotification.Prepare
            Try
                Db.Exec("COMMIT")
                Committed = True
                pe.Prepared()
            Catch ex As Exception
                Finish()
                pe.ForceRollback(ex)
            End Try
        End Sub

        Public Sub Commit(e As Enlistment) Implements IEnlistmentNotification.Commit
            Finish()
            e.Done()
        End Sub

        Public Sub Rollback(e As Enlistment) Implements IEnlistmentNotification.Rollback
            Finish()
            e.Done()
        End Sub

        Public Sub InDoubt(e As Enlistment) Implements IEnlistmentNotification.InDoubt
            Finish()
            e.Done()
        End Sub

        Private Sub Finish()
            If Finished Then Return
            Finished = True
            Sessions.Release(Key)
            If Not Committed Then
                Try
                    Db.Exec("ROLLBACK")
                Catch
                End Try
            End If
            Db.Close()
        End Sub
    End Class

End Namespace
