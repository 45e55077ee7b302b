Imports System.Runtime.Serialization
Imports SSTools

''' <summary>
''' Serializable contact record whose three DataMember properties mirror the ContactId, BusinessName
''' and Office columns of the Contacts table; the instance methods read, write and delete that row
''' keyed by Id, and each reports its outcome through a LogHelper.ResponseInfo instead of throwing.
''' </summary>
<DataContract>
Public Class Contact

    <DataMember>
    Public Property Id As Integer

    <DataMember>
    Public Property BusinessName As String

    <DataMember>
    Public Property Office As String


    ''' <summary>
    ''' Copies the reader's current row into this instance, so the caller must already have called
    ''' Read. A missing column or a DBNull value makes CType throw; the exception is stored in the
    ''' returned response, and properties assigned before the failing one keep their new values.
    ''' </summary>
    Public Function Compile(ByVal dr As SqlClient.SqlDataReader) As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo

        Try
            Id = CType(dr("ContactId"), Integer)
            BusinessName = CType(dr("BusinessName"), String)
            Office = CType(dr("Office"), String)
        Catch ex As Exception
            response.SetFromException(ex)
        End Try

        Return response
    End Function
    Public Function Load() As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo

        ' Ids of zero or below cannot match a stored row, so the method returns at once without
        ' opening a connection.
        If Me.Id <= 0 Then
            response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
            Return response
        End If


        Dim query As New Text.StringBuilder
        Try

            query.AppendLine("select * ")
            query.AppendLine("FROM Contacts ")
            query.AppendLine("where ContactId = @id ")

            Using Conn As New Data.SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                Conn.Open()

                Using cmd As New System.Data.SqlClient.SqlCommand(query.ToString(), Conn)
                    cmd.Parameters.AddWithValue("@id", Id)
                    cmd.CommandText = query.ToString()
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        If dr.HasRows Then
                            ' Each matching row is compiled in turn, so if more than one came back
                            ' the last row's values and Compile status are the ones kept.
                            While dr.Read()
                                response = Compile(dr)
                            End While
                        Else
                            ' No row for this Id: the properties are left untouched and the error
                            ' status tells the caller the contact was not found.
                            response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                            response.StatusDescription = "Contatto non trovato"
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            response.SetFromException(ex)
        End Try

        Return response
    End Function
    Public Function SetContact() As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo
        Dim query As New Text.StringBuilder
        Try
            Using conn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)

                conn.Open()

                Using cmd As New SqlClient.SqlCommand("", conn)

                    If Me.Id <= 0 Then
                        ' It's a new record
                        query.AppendLine("INSERT INTO [dbo].[Contacts] ")
                        query.AppendLine("([BusinessName],[Office]) ")
                        query.AppendLine("VALUES ")
                        query.AppendLine("(@BusinessName,@Office); ")
                        ' The second statement returns the identity value produced by the insert,
                        ' which ExecuteScalar reads and the code stores back into Id.
                        query.AppendLine("SELECT @@IDENTITY; ")
                    Else
                        ' This is an update
                        query.AppendLine("UPDATE [dbo].[Contacts] ")
                        query.AppendLine("SET ")
                        query.AppendLine("[BusinessName] = @BusinessName ")
                        query.AppendLine(",[Office] = @Office ")
                        query.AppendLine("where ContactId = @ContactId ")

                        cmd.Parameters.AddWithValue("@ContactId", Me.Id)
                    End If

                    cmd.Parameters.AddWithValue("@BusinessName", Me.BusinessName)
                    cmd.Parameters.AddWithValue("@Office", Me.Office)

                    cmd.CommandText = query.ToString()

                    ' Tested after the parameters are bound because the insert branch changes Id;
                    ' once an insert sets Id, calling SetContact again on the same instance runs
                    ' the update branch. An update that matches no row raises nothing and returns
                    ' the default response.
                    If Me.Id > 0 Then
                        cmd.ExecuteNonQuery()
                    Else
                        'execute the query and get the inserted id value
                        Me.Id = CType(cmd.ExecuteScalar(), Integer)
                    End If
                End Using 'cmd
            End Using 'conn

        Catch ex As Exception
            response.SetFromException(ex)
        End Try

        Return response
    End Function

    Public Function DeleteContact() As SSTools.LogHelper.ResponseInfo
        Dim serviceResponse As New LogHelper.ResponseInfo

        If Id <= 0 Then
            serviceResponse.StatusCode = LogHelper.EnumResponseInfo_StatusCode.BadRequest
            serviceResponse.StatusDescription = "Not valid Id"
            Return serviceResponse
        End If

        Try

            ' Deletion is allowed only when no BuildingSites row references this Id; an exception
            ' from the count is rethrown there and lands in the Catch below, so no delete is
            ' attempted.
            If GetNumberOfLinkedBuildingSite() = 0 Then
                Using sqlcmd As New SqlClient.SqlCommand()

                    Dim sqlstr As New System.Text.StringBuilder
                    sqlstr.AppendLine("DELETE ")
                    sqlstr.AppendLine("FROM Contacts ")
                    sqlstr.AppendLine("where ContactId = @ContactId ")

                    sqlcmd.CommandText = sqlstr.ToString
                    sqlcmd.Parameters.AddWithValue("@ContactId", Id)

                    ' The command carries no connection of its own; it is handed with the
                    ' connection string to TransactionExecutor, whose response becomes the
                    ' method's result.
                    Dim sqlTrans As New SSTools.DatabaseHelper.TransactionExecutor
                    serviceResponse = sqlTrans.StoreDataIntoSQLDB(sqlcmd, SettingsManager.ConnectionStrings.CALTADEX2_0)
                End Using

            Else
                serviceResponse.StatusCode = LogHelper.EnumResponseInfo_StatusCode.BadRequest
                serviceResponse.StatusDescription = "Il contatto è associato ad uno o più cantieri. Impossibile eliminare."

            End If

        Catch ex As Exception
            serviceResponse.SetFromException(ex)
        End Try

        Return serviceResponse
    End Function
    ''' <summary>
    ''' Counts BuildingSites rows whose CustomerId equals this contact's Id. Because of the GROUP
    ''' BY, an Id with no sites yields no row rather than a zero count, which the HasRows check
    ''' turns into 0; an Id with three sites yields one row with total 3.
    ''' </summary>
    Public Function GetNumberOfLinkedBuildingSite() As Integer

        Try
            Using conn As New Data.SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)

                Dim sqlstr As New Text.StringBuilder
                sqlstr.AppendLine(" SELECT  count(CustomerId) as total")
                sqlstr.AppendLine(" FROM BuildingSites")
                sqlstr.AppendLine(" where CustomerId = @ContactId")
                sqlstr.AppendLine(" group by CustomerId")

                'setup the command
                Using cmd As New System.Data.SqlClient.SqlCommand(sqlstr.ToString(), conn)
                    With cmd.Parameters
                        .AddWithValue("@ContactId", Me.Id)
                    End With
                    'open the connection
                    conn.Open()

                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        If dr.HasRows Then
                            While dr.Read()
                                GetNumberOfLinkedBuildingSite = CType(dr("total"), Integer)
                            End While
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

    ''' <summary>
    ''' Shared lookup for callers that only need a name: returns the BusinessName for the given Id,
    ''' or an empty string when no row matches or any exception occurs, so failures are never
    ''' reported.
    ''' </summary>
    Public Shared Function GetBusinessNameOrEmpty(contactId As Integer) As String
        Dim businessName As String = String.Empty

        Dim query As New Text.StringBuilder

        Try
            query.AppendLine("select * ")
            query.AppendLine("FROM Contacts ")
            query.AppendLine("where ContactId = @id ")

            Using Conn As New Data.SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                Conn.Open()

                Using cmd As New System.Data.SqlClient.SqlCommand(query.ToString(), Conn)
                    cmd.Parameters.AddWithValue("@id", contactId)
                    cmd.CommandText = query.ToString()
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()

                        If dr.HasRows Then
                            While dr.Read()
                                ' Concatenating with an empty string turns a DBNull column into an
                                ' empty string instead of raising the cast error Compile would.
                                businessName = "" & dr("BusinessName")
                            End While
                        Else
                            businessName = ""
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            businessName = ""
        End Try
        Return businessName

    End Function

End Class
