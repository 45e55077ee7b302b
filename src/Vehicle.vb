' Maps rows of the vehicles table, where a vehicle may point to a parent through FatherVehicle and
' a status of 0 marks a soft-deleted row. Compile fills one instance from a reader row, and both
' Load and LoadSubVehicles call it. LoadSubVehicles reads the active children, sorted by pageOrder
' when it is set. SetVehicle saves the vehicle and reconciles its children inside one
' TransactionScope, and DeleteVehicle soft-deletes the vehicle and its direct children. Load,
' LoadSubVehicles and DeleteVehicle need a positive Id set beforehand and return an error response
' without touching the database otherwise.
Imports System.Data.SqlClient
Imports System.Runtime.Serialization
Imports System.Transactions
Imports System.Text
Imports SSTools

<DataContract>
Public Class Vehicle
    Sub New()
        Me.SubVehicles = New List(Of Vehicle)
    End Sub

    <DataMember>
    Public Property Id As Integer
    <DataMember>
    Public Property Description As String

    <DataMember>
    Public Property FatherVehicle As Integer?
    <DataMember>
    Public Property Status As StatusEnum
    <DataMember>
    Public Property SubVehicles As List(Of Vehicle)

    ''' <summary>
    ''' When set, LoadSubVehicles sorts by its OrderField and OrderAsc, and writes Description back
    ''' into OrderField when the field is not recognised.
    ''' </summary>
    <DataMember>
    Property pageOrder As WCF.PaginationClass


#Region "enum"
    ''' <summary>
    ''' Stored as an integer in the status column. Deleting writes 0 instead of removing the row,
    ''' and child loading returns only rows with 1.
    ''' </summary>
    Enum StatusEnum
        Active = 1
        Deleted = 0
    End Enum

    Enum LoadType
        WithSubVehicles = 10
        OnlyCurrentvehicle = 20
    End Enum
#End Region

