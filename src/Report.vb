' Loads, saves, soft-deletes and renders daily site reports kept in the Reports table, along with
' their attachments, operators, vehicles and labor rows. Loading runs the main row through
' Compile, then fills each child collection in turn and stops at the first non-OK response. Saving
' first checks edit permission and checks that no other active report exists for the same site and
' day. It then writes the report and replaces all child rows inside one transaction. Afterwards it
' logs, reloads, builds a PDF and uploads it when the building site has a cloud folder. Deleting
' only switches the status to Deleted, so the queries that count reports filter on the Active
' status.
Imports Newtonsoft.Json
Imports System.Runtime.Serialization

Imports SSTools
Imports RestSharp
Imports System.Transactions


''' <summary>
''' Only members marked DataMember take part in DataContract serialization, so PdfStream is left out
''' of it.
''' </summary>
<DataContract>
Public Class Report

#Region "Property"

#Region "Common Property"
    <DataMember()> Public Property Id As Integer
    ''' <summary>
    ''' Creation time, written from the clock by the INSERT and left alone by updates; without the
    ''' all-time delete permission a report can be deleted only on this date.
    ''' </summary>
    <DataMember()> Public Property InsertDate As DateTime
    <DataMember()> Public Property BuildingSiteId As Integer
    <DataMember()> Public Property UserId As Integer
    ''' <summary>
    ''' Assigned inside the INSERT as one more than the highest ReportNumber among active reports of
    ''' the same building site; an UPDATE never changes it.
    ''' </summary>
    <DataMember()> Public Property ReportNumber As Integer
#End Region

#Region "Report Info property"
    ''' <summary>
    ''' The day the report covers; only its date part counts for the
    ''' one-active-report-per-site-per-day rule checked before saving.
    ''' </summary>
    <DataMember()> Public Property ReportDate As DateTime
    <DataMember()> Public Property InspectionDescription As String
    ''' <summary>
    ''' The three attachment lists are filled by Load from the same attachment loader, split by
    ''' phase; SetReport does not write them.
    ''' </summary>
    <DataMember()> Public Property InspectionAttachments As List(Of ReportAttachment)
    <DataMember()> Public Property NonCompliance As Boolean
    <DataMember()> Public Property NonComplianceDescription As String
    <DataMember()> Public Property NonComplianceRestoreNote As String
    <DataMember()> Public Property NonComplianceAttachments As List(Of ReportAttachment)
    <DataMember()> Public Property VerificationCard As Boolean
    <DataMember()> Public Property VerificationCardNumber As Integer
    <DataMember()> Public Property VerificationCardAttachments As List(Of ReportAttachment)
    ''' <summary>
    ''' Operators, Vehicles and Labors are saved by deleting every child row of the report and
    ''' inserting these lists again, so anything missing from a list is removed from the database.
    ''' </summary>
    <DataMember()> Public Property Operators As List(Of ReportOperator)
    <DataMember()> Public Property Vehicles As List(Of ReportVehicle) 'Veicoli e mezzi  
    <DataMember()> Public Property Labors As List(Of ReportLabor) 'Manodopera    
    ''' <summary>
    ''' Only Phase.Id is read from or written to the database here; a value of 0 or less is stored
    ''' as NULL.
    ''' </summary>
    <DataMember()> Public Property Phase As Phase
    <DataMember()> Public Property ReportStatusId As ReportStatusEnum
    ''' <summary>
    ''' 0 means no weather: a NULL column loads as 0 and a value of 0 or less saves as NULL.
    ''' </summary>
    <DataMember()> Public Property WeatherId As Integer
#End Region
    ''' <summary>
    ''' true se la data è editabile o cancellabile
    ''' </summary>
    ''' <returns></returns>
    <DataMember()> Public Property Editable As Boolean = False
    ''' <summary>
    ''' Filled by GeneratePdf and rewound to position 0 so the cloud upload in SetReport reads the
    ''' whole document.
    ''' </summary>
    Public Property PdfStream As System.IO.MemoryStream



#End Region

#Region "Enumerator"
    ''' <summary>
    ''' Rows are never removed: SetAsDeleted sets Deleted, and both ExistReportInDay and the report
    ''' numbering count only Active rows.
    ''' </summary>
    Enum ReportStatusEnum
        Active = 10
        Deleted = 20
    End Enum

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Creates every collection and the Phase object so Compile can assign Phase.Id and the save
    ''' loops can iterate without Nothing checks; InsertDate is replaced by the stored value when a
    ''' row is compiled.
    ''' </summary>
    Sub New()
        Me.InsertDate = Now()
        Me.InspectionAttachments = New List(Of ReportAttachment)
        Me.NonComplianceAttachments = New List(Of ReportAttachment)
        Me.VerificationCardAttachments = New List(Of ReportAttachment)
        Me.Operators = New List(Of ReportOperator)
        Me.Vehicles = New List(Of ReportVehicle)
        Me.Phase = New Phase
        Me.Labors = New List(Of ReportLabor)
    End Sub

#Region "Documents Functions"

#Region "Private"

    ''' <summary>
    ''' Effettua la compilazione per tutti i metodi di load
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <returns></returns>
    Overridable Function Compile(dr As SqlClient.SqlDataReader) As LogHelper.ResponseInfo
        ' Maps the current row of the reader onto the common and info fields; it neither advances
        ' the reader nor loads child collections, which Load does afterwards. Editable is left
        ' untouched. A conversion error stops the mapping at that column, leaving the fields
        ' before it already set.
        Dim response As New LogHelper.ResponseInfo

        Try
