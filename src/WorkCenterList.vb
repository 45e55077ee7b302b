' Loads one page of work centers, optionally filtered by a description substring, into a
' serializable list for a WCF reply. Load chooses the sort column, appends the filter with its
' parameter, lets GlobalFunctions.AddPagination produce the final text, and builds each row
' through WorkCenter.Compile. A row that fails to compile ends the load with its response, and the
' rows already added stay in Items.
Imports System.Runtime.Serialization

<DataContract()>
Public Class WorkCenterList
    Implements IPaginationList(Of WorkCenter)

    Sub New()
        Items = New List(Of WorkCenter)
    End Sub

    <DataMember> Public Property Items As List(Of WorkCenter) Implements IPaginationList(Of WorkCenter).Items
    <DataMember> Public Property TotalItems As Integer Implements IPaginationList(Of WorkCenter).TotalItems

    <DataMember()>
    Public Property Page As Integer
    <DataMember()>
    Public Property PageSize As Integer


    Public Function Load(searchParams As WorkCenterList_SearchParameters, pagination As WCF.PaginationClass) As SSTools.LogHelper.ResponseInfo
        Dim response As New SSTools.LogHelper.ResponseInfo
        Dim sb As New Text.StringBuilder
        Try

            sb.AppendLine("SELECT TOP 100 PERCENT ")
            sb.AppendLine("* ")
            sb.AppendLine("FROM workcenters ")
            ' 1=1 lets the optional filter below begin with "and".
            sb.AppendLine("where 1=1 ")

            'ORDER BY
            Dim qOrder As String = " ORDER BY "
            ' Only "Description", in any case, is honoured. Anything else, for example "code",
            ' sorts by WorkCenterId and is written back into the caller's pagination.
            Select Case pagination.OrderField.ToUpper
                Case "Description".ToUpper
                    qOrder &= "Description"
                Case Else
                    pagination.OrderField = "WorkCenterId"
                    qOrder &= "WorkCenterId"
            End Select
            If pagination.OrderAsc = False Then
                qOrder &= " DESC"
            End If

            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand(sb.ToString, cn)

                    'RICERCA PER TESTO "Description"
                    If searchParams IsNot Nothing AndAlso Not IsNothing(searchParams.Description) AndAlso searchParams.Description.Length > 0 Then
                        sb.AppendLine("and Description like '%' + @Description + '%' ")
                        cmd.Parameters.AddWithValue("@Description", searchParams.Description)
                    End If

                    ' Building the text again from sb picks up the filter appended after the
                    ' command was created.
                    cmd.CommandText = GlobalFunctions.AddPagination(sb.ToString, qOrder, pagination)

                    Using dr = cmd.ExecuteReader
                        If dr.HasRows Then
                            Do While dr.Read
                                Dim x As New WorkCenter
                                response = x.Compile(dr)
                                If response.StatusCode <> SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then Return response
                                Me.Items.Add(x)

                                ' Each row overwrites the same total read from totalRecords;
                                ' prefixing "0" keeps a DBNull from failing the conversion.
                                Me.TotalItems = CInt("0" & dr("totalRecords"))
                            Loop

                        Else
                            Me.TotalItems = 0
                        End If

                        ' These lines run only when every row compiled, since a failure returns
                        ' earlier.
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
''' Holds the optional filters for WorkCenterList.Load; only Description is read.
''' </summary>
<DataContract>
Public Class WorkCenterList_SearchParameters
    <DataMember()>
    Public Property Description As String
End Class
