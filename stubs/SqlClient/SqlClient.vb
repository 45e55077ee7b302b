' Stand-in for SQL Server's System.Data.SqlClient (SQL Server can't be had here): runs the library's T-SQL on the SQLite file named by the connection string's Data Source.
Imports Microsoft.Data.Sqlite

Namespace System.Data.SqlClient

    Public Class SqlConnection
        Implements IDisposable
        Private ReadOnly DataSource As String
        Private Owned As Boolean
        Friend Db As Db

        ''' <summary>
        ''' Only the Data Source key is read here and every other keyword is ignored, including
        ''' synonyms such as Server. The real SqlConnection accepts those synonyms and throws
        ''' ArgumentException on an unknown keyword.
        ''' </summary>
        Public Sub New(connectionString As String)
            For Each part In If(connectionString, "").Split(";"c)
                Dim kv = part.Split("="c, 2)
                If kv.Length = 2 AndAlso kv(0).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then DataSource = kv(1).Trim().Trim("'"c, """"c)
            Next
        End Sub

        Public Sub Open()
            If Db IsNot Nothing Then Throw New InvalidOperationException("The connection was not closed. The connection's current state is open.")
            If String.IsNullOrEmpty(DataSource) Then Throw New InvalidOperationException("The ConnectionString property has not been initialized.")
            Try
                Db = Sessions.Acquire(DataSource, Owned)
            Catch ex As SqliteException
                Throw SqlException.From(ex)
            End Try
        End Sub

        Public Sub Close()
            If Db IsNot Nothing AndAlso Owned Then Db.Close()
            Db = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class SqlParameterCollection
        Private ReadOnly Items As New List(Of KeyValuePair(Of String, Object))

        ''' <summary>
        ''' Returns Nothing in this stub, unlike the real AddWithValue, which returns the
        ''' SqlParameter it has just added.
        ''' </summary>
        Public Function AddWithValue(parameterName As String, value As Object) As Object
            Items.Add(New KeyValuePair(Of String, Object)(parameterName, value))
            Return Nothing
        End Function

        Public Sub Clear()
            Items.Clear()
        End Sub

        ' Names without '@', as the translated text binds them.
        Friend Function ToDictionary() As Dictionary(Of String, Object)
            Dim d As New Dictionary(Of String, Object)
            For Each p In Items
                Dim name = p.Key.TrimStart("@"c)
                If p.Value Is Nothing Then Throw New SqlException("The parameterized query expects the parameter '@" & name & "', which was not supplied.", 8178)
                Dim key = TSqlTranslator.SafeVar(name)
                If d.ContainsKey(key) Then Throw New SqlException("The variable name '@" & name & "' has already been declared. Variable names must be unique within a query batch or stored procedure.", 134)
                d(key) = p.Value
            Next
            Return d
        End Function
    End Class

    Public Class SqlCommand
        Implements IDisposable
        Public Property CommandText As String
        Public Property Connection As SqlConnection
        Public Property CommandTimeout As Integer = 30
        Public ReadOnly Property Parameters As New SqlParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(cmdText As String)
            CommandText = cmdText
        End Sub

        Public Sub New(cmdText As String, connection As SqlConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Private Function Run(caller As String) As Outcome
            If Connection Is Nothing OrElse Connection.Db Is Nothing Then Throw New InvalidOperationException(caller & " requires an open and available Connection.")
            Dim ps = Parameters.ToDictionary()
            Try
                Return Runner.Execute(Connection.Db, CommandText, ps, CommandTimeout)
            Catch ex As Exception
                Throw SqlException.From(ex)
            End Try
        End Function

        Public Function ExecuteReader() As SqlDataReader
            Return New SqlDataReader(Run("ExecuteReader").Result)
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Run("ExecuteNonQuery").Affected
        End Function

        Public Function ExecuteScalar() As Object
            Dim rs = Run("ExecuteScalar").Result
            Return If(rs Is Nothing OrElse rs.Rows.Count = 0, Nothing, rs.Rows(0)(0))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ' The first result set of the batch, read into memory.
    Public Class SqlDataReader
        Implements IDisposable
        ''' <summary>
        ''' Only the first result set of the batch is kept and there is no NextResult, unlike
        ''' SqlDataReader, which can move through each result set of a batch.
        ''' </summary>
        Private ReadOnly Rs As ResultSet
        Private Pos As Integer = -1

        Friend Sub New(rs As ResultSet)
            Me.Rs = If(rs, New ResultSet)
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Rs.Rows.Count > 0
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return Rs.Names.Count
            End Get
        End Property

        Private ReadOnly Property Row As Object()
            Get
                If Pos < 0 OrElse Pos >= Rs.Rows.Count Then Throw New InvalidOperationException("Invalid attempt to read when no data is present.")
                Return Rs.Rows(Pos)
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Dim i = Rs.Names.IndexOf(name)
                If i < 0 Then i = Rs.Names.FindIndex(Function(n) n.Equals(name, StringComparison.OrdinalIgnoreCase))
                If i < 0 Then Throw New IndexOutOfRangeException(name)
                Return Row(i)
            End Get
        End Property

        Public Function Read() As Boolean
            If Pos < Rs.Rows.Count Then Pos += 1
            Return Pos < Rs.Rows.Count
        End Function

        Public Function GetName(ordinal As Integer) As String
            Return Rs.Names(ordinal)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SqlException
        Inherits Exception

        Public ReadOnly Property Number As Integer

        Friend Sub New(message As String, number As Integer, Optional inner As Exception = Nothing)
            MyBase.New(message, inner)
            Me.Number = number
        End Sub

        ' SQL Server's error numbers for what SQLite (or the translation) reports.
        Friend Shared Function From(ex As Exception) As SqlException
            If TypeOf ex Is SqlException Then Return CType(ex, SqlException)
            If TypeOf ex Is TSqlError Then Return New SqlException(ex.Message, CType(ex, TSqlError).Number, ex)
            Dim se = TryCast(ex, SqliteException)
            If se Is Nothing Then Return New SqlException(ex.Message, 50000, ex)
            Select Case se.SqliteExtendedErrorCode
                Case 787, 275 : Return New SqlException("The statement conflicted with a FOREIGN KEY or CHECK constraint. (" & se.Message & ")", 547, se)
                Case 1555, 2067 : Return New SqlException("Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key. (" & se.Message & ")", 2627, se)
                Case 1299 : Return New SqlException("Cannot insert the value NULL into a column that does not allow nulls. (" & se.Message & ")", 515, se)
            End Select
            Dim number = 50000
            If se.SqliteErrorCode = 5 OrElse se.SqliteErrorCode = 6 Then number = -2
            If se.Message.Contains("no such table") Then number = 208
            If se.Message.Contains("no such column") Then number = 207
            If se.Message.Contains("syntax error") Then number = 102
            Return New SqlException(se.Message, number, se)
        End Function
    End Class

End Namespace