#Region "Compile Common Fields"
            ' A column missing from the reader throws here and comes back as an error response, so
            ' any query feeding Compile must return every column read below.
            Me.Id = CInt(dr("reportId"))
            Me.InsertDate = CDate(dr("InsertDate"))
            Me.BuildingSiteId = CType(dr("BuildingSiteId"), Integer)
            Me.UserId = CType(dr("UserId"), Integer)
            Me.ReportNumber = CInt(dr("ReportNumber"))
#End Region

#Region "Compile Report Info Fields"
            ''Campi del report                
            Me.ReportDate = CDate(dr("ReportDate"))
            ' A NULL in any of these columns except PhaseId and WeatherId makes the conversion
            ' throw. The error comes back in the response instead of being raised.
            Me.InspectionDescription = CStr(dr("InspectionDescription"))
            Me.NonCompliance = CBool(dr("NonCompliance"))
            Me.NonComplianceDescription = CStr(dr("NonComplianceDescription"))
            Me.NonComplianceRestoreNote = CStr(dr("NonComplianceRestoreNote"))
            Me.VerificationCard = CBool(dr("VerificationCard"))
            Me.VerificationCardNumber = CInt(dr("VerificationCardNumber"))
            ' Phase is never Nothing here because the constructor creates it. NULL PhaseId
            ' becomes 0, as the save writes NULL for a Phase Id of 0 or less.
            Me.Phase.Id = CInt(If(IsDBNull(dr("PhaseId")), 0, dr("PhaseId")))
            Me.ReportStatusId = CType(CInt(dr("ReportStatusId")), ReportStatusEnum)
            Me.WeatherId = CType(If(IsDBNull(dr("WeatherId")), 0, dr("WeatherId")), Integer)
#End Region
        Catch ex As Exception
            response.SetFromException(ex)
        End Try

        Return response
    End Function
    ''' <summary>
    ''' Runs the plain Compile, then sets Editable from the caller's decision; Editable is set even
    ''' when the mapping failed, and the mapping's response is returned.
    ''' </summary>
    Overridable Function Compile(dr As SqlClient.SqlDataReader, canEdit As Boolean) As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo

        Try
            response = Compile(dr)
            Me.Editable = canEdit
        Catch ex As Exception
            response.SetFromException(ex)
        End Try

        Return response
    End Function

#End Region

