' Work center entity that reads, saves and deletes its own WorkCenters row, keyed by Id. Id
' decides the path: Load and DeleteWC refuse an Id of zero or less. SetWC inserts when Id is zero
' or less and stores the new identity back into Id, and updates otherwise. Compile maps one reader
' row and is also used by WorkCenterList. DeleteWC first asks GetNumberOfLinkedBuildingSite how
' many BuildingSites rows reference the Id and deletes only at zero. Results travel in a
' ResponseInfo; only the count method lets exceptions escape, and they land in DeleteWC's Try.
Imports System.Runtime.Serialization

<DataContract()>
Public Class WorkCenter

    <DataMember()>
    Public Property Id As Integer
    <DataMember()>
    Public Property Code As String
    <DataMember()>
    Public Property Description As String
    <DataMember()>
    Public Property Color As String

    Function Compile(dr As SqlClient.SqlDataReader) As SSTools.LogHelper.ResponseInfo
        Dim response As New SSTools.LogHelper.ResponseInfo
        Try
            ' Fields are set in order, so a DBNull in a later column such as Color leaves Id, Code
            ' and Description already overwritten and returns an error response.
            Me.Id = dr.Item("WorkCenterId")
            Me.Code = dr.Item("Code")
            Me.Description = dr.Item("Description")
            Me.Color = dr.Item("Color")

        Catch ex As Exception
            response.SetFromException(ex)
        End Try
        Return response
    End Function

    Function Load() As SSTools.LogHelper.ResponseInfo
        Dim response As New SSTools.LogHelper.ResponseInfo
        ' Without a positive Id no query runs; the response carries InternalServerError and no
        ' description.
        If Me.Id <= 0 Then
            response.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.InternalServerError
            Return response
        End If

        Dim sb As New Text.StringBuilder
        Try
            sb.AppendLine("select * ")
            sb.AppendLine("FROM WorkCenters ")
            sb.AppendLine("where WorkCenterId = @id ")

            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand(sb.ToString, cn)
                    cmd.Parameters.AddWithValue("@id", Me.Id)
                    cmd.CommandText = sb.ToString
                    Using dr = cmd.ExecuteReader
                        If dr.HasRows Then
                            Do While dr.Read
                                ' The response from Compile becomes the result; if several rows
                                ' come back, the last one wins.
                                response = Me.Compile(dr)
                            Loop
                        Else
                            'NOT FOUND 
                            response.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                            response.StatusDescription = "Centro di lavoro non trovato"
                        End If
                    End Using

                End Using
            End Using

        Catch ex As Exception
            response.SetFromException(ex)
        End Try
        Return response
    End Function

    Function SetWC() As SSTools.LogHelper.ResponseInfo
        Dim response As New SSTools.LogHelper.ResponseInfo
        Dim sb As New Text.StringBuilder
        Try

            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                ' The text stays empty until the branch below decides between insert and update.
                Using cmd As New SqlClient.SqlCommand("", cn)

                    'new
                    If Me.Id <= 0 Then
                        sb.AppendLine("INSERT INTO [dbo].[WorkCenters] ")
                        sb.AppendLine("([Description],Code,[Color]) ")
                        sb.AppendLine("VALUES ")
                        sb.AppendLine("(@Description,@Code,@Color); ")
                        ' This returns the identity value last generated on this connection, which
                        ' ExecuteScalar reads back below.
                        sb.AppendLine("SELECT @@IDENTITY; ")
                    Else
                        sb.AppendLine("UPDATE [dbo].[WorkCenters] ")
                        sb.AppendLine("SET ")
                        sb.AppendLine("[Description] = @Description ")
                        sb.AppendLine(",[Code] = @Code ")
                        sb.AppendLine(",[Color] = @Color ")
                        sb.AppendLine("where WorkCenterId = @WorkCenterId ")
                        ' Only the update needs the key; on insert the database assigns it.
                        cmd.Parameters.AddWithValue("@WorkCenterId", Me.Id)
                    End If

                    cmd.Parameters.AddWithValue("@Code", Me.Code)
                    cmd.Parameters.AddWithValue("@Description", Me.Description)
                    cmd.Parameters.AddWithValue("@Color", Me.Color)
                    cmd.CommandText = sb.ToString
                    ' The affected-row count is not read, so the response stays OK whether or not
                    ' an update matched a row.
                    If Me.Id > 0 Then
                        cmd.ExecuteNonQuery()
                    Else
                        ' The scalar is converted implicitly into Id, so a second SetWC call on
                        ' this instance updates the row it just inserted.
                        Me.Id = cmd.ExecuteScalar
                    End If
                End Using
            End Using

        Catch ex As Exception
            response.SetFromException(ex)
        End Try
        Return response
    End Function

    Public Function DeleteWC() As SSTools.LogHelper.ResponseInfo
        Dim response As New SSTools.LogHelper.ResponseInfo


        If Me.Id <= 0 Then
            response.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.InternalServerError
            response.StatusDescription = "Id non valido"
            Return response
        End If

        Try

            ' Deletion proceeds only when no BuildingSites row references this Id. An exception
            ' from the count skips the delete and is reported by the Catch below.
            If GetNumberOfLinkedBuildingSite() = 0 Then
                ' The command has no connection of its own; StoreDataIntoSQLDB receives it with
                ' the connection string, and its response becomes the result.
                Using cmd As New SqlClient.SqlCommand

                    Dim sb As New Text.StringBuilder
                    sb.AppendLine("DELETE ")
                    sb.AppendLine("FROM WorkCenters ")
                    sb.AppendLine("where WorkCenterId = @WorkCenterId ")
                    cmd.CommandText = sb.ToString

                    cmd.Parameters.AddWithValue("@WorkCenterId", Me.Id)

                    Dim sTransactionExecutor As New SSTools.DatabaseHelper.TransactionExecutor
                    response = sTransactionExecutor.StoreDataIntoSQLDB(cmd, SettingsManager.ConnectionStrings.CALTADEX2_0)

                End Using
            Else
                ' Linked sites turn the request into BadRequest without touching the row.
                response.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.BadRequest
                response.StatusDescription = "Il centro di lavoro è associato ad uno o più cantieri. Impossibile eliminare."
            End If

        Catch ex As Exception
            response.SetFromException(ex)
        End Try
        Return response

    End Function

    Public Function GetNumberOfLinkedBuildingSite() As Integer
        Try

            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                Dim sqlStmt As New Text.StringBuilder
                sqlStmt.AppendLine(" SELECT  count(WorkCenterId) as total")
                sqlStmt.AppendLine(" FROM BuildingSites")
                sqlStmt.AppendLine(" where WorkCenterId = @WorkCenterId")
                ' Grouping by the filtered key yields no row, rather than a zero count, when
                ' nothing matches, which is why the HasRows test below supplies 0. Three linked
                ' sites give one row with total 3.
                sqlStmt.AppendLine(" group by WorkCenterId")
                Using cmd As New SqlClient.SqlCommand(sqlStmt.ToString, cn)
                    With cmd.Parameters
                        .AddWithValue("@WorkCenterId", Me.Id)
                    End With

                    cn.Open()
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        If dr.HasRows Then
                            Do While dr.Read()
                                ' Assigning to the function name sets its return value, converting
                                ' the reader's Object implicitly.
                                GetNumberOfLinkedBuildingSite = dr("total")
                            Loop
                        Else
                            GetNumberOfLinkedBuildingSite = 0
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' A failed count must not read as "no linked sites": the caller's Try reports it.
            Throw
        End Try
    End Function

End Class
