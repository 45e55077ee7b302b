' Loads one page of the whole weather table, with no filters, into a serializable list for a WCF
' reply. Load chooses the sort column, lets GlobalFunctions.AddPagination wrap the base query, and
' compiles each row into a Weather that is appended to Items. If a row fails to compile, its
' response is returned at once, leaving the earlier rows in Items and Page and PageSize unset.
Imports System.Runtime.Serialization

<DataContract()>
Public Class WeatherList
    Implements IPaginationList(Of Weather)

    Sub New()
        Items = New List(Of Weather)
    End Sub

    <DataMember> Public Property Items As List(Of Weather) Implements IPaginationList(Of Weather).Items
    <DataMember> Public Property TotalItems As Integer Implements IPaginationList(Of Weather).TotalItems

    <DataMember()>
    Public Property Page As Integer

    <DataMember()>
    Public Property PageSize As Integer


    Public Function Load(pagination As WCF.PaginationClass) As SSTools.LogHelper.ResponseInfo
        Dim response As New SSTools.LogHelper.ResponseInfo
        Dim sb As New Text.StringBuilder
        Try

            sb.AppendLine("SELECT TOP 100 PERCENT ")
            sb.AppendLine("* ")
            sb.AppendLine("FROM weather ")
            sb.AppendLine("where 1=1 ")

            'ORDER BY
            Dim qOrder As String = " ORDER BY "
            ' Only "id", in any case, sorts by weatherid. Any other value, empty included, sorts
            ' by description and is rewritten into the caller's pagination. A Nothing OrderField
            ' throws into the Catch.
            Select Case pagination.OrderField.ToUpper
                Case "id".ToUpper
                    qOrder &= "weatherid"
                Case Else
                    pagination.OrderField = "description"
                    qOrder &= "description"
            End Select
            ' With OrderAsc False the clause becomes " ORDER BY description DESC" for the default
            ' sort.
            If pagination.OrderAsc = False Then
                qOrder &= " DESC"
            End If

            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand(sb.ToString, cn)

                    cmd.CommandText = GlobalFunctions.AddPagination(sb.ToString, qOrder, pagination)

                    Using dr = cmd.ExecuteReader
                        If dr.HasRows Then
                            Do While dr.Read
                                Dim x As New Weather
                                response = x.Compile(dr)
                                If response.StatusCode <> SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then Return response
                                Me.Items.Add(x)

                                ' Every row repeats and overwrites the total; prefixing "0" turns
                                ' a DBNull into 0.
                                Me.TotalItems = CInt("0" & dr("totalRecords"))
                            Loop

                        Else
                            ' An empty page reports zero total items.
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