#Region "Public"


    Public Function Load(token As String) As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo

        Try

            ' A parse failure is not reported; the resulting Guid is handed to GetUserId, and the
            ' user-id overload then loads the report and decides Editable for that user.
            Dim tokenGuid As Guid = New Guid()
            Guid.TryParse(token, tokenGuid)
            response = Load(GlobalFunctions.GetUserId(tokenGuid))

        Catch ex As Exception
            response.SetFromException(ex)
        End Try

        Return response
    End Function


    ''' <summary>
    ''' Questo metodo di Load è stato creato per avere parametri diversi per gestire i permessi su
    ''' </summary>
    ''' <param name="_userId"></param>
    ''' <returns></returns>
    Public Function Load(_userId As Integer) As LogHelper.ResponseInfo
        ' Loads the report, then decides Editable for the given user with the same rules as
        ' CanUserEditReport. MANAGE_REPORTS_ALL makes it editable, and MANAGE_REPORTS_MY does so
        ' only if the user wrote the report. Without either permission Editable keeps its value,
        ' which Load itself never changes.
        Dim response As New LogHelper.ResponseInfo

        Try
            ' Carica il report
            response = Load()
            ' A failed report load returns before any permission lookup, since UserId would not
            ' yet hold the author.
            If response.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return response

            Dim u As New User With {.Id = _userId}

            response = u.LoadUser()

            ' Carica i permessi dell'utente
            response = u.LoadPermissions()

            If CBool(u.HasPermission("MANAGE_REPORTS_ALL")) Then
                Me.Editable = True
            Else
                ' For example, user 12 holding only MANAGE_REPORTS_MY gets Editable True on a
                ' report whose UserId is 12 and False on one written by user 15.
                If CBool(u.HasPermission("MANAGE_REPORTS_MY")) Then
                    ' Deve avere il report dello stesso utente
                    If _userId = Me.UserId Then
                        Me.Editable = True
                    Else
                        Me.Editable = False
                    End If

                End If
            End If

        Catch ex As Exception
            response.SetFromException(ex)
        End Try

        Return response
    End Function


    ''' <summary>
    ''' Carica il Report avendo come riferimento l' ID
    ''' </summary>
    ''' <returns></returns>
    Public Function Load() As LogHelper.ResponseInfo
        ' Requires Id to be set first; everything else is read from the database and overwrites
        ' current values. It fills the row, then the attachments of each phase, operators,
        ' vehicles and labors in that order. It returns the first non-OK response and leaves the
        ' collections after that point as they were.
        Dim response As New LogHelper.ResponseInfo

        If Me.Id <= 0 Then
            response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
            response.StatusDescription = "Id non valido"
            Return response
        End If

        Dim query As New Text.StringBuilder
        Try

            ' query di caricamneto testuale
            query.AppendLine("select * ")
            query.AppendLine("FROM reports ")
            query.AppendLine("where reportId = @id ")

            ' Caricamento da db
            Using dbManager As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                dbManager.Open()
                Using dbCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(query.ToString(), dbManager)
                    dbCommand.Parameters.AddWithValue("@id", Me.Id)
                    dbCommand.CommandText = query.ToString()

                    Using dbReader As SqlClient.SqlDataReader = dbCommand.ExecuteReader

                        ' Each returned row is compiled in turn, so with several rows the last one
                        ' and its response win; no rows becomes a not-found error.
                        If dbReader.HasRows Then
                            While dbReader.Read
                                response = Compile(dbReader)
                            End While
                        Else
                            response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                            response.StatusDescription = "Report non trovato"
                        End If

                    End Using
                End Using
            End Using

            ' Child loading runs only once the main row compiled, because every child query is
            ' keyed on Me.Id.
            If response.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return response

            ' Carica gli attachments
            Dim attachment As New ReportAttachment

            ' One ReportAttachment object is reused for the three phases; ToList copies each
            ' AttachmentList into a new list, so the next LoadList cannot alter the list already
            ' stored.
            attachment.ReportId = Me.Id


            ' carica gli allegati della fase di INSPECTION
            attachment.ReportPhaseId = ReportAttachment.AttachmentPhaseEnum.Inspection
            response = attachment.LoadList()
            If response.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return response
            Me.InspectionAttachments = attachment.AttachmentList.ToList

            ' carica gli allegati della fase di NONCOMPLIANCE
            attachment.ReportPhaseId = ReportAttachment.AttachmentPhaseEnum.NonCompliance
            response = attachment.LoadList()
            If response.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return response
            Me.NonComplianceAttachments = attachment.AttachmentList.ToList

            ' carica gli allegati della fase di VERIFICATIONCARD
            attachment.ReportPhaseId = ReportAttachment.AttachmentPhaseEnum.VerificationCard
            response = attachment.LoadList()
            If response.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return response
            Me.VerificationCardAttachments = attachment.AttachmentList.ToList

            ' Operators come from their own list loader keyed by ReportId, in the same way as the
            ' attachments.
            Dim reportOp As New ReportOperator
            reportOp.ReportId = Me.Id
            response = reportOp.LoadList()
            If response.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return response
            Me.Operators = reportOp.OperatorList.ToList


            response = Me.LoadVehicles()
            If response.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return response

            ' When everything before it succeeded, the labor load's response is the method's final
            ' result.
            response = Me.LoadLabors()

        Catch ex As Exception
            response.SetFromException(ex)
        End Try

        Return response
    End Function


    ''' <summary>
    ''' Carica tutti i veicoli del rapporto
    ''' </summary>
    ''' <returns></returns>
    Public Function LoadVehicles() As LogHelper.ResponseInfo
        ' Rebuilds Vehicles from ReportsVehicles joined to vehicles, so each entry carries the
        ' vehicle's own columns plus the Quantity stored for this report. An Id of 0 or less
        ' returns an error status with no description and leaves Vehicles as it was.
        Dim response As New LogHelper.ResponseInfo

        If Me.Id <= 0 Then
            response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
            Return response
        End If

        Dim query As New Text.StringBuilder

        Try

            ' query di caricamneto testuale
            query.AppendLine("select v.*, r.Quantity ")
            query.AppendLine("FROM ReportsVehicles as r ")
            query.AppendLine("inner join vehicles as v on r.vehicleid = v.vehicleid ")
            query.AppendLine("where ReportId = @id ")

            ' Replaced before reading so a repeated load does not append to earlier entries; after
            ' a compile failure the list keeps only the rows compiled so far.
            Me.Vehicles = New List(Of ReportVehicle)

            ' Caricamento da db
            Using dbManager As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                dbManager.Open()
                Using dbCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(query.ToString(), dbManager)
                    dbCommand.Parameters.AddWithValue("@id", Me.Id)
                    dbCommand.CommandText = query.ToString()

                    Using dbReader As SqlClient.SqlDataReader = dbCommand.ExecuteReader
                        While dbReader.Read

                            Dim reportVehicle As New ReportVehicle

                            response = reportVehicle.Compile(dbReader)
                            If response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
                                Me.Vehicles.Add(reportVehicle)
                            Else
                                ' Returning inside the Using blocks still closes the reader and
                                ' the connection.
                                Return response
                            End If

                        End While
                    End Using
                End Using
            End Using

        Catch ex As Exception
            response.SetFromException(ex)
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Carica tutta le manovalanze/labors del rapporto
    ''' </summary>
    ''' <returns></returns>
    Public Function LoadLabors() As LogHelper.ResponseInfo
        ' Same pattern as LoadVehicles: Labors is read from ReportsLabors joined to labors, with
        ' the per-report Quantity, and a failure stops at the first bad row.
        Dim response As New LogHelper.ResponseInfo

        If Me.Id <= 0 Then
            response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
            Return response
        End If

        Dim query As New Text.StringBuilder

        Try

            ' query di caricamneto testuale
            query.AppendLine("select l.*, r.Quantity ")
            query.AppendLine("FROM Reportslabors as r ")
            query.AppendLine("inner join labors as l on l.laborid = r.laborid ")
            query.AppendLine("where ReportId = @id ")

            Me.Labors = New List(Of ReportLabor)

            ' Caricamento da db
            Using dbManager As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                dbManager.Open()
                Using dbCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(query.ToString(), dbManager)
                    dbCommand.Parameters.AddWithValue("@id", Me.Id)
                    dbCommand.CommandText = query.ToString()

                    Using dbReader As SqlClient.SqlDataReader = dbCommand.ExecuteReader
                        While dbReader.Read

                            Dim reportLabor As New ReportLabor

                            response = reportLabor.Compile(dbReader)

                            If response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
                                Me.Labors.Add(reportLabor)
                            Else
                                Return response
                            End If

                        End While
                    End Using
                End Using
            End Using

        Catch ex As Exception
            response.SetFromException(ex)
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Tells whether an active report exists on the same calendar day, comparing only the date part
    ''' so differing times still match. Passing the report's own id in excludedReportIds stops an
    ''' edit from colliding with itself. A bsId of 0 or less drops the site filter and counts across
    ''' all sites. Any error returns False, which the caller reads as no duplicate.
    ''' </summary>
    Private Function ExistReportInDay(targetDate As DateTime, excludedReportIds As List(Of Integer), bsId As Integer) As Boolean
        Dim response As Boolean = False
        If IsNothing(targetDate) Then Return response ' nessuna data impostata, si esce

        Dim query As New Text.StringBuilder

        Try
            query.AppendLine("
select count(ReportId) as records
FROM [dbo].[Reports]
where 
    cast(ReportDate as date) = cast(@tdate as date)
    and ReportStatusId = @reportStatusActive
")
            ' The excluded ids are joined into the text as a comma list, so ids 4 and 9 give not
            ' in (4,9); a missing or empty list adds no filter.
            If Not IsNothing(excludedReportIds) AndAlso excludedReportIds.Count > 0 Then
                query.AppendLine("
    and ReportId not in (" + String.Join(",", excludedReportIds) + ")
")
            End If

            If bsId > 0 Then
                query.AppendLine("
    and BuildingSiteId = @bsId
")

            End If
            Using dbManager As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                dbManager.Open()

                Using dbCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(query.ToString(), dbManager)
                    dbCommand.Parameters.AddWithValue("reportStatusActive", ReportStatusEnum.Active)
                    dbCommand.Parameters.AddWithValue("@tdate", targetDate)
                    ' @bsId is always supplied; SQL Server simply leaves it unused when the site
                    ' filter was not appended.
                    dbCommand.Parameters.AddWithValue("@bsId", bsId)

                    dbCommand.CommandText = query.ToString()

                    Using dbReader As SqlClient.SqlDataReader = dbCommand.ExecuteReader
                        While dbReader.Read()
                            ' A count query returns a single row, so this loop runs once, and any
                            ' count above zero means a clash.
                            If dbReader("records") > 0 Then
                                response = True
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            response = False ' Può succedere nulla, si mantine lo standard

        End Try


        Return response
    End Function


#End Region

    ''' <summary>
    ''' Saves the report; an Id above 0 means update, otherwise insert. An update first needs
    ''' CanUserEditReport to allow it, and both paths reject a date already used by another active
    ''' report on the same site. The database writes run in one TransactionScope. Logging, the
    ''' reload and the PDF upload come after that scope, so an upload failure changes only the
    ''' message and not the save.
    ''' </summary>
    Public Function SetReport(sessionUserId As Integer) As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo

        ' Il registro esiste già, necessità essere editabile per forza
        If Me.Id > 0 Then


            ' A permission check that fails is passed back with its own status, while a clean
            ' refusal becomes Conflict.
            Dim result As SSToolsVariable = CanUserEditReport(sessionUserId, Me.Id)

            If Not result.Status.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
                response = result.Status
                Return response
            Else
                If Not result.Boolean Then
                    response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.Conflict
                    response.StatusDescription = "Non hai i permessi per modificare questo report"
                    Return response
                End If
            End If

            ' The report's own Id is excluded, so saving without changing the date is not treated
            ' as a clash.
            If ExistReportInDay(Me.ReportDate, (New Integer() {Me.Id}).ToList(), Me.BuildingSiteId) Then
                response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.Conflict
                response.StatusDescription = "Esiste già un rapportino con la medesima data, cambiarla e salvare nuovamente"
                Return response
            End If

        Else
            ' Impedisce la possbilita di ricreare un report già creato in quella giornata  
            If ExistReportInDay(Me.ReportDate, Nothing, Me.BuildingSiteId) Then
                response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.Conflict
                response.StatusDescription = "Esiste già un rapportino con la medesima data, cambiarla e salvare nuovamente"
                Return response
            End If
        End If

        Dim query As New Text.StringBuilder

        Try

            ' The connection opened inside the scope enlists in it. If anything throws before
            ' Complete, the insert or update, the phase status change and all child row changes
            ' roll back together.
            Using ts As New TransactionScope(TransactionScopeOption.Required)

                Using dbManager As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                    dbManager.Open()

                    Using dbCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand("", dbManager)

