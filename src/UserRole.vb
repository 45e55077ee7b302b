' Represents a role with a code, a description, a cost and a calendar date category, and reads,
' saves and deletes it in the Roles table. Load fetches the role by Id. SetRole inserts when Id is
' zero or less, writing the new identity back to Id, and otherwise updates. DeleteRole removes the
' role by Id. Load and SetRole report through a ResponseInfo, while DeleteRole wraps its status in
' an SSToolsVariable.
Imports System.Runtime.Serialization
Imports System.Text
Imports SSTools
Imports SSTools.LogHelper


<DataContract>
Public Class UserRole

    Sub New()

    End Sub

    <DataMember>
    Public Property Id As Integer

    <DataMember>
    Public Property Code As String

    <DataMember>
    Public Property Description As String

    <DataMember>
    Public Property Cost As Double

    <DataMember>
    Public Property CalendarDateCategoryId As Calendar.CalendarDateCategory.CategoryEnum

    ''' <summary>
    ''' Maps one row onto the properties. The stored category value is converted to the enum. A null
    ''' or missing column throws and is recorded in the response, and properties assigned before
    ''' that column keep their new values.
    ''' </summary>
    Public Function Compile(ByVal dr As SqlClient.SqlDataReader) As ResponseInfo
        Dim r As New ResponseInfo

        Try
            Me.Id = dr.Item("roleId")
            Me.Code = dr.Item("code")
            Me.Description = dr.Item("Description")
            Me.Cost = dr.Item("Cost")
            Me.CalendarDateCategoryId = dr.Item("CalendarDateCategoryId")

        Catch ex As Exception
            r.SetFromException(ex)
        End Try

        Return r
    End Function

    Public Function Load() As ResponseInfo
        Dim r As New ResponseInfo
        ' Without a stored id there is nothing to look up, so the call returns an error status at
        ' once, with no description.
        If Me.Id <= 0 Then
            r.StatusCode = EnumResponseInfo_StatusCode.InternalServerError
            Return r
        End If

        Dim sql As New StringBuilder
        Try

            sql.AppendLine("select * ")
            sql.AppendLine("FROM Roles ")
            sql.AppendLine("where roleId = @id ")

            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand(sql.ToString, cn)
                    'condizione where
                    cmd.Parameters.AddWithValue("@id", Me.Id)
                    cmd.CommandText = sql.ToString
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        If dr.HasRows Then
                            ' Every returned row is compiled in turn. If more than one row
                            ' matches, the last one wins and r holds its status.
                            While dr.Read
                                r = Compile(dr)
                            End While
                        Else
                            ' When no row exists for this id, an error status and message are
                            ' returned, and the properties keep their previous values.
                            r.StatusCode = EnumResponseInfo_StatusCode.InternalServerError
                            r.StatusDescription = "Ruolo non trovato"
                            Return r

                        End If
                    End Using
                End Using
            End Using

        Catch ex As Exception
            r.SetFromException(ex)
        End Try

        Return r
    End Function

    Public Function SetRole() As ResponseInfo
        Dim r As New ResponseInfo
        Dim sql As New StringBuilder
        Try
            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand("", cn)

                    ' Id picks the statement: zero or less inserts a new row, otherwise the row
                    ' with this RoleId is updated. Example: a role built with New has Id 0, so its
                    ' first SetRole inserts and stores the new id, and a second call then updates
                    ' that row.
                    If Me.Id <= 0 Then
                        sql.AppendLine("INSERT INTO [dbo].[roles] ")
                        sql.AppendLine("([Description],Code,[Cost],[CalendarDateCategoryId]) ")
                        sql.AppendLine("VALUES ")
                        sql.AppendLine("(@Description,@Code,@Cost,@CalendarDateCategoryId); ")
                        ' Returns the identity value generated on this connection, which
                        ' ExecuteScalar reads back below.
                        sql.AppendLine("SELECT @@IDENTITY; ")
                    Else
                        sql.AppendLine("UPDATE [dbo].[roles] ")
                        sql.AppendLine("SET ")
                        sql.AppendLine("[Description] = @Description ")
                        sql.AppendLine(",[Cost] = @Cost ")
                        sql.AppendLine(",[Code] = @Code ")
                        sql.AppendLine(",[CalendarDateCategoryId] = @CalendarDateCategoryId ")
                        sql.AppendLine("where RoleId = @RoleId ")
                        cmd.Parameters.AddWithValue("@RoleId", Me.Id)
                    End If

                    ' These parameters are added after the branch because both statements use
                    ' them. Only the update needs @RoleId.
                    cmd.Parameters.AddWithValue("@Description", Me.Description)
                    cmd.Parameters.AddWithValue("@Code", Me.Code)
                    cmd.Parameters.AddWithValue("@Cost", Me.Cost)
                    cmd.Parameters.AddWithValue("@CalendarDateCategoryId", Me.CalendarDateCategoryId)

                    cmd.CommandText = sql.ToString
                    If Me.Id > 0 Then
                        cmd.ExecuteNonQuery()
                    Else
                        ' The scalar is converted implicitly to Integer. If the insert throws, Id
                        ' keeps its old value and the error goes into r.
                        Me.Id = cmd.ExecuteScalar
                    End If
                End Using
            End Using

        Catch ex As Exception
            r.SetFromException(ex)
        End Try

        Return r
    End Function

    Public Function DeleteRole() As SSToolsVariable
        Dim result As New SSToolsVariable
        ' An id of zero or less cannot match a stored role, so the call fails with a message
        ' before opening a connection.
        If Me.Id <= 0 Then
            result.Status.StatusCode = EnumResponseInfo_StatusCode.InternalServerError
            result.Status.StatusDescription = "Id non valido"
            Return result
        End If

        Dim sql As New StringBuilder
        Try
            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand(sql.ToString, cn)
                    cmd.Parameters.AddWithValue("@id", Me.Id)
                    sql.AppendLine("DELETE ")
                    sql.AppendLine("FROM Roles ")
                    sql.AppendLine("where roleId = @id ")
                    cmd.CommandText = sql.ToString
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict. Here it is reported as the role still
            ' being assigned to users, with a readable message in place of the raw exception text.
            If ex.Number = 547 Then
                result.Status.StatusCode = EnumResponseInfo_StatusCode.InternalServerError
                result.Status.StatusDescription = "Per poter rimuovere questo ruolo utente, prima bisogna disassociarlo da tutti gli utenti che lo possiedono nell'anagrafica utenti."
            Else
                result.Status.SetFromException(ex)
            End If
        Catch ex As Exception
            ' Any other failure is copied into the returned Status, so callers check Status
            ' instead of catching exceptions.
            result.Status.SetFromException(ex)
        End Try

        Return result
    End Function
End Class
