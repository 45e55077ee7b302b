Imports System.Runtime.Serialization
Imports SSTools

''' <summary>
''' One building site, a BuildingSites row, with loaders for its status, work centre, operators
''' and subcontractors.
''' </summary>
<DataContract>
Public Class BuildingSite

    ''' <summary>
    ''' LoadBuildingSite tests this value; Full makes it run LoadWorkcenter, LoadOperators and
    ''' LoadSubContractors in that order after the columns are read.
    ''' </summary>
    Enum LoadType
        ''' <summary>The BuildingSites columns only; WorkCenter carries just its Id.</summary>
        DataBaseFields
        ''' <summary>The columns, the work centre and the operators with their roles on the site.</summary>
        Full
    End Enum

#Region "Properties"
    <DataMember> Public Property Id As Integer
    <DataMember> Public Property Description As String
    <DataMember> Public Property DescriptionShort As String
    <DataMember> Public Property StartDate As Date?
    <DataMember> Public Property EndDate As Date?
    <DataMember> Public Property InsertDate As Date?
    ''' <summary>
    ''' Created with the object, so Compile and LoadStatusDescription can set Status.Id and its
    ''' description without a null check.
    ''' </summary>
    <DataMember> Public Property Status As New BuildingSiteStatus
    <DataMember> Public Property CustomerId As Integer
    <DataMember> Public Property EnterpriseId As Integer
    <DataMember> Public Property JobCode As String
    <DataMember> Public Property ContractCode As String
    <DataMember> Public Property REL As String
    <DataMember> Public Property ODL As String
    <DataMember> Public Property Location As String
    <DataMember> Public Property Amount As Decimal
    ''' <summary>
    ''' Filled by Compile from the AvailableDays column.
    ''' </summary>
    <DataMember> Public Property AvaiableDays As Double
    <DataMember> Public Property SpentDays As Double
    <DataMember> Public Property Progress As Double
    <DataMember> Public Property CloudBSPath As String
    ''' <summary>
    ''' Created with the object, so Compile can store the WorkCenterId column here; LoadWorkcenter
    ''' fills the rest from that Id.
    ''' </summary>
    <DataMember> Public Property WorkCenter As New WorkCenter
    ''' <summary>
    ''' Users holding a role on the site; each one's Roles holds only its roles on this site.
    ''' </summary>
    <DataMember> Public Property Operators As New List(Of User)
    ''' <summary>
    ''' LoadSubContractors replaces this list with a new one on each call.
    ''' </summary>
    <DataMember> Public Property SubContractors As New List(Of Contact)
    <DataMember> Public Property CalendarDatesCounter As Integer
    <DataMember> Public Property InProgressCalendarDateActivity As Boolean
#End Region

    ''' <summary>
    ''' Reads the BuildingSites columns of the row; other columns of the row are ignored.
    ''' </summary>
    Public Function Compile(dr As SqlClient.SqlDataReader) As LogHelper.ResponseInfo
        ' resp is returned unchanged when every column reads without error.
        Dim resp As New LogHelper.ResponseInfo
        Try
            ' Columns are read by name, so a missing column or a failed conversion throws; the
            ' exception is caught, and the fields set before it keep their new values.
            Me.Id = dr("BuildingSiteId")
            Me.Description = "" & dr("Description")
            Me.DescriptionShort = "" & dr("DescriptionShort")
            ' A NULL date becomes an empty Date?, not a default date.
            Me.StartDate = If(IsDBNull(dr("StartDate")), Nothing, dr("StartDate"))
            Me.EndDate = If(IsDBNull(dr("EndDate")), Nothing, dr("EndDate"))
            Me.InsertDate = If(IsDBNull(dr("InsertDate")), Nothing, dr("InsertDate"))
            ' NULL ids become 0; LoadWorkcenter treats a WorkCenter.Id of 0 or less as having no
            ' work centre.
            Me.Status.Id = If(IsDBNull(dr("StatusId")), 0, dr("StatusId"))
            Me.CustomerId = If(IsDBNull(dr("CustomerId")), 0, dr("CustomerId"))
            Me.EnterpriseId = If(IsDBNull(dr("EnterpriseId")), 0, dr("EnterpriseId"))
            Me.JobCode = "" & dr("JobCode")
            Me.ContractCode = "" & dr("ContractCode")
            Me.REL = "" & dr("REL")
            Me.ODL = "" & dr("ODL")
            Me.Location = "" & dr("Location")
            Me.Amount = If(IsDBNull(dr("Amount")), 0, dr("Amount"))
            ' CDbl converts the column to Double whatever numeric type it has in the table.
            Me.AvaiableDays = If(IsDBNull(dr("AvailableDays")), 0, CDbl(dr("AvailableDays")))
            Me.SpentDays = If(IsDBNull(dr("SpentDays")), 0, CDbl(dr("SpentDays")))
            Me.Progress = If(IsDBNull(dr("Progress")), 0, CDbl(dr("Progress")))
            Me.CloudBSPath = "" & dr("CloudBSPath")
            Me.WorkCenter.Id = If(IsDBNull(dr("WorkCenterId")), 0, dr("WorkCenterId"))
        Catch ex As Exception
            resp.SetFromException(ex)
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Loads the site with this Id; a missing site is reported as InternalServerError.
    ''' </summary>
    Public Function LoadBuildingSite(type As LoadType) As LogHelper.ResponseInfo
        ' BuildingSiteId selects at most the one row with this Id, so the loop runs at most once,
        ' and resp is that Compile result.
        Dim resp As New LogHelper.ResponseInfo
        Try
            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand("select * from BuildingSites where BuildingSiteId = @id", cn)
                    cmd.Parameters.AddWithValue("@id", Me.Id)
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        If dr.HasRows Then
                            While dr.Read
                                resp = Compile(dr)
                            End While
                        Else
                            resp.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                            resp.StatusDescription = "Cantiere non trovato"
                        End If
                    End Using
                End Using
            End Using
            ' The extra loaders are chained: each runs only if the one before it returned OK, so
            ' the first failure is returned and the later lists are not reloaded.
            If resp.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK AndAlso type = LoadType.Full Then
                resp = LoadWorkcenter()
                If resp.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then resp = LoadOperators()
                If resp.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then resp = LoadSubContractors()
            End If
        Catch ex As Exception
            resp.SetFromException(ex)
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Fills Status.Description from BuildingSitesStatus.
    ''' </summary>
    Public Function LoadStatusDescription() As LogHelper.ResponseInfo
        ' When no status row matches, resp stays as created and Status.Description is left as it
        ' was; unlike LoadBuildingSite, this is not reported as an error.
        Dim resp As New LogHelper.ResponseInfo
        Try
            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand("select StatusId, Description from BuildingSitesStatus where StatusId = @id", cn)
                    cmd.Parameters.AddWithValue("@id", Me.Status.Id)
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        While dr.Read
                            resp = Me.Status.Compile(dr)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            resp.SetFromException(ex)
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Fills WorkCenter from its Id; a site without a work centre (Id 0) has nothing to load.
    ''' </summary>
    Public Function LoadWorkcenter() As LogHelper.ResponseInfo
        ' Returns without any database call when there is no work centre.
        If Me.WorkCenter.Id <= 0 Then Return New LogHelper.ResponseInfo
        Return Me.WorkCenter.Load()
    End Function

    Public Function LoadOperators() As LogHelper.ResponseInfo
        ' 0 and Nothing apply no user filter and no role filter.
        Return LoadOperators(0, Nothing)
    End Function

    ''' <summary>
    ''' Fills Operators with the users holding a role on the site, each with those roles. A userId
    ''' above 0 keeps only that user, and roleIds, when given, only those roles.
    ''' </summary>
    Public Function LoadOperators(userId As Integer, roleIds As List(Of Integer)) As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo
        Dim sql As New Text.StringBuilder
        Try
            ' Operators is replaced before the query runs, so a failure leaves a partial or empty
            ' list rather than the previous one.
            Me.Operators = New List(Of User)
            sql.AppendLine("SELECT dbo.Users.UserId, dbo.Users.Name, dbo.Users.Surname, dbo.Users.CloudViewMode, dbo.Roles.* ")
            sql.AppendLine("FROM dbo.UsersBuildingSiteRoles INNER JOIN dbo.Roles ON dbo.UsersBuildingSiteRoles.RoleId = dbo.Roles.RoleId INNER JOIN dbo.Users ON dbo.UsersBuildingSiteRoles.UserId = dbo.Users.UserId ")
            sql.AppendLine("WHERE dbo.UsersBuildingSiteRoles.BuildingSiteId = @bsId ")
            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand("", cn)
                    ' Parameters are added while the optional conditions are appended; CommandText
                    ' is assigned only after the last SQL line is added.
                    cmd.Parameters.AddWithValue("@bsId", Me.Id)
                    If userId > 0 Then
                        sql.AppendLine("AND dbo.Users.UserId = @userId ")
                        cmd.Parameters.AddWithValue("@userId", userId)
                    End If
                    If roleIds IsNot Nothing AndAlso roleIds.Count > 0 Then
                        ' Each role id gets its own parameter, and only parameter names go into
                        ' the SQL text: roleIds {3, 7} gives IN (@RoleId_0,@RoleId_1) with
                        ' @RoleId_0 = 3 and @RoleId_1 = 7.
                        sql.AppendLine("AND dbo.Roles.RoleId IN (" & String.Join(",", roleIds.Select(Function(r, i) "@RoleId_" & i)) & ") ")
                        For i = 0 To roleIds.Count - 1
                            cmd.Parameters.AddWithValue("@RoleId_" & i, roleIds(i))
                        Next
                    End If
                    ' The order sets the order of Operators and of each user's roles; the grouping
                    ' below does not rely on it.
                    sql.AppendLine("ORDER BY dbo.Users.Surname, dbo.Users.Name, dbo.Roles.RoleId ")
                    cmd.CommandText = sql.ToString
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        While dr.Read
                            ' The query returns one row per user and role, so the first row for a
                            ' user creates the User, and later rows only add a role to it.
                            Dim u As User = Me.Operators.Find(Function(x) x.Id = dr("UserId"))
                            If u Is Nothing Then
                                ' Only these four Users columns are selected, so the other User
                                ' fields keep their defaults.
                                u = New User With {.Id = dr("UserId"), .Name = "" & dr("Name"), .Surname = "" & dr("Surname"), .CloudViewMode = dr("CloudViewMode")}
                                Me.Operators.Add(u)
                            End If
                            Dim role As New UserRole
                            ' The role is read from the dbo.Roles columns of the same row.
                            role.Compile(dr)
                            u.Roles.Items.Add(role)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            resp.SetFromException(ex)
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Fills SubContractors with the contacts linked to the site in BuildingSitesSubContractors.
    ''' </summary>
    Public Function LoadSubContractors() As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo
        Try
            ' The list is replaced before the query runs, as in LoadOperators.
            Me.SubContractors = New List(Of Contact)
            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                ' Contacts are returned in BusinessName order, and that order is kept in the list.
                Using cmd As New SqlClient.SqlCommand("SELECT Contacts.* FROM BuildingSitesSubContractors INNER JOIN Contacts ON BuildingSitesSubContractors.ContactId = Contacts.ContactId WHERE BuildingSitesSubContractors.BuildingSiteId = @bsId ORDER BY Contacts.BusinessName", cn)
                    cmd.Parameters.AddWithValue("@bsId", Me.Id)
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        While dr.Read
                            Dim c As New Contact
                            resp = c.Compile(dr)
                            ' Stops at the first contact that fails to compile; the contacts added
                            ' before it stay in SubContractors.
                            If resp.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return resp
                            Me.SubContractors.Add(c)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            resp.SetFromException(ex)
        End Try
        Return resp
    End Function

End Class