#Region "Inserimento / Aggiornamento Report"

                        If Not Me.Id > 0 Then ' Inserimento

                            ' ReportNumber is computed inside the INSERT. If a site's active
                            ' reports are numbered 1, 2 and 5, the new report gets 6, and the
                            ' first report on a site gets 1. Select @@IDENTITY hands the new
                            ' ReportId back to ExecuteScalar.
                            query.AppendLine("
INSERT INTO [dbo].[Reports] 
    ([InsertDate],[BuildingSiteId],[UserId]
    ,[ReportNumber]
    ,[ReportDate],[InspectionDescription],[NonCompliance],[NonComplianceDescription],[NonComplianceRestoreNote],[VerificationCard],[VerificationCardNumber],[PhaseId],[ReportStatusId],[WeatherId]) 
VALUES
    (@InsertDate,@BuildingSiteId,@UserId
    ,(
        select ISNULL(max(ReportNumber), 0) + 1 as NewReportNumber 
        FROM [dbo].[Reports]
        where 
            BuildingSiteId = @BuildingSiteId
            --and cast(InsertDate as date) = cast(getdate() as date)
            and ReportStatusId = @reportStatusActive
    )
    ,@ReportDate,@InspectionDescription,@NonCompliance,@NonComplianceDescription,@NonComplianceRestoreNote,@VerificationCard,@VerificationCardNumber,@PhaseId,@ReportStatusId,@WeatherId); 

Select @@IDENTITY; 
")
                            ' Named without the @ prefix like most parameters added here;
                            ' SqlClient accepts both forms.
                            dbCommand.Parameters.AddWithValue("reportStatusActive", ReportStatusEnum.Active)


                        Else ' Aggiornamento
                            query.AppendLine("UPDATE [dbo].[Reports] ")
                            query.AppendLine("SET ")
                            ' InsertDate, ReportNumber and UserId are not in the SET list, so an
                            ' update keeps their original values and the report its author.
                            ' CanUserDeleteReport relies on InsertDate staying the creation time.
                            query.AppendLine("[BuildingSiteId]            = @BuildingSiteId")

                            query.AppendLine(",[ReportDate]               = @ReportDate")
                            query.AppendLine(",[InspectionDescription]    = @InspectionDescription")
                            query.AppendLine(",[NonCompliance]            = @NonCompliance")
                            query.AppendLine(",[NonComplianceDescription] = @NonComplianceDescription")
                            query.AppendLine(",[NonComplianceRestoreNote] = @NonComplianceRestoreNote")
                            query.AppendLine(",[VerificationCard]         = @VerificationCard")
                            query.AppendLine(",[VerificationCardNumber]   = @VerificationCardNumber")

                            query.AppendLine(",[PhaseId]                  = @PhaseId")
                            query.AppendLine(",[ReportStatusId]           = @ReportStatusId")
                            query.AppendLine(",[WeatherId]                = @WeatherId")
                            query.AppendLine("where ReportId = @ReportId ")

                            dbCommand.Parameters.AddWithValue("@ReportId", Me.Id)
                        End If


                        ' Parameters shared by both statements; InsertDate is used only by the
                        ' INSERT, so the stored creation time comes from this save's clock.
                        dbCommand.Parameters.AddWithValue("InsertDate", Now())
                        dbCommand.Parameters.AddWithValue("BuildingSiteId", Me.BuildingSiteId)
                        dbCommand.Parameters.AddWithValue("ReportNumber", Me.ReportNumber)

                        dbCommand.Parameters.AddWithValue("ReportDate", Me.ReportDate)
                        dbCommand.Parameters.AddWithValue("InspectionDescription", Me.InspectionDescription)
                        dbCommand.Parameters.AddWithValue("NonCompliance", Me.NonCompliance)
                        dbCommand.Parameters.AddWithValue("NonComplianceDescription", Me.NonComplianceDescription)
                        dbCommand.Parameters.AddWithValue("NonComplianceRestoreNote", Me.NonComplianceRestoreNote)
                        dbCommand.Parameters.AddWithValue("VerificationCard", Me.VerificationCard)
                        dbCommand.Parameters.AddWithValue("VerificationCardNumber", Me.VerificationCardNumber)

                        ' Phase and weather ids of 0 or less go in as NULL, matching how Compile
                        ' turns NULL back into 0; CObj gives both branches of If a common type.
                        dbCommand.Parameters.AddWithValue("PhaseId", If(Me.Phase.Id <= 0, CObj(DBNull.Value), Me.Phase.Id))
                        dbCommand.Parameters.AddWithValue("ReportStatusId", Me.ReportStatusId)
                        dbCommand.Parameters.AddWithValue("WeatherId", If(Me.WeatherId <= 0, CObj(DBNull.Value), Me.WeatherId))

                        dbCommand.CommandText = query.ToString

                        If Me.Id > 0 Then
                            dbCommand.ExecuteNonQuery()
                        Else
                            ' UserId is needed only by the INSERT, so a report's author is fixed
                            ' to the user who created it.
                            dbCommand.Parameters.AddWithValue("UserId", sessionUserId)
                            ' @@IDENTITY comes back as a decimal, hence the conversion; the new Id
                            ' then keys the phase update and every child row below.
                            Me.Id = CInt(dbCommand.ExecuteScalar())


                            ' imposta lo stato del cantiere come già iniziato
                            query.Clear()
                            ' The command object is reused, so old parameters are cleared before
                            ' each new statement; leftovers would clash on names such as
                            ' @ReportId.
                            dbCommand.Parameters.Clear()
                            query.AppendLine("update BuildingSitesPhases ")
                            query.AppendLine("set PhaseStatusId = @psId ")
                            query.AppendLine("where BuildingSiteId = @bsId and PhaseId = @pId; ")
                            ' Only a newly created report marks its site phase as work in
                            ' progress; edits leave the phase status alone.
                            dbCommand.Parameters.AddWithValue("psId", PhaseStatus.StatusEnum.LavoroInCorso)
                            dbCommand.Parameters.AddWithValue("bsId", Me.BuildingSiteId)
                            dbCommand.Parameters.AddWithValue("pId", Me.Phase.Id)
                            dbCommand.CommandText = query.ToString
                            dbCommand.ExecuteNonQuery()

                        End If

#End Region

#Region "Report Operators"

                        ' Child rows are replaced wholesale: first every row of the report is
                        ' deleted, then the current list is inserted. An empty list therefore
                        ' removes all rows.
                        dbCommand.Parameters.Clear()
                        dbCommand.Parameters.AddWithValue("@ReportId", Me.Id)
                        dbCommand.CommandText = "delete from ReportsOperators where reportId = @ReportId "
                        dbCommand.ExecuteNonQuery()

                        query.Clear()
                        ' Each entry gets parameters suffixed with its index, such as Name0 and
                        ' Company0 for the first, all batched into one command. The IF NOT EXISTS
                        ' guard skips an entry whose Name and Company match one already inserted
                        ' in this batch, so two identical operators yield one row.
                        For Each o As ReportOperator In Me.Operators
                            Dim i As Integer = Me.Operators.IndexOf(o)
                            query.AppendLine("IF NOT EXISTS(SELECT ReportId FROM ReportsOperators WHERE ReportId = @ReportId AND Name = @Name" & i & " AND Company = @Company" & i & ") ")
                            query.AppendLine("BEGIN ")
                            query.AppendLine("INSERT INTO [dbo].[ReportsOperators]([ReportId],[Name],[Company]) VALUES (@ReportId, @Name" & i & ", @Company" & i & "); ")
                            query.AppendLine("end ")

                            dbCommand.Parameters.AddWithValue("Name" & i, o.Name)
                            dbCommand.Parameters.AddWithValue("Company" & i, o.Company)

                        Next
                        dbCommand.CommandText = query.ToString
                        ' An empty list leaves CommandText empty, and ExecuteNonQuery throws on
                        ' empty command text, so the batch is skipped.
                        If dbCommand.CommandText.Length > 0 Then dbCommand.ExecuteNonQuery()

#End Region

#Region "Report Vehicles"

                        dbCommand.Parameters.Clear()
                        dbCommand.Parameters.AddWithValue("@ReportId", Me.Id)
                        dbCommand.CommandText = "delete from ReportsVehicles where reportId = @ReportId "
                        dbCommand.ExecuteNonQuery()

                        query.Clear()
                        For Each o As ReportVehicle In Me.Vehicles
                            Dim i As Integer = Me.Vehicles.IndexOf(o)
                            ' The guard matches VehicleId and Quantity together: the same vehicle
                            ' listed twice with quantity 2 gives one row, while quantities 2 and 3
                            ' give two rows.
                            query.AppendLine("IF NOT EXISTS(SELECT ReportId FROM ReportsVehicles WHERE ReportId = @ReportId AND VehicleId = @VehicleId" & i & " AND Quantity = @VehicleQuantity" & i & ") ")
                            query.AppendLine("BEGIN ")
                            query.AppendLine("INSERT INTO [dbo].[ReportsVehicles]([ReportId],[VehicleId],[Quantity]) VALUES (@ReportId, @VehicleId" & i & ", @VehicleQuantity" & i & "); ")
                            query.AppendLine("end ")

                            dbCommand.Parameters.AddWithValue("VehicleId" & i, o.Id)
                            dbCommand.Parameters.AddWithValue("VehicleQuantity" & i, o.Quantity)
                        Next
                        dbCommand.CommandText = query.ToString
                        If dbCommand.CommandText.Length > 0 Then dbCommand.ExecuteNonQuery()

#End Region

#Region "Report Labors"

                        dbCommand.Parameters.Clear()
                        dbCommand.Parameters.AddWithValue("@ReportId", Me.Id)
                        dbCommand.CommandText = "delete from ReportsLabors where reportId = @ReportId "
                        dbCommand.ExecuteNonQuery()

                        query.Clear()
                        For Each o As ReportLabor In Me.Labors
                            Dim i As Integer = Me.Labors.IndexOf(o)
                            ' Labors follow the same duplicate rule, matching LaborId and Quantity
                            ' together.
                            query.AppendLine("IF NOT EXISTS(SELECT ReportId FROM ReportsLabors WHERE ReportId = @ReportId AND LaborId = @LaborId" & i & " AND Quantity = @LaborQuantity" & i & ") ")
                            query.AppendLine("BEGIN ")
                            query.AppendLine("INSERT INTO [dbo].[ReportsLabors]([ReportId],[LaborId],[Quantity]) VALUES (@ReportId, @LaborId" & i & ", @LaborQuantity" & i & "); ")
                            query.AppendLine("end ")

                            dbCommand.Parameters.AddWithValue("LaborId" & i, o.Id)
                            dbCommand.Parameters.AddWithValue("LaborQuantity" & i, o.Quantity)
                        Next
                        dbCommand.CommandText = query.ToString
                        If dbCommand.CommandText.Length > 0 Then dbCommand.ExecuteNonQuery()

#End Region

                        ' Complete must run before the scope is disposed; otherwise disposing it
                        ' rolls the whole transaction back.
                        ts.Complete()

                    End Using
                End Using

            End Using

            ' Reached only when the transactional part did not throw; the log entry and the cloud
            ' upload sit outside the transaction.
            If response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then

                Dim log As New Log
                log.Description = "Inserimento/Modifica Report con ID " & Id
                log.Type = LogTypeEnum.Report
                log.UserId = sessionUserId
                log.InsertLog()

                Dim bs As New BuildingSite With {.Id = Me.BuildingSiteId}
                bs.LoadBuildingSite(BuildingSite.LoadType.DataBaseFields)

                ' Without a cloud folder on the site the save still counts as successful, and the
                ' message only explains that no PDF was uploaded.
                If Not String.IsNullOrEmpty(bs.CloudBSPath) Then


                    ' Reload before building the PDF, because ReportNumber is computed inside the
                    ' INSERT statement and never read back into this object. Without it the file
                    ' name and PDF would show the number held before saving, typically 0 for a new
                    ' report. A failed reload is reported instead of an upload.
                    Dim cloudResponse As LogHelper.ResponseInfo = Load()
                    If cloudResponse.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then cloudResponse = Me.GeneratePdf()


                    If cloudResponse.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then

                        ' Uses the same name format as GetPdfDownloadName, where numbers below 10
                        ' get a leading zero. REL B4, number 7 and short description North Wing
                        ' give B4-RVC-07-DL- followed by the report date as dd-MM-yyyy, then
                        ' -North_Wing.pdf.
                        Dim fileName As String = bs.REL & "-RVC-" & IIf(ReportNumber < 10, "0", "") & ReportNumber & "-DL-" & ReportDate.ToString("dd-MM-yyyy") & "-" & bs.DescriptionShort.Trim().Replace(" ", "_") & ".pdf"
                        ' The folder is built from the base path, the site folder and the
                        ' documents folder, with backslashes turned into forward slashes for the
                        ' cloud path.
                        cloudResponse = FileCloud.PutFile(System.IO.Path.Combine(CloudPath.GetCloudPath(CloudPath.CloudSettingEnum.BasePath), bs.CloudBSPath, CloudPath.GetCloudPath(CloudPath.CloudSettingEnum.Documents)).Replace("\", "/"), fileName, Me.PdfStream)
                    End If

                    If cloudResponse.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
                        response.StatusDescription = "Rapportino salvato e caricato nel cloud."
                    Else
                        response.StatusDescription = "Report salvato.<br />Caricamento nel CLOUD fallito per il seguente errore: " & cloudResponse.StatusDescription
                    End If

                Else
                    response.StatusDescription = "Report salvato.<br />Caricamento nel CLOUD non possibile: nell'anagrafica cantiere non è stata configurata la cartella di salvataggio PDF"
                End If

            End If


        Catch ex As Exception
            response.SetFromException(ex)
        End Try


        Return response
    End Function


    ''' <summary>
    ''' Marks the report Deleted instead of removing the row, after two checks in order. First the
    ''' user must be allowed to edit the report. Then, unless they hold DELETE_REPORTS_ALLTIME, the
    ''' report must have been inserted today. Child rows stay in place. A check that itself fails
    ''' returns its own status, and a refusal returns Conflict.
    ''' </summary>
    Public Function SetAsDeleted(sessionUserId As Integer) As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo
        Dim query As New Text.StringBuilder

        If Me.Id <= 0 Then
            response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
            response.StatusDescription = "Id non valido"
            Return response
        End If

        Dim result As SSToolsVariable = CanUserEditReport(sessionUserId, Me.Id)

        If Not result.Status.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
            response = result.Status
            Return response
        Else
            If Not result.Boolean Then
                response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.Conflict
                response.StatusDescription = "Non hai i permessi per modificare questo report"
                Return response
            End If
        End If

        result = CanUserDeleteReport(sessionUserId, Me.Id)
        If Not result.Status.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
            response = result.Status
            Return response
        Else
            If Not result.Boolean Then
                response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.Conflict
                response.StatusDescription = "Non hai i permessi per cancellare questo report. Puoi cancellare solo i report creati nella giornata odierna."
                Return response
            End If
        End If

        Try
            ' A single UPDATE runs inside the scope, and Complete commits it.
            Using ts As New TransactionScope(TransactionScopeOption.Required)

                Using dbManager As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                    dbManager.Open()

                    Using dbCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand("", dbManager)
                        query.AppendLine("UPDATE [dbo].[Reports] ")
                        query.AppendLine("SET ")
                        query.AppendLine("[ReportStatusId] = @ReportStatusId ")
                        query.AppendLine("where ReportId = @ReportId ")

                        dbCommand.Parameters.AddWithValue("ReportStatusId", ReportStatusEnum.Deleted)
                        dbCommand.Parameters.AddWithValue("ReportId", Me.Id)

                        dbCommand.CommandText = query.ToString()
                        dbCommand.ExecuteNonQuery()

                        ts.Complete()

                    End Using

                End Using

            End Using

            ' The log entry is written only after the scope has committed.
            If response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
                Dim log As New Log
                log.Description = "Modifica Report con ID " & Me.Id & " Impostato con stato eliminato."
                log.Type = LogTypeEnum.Report
                log.UserId = sessionUserId
                log.InsertLog()
            End If


        Catch ex As Exception
            response.SetFromException(ex)
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Determina se all'utente è permessa la modifica del report
    ''' </summary>
    ''' <param name="sessionUserId"></param>
    ''' <param name="reportId"></param>
    ''' <returns></returns>
    Public Shared Function CanUserEditReport(sessionUserId As Integer, reportId As Integer) As SSToolsVariable
        ' Returns the decision in Boolean and the outcome of the lookups in Status.
        ' MANAGE_REPORTS_ALL allows any report, MANAGE_REPORTS_MY allows only reports whose stored
        ' UserId equals the caller, and anything else is refused. Ids of 0 or less are rejected
        ' before any query.
        Dim response As New SSToolsVariable
        response.Boolean = False


        If sessionUserId <= 0 Or reportId <= 0 Then
            response.Status.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
            response.Status.StatusDescription = "Dati non validi"
            Return response
        End If

        Try
            Dim u As New User With {.Id = sessionUserId}

            response.Status = u.LoadPermissions

            If response.Status.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then
                response.Boolean = False
                Return response
            End If

            If CBool(u.HasPermission("MANAGE_REPORTS_ALL")) Then
                response.Boolean = True
            Else
                If CBool(u.HasPermission("MANAGE_REPORTS_MY")) Then
                    Dim r As New Report With {.Id = reportId}
                    ' Status now carries the report load. If the report row is not found, UserId
                    ' stays 0, which never equals a positive session id, so the answer is False
                    ' with a non-OK status.
                    response.Status = r.Load

                    If r.UserId = sessionUserId Then
                        response.Boolean = True
                    Else
                        response.Boolean = False
                    End If
                Else
                    response.Boolean = False
                End If
            End If


            ' Refusals are logged only when the lookups succeeded, so a failed load is not
            ' recorded as an attempt on someone else's report.
            If Not response.Boolean Then
                If response.Status.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then

                    Dim log As New Log
                    log.Description = "L'utente ha provato a modificare un report non suo, con reportId " & reportId
                    log.Type = LogTypeEnum.Report
                    log.UserId = sessionUserId
                    log.InsertLog()
                End If
            End If
        Catch ex As Exception
            response.Status.SetFromException(ex)
            response.Boolean = False
        End Try


        Return response
    End Function


    ''' <summary>
    ''' Allows deletion with DELETE_REPORTS_ALLTIME; otherwise only on the same calendar day as the
    ''' stored InsertDate, by the server clock. A report inserted at 09:00 can be deleted at 18:00
    ''' that day, but not after midnight. Authorship is not checked here; SetAsDeleted leaves that
    ''' to CanUserEditReport.
    ''' </summary>
    Public Shared Function CanUserDeleteReport(sessionUserId As Integer, reportId As Integer) As SSToolsVariable
        Dim response As New SSToolsVariable
        response.Boolean = False


        If sessionUserId <= 0 Or reportId <= 0 Then
            response.Status.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
            response.Status.StatusDescription = "Dati non validi"
            Return response
        End If

        Try
            Dim u As New User With {.Id = sessionUserId}

            response.Status = u.LoadPermissions

            If response.Status.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then
                response.Boolean = False
                Return response
            End If

            If CBool(u.HasPermission("DELETE_REPORTS_ALLTIME")) Then
                response.Boolean = True
            Else

                ' Kept when no row is found; being a fixed past date, it differs from today, so a
                ' missing report is refused.
                Dim reportInsertDate As Date = New Date(2000, 1, 1)

                Using dbManager As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                    dbManager.Open()
                    Using dbCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand("
SELECT 
      [InsertDate]
FROM [dbo].[Reports]
WHERE [ReportId] = @id
", dbManager)
                        dbCommand.Parameters.AddWithValue("id", reportId)

                        Using dbReader As SqlClient.SqlDataReader = dbCommand.ExecuteReader()
                            If dbReader.HasRows Then
                                While dbReader.Read()

                                    reportInsertDate = CDate(dbReader("InsertDate"))

                                End While
                            End If
                        End Using
                    End Using
                End Using

                If DateTime.Compare(reportInsertDate.Date, Now.Date) = 0 Then ' Controllo che la data corrisponda a quella odierna
                    response.Boolean = True
                Else
                    response.Boolean = False

                End If

            End If

            If Not response.Boolean Then
                If response.Status.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then

                    Dim log As New Log
                    log.Description = "L'utente ha provato a cancellare un report ma non aveva i permessi, con reportId " & reportId
                    log.Type = LogTypeEnum.Report
                    log.UserId = sessionUserId
                    log.InsertLog()
                End If
            End If
        Catch ex As Exception
            response.Status.SetFromException(ex)
            response.Boolean = False
        End Try


        Return response
    End Function

#End Region

#Region "Pdf Management"
    ''' <summary>
    ''' Restituisce un nome standard per il download del file
    ''' </summary>
    ''' <param name="reportId"></param>
    ''' <param name="addExtension"></param>
    ''' <returns></returns>
    Public Shared Function GetPdfDownloadName(reportId As Integer, addExtension As Boolean) As String
        ' The fallback name is Report_ followed by the id, so id 42 gives Report_42.
        Return GetPdfDownloadName(reportId, addExtension, "Report_" & reportId)
    End Function
    ''' <summary>
    ''' Builds the same name as the cloud upload in SetReport from the report and its building site.
    ''' Load's status is not checked. Any exception during loading or formatting returns defaultName
    ''' with no extension, even when addExtension is True.
    ''' </summary>
    Public Shared Function GetPdfDownloadName(reportId As Integer, addExtension As Boolean, defaultName As String) As String
        Dim rv As String = defaultName

        Try

            Dim r As New Report
            r.Id = reportId
            r.Load()
            Dim bs As New BuildingSite With {.Id = r.BuildingSiteId}
            bs.LoadBuildingSite(BuildingSite.LoadType.DataBaseFields)

            rv = bs.REL & "-RVC-" & IIf(r.ReportNumber < 10, "0", "") & r.ReportNumber & "-DL-" & r.ReportDate.ToString("dd-MM-yyyy") & "-" & bs.DescriptionShort.Trim().Replace(" ", "_")
            If addExtension Then rv &= ".pdf"


        Catch ex As Exception
            rv = defaultName
        End Try

        Return rv
    End Function

    ''' <summary>
    ''' Renders this report through PdfManager and, on success, copies the result into a new
    ''' PdfStream rewound to the start; on failure PdfStream keeps its previous value.
    ''' </summary>
    Public Function GeneratePdf() As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo

        Try
            Dim pm As New PdfManager
            response = pm.GeneratePDFReport(Me)
            If response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
                Me.PdfStream = New IO.MemoryStream()
                pm.StreamPDF.CopyTo(Me.PdfStream)
                Me.PdfStream.Position = 0
            End If
        Catch ex As Exception
            response.SetFromException(ex)
        End Try
        Return response
    End Function
#End Region

#End Region

End Class
