' Loads one page of active vehicles that have no father vehicle into a serializable list returned
' through WCF. Load builds a base query, chooses the ORDER BY from a fixed set of columns, adds
' the status filter and an optional description filter, and lets GlobalFunctions.AddPagination
' produce the final text. Each row becomes a Vehicle through Compile, then receives the same
' pagination object and loads its sub-vehicles. The first non-OK response from either step ends
' the load and is returned, and the vehicles already added stay in Items.
Imports System.Runtime.Serialization
<DataContract()>
Public Class VehicleList
    Implements IPaginationList(Of Vehicle)

    ''' <summary>
    ''' DataContractSerializer skips constructors, so a deserialized instance can arrive with Items
    ''' set to Nothing.
    ''' </summary>
    Sub New()
        Items = New List(Of Vehicle)
    End Sub

    <DataMember> Public Property Items As List(Of Vehicle) Implements IPaginationList(Of Vehicle).Items
    <DataMember> Public Property TotalItems As Integer Implements IPaginationList(Of Vehicle).TotalItems

    <DataMember()>
    Public Property Page As Integer
    <DataMember()>
    Public Property PageSize As Integer

    Public Function Load(searchParams As VehicleList_SearchParameters, pagination As WCF.PaginationClass) As SSTools.LogHelper.ResponseInfo
        Dim response As New SSTools.LogHelper.ResponseInfo
        Dim sb As New Text.StringBuilder
        Try
            sb.AppendLine("SELECT distinct TOP 100 PERCENT * ")
            sb.AppendLine("FROM dbo.Vehicles ")
            ' 1=1 lets every later filter line begin with "and".
            sb.AppendLine("where 1=1 ")

            'ORDER BY
            Dim qOrder As String = " ORDER BY "
            ' Only the listed names reach the SQL text, matched case-insensitively: "ID" sorts by
            ' vehicleid, while an unknown name falls back to Description and is written back into
            ' the caller's pagination. A Nothing OrderField throws, and the Catch reports it.
            Select Case pagination.OrderField.ToUpper
                Case "Description".ToUpper
                    qOrder &= "Description"
                Case "id".ToUpper
                    qOrder &= "vehicleid"
                Case "insertdate".ToUpper
                    qOrder &= "insertdate"
                Case Else
                    pagination.OrderField = "Description"
                    qOrder &= "Description"
            End Select
            If pagination.OrderAsc = False Then
                qOrder &= " DESC"
            End If

            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand(sb.ToString, cn)

                    'STATUS
                    sb.AppendLine("and status = @s ")
                    cmd.Parameters.AddWithValue("s", Vehicle.StatusEnum.Active)

                    'NON COMPRENDERE I VEICOLI "FIGLI"
                    sb.AppendLine("and fathervehicle is null ")

                    If searchParams IsNot Nothing Then
                        'RICERCA PER TESTO "Description"
                        If Not IsNothing(searchParams.Description) AndAlso searchParams.Description.Length > 0 Then
                            ' This is a substring match; a % or _ typed by the caller still acts
                            ' as a LIKE wildcard.
                            sb.AppendLine("and Description like '%' + @Description + '%' ")
                            cmd.Parameters.AddWithValue("@Description", searchParams.Description)
                        End If

                    End If


                    ' Reassigning CommandText here carries in the status and description clauses
                    ' that were appended after the command was created.
                    cmd.CommandText = GlobalFunctions.AddPagination(sb.ToString, qOrder, pagination)

                    Using dr = cmd.ExecuteReader
                        If dr.HasRows Then
                            Do While dr.Read
                                Dim x As New Vehicle
                                response = x.Compile(dr)
                                If response.StatusCode <> SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then Return response

                                ' The vehicle gets the list's pagination object, including any
                                ' OrderField fallback set above, before LoadSubVehicles runs.
                                x.pageOrder = pagination
                                response = x.LoadSubVehicles
                                If response.StatusCode <> SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then Return response

                                Me.Items.Add(x)

                                ' Each row overwrites the same total; prefixing "0" turns a DBNull
                                ' into 0, and "57" becomes "057", which reads as 57.
                                Me.TotalItems = CInt("0" & dr("totalRecords"))
                            Loop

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

<DataContract>
Public Class VehicleList_SearchParameters
    <DataMember()>
    Public Property Description As String
End Class
