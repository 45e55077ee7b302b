' Loads a page of active reports for the user identified by a token, optionally with their
' attachments for each phase, and can pack the loaded reports as PDFs into one zip stream. Load
' fills Items, Page, PageSize and TotalItems. GenerateZipReportsStream works on whatever Items
' holds, so Items must be filled first. ReportList_SearchParameters carries the optional filters,
' and ReportOperator reads the operators of one report from ReportsOperators with the same
' compile-and-collect pattern used for attachments.
Imports System.IO
Imports System.IO.Compression
Imports System.Linq.Expressions
Imports System.Runtime.Serialization
Imports System.Text
Imports SSTools
Imports System.Net.Mail

<DataContract>
Public Class ReportList
    Implements IPaginationList(Of Report)

    Sub New()
        Me.ZipReportsStream = Nothing
        Me.Items = New List(Of Report)

    End Sub

#Region "Load"
    ''' <summary>
    ''' Carica i report secondo il token dell'utente passato ed i parametri passati
    ''' </summary>
    ''' <param name="searchParams"></param>
    ''' <param name="pagination">Parametri di paginazione</param>
    ''' <param name="token">token dell'utente</param>
    ''' <returns></returns>
    Public Function Load(searchParams As ReportList_SearchParameters, pagination As WCF.PaginationClass, token As String) As LogHelper.ResponseInfo
        ' The token is parsed into a Guid, and an unparsable token leaves tokenGuid as Guid.Empty
        ' rather than throwing. The user's permissions are loaded once here and then checked for
        ' every row below.
        Dim resp As New LogHelper.ResponseInfo

        Try
            Me.Page = pagination.Page
            Me.PageSize = pagination.PageSize
            Dim tokenGuid As New Guid
            Guid.TryParse(token, tokenGuid)
            Dim u As New User
            Dim userId As Integer = GlobalFunctions.GetUserId(tokenGuid)
            resp = u.GetUserId(tokenGuid.ToString)

            resp = u.LoadPermissions

            Using conn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                Using cmd As New SqlClient.SqlCommand
                    cmd.Connection = conn

                    Dim sql As New StringBuilder
                    sql.AppendLine("SELECT ")
                    sql.AppendLine("* ")
                    sql.AppendLine("FROM reports ")
                    sql.AppendLine("WHERE 1=1 ")

                    Dim strOrder As String = " ORDER BY "
                    ' Maps the requested order field to columns, case-insensitively. An unknown
                    ' field falls back to insertdate and also rewrites pagination.OrderField, so
                    ' the caller's object shows the order actually used. With OrderAsc false, "
                    ' DESC" is appended to the last column only, so for custom the clause becomes
                    ' ReportDate desc, reportnumber DESC.
                    Select Case pagination.OrderField.ToUpper
                        Case "custom".ToUpper
                            strOrder &= "ReportDate desc, reportnumber"

                        Case "ReportDate".ToUpper
                            strOrder &= "ReportDate"

                        Case "id".ToUpper
                            strOrder &= "buildingsiteid"

                        Case "insertdate".ToUpper
                            strOrder &= "insertdate"
                        Case Else
                            pagination.OrderField = "insertdate"
                            strOrder &= "insertdate"
                    End Select

                    If pagination.OrderAsc = False Then strOrder &= " DESC"

                    ' searchParams may be Nothing, in which case only the status filter below
                    ' applies. A BuildingSiteId of zero or less means no site filter.
                    If Not IsNothing(searchParams) AndAlso searchParams.BuildingSiteId > 0 Then 'coordinate
                        sql.AppendLine("and BuildingSiteId = @bsId ")
                        cmd.Parameters.AddWithValue("@bsId", searchParams.BuildingSiteId)
                    End If

                    ' An unset Date has year 1, so the Year > 2000 check treats it as no bound.
                    ' Any date in year 2000 or earlier is likewise ignored as a filter.
                    If Not IsNothing(searchParams) AndAlso Not IsNothing(searchParams.ReportDateFrom) AndAlso searchParams.ReportDateFrom.Year > 2000 Then
                        sql.AppendLine("and ReportDate >= @ReportDateFrom ")
                        cmd.Parameters.AddWithValue("@ReportDateFrom", searchParams.ReportDateFrom)
                    End If

                    If Not IsNothing(searchParams) AndAlso Not IsNothing(searchParams.ReportDateTo) AndAlso searchParams.ReportDateTo.Year > 2000 Then
                        sql.AppendLine("and ReportDate <= @ReportDateTo ")
                        cmd.Parameters.AddWithValue("@ReportDateTo", searchParams.ReportDateTo)
                    End If


                    ' Only reports with Active status are listed, whatever the other filters are.
                    sql.AppendLine("and [ReportStatusId] = @ReportStatusId ")
                    cmd.Parameters.AddWithValue("@ReportStatusId", Report.ReportStatusEnum.Active)

                    conn.Open()

                    ' The paging helper receives the filter query and the order clause separately.
                    ' Every returned row must carry a totalRecords column, which is read below.
                    cmd.CommandText = GlobalFunctions.AddPagination(sql.ToString, strOrder, pagination)

                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        Dim readRecord As Boolean = False
                        Do While dr.Read()
                            readRecord = False
                            Dim r As New Report

                            ' readRecord is true when the user may manage all reports, or may
                            ' manage only their own and the row's userid matches theirs; otherwise
                            ' it is false. The flag is passed to Report.Compile, and the report is
                            ' added to Items in either case.
                            If u.HasPermission("MANAGE_REPORTS_ALL") Then
                                readRecord = True
                            Else
                                If u.HasPermission("MANAGE_REPORTS_MY") Then
                                    If dr("userid") = u.Id Then 'solo i miei documenti
                                        readRecord = True
                                    Else
                                        readRecord = False 'recordset visibile ma di proprietà di altri che non voglio caricare
                                    End If
                                End If

                            End If

                            resp = r.Compile(dr, readRecord)

                            ' A report that fails to compile ends the load and returns that
                            ' failure, leaving the reports read so far in Items.
                            If resp.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return resp

                            ' One ReportAttachment is reused for all three phases. LoadList clears
                            ' and refills its AttachmentList each time, so ToList takes a separate
                            ' copy before the next phase reloads it. Assigning the list directly
                            ' would leave all three properties pointing at the last phase's
                            ' results.
                            If Not IsNothing(searchParams) AndAlso searchParams.LoadAttachments Then
                                Dim o As New ReportAttachment
                                o.ReportId = r.Id
                                o.ReportPhaseId = ReportAttachment.AttachmentPhaseEnum.Inspection
                                resp = o.LoadList
                                If resp.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return resp
                                r.InspectionAttachments = o.AttachmentList.ToList

                                o.ReportPhaseId = ReportAttachment.AttachmentPhaseEnum.NonCompliance
                                resp = o.LoadList
                                If resp.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return resp
                                r.NonComplianceAttachments = o.AttachmentList.ToList

                                o.ReportPhaseId = ReportAttachment.AttachmentPhaseEnum.VerificationCard
                                resp = o.LoadList
                                If resp.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return resp
                                r.VerificationCardAttachments = o.AttachmentList.ToList

                            End If

                            Me.Items.Add(r)

                            ' TotalItems is rewritten on every row, so it ends with the last row's
                            ' value. Prefixing "0" before the Integer conversion turns an empty
                            ' value into 0, while a count of 42 becomes "042" and converts to 42.
                            Me.TotalItems = "0" & dr("totalRecords")

                        Loop
                    End Using
                End Using
            End Using

        Catch ex As Exception
            resp.SetFromException(ex)

        End Try

        Return resp
    End Function

#End Region

#Region "Compressione"
    ''' <summary>
    ''' Creo uno stream zip contente i vari report
    ''' </summary>
    ''' <returns></returns>
    Public Property ZipReportsStream As Stream
    ''' <summary>
    ''' Writes the PDF of each report in Items into a scratch folder under the attachment path, zips
    ''' that folder into ZipReportsStream, and deletes the scratch files in Finally. A missing or
    ''' empty Items gives a BadRequest response and no stream.
    ''' </summary>
    Public Function GenerateZipReportsStream() As LogHelper.ResponseInfo
        Dim ris As New LogHelper.ResponseInfo
        Dim tempDir As String = ""
        Try
            Me.ZipReportsStream = Nothing
            If Not IsNothing(Me.Items) AndAlso Me.Items.Count > 0 Then
                Dim reportGroups = Me.Items.GroupBy(Function(_r) _r.ReportDate, Function(ReportDate, reports) New With {.ReportDate = ReportDate, .Group = reports}).ToList


                'ho solo una data o più date: devo inserire le cartelle nel file zip?
                tempDir = SettingsManager.CustomPaths.Attachment
                ' Probes _temp0, _temp1 and so on until it finds a name that does not exist; if
                ' _temp0 and _temp1 exist, _temp2 is used.
                Dim i As Integer = 0
                Do While Directory.Exists(Path.Combine(tempDir, "_temp" & i))
                    i += 1
                Loop
                tempDir = Path.Combine(tempDir, "_temp" & i)
                Directory.CreateDirectory(tempDir)

                Dim pdfReportPath As String = ""
                ' directoryPath is never changed, so Path.Combine places every PDF directly in the
                ' scratch folder.
                Dim directoryPath As String = "" 'cartella con distinzione per data
                Dim pdfReportName As String = ""
                For Each dateGroup In reportGroups
                    For Each rep In dateGroup.Group
                        rep.Load()

                        ' Reports whose PDF generation does not return OK are left out of the zip
                        ' without changing the response.
                        If rep.GeneratePdf().StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
                            pdfReportName = Report.GetPdfDownloadName(rep.Id, True)
                            pdfReportPath = Path.Combine(tempDir, directoryPath, pdfReportName)
                            ' When the first name is already taken, the name from
                            ' GetPdfDownloadName(rep.Id, False) gets a counter: the first clash
                            ' writes _1.pdf, the next _2.pdf, and so on.
                            Dim copyNumber As Integer = 1
                            Do While File.Exists(pdfReportPath)
                                pdfReportName = Report.GetPdfDownloadName(rep.Id, False) & "_" & copyNumber & ".pdf"
                                pdfReportPath = Path.Combine(tempDir, directoryPath, pdfReportName)
                                copyNumber += 1
                            Loop

                            rep.PdfStream.Position = 0
                            Using fs As New FileStream(pdfReportPath, FileMode.Create, FileAccess.Write)
                                rep.PdfStream.WriteTo(fs)
                            End Using
                        End If
                    Next
                Next

                ' The zip is written next to the scratch folder rather than inside it, then copied
                ' into memory so Finally can delete both before the caller reads the stream.
                ZipFile.CreateFromDirectory(tempDir, tempDir & ".zip")
                Me.ZipReportsStream = New MemoryStream
                Using fs As New FileStream(tempDir & ".zip", FileMode.Open, FileAccess.Read)
                    fs.CopyTo(Me.ZipReportsStream)
                End Using
                ' Rewinds the stream so the caller reads the zip from its first byte.
                Me.ZipReportsStream.Position = 0

            Else
                ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.BadRequest
                ris.StatusDescription = "Nessun file disponibile nell'intervallo di date selezionato"
            End If
        Catch ex As Exception

            ris.SetFromException(ex)
        Finally
            ' tempDir is still empty when Items was empty, so nothing is cleaned up in that case.
            ' Otherwise files, subfolders, the folder itself and the zip are removed, even after
            ' an exception.
            If Not String.IsNullOrEmpty(tempDir) Then
                Dim d As New DirectoryInfo(tempDir)
                For Each fi In d.GetFiles
                    fi.Delete()
                Next

                For Each di In d.GetDirectories
                    di.Delete(True)
                Next

                Directory.Delete(tempDir)
                File.Delete(tempDir & ".zip")
            End If
        End Try

        Return ris
    End Function

