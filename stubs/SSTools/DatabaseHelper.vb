' Stand-in for the in-house helper library SSTools: TransactionExecutor, written from its callers in src/.
Imports System.Data.SqlClient

Namespace DatabaseHelper

    ''' <summary>
    ''' Runs a command on a connection of its own, in a transaction committed on success.
    ''' </summary>
    Public Class TransactionExecutor

        Public Enum EnumTipoEsecuzione
            NonQuery
            Scalare
        End Enum

        Public Property RisultatoQueryScalare As Object

        Public Function StoreDataIntoSQLDB(cmd As SqlCommand, connectionString As String, Optional tipo As EnumTipoEsecuzione = EnumTipoEsecuzione.NonQuery) As LogHelper.ResponseInfo
            Dim resp As New LogHelper.ResponseInfo
            Try
                Using scope As New Transactions.TransactionScope(Transactions.TransactionScopeOption.Required)
                    Using cn As New SqlConnection(connectionString)
                        cn.Open()
                        cmd.Connection = cn
                        If tipo = EnumTipoEsecuzione.Scalare Then
                            RisultatoQueryScalare = cmd.ExecuteScalar()
                        Else
                            cmd.ExecuteNonQuery()
                        End If
                    End Using
                    scope.Complete()
                End Using
            Catch ex As Exception
                resp.SetFromException(ex)
            End Try
            Return resp
        End Function

    End Class

End Namespace
