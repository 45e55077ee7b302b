Imports System.Runtime.Serialization
Imports SSTools

''' <summary>
''' One page of Contact objects plus paging metadata, filled by Load from the Contacts table.
''' </summary>
<DataContract>
Public Class ContactList
    Implements IPaginationList(Of Contact)

    Public Sub New()
        Me.Items = New List(Of Contact)
    End Sub

    <DataMember> Public Property Items As List(Of Contact) Implements IPaginationList(Of Contact).Items
    <DataMember> Public Property TotalItems As Integer Implements IPaginationList(Of Contact).TotalItems

    <DataMember>
    Public Property Page As Integer
    <DataMember>
    Public Property PageSize As Integer

    Public Function Load(ByVal searchParams As ContactList_SearchParameters,
                         pagination As WCF.PaginationClass
                         ) As LogHelper.ResponseInfo

        Dim response As New LogHelper.ResponseInfo

        Dim query As New System.Text.StringBuilder
        Dim orderBy As String
        Try

            '***************************************
            'COSTRUISCO LA QUERY
            '***************************************
            query.AppendLine("SELECT TOP 100 PERCENT ")
            query.AppendLine("* ")
            query.AppendLine("FROM contacts ")
            ' The always-true condition lets each optional filter be appended with a leading and.
            query.AppendLine("where 1=1 ")

            '***************************************
            'SETTO ORDER DI DEFAULT
            '***************************************
            orderBy = " ORDER BY "
            ' Only BusinessName, in any letter case, is accepted as a sort column; anything else
            ' falls back to contactId and is written back into pagination.OrderField so the caller
            ' sees the order actually applied. A Nothing OrderField throws here and ends up in the
            ' Catch.
            Select Case pagination.OrderField.ToUpper
                Case ("BusinessName").ToUpper
                    orderBy += "BusinessName"
                Case Else
                    pagination.OrderField = "contactId"
                    orderBy += "contactId"
            End Select

            If Not pagination.OrderAsc Then
                orderBy &= " DESC"
            End If

            '***************************************
            'ESEGUO LA QUERY
            '***************************************
            Using sqlconnection As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)

                sqlconnection.Open()
                ' The command is created before the filter is added; its final text is assigned
                ' again below, once the query is complete.
                Using sqlcmd As New SqlClient.SqlCommand(query.ToString, sqlconnection)


                    'setup query filters:
                    If Not String.IsNullOrEmpty(searchParams.BusinessName) Then
                        ' The search text stays a parameter while the wildcards are joined in SQL,
                        ' giving a substring match: abc matches both abcde and xabc.
                        query.AppendLine("and BusinessName like '%' + @BusinessName + '%' ")
                        sqlcmd.Parameters.AddWithValue("@BusinessName", searchParams.BusinessName)
                    End If


                    ' AddPagination wraps the filtered query with the order and page window; the
                    ' reader below expects each returned row to carry a totalRecords column.
                    sqlcmd.CommandText = GlobalFunctions.AddPagination(query.ToString(), orderBy, pagination)

                    '************************************
                    'ESEGO LA QUERY VERA E PROPRIA...
                    '************************************
                    Using sqlReader As SqlClient.SqlDataReader = sqlcmd.ExecuteReader()

                        If sqlReader.HasRows() Then

                            While sqlReader.Read()

                                Dim item As New Contact
                                response = item.Compile(sqlReader)

                                ' The first row that fails to compile stops the load; Items keeps
                                ' the contacts added so far, and Page and PageSize stay unset.
                                If response.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then
                                    Return response
                                End If

                                'add the object to the collection
                                Me.Items.Add(item)
                                ' Prefixing 0 lets a DBNull total convert to 0 instead of failing,
                                ' while 42 becomes 042 and converts back to 42; each row
                                ' overwrites the value, so the last row's total stands.
                                Me.TotalItems = "0" & sqlReader("totalRecords")

                            End While

                        Else
                            Me.TotalItems = 0
                        End If


                        Me.Page = pagination.Page
                        Me.PageSize = pagination.PageSize

                    End Using
                End Using
            End Using

        Catch ex As Exception
            response.SetFromException(ex)
        End Try

        Return response
    End Function


End Class


''' <summary>
''' Filters for ContactList.Load; a null or empty BusinessName applies no filter.
''' </summary>
<DataContract>
Public Class ContactList_SearchParameters

    <DataMember>
    Public Property BusinessName As String
End Class
