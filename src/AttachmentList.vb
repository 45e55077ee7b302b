' Loads one page of attachments into a serializable list that also holds the page, page size and
' total count. Load builds the SQL text, adds the building-site join and the optional filters,
' then lets GlobalFunctions.AddPagination wrap it with the chosen order. Each row becomes an
' Attachment through Compile, and failures come back in the returned ResponseInfo instead of being
' thrown.
Imports System.Runtime.Serialization
Imports SSTools

<DataContract>
Public Class AttachmentList
    Implements IPaginationList(Of Attachment)

    <DataMember> Public Property Items As List(Of Attachment) Implements IPaginationList(Of Attachment).Items
    <DataMember> Public Property TotalItems As Integer Implements IPaginationList(Of Attachment).TotalItems
    <DataMember> Public Property Page As Integer
    <DataMember> Public Property PageSize As Integer
    <DataMember> Public Property LanguageCode As String

    Public Sub New(languageCode As String)
        Me.LanguageCode = languageCode
        Me.Items = New List(Of Attachment)
    End Sub

    ''' <summary>
    ''' searchParams may be Nothing, which drops the join and both filters.
    ''' </summary>
    Public Function Load(searchParams As AttachmentList_SearchParameters, pagination As WCF.PaginationClass) As LogHelper.ResponseInfo
        Dim rVal As New LogHelper.ResponseInfo
        Dim mySql As New Text.StringBuilder
        Try
            mySql.AppendLine("SELECT distinct TOP 100 PERCENT ")
            mySql.AppendLine("Attachments.[AttachmentId] ")
            mySql.AppendLine(",[Description] ")
            mySql.AppendLine(",[FileName] ")
            mySql.AppendLine(",[ZipName] ")
            mySql.AppendLine(" FROM [Attachments] ")
            '********************
            'JOINS
            '********************
            If Not searchParams Is Nothing AndAlso searchParams.BuildingSiteId > 0 Then
                mySql.AppendLine("inner join BuildingSitesAttachments as bsa on bsa.AttachmentId = Attachments.AttachmentId ")
            End If

            '********************
            'WHERE
            '********************
            mySql.AppendLine(" where 1=1 ")

            '********************
            'ORDER
            '********************
            Dim myOrderBy As String = " ORDER BY "
            ' Only FileName and AttachmentId are accepted as sort columns, compared without case;
            ' anything else, such as 'size', falls back to Description, which is also written back
            ' into pagination.
            Select Case pagination.OrderField.ToUpper
                Case "FileName".ToUpper
                    myOrderBy &= "FileName"
                Case "AttachmentId".ToUpper
                    myOrderBy &= "AttachmentId"
                Case Else
                    pagination.OrderField = "Description"
                    myOrderBy &= "Description"
            End Select
            If Not pagination.OrderAsc Then myOrderBy &= " DESC"

            '********************
            'COMPILO
            '********************
            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                ' The command starts with the text built so far, but the filters below are
                ' appended to mySql afterwards, so CommandText is reassigned before the query
                ' runs.
                Using cmd As New SqlClient.SqlCommand(mySql.ToString, cn)

                    ' Each filter begins with 'and' because the WHERE clause already holds 1=1;
                    ' the description matches anywhere in the column, so 'pipe' finds 'Steel pipe
                    ' A'.
                    If Not searchParams Is Nothing AndAlso Not searchParams.Description Is Nothing AndAlso searchParams.Description <> "" Then
                        mySql.AppendLine("and Description like '%' + @Description + '%' ")
                        cmd.Parameters.AddWithValue("@Description", searchParams.Description)
                    End If
                    If Not searchParams Is Nothing AndAlso searchParams.BuildingSiteId > 0 Then
                        mySql.AppendLine("and bsa.BuildingSiteId = @BuildingSiteId ")
                        cmd.Parameters.AddWithValue("@BuildingSiteId", searchParams.BuildingSiteId)
                    End If

                    cmd.CommandText = GlobalFunctions.AddPagination(mySql.ToString, myOrderBy, pagination)
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        If dr.HasRows Then
                            'carico gli utenti abilitati
                            Dim enabledUserRoles As New UserRoleList
                            enabledUserRoles.Load(New UserRoleList_SearchParameters, New WCF.PaginationClass())

                            While dr.Read
                                Dim o As New Attachment
                                rVal = o.Compile(dr)
                                ' Stops at the first row that fails to compile; rows already added
                                ' stay in Items.
                                If rVal.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return rVal

                                Me.Items.Add(o)
                                ' The value is concatenated after '0' and then converted to
                                ' Integer, so a totalRecords of 57 gives '057' and then 57; each
                                ' row overwrites it.
                                TotalItems = "0" & dr("totalRecords") 'Recupero il num totale di records (per la paginazione)
                            End While
                        Else
                            Me.TotalItems = 0
                        End If
                        ' Page and PageSize are copied from the request even when no rows come
                        ' back.
                        Me.Page = pagination.Page
                        Me.PageSize = pagination.PageSize
                    End Using
                End Using
            End Using
        Catch ex As Exception
            rVal.SetFromException(ex)
        End Try
        Return rVal
    End Function
End Class

''' <summary>
''' An empty Description and a BuildingSiteId of zero or less leave that filter out.
''' </summary>
<DataContract>
Public Class AttachmentList_SearchParameters
    <DataMember> Public Property Description As String
    <DataMember> Public Property BuildingSiteId As Integer
End Class
