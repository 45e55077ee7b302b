' Loads one page of building-site statuses from the BuildingSitesStatus table, optionally filtered
' by a partial description match and sorted by a fixed set of fields. Load builds the SQL text
' first, then AddPagination combines it with the order clause before execution, and each row
' becomes a status through its Compile method. The totalRecords column supplies TotalItems, while
' Page and PageSize echo the request.
Imports System.Runtime.Serialization
Imports System.Text

<DataContract> Public Class BuildingSiteStatusList
    Implements IPaginationList(Of BuildingSiteStatus)

    <DataMember> Public Property Items As New List(Of BuildingSiteStatus) Implements IPaginationList(Of BuildingSiteStatus).Items
    <DataMember> Public Property TotalItems As Integer Implements IPaginationList(Of BuildingSiteStatus).TotalItems
    <DataMember> Public Property Page As Integer
    <DataMember> Public Property PageSize As Integer


    Public Function Load(searchParams As BuildingSiteStatusList_SearchParameters, pagination As WCF.PaginationClass) As SSTools.LogHelper.ResponseInfo

        Dim resp As New SSTools.LogHelper.ResponseInfo
        Dim sb As New StringBuilder

        Try
            sb.AppendLine("SELECT TOP 100 PERCENT ")
            sb.AppendLine("* ")
            sb.AppendLine("FROM BuildingSitesStatus ")
            sb.AppendLine("where 1=1 ")

            'construct the order part for pagination
            Dim strOrder As String = " ORDER BY "
            ' The order field is matched case-insensitively; any other value falls back to
            ' Description and is written back into pagination, so the caller sees the ordering
            ' actually used.
            Select Case pagination.OrderField.ToUpper
                Case "Description".ToUpper
                    strOrder &= "Description"
                Case "id".ToUpper
                    strOrder &= "buildingsiteid"
                Case "insertdate".ToUpper
                    strOrder &= "insertdate"
                Case Else
                    pagination.OrderField = "Description"
                    strOrder &= "Description"
            End Select

            If pagination.OrderAsc = False Then strOrder &= " DESC"

            'read database
            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)

                cn.Open()

                Using cmd As New SqlClient.SqlCommand(sb.ToString, cn)

                    'costruisco i parametri di ricerca
                    If searchParams.Description.Length > 0 Then
                        sb.AppendLine("and Description like '%' + @Description + '%' ")
                        cmd.Parameters.AddWithValue("@Description", searchParams.Description)
                    End If

                    cmd.CommandText = AddPagination(sb.ToString, strOrder, pagination)

                    'leggo
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()

                        If dr.HasRows Then

                            While dr.Read()
                                Dim l As New BuildingSiteStatus
                                resp = l.Compile(dr)

                                ' On the first row that fails to compile, the method returns with
                                ' the rows added so far and without setting Page or PageSize.
                                If resp.StatusCode <> SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then Return resp
                                Items.Add(l)
                                ' Prefixing "0" turns a null count into 0 and leaves numbers
                                ' intact, e.g. 25 becomes "025", converted to 25.
                                TotalItems = "0" & dr("totalRecords")

                            End While
                        Else

                            TotalItems = 0

                        End If
                        Page = pagination.Page
                        PageSize = pagination.PageSize

                    End Using

                End Using

            End Using

        Catch ex As Exception
            resp.SetFromException(ex)
        End Try

        Return resp
    End Function

End Class
