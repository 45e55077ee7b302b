' Maps rows of the phases and phasesStatus tables to data-contract objects and writes phase
' changes back through SqlClient. Every reader loop hands the current row to a Compile method,
' which copies named columns into the object and returns a ResponseInfo instead of throwing. The
' list loaders stop at the first row whose Compile fails. Phase loads, inserts, updates and
' soft-deletes one row by Id, PhaseList pages the active phases, PhaseStatusList reads every
' status, and PhaseWithStatus extends the phase mapping with status columns. Each method opens its
' own connection from SettingsManager.ConnectionStrings.CALTADEX2_0.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.Serialization
Imports System.Text

<DataContract()>
Public Class Phase



    <DataMember()>
    Public Property Id As Integer
    <DataMember()>
    Public Property Description As String
    <DataMember()>
    Public Property [Order] As Integer

    <DataMember()>
    Public Property Active As Boolean


    ''' <summary>
    ''' Copies one reader row into this phase; the reader must expose PhaseId, Description, Order
    ''' and active. A missing column or a DBNull in any of them raises an exception that is returned
    ''' in ri, leaving the fields set before it in place. Overridable so PhaseWithStatus can read
    ''' extra columns.
    ''' </summary>
    Public Overridable Function Compile(dr As SqlClient.SqlDataReader) As SSTools.LogHelper.ResponseInfo

        Dim ri As New SSTools.LogHelper.ResponseInfo()


        Try

            Me.Id = CInt(dr.Item("PhaseId"))
            Me.Description = CStr(dr.Item("Description"))
            Me.Order = CInt(dr.Item("Order"))
            Me.Active = dr.Item("active")
        Catch ex As Exception
            ri.SetFromException(ex)
        End Try


        Return ri

    End Function

    ''' <summary>
    ''' Fills this phase from its row in phases, chosen by Id. An Id of zero or less returns
    ''' InternalServerError without querying; an unknown Id returns InternalServerError with "Fase
    ''' non trovata". Inactive phases load too, as the query does not filter on active.
    ''' </summary>
    Public Function Load() As SSTools.LogHelper.ResponseInfo
        Dim ri As New SSTools.LogHelper.ResponseInfo
        If Id <= 0 Then
            ri.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.InternalServerError
            Return ri
        End If
        Dim sql As New StringBuilder
        Try

            sql.AppendLine("select * ")
            sql.AppendLine("FROM phases ")
            sql.AppendLine("where phaseId = @id ")
            Using conn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                conn.Open()
                Using cmd As New SqlClient.SqlCommand(sql.ToString, conn)

                    cmd.Parameters.AddWithValue("@id", Me.Id)

                    cmd.CommandText = sql.ToString
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        If dr.HasRows Then
                            ' Should several rows come back, each is compiled in turn, and the
                            ' last one wins along with its status.
                            While dr.Read
                                ri = Me.Compile(dr)
                            End While
                        Else

                            ri.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                            ri.StatusDescription = "Fase non trovata"


                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ri.SetFromException(ex)
        End Try
        Return ri
    End Function

    ''' <summary>
    ''' Inserts when Id is zero or less and updates otherwise. Only Description and Order are
    ''' written, so Active keeps whatever the table holds. After an insert, the new identity becomes
    ''' Id and TimeScheduler.AddNewPhasesToBuildingSite runs, and its ResponseInfo is what gets
    ''' returned.
    ''' </summary>
    Public Function SetPhase() As SSTools.LogHelper.ResponseInfo
        Dim ri As New SSTools.LogHelper.ResponseInfo
        Dim sql As New StringBuilder
        Try


            Using conn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                conn.Open()

                Using cmd As New SqlClient.SqlCommand("", conn)
                    If Me.Id <= 0 Then
                        sql.AppendLine("INSERT INTO [dbo].[phases] ")
                        sql.AppendLine("([Description],[Order]) ")
                        sql.AppendLine("VALUES ")
                        sql.AppendLine("(@Description,@Order); ")
                        ' Returns the identity just generated, which ExecuteScalar reads back
                        ' below.
                        sql.AppendLine("SELECT @@IDENTITY; ")
                    Else
                        sql.AppendLine("UPDATE [dbo].[phases] ")
                        sql.AppendLine("SET ")
                        sql.AppendLine("[Description] = @Description ")
                        sql.AppendLine(",[Order] = @Order ")
                        sql.AppendLine("where phaseId = @phaseId ")
                        cmd.Parameters.AddWithValue("@phaseId", Me.Id)
                    End If
                    cmd.Parameters.AddWithValue("@Description", Me.Description)
                    cmd.Parameters.AddWithValue("@Order", Me.Order)
                    cmd.CommandText = sql.ToString
                    If Me.Id > 0 Then
                        cmd.ExecuteNonQuery()
                    Else
                        ' The scalar is implicitly converted to Integer. The TimeScheduler call
                        ' comes after the insert, so the new row already exists when it runs.
                        Me.Id = cmd.ExecuteScalar
                        ri = New TimeScheduler().AddNewPhasesToBuildingSite()
                    End If
                End Using
            End Using
        Catch ex As Exception
            ri.SetFromException(ex)
        End Try
        Return ri
    End Function
    ''' <summary>
    ''' Soft delete: setting active to 0 hides the phase from PhaseList.Load, which filters on
    ''' active=1, while Phase.Load can still read it. An Id of zero or less is rejected with "Id non
    ''' valido" in the Status member.
    ''' </summary>
    Public Function DeletePhase() As SSToolsVariable
        Dim ri As New SSToolsVariable
        If Id <= 0 Then
            ri.Status.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.InternalServerError
            ri.Status.StatusDescription = "Id non valido"
            Return ri
        End If
        Dim sql As New StringBuilder
        Try

            Using conn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                conn.Open()

                Using cmd As New SqlClient.SqlCommand(sql.ToString, conn)
                    ' Adding the parameter before the text is built is harmless, because
                    ' CommandText is set from the finished builder just before execution.
                    cmd.Parameters.AddWithValue("@id", Me.Id)
                    sql.AppendLine("update phases ")
                    sql.AppendLine("set active = 0 ")
                    sql.AppendLine("where phaseId = @id ")
                    cmd.CommandText = sql.ToString
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            ri.Status.SetFromException(ex)
        End Try
        Return ri
    End Function
