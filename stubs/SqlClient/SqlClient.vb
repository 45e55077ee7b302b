' Stand-in for SQL Server's System.Data.SqlClient (SQL Server can't be had here).
' SKELETON: signatures only; the T-SQL engine on SQLite replaces these bodies.
Namespace System.Data.SqlClient

    Public Class SqlConnection
        Implements IDisposable
        Public Sub New(connectionString As String)
        End Sub
        Public Sub Open()
            Throw New NotImplementedException()
        End Sub
        Public Sub Close()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SqlParameterCollection
        Public Function AddWithValue(parameterName As String, value As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Sub Clear()
        End Sub
    End Class

    Public Class SqlCommand
        Implements IDisposable
        Public Property CommandText As String
        Public Property Connection As SqlConnection
        Public Property CommandTimeout As Integer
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
        Public Function ExecuteReader() As SqlDataReader
            Throw New NotImplementedException()
        End Function
        Public Function ExecuteNonQuery() As Integer
            Throw New NotImplementedException()
        End Function
        Public Function ExecuteScalar() As Object
            Throw New NotImplementedException()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SqlDataReader
        Implements IDisposable
        Public ReadOnly Property HasRows As Boolean
        Public ReadOnly Property FieldCount As Integer
        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Default Public ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function Read() As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function GetName(ordinal As Integer) As String
            Throw New NotImplementedException()
        End Function
        Public Sub Close()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SqlException
        Inherits Exception
        Public ReadOnly Property Number As Integer
    End Class

End Namespace