#End Region
    <DataMember> Public Property Items As List(Of Report) Implements IPaginationList(Of Report).Items

    <DataMember> Public Property TotalItems As Integer Implements IPaginationList(Of Report).TotalItems

    <DataMember>
    Public Property Page As Integer

    <DataMember>
    Public Property PageSize As Integer
End Class

<DataContract>
Public Class ReportList_SearchParameters
    <DataMember>
    Public Property BuildingSiteId As Integer
    <DataMember> Public Property ReportDateFrom As Date
    <DataMember> Public Property ReportDateTo As Date
    <DataMember> Public Property LoadAttachments As Boolean
    Sub New()
        ' Nothing for a Date is its minimum value, with year 1, which the Year > 2000 checks in
        ' Load treat as no date filter.
        Me.ReportDateFrom = Nothing
        Me.ReportDateTo = Nothing
        Me.LoadAttachments = False
    End Sub
End Class

''' <summary>
''' Follows the same pattern as ReportAttachment for the operators named on a report. Compile fills
''' one instance from a row, and LoadList collects one instance per ReportsOperators row for the
''' current ReportId.
''' </summary>
<DataContract>
Public Class ReportOperator
    Sub New()
        Me.OperatorList = New List(Of ReportOperator)
    End Sub

#Region "Properties"
    <DataMember>
    Public Property ReportId As Integer
    <DataMember>
    Public Property Name As String
    <DataMember>
    Public Property Company As String
#End Region

#Region "Compile"
    ''' <summary>
    ''' Reads ReportId, Name and Company from the current row. A null or unconvertible value is
    ''' caught and returned as the response status instead of being thrown.
    ''' </summary>
    Public Overridable Function Compile(dr As SqlClient.SqlDataReader) As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo

        Try
            Me.ReportId = dr("ReportId")
            Me.Name = dr("Name")
            Me.Company = dr("Company")
        Catch ex As Exception
            resp.SetFromException(ex)
        End Try

        Return resp
    End Function

#End Region

#Region "Load"
    Public Property OperatorList As List(Of ReportOperator)

    Public Function LoadList() As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo
        Try
            ' The list is cleared first so that repeated calls replace its contents rather than
            ' append to them. A row that fails to compile returns at once, leaving earlier rows in
            ' the list.
            Me.OperatorList.Clear()
            Dim sql As New StringBuilder
            sql.AppendLine("select * ")
            sql.AppendLine("from ReportsOperators ")
            sql.AppendLine("where reportId = @rid; ")

            Using conn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                conn.Open()
                Using cmd As New SqlClient.SqlCommand(sql.ToString, conn)
                    cmd.Parameters.AddWithValue("@rid", Me.ReportId)
                    cmd.CommandText = sql.ToString

                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        Do While dr.Read
                            Dim oRep As New ReportOperator
                            resp = oRep.Compile(dr)
                            If resp.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return resp

                            Me.OperatorList.Add(oRep)
                        Loop
                    End Using
                End Using
            End Using

        Catch ex As Exception
            resp.SetFromException(ex)
        End Try
        Return resp
    End Function
#End Region
End Class