End Class


<DataContract()>
Public Class PhaseList
    Implements IPaginationList(Of Phase)

    <DataMember()>
    Public Property Items As List(Of Phase) = New List(Of Phase) Implements IPaginationList(Of Phase).Items
    <DataMember()>
    Public Property TotalItems As Integer Implements IPaginationList(Of Phase).TotalItems
    <DataMember()>
    Public Property Page As Integer
    <DataMember()>
    Public Property PageSize As Integer

    ''' <summary>
    ''' Reads one page of active phases. The where 1=1 lets optional filters be appended as "and"
    ''' clauses. Items is not cleared, so a second call on the same instance appends.
    ''' </summary>
    Public Function Load(searchParams As PhaseList_SearchParameters, pagination As WCF.PaginationClass) As SSTools.LogHelper.ResponseInfo
        Dim sql As New Text.StringBuilder
        Dim ri As New SSTools.LogHelper.ResponseInfo
        Try
            sql.AppendLine("SELECT TOP 100 PERCENT ")
            sql.AppendLine("* ")
            sql.AppendLine("FROM phases ")
            sql.AppendLine("where 1=1 ")
            sql.AppendLine("and active=1 ")

            Dim order As String = " ORDER BY "

            ' Sorting accepts only Description and id, case-insensitively. Anything else,
            ' including Nothing, sorts by [order] and rewrites pagination.OrderField to "order";
            ' with OrderAsc False this gives " ORDER BY [order] DESC".
            If pagination.OrderField Is Nothing Then pagination.OrderField = ""
            Select Case pagination.OrderField.ToUpper
                Case "Description".ToUpper
                    order &= "Description"
                Case "id".ToUpper
                    order &= "phaseid"
                Case Else
                    pagination.OrderField = "order"
                    order &= "[order]"
            End Select
            If pagination.OrderAsc = False Then order &= " DESC"
            ' Suppress keeps this read out of any ambient transaction the caller may have open.
            Using scope As New Transactions.TransactionScope(Transactions.TransactionScopeOption.Suppress)
                Using conn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                    conn.Open()
                    Using cmd As New SqlClient.SqlCommand(sql.ToString, conn)
                        ' Appended after the command was created, yet still applied, because
                        ' CommandText is rebuilt from sql on the next line. The bound value is
                        ' matched anywhere inside Description.
                        If Not IsNothing(searchParams.Description) AndAlso searchParams.Description.Length > 0 Then
                            sql.AppendLine("and Description like '%' + @Description + '%' ")
                            cmd.Parameters.AddWithValue("@Description", searchParams.Description)
                        End If
                        ' The reader loop below reads a totalRecords column from each row; if that
                        ' column is absent, the read throws and lands in the Catch.
                        cmd.CommandText = GlobalFunctions.AddPagination(sql.ToString, order, pagination)
                        Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                            If dr.HasRows Then
                                Do While dr.Read
                                    Dim item As New Phase
                                    ri = item.Compile(dr)
                                    ' The first row that fails to compile ends the load with its
                                    ' status; rows already added stay in Items, and Page and
                                    ' PageSize are left unset.
                                    If ri.StatusCode <> SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then Return ri
                                    Me.Items.Add(item)
                                    ' The "0" prefix turns DBNull into "0" and a value of 25 into
                                    ' "025", both of which convert to a number. Since this is
                                    ' reassigned on every row, the last row's value remains.
                                    Me.TotalItems = "0" & dr("totalRecords")
                                Loop
                            Else
                                TotalItems = 0
                            End If
                            Me.Page = pagination.Page
                            Me.PageSize = pagination.PageSize
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ri.SetFromException(ex)
        End Try
        Return ri

    End Function
    Public Sub New()
        MyBase.New()

    End Sub