#Region "fun"
    ''' <summary>
    ''' A NULL FatherVehicle is read as 0, and SetVehicle writes 0 back as NULL, so a root vehicle
    ''' survives a load-save round trip. Errors such as a missing column are captured in the
    ''' response instead of being thrown. Subclasses override this to read further columns after
    ''' calling the base.
    ''' </summary>
    Public Overridable Function Compile(dr As SqlDataReader) As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo
        Try
            Me.Id = dr("vehicleId")
            Me.Description = dr("Description")
            Me.FatherVehicle = If(IsDBNull(dr("FatherVehicle")), 0, dr("FatherVehicle"))
            Me.Status = dr("status")

        Catch ex As Exception
            response.SetFromException(ex)
        End Try
        Return response
    End Function

    Public Function Load(type As LoadType) As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo

        If Me.Id <= 0 Then
            response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError 'errore!
            response.StatusDescription = "Id non valido"
            Return response
        End If

        Dim mySql As New StringBuilder
        Try
            mySql.AppendLine("select * ")
            mySql.AppendLine("FROM vehicles ")
            mySql.AppendLine("where vehicleId = @id ")
            Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlCommand(mySql.ToString, cn)
                    cmd.Parameters.AddWithValue("@id", Me.Id)

                    cmd.CommandText = (mySql.ToString)
                    Using dr As SqlDataReader = cmd.ExecuteReader
                        If dr.HasRows Then
                            ' Each row read overwrites this instance's properties, and the
                            ' response reflects the last Compile.
                            Do While dr.Read

                                response = Me.Compile(dr)

                            Loop
                        Else
                            response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError 'errore!
                            response.StatusDescription = "Mezzo non trovato"
                        End If

                    End Using
                End Using
            End Using

            ' With WithSubVehicles the returned response is the one from LoadSubVehicles, which
            ' replaces whatever status the row read set above.
            If type = LoadType.WithSubVehicles Then
                response = Me.LoadSubVehicles
                Return response
            End If
        Catch ex As Exception
            response.SetFromException(ex)
        End Try

        Return response
    End Function

    Public Function LoadSubVehicles() As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo
        If Me.Id <= 0 Then
            response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError 'errore!
            response.StatusDescription = "Id non valido"
            Return response
        End If

        Dim mySql As New System.Text.StringBuilder
        Try
            mySql.AppendLine("select * ")
            mySql.AppendLine("FROM vehicles ")
            mySql.AppendLine("where FatherVehicle = @id ")
            mySql.AppendLine("and status = @Status ")

            Dim orderBy As String = " ORDER BY "
            If Not IsNothing(pageOrder) Then
                Select Case pageOrder.OrderField.ToUpper
                    Case "Description".ToUpper
                        orderBy &= "Description"
                    Case "id".ToUpper
                        orderBy &= "vehicleid"
                    Case "insertdate".ToUpper
                        orderBy &= "insertdate"
                    Case Else
                        ' The caller's pageOrder is changed as well, so it reports the column
                        ' actually sorted on.
                        pageOrder.OrderField = "Description"
                        orderBy &= "Description"
                End Select

                If Not pageOrder.OrderAsc Then
                    orderBy &= " DESC"
                End If
            Else
                ' Without pageOrder, children come in ascending Description order.
                orderBy &= "Description ASC"
            End If

            mySql.AppendLine(orderBy)


            ' The list is cleared before the query, so a reload replaces the children instead of
            ' appending. This happens even if the query then fails.
            Me.SubVehicles.Clear()

            Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlCommand(mySql.ToString, cn)
                    cmd.Parameters.AddWithValue("Status", StatusEnum.Active)
                    cmd.Parameters.AddWithValue("id", Me.Id)
                    cmd.CommandText = (mySql.ToString)
                    Using dr As SqlDataReader = cmd.ExecuteReader
                        If dr.HasRows Then
                            Do While dr.Read
                                Dim f As New Vehicle
                                response = f.Compile(dr)
                                ' The first failing child stops the load, leaving the children
                                ' read so far in SubVehicles.
                                If response.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return response

                                Me.SubVehicles.Add(f)
                            Loop
                        End If

                    End Using
                End Using
            End Using

        Catch ex As Exception
            response.SetFromException(ex)
        End Try

        Return response
    End Function

    Public Function SetVehicle() As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo
        Dim mySql As New StringBuilder
        ' Kept to undo the Ids that a rolled-back insert hands out.
        Dim savedId = Me.Id
        ' This list is captured before any insert, so the catch block can find exactly the
        ' children that received identities during this attempt.
        Dim newSubVehicles = Me.SubVehicles.Where(Function(x) x.Id <= 0).ToList

        Try
            ' The connection opened inside the scope enlists in it. If Complete is not reached,
            ' disposal rolls back the parent save, the child soft-deletes and the child inserts
            ' together.
            Using ts As New TransactionScope(TransactionScopeOption.Required)

                Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                    cn.Open()

                    Using cmd As New SqlCommand("", cn)
                        ' A non-positive Id means a new row: it is inserted and its identity comes
                        ' back through SELECT @@Identity. Otherwise the row is updated by
                        ' VehicleId.
                        If Id <= 0 Then
                            mySql.AppendLine(" INSERT INTO [dbo].[Vehicles] ")
                            mySql.AppendLine(" (Description,FatherVehicle,Status) ")
                            mySql.AppendLine(" VALUES ")
                            mySql.AppendLine(" (@Description,@FatherVehicle,@Status); ")
                            mySql.AppendLine(" SELECT @@Identity; ")
                        Else
                            mySql.AppendLine("UPDATE [dbo].[Vehicles] ")
                            mySql.AppendLine("SET ")
                            mySql.AppendLine("[Description] = @Description ")
                            mySql.AppendLine(",[FatherVehicle] = @FatherVehicle ")
                            mySql.AppendLine(",[Status] = @Status ")
                            mySql.AppendLine("where VehicleId = @VehicleId ")
                            cmd.Parameters.AddWithValue("@VehicleId", Me.Id)
                        End If

                        cmd.Parameters.AddWithValue("@Description", Me.Description)
                        ' A missing or non-positive FatherVehicle is stored as NULL: 0 becomes
                        ' NULL, while 7 stays 7.
                        cmd.Parameters.AddWithValue("@FatherVehicle", If(Me.FatherVehicle.HasValue, If(Me.FatherVehicle.Value > 0, CType(Me.FatherVehicle.Value, Object), DBNull.Value), DBNull.Value))
                        cmd.Parameters.AddWithValue("@Status", Me.Status)

                        cmd.CommandText = (mySql.ToString)
                        If Me.Id > 0 Then
                            cmd.ExecuteNonQuery()
                        Else
                            ' ExecuteScalar returns the new identity, which becomes this vehicle's
                            ' Id and the parent id for the child statements below.
                            Me.Id = cmd.ExecuteScalar
                        End If


                        ' Parameters are cleared because the save parameters are no longer needed.
                        ' Then every child of this vehicle whose id is not among the positive ids
                        ' in SubVehicles is marked Deleted. For kept children 4 and 9 the clause
                        ' becomes "not in (4,9)"; with none kept, all current children are marked
                        ' Deleted. This runs before the inserts, so the new children are not
                        ' affected.
                        With cmd
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@FatherVehicle", Me.Id)
                            .Parameters.AddWithValue("@statusDeleted", StatusEnum.Deleted)
                            .CommandText = "update Vehicles set status = @statusDeleted where FatherVehicle = @FatherVehicle "
                            Dim existingSubVehicles = Me.SubVehicles.Where(Function(x) x.Id > 0).ToList
                            If existingSubVehicles.Count > 0 Then
                                .CommandText &= "and VehicleId not in (" & String.Join(",", existingSubVehicles.Select(Function(s) s.Id).ToList) & ")"
                            End If
                            .ExecuteNonQuery()
                        End With


                        ' Only new children (Id not positive) are inserted, always as Active, each
                        ' taking its new identity as Id so that a later save keeps it. Existing
                        ' children keep their stored data. The index i keeps parameter names
                        ' unique, for example Description0 and Description2.
                        cmd.Parameters.AddWithValue("Status", StatusEnum.Active)
                        For Each v As Vehicle In newSubVehicles
                            Dim i = Me.SubVehicles.IndexOf(v)
                            cmd.CommandText = "INSERT INTO [dbo].[Vehicles](Description,FatherVehicle,Status) VALUES (@Description" & i & ", @FatherVehicle" & i & ",@Status); SELECT @@Identity; "
                            cmd.Parameters.AddWithValue("Description" & i, v.Description)
                            cmd.Parameters.AddWithValue("FatherVehicle" & i, Me.Id)
                            v.Id = cmd.ExecuteScalar
                        Next


                        ' Complete is reached only after every statement has succeeded; an
                        ' exception anywhere earlier skips it and rolls back the whole save.
                        ts.Complete()
                    End Using
                End Using
            End Using


        Catch ex As Exception
            ' After a rollback the assigned identities no longer exist. Restoring the old Id and
            ' zeroing the new children's Ids makes a retry insert them again instead of updating
            ' missing rows.
            Me.Id = savedId
            newSubVehicles.ForEach(Sub(v) v.Id = 0)
            response.SetFromException(ex)
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Marks this vehicle and its direct children Deleted in one two-statement batch, without a
    ''' TransactionScope. Deeper descendants are not changed. Errors are returned in the Status of
    ''' an SSToolsVariable, not in a ResponseInfo.
    ''' </summary>
    Public Function DeleteVehicle() As SSToolsVariable
        Dim response As New SSToolsVariable
        If Me.Id <= 0 Then
            response.Status.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError 'errore!
            response.Status.StatusDescription = "Id non valido"
            Return response
        End If

        Dim mySql As New StringBuilder
        Try
            Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                ' The command starts with empty text; the batch is appended afterwards and
                ' assigned before execution.
                Using cmd As New SqlCommand(mySql.ToString, cn)
                    cmd.Parameters.AddWithValue("@id", Me.Id)
                    cmd.Parameters.AddWithValue("@s", StatusEnum.Deleted)
                    mySql.AppendLine("update vehicles ")
                    mySql.AppendLine("set status = @s ")
                    mySql.AppendLine("where vehicleId = @id; ")

                    mySql.AppendLine("update vehicles ")
                    mySql.AppendLine("set status = @s ")
                    mySql.AppendLine("where fathervehicle = @id; ")

                    cmd.CommandText = mySql.ToString
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            response.Status.SetFromException(ex)
        End Try

        Return response
    End Function

#End Region
End Class