End Class
<DataContract()>
Public Class PhaseList_SearchParameters

    <DataMember()>
    Public Property Description As String

End Class
<DataContract()>
Public Class PhaseStatus

    <DataMember()>
    Public Property Id As Integer
    <DataMember()>
    Public Property Description As String

    <DataMember()>
    Public Property [Order] As Integer
    <DataMember()>
    Public Property Color As String

    ''' <summary>
    ''' Description uses the "" &amp; idiom, so DBNull becomes an empty string. statusid, color and
    ''' order are assigned directly, so a DBNull in those ends in the Catch.
    ''' </summary>
    Public Function Compile(dr As SqlClient.SqlDataReader) As SSTools.LogHelper.ResponseInfo
        Dim ri As New SSTools.LogHelper.ResponseInfo

        Try
            Me.Id = dr("statusid")
            Me.Description = "" & dr("Description")
            Me.Color = dr("color")
            Me.Order = dr("order")


        Catch ex As Exception
            ri.SetFromException(ex)
        End Try
        Return ri
    End Function

    Public Enum StatusEnum
        LavoroEseguito = 1
        LavoroInCorso = 2
        LavoroDaFare = 3
        NA = 4

    End Enum
End Class
Public Class PhaseStatusList
    Implements IPaginationList(Of PhaseStatus)

    Public Sub New()
        MyBase.New
        Me.Items = New List(Of PhaseStatus)
    End Sub

    Public Property TotalItems As Integer Implements IPaginationList(Of PhaseStatus).TotalItems
    Public Property Items As List(Of PhaseStatus) Implements IPaginationList(Of PhaseStatus).Items

    ''' <summary>
    ''' Reads every row of phasesStatus in ascending [order] and appends each to Items. An empty
    ''' table leaves Items empty with the default ri; the first failing Compile returns its status
    ''' at once, keeping the rows added before it.
    ''' </summary>
    Public Function Load(filters As PhaseStatusList_SearchParameters) As SSTools.LogHelper.ResponseInfo
        Dim ri As New SSTools.LogHelper.ResponseInfo

        Try
            Using conn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)

                Using cmd As New SqlClient.SqlCommand()
                    cmd.Connection = conn
                    Dim sql As New System.Text.StringBuilder
                    sql.AppendLine("SELECT ")
                    sql.AppendLine("* ")
                    sql.AppendLine("FROM phasesStatus ")
                    cmd.CommandText = sql.ToString & " order by [order] asc"
                    conn.Open()
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        Do While dr.Read
                            Dim item As New PhaseStatus
                            ri = item.Compile(dr)
                            If ri.StatusCode <> SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then Return ri
                            Me.Items.Add(item)
                        Loop

                    End Using
                End Using
            End Using
        Catch ex As Exception
            ri.SetFromException(ex)
        End Try
        Return ri
    End Function

End Class

Public Class PhaseStatusList_SearchParameters
    Public Sub New()
        MyBase.New
    End Sub

End Class
''' <summary>
''' A phase whose reader row also carries its status columns next to the phase columns.
''' </summary>
Public Class PhaseWithStatus : Inherits Phase

    ''' <summary>
    ''' Created up front, so Compile can fill it through With without a null check.
    ''' </summary>
    Public Property Status As PhaseStatus = New PhaseStatus()

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' Repeats the Phase mapping rather than calling MyBase.Compile, then fills Status from
    ''' statusid, statusdescription, color and statusorder. Those names keep the status values apart
    ''' from the phase's own Description and Order in the same row. A missing column or failed
    ''' conversion is returned in ri.
    ''' </summary>
    Public Overrides Function Compile(dr As SqlClient.SqlDataReader) As SSTools.LogHelper.ResponseInfo
        Dim ri As New SSTools.LogHelper.ResponseInfo

        Try

            Me.Id = CInt(dr.Item("PhaseId"))
            Me.Description = CStr(dr.Item("Description"))
            Me.Order = CInt(dr.Item("Order"))
            Me.Active = dr.Item("active")
            With Me.Status
                .Id = dr.Item("statusid")
                .Description = dr.Item("statusdescription")
                .Color = dr.Item("color")
                .Order = dr.Item("statusorder")
            End With
        Catch ex As Exception
            ri.SetFromException(ex)
        End Try

        Return ri
    End Function

End Class
