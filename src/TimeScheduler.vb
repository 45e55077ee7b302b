' Keeps the phase statuses of building sites in sync with the database and exports them as a
' spreadsheet. Load reads the active phases of BuildingSite.Id into Phases and sets
' BuildingSite.Progress. SavePhasesAndProgress writes those statuses and the progress back in one
' transaction. AddNewPhasesToBuildingSite adds a row with status NA for every site and phase pair
' that lacks one. GenerateExcel builds its own TimeScheduler for each requested site, calls
' LoadBuildingSite and then Load on it, and writes a SmartXLS workbook into ExcelStream.
' BuildingSite.Id must be set before Load or SavePhasesAndProgress is called.
Imports SmartXLS
Imports System.IO

''' <summary>
''' Only members marked DataMember are serialized, so ExcelStream is never sent with the contract.
''' </summary>
<System.Runtime.Serialization.DataContractAttribute()>
Public Class TimeScheduler

    <System.Runtime.Serialization.DataMember()>
    Public Property Phases As New List(Of PhaseWithStatus)
    <System.Runtime.Serialization.DataMember()>
    Public Property BuildingSite As New BuildingSite
    ''' <summary>
    ''' GenerateExcel replaces this on every call and rewinds it to position 0, so callers can read
    ''' it from the start.
    ''' </summary>
    Public Property ExcelStream As MemoryStream

    ''' <summary>
    ''' Load appends to Phases and never clears it, so a second call on the same instance adds every
    ''' phase again. It returns the first non-OK result from PhaseWithStatus.Compile and drops the
    ''' rows after it.
    ''' </summary>
    Public Function Load() As SSTools.LogHelper.ResponseInfo
        Dim ri As New SSTools.LogHelper.ResponseInfo
        Try
            ' A zero or negative Id is rejected before any connection is opened.
            If Me.BuildingSite.Id <= 0 Then
                ri.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                ri.StatusDescription = "Nessun cantiere associato"
                Return ri
            End If

            Using oConn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                Using oComm As New SqlClient.SqlCommand

                    oComm.Connection = oConn
                    Dim oSB As New System.Text.StringBuilder
                    ' The query returns only active phases, sorted by phase Order, so Phases fills
                    ' in that order. The status columns are aliased so they don't clash with the
                    ' phase Description and Order columns.
                    oSB.AppendLine("Select dbo.BuildingSites.BuildingSiteId, dbo.BuildingSites.Description As BSDescription, dbo.BuildingSites.Progress, dbo.Phases.PhaseId, dbo.Phases.Description, dbo.Phases.[Order], dbo.PhasesStatus.StatusId, dbo.PhasesStatus.Description AS StatusDescription, dbo.PhasesStatus.Color, dbo.PhasesStatus.[Order] As StatusOrder, dbo.Phases.Active ")
                    oSB.AppendLine("From dbo.BuildingSitesPhases INNER Join dbo.BuildingSites ON dbo.BuildingSitesPhases.BuildingSiteId = dbo.BuildingSites.BuildingSiteId INNER Join dbo.Phases ON dbo.BuildingSitesPhases.PhaseId = dbo.Phases.PhaseId INNER Join dbo.PhasesStatus ON dbo.BuildingSitesPhases.PhaseStatusId = dbo.PhasesStatus.StatusId ")
                    oSB.AppendLine("Where (dbo.Phases.Active = 1) And (dbo.BuildingSites.BuildingSiteId = @bsId) ")
                    oSB.AppendLine("Order By dbo.Phases.[Order] ")

                    oComm.Parameters.AddWithValue("bsId", Me.BuildingSite.Id)

                    oComm.CommandText = oSB.ToString

                    oConn.Open()

                    Using oDR As SqlClient.SqlDataReader = oComm.ExecuteReader

                        ' Each row is one phase of the site. Progress comes from the BuildingSites
                        ' join, so every row carries the same value. With no rows, Phases stays
                        ' empty and Progress keeps its previous value.
                        While oDR.Read
                            Dim ph As New PhaseWithStatus
                            ri = ph.Compile(oDR)
                            ' Progress is assigned before Compile's result is checked, so it is
                            ' updated even when the row then fails.
                            Me.BuildingSite.Progress = CDbl(oDR.Item("Progress"))
                            If ri.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then
                                Me.Phases.Add(ph)
                            Else
                                ' Returning here disposes the reader, the command and the
                                ' connection. Phases added from earlier rows stay in the list.
                                Return ri
                            End If

                        End While
                    End Using

                End Using
            End Using

        Catch ex As Exception
            ' Any database or conversion error is turned into the response instead of being thrown
            ' to the caller.
            ri.SetFromException(ex)
        End Try

        Return ri
    End Function

    ''' <summary>
    ''' Crosses whatever PhaseList.Load returns for default search parameters and a new
    ''' PaginationClass with every site from LoadAllBS("id"). It inserts, with status NA, each pair
    ''' that is not yet in BuildingSitesPhases.
    ''' </summary>
    Public Function AddNewPhasesToBuildingSite() As SSTools.LogHelper.ResponseInfo
        Dim ri As New SSTools.LogHelper.ResponseInfo
        Try

            Dim oPhaseList As PhaseList
            Dim oBuildingSiteList As BuildingSiteList

            oPhaseList = New PhaseList
            ri = oPhaseList.Load(New PhaseList_SearchParameters, New CALTADEX.Engine.WCF.PaginationClass)

            If ri.StatusCode <> SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then
                Return ri
            End If

            oBuildingSiteList = New BuildingSiteList
            ri = oBuildingSiteList.LoadAllBS("id")

            If ri.StatusCode <> SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then
                Return ri
            End If

            ' Suppress runs the inserts outside any ambient transaction, so each batch commits on
            ' its own. If a later batch fails, the earlier batches stay inserted.
            Using oTS As New Transactions.TransactionScope(Transactions.TransactionScopeOption.Suppress)

                Using oConn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                    Using oComm As New SqlClient.SqlCommand

                        oComm.Connection = oConn
                        oConn.Open()

                        Dim oSB As New System.Text.StringBuilder
                        ' One status parameter is shared by every statement in a batch, which is
                        ' why it is added again after each Parameters.Clear.
                        oComm.Parameters.AddWithValue("PhaseStatusId", PhaseStatus.StatusEnum.NA)

                        ' ii counts the pairs in the current batch. Appending it to the parameter
                        ' names keeps each pair's parameters unique within one command.
                        Dim ii As Integer = 0
                        For Each bs In oBuildingSiteList.Items
                            For Each ph In oPhaseList.Items
                                ' IF NOT EXISTS makes the method safe to run again: existing pairs
                                ' keep their current status and only missing ones are inserted.
                                oSB.AppendLine("IF NOT EXISTS(SELECT PhaseStatusId FROM BuildingSitesPhases WHERE BuildingSiteId = @BuildingSiteId" & CStr(ii) & " AND PhaseId = @PhaseId" & CStr(ii) & ") ")
                                oSB.AppendLine("BEGIN ")
                                oSB.AppendLine("INSERT INTO [dbo].[BuildingSitesPhases] ([BuildingSiteId],[PhaseId],[PhaseStatusId]) ")
                                oSB.AppendLine("VALUES (@BuildingSiteId" & CStr(ii) & ",@PhaseId" & CStr(ii) & ",@PhaseStatusId); ")
                                oSB.AppendLine("end ")

                                oComm.Parameters.AddWithValue("BuildingSiteId" & CStr(ii), bs.Id)
                                oComm.Parameters.AddWithValue("PhaseId" & CStr(ii), ph.Id)

                                ii += 1
                                ' The batch is flushed when ii reaches 201 (201*5 = 1005 > 1000).
                                ' At that point it holds 2*201+1 = 403 parameters, well below SQL
                                ' Server's limit of 2100 per command.
                                If ii * 5 > 1000 Then
                                    oComm.CommandText = oSB.ToString
                                    oComm.ExecuteNonQuery()
                                    oComm.Parameters.Clear()
                                    oSB.Clear()
                                    oComm.Parameters.AddWithValue("PhaseStatusId", PhaseStatus.StatusEnum.NA)
                                    ii = 0
                                End If

                            Next
                        Next

                        ' Sends the last partial batch. If there were no pairs, or the count was
                        ' an exact multiple of 201, the builder is empty and nothing is executed.
                        oComm.CommandText = oSB.ToString
                        If Not (String.IsNullOrWhiteSpace(oComm.CommandText)) Then
                            oComm.ExecuteNonQuery()
                        End If
                        oTS.Complete()
                    End Using
                End Using

            End Using

        Catch ex As Exception
            ri.SetFromException(ex)
        End Try

        Return ri
    End Function

    ''' <summary>
    ''' Builds one command with an UPDATE per phase plus one for the site's progress. Parameters
    ''' grow by 2 per phase, plus bsId and prg, and no batching is done here.
    ''' </summary>
    Public Function SavePhasesAndProgress() As SSTools.LogHelper.ResponseInfo
        Dim ri As New SSTools.LogHelper.ResponseInfo
        Dim oSB As New System.Text.StringBuilder
        Try

            ' An empty Phases list is rejected, so the progress can't be saved on its own through
            ' this method.
            If Me.BuildingSite.Id <= 0 OrElse Me.Phases.Count = 0 Then
                ri.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                ri.StatusDescription = "Dati non validi"
                Return ri
            End If

            ' Required joins an ambient transaction or creates one, so all updates commit
            ' together. If an exception occurs before Complete, disposing the scope rolls them
            ' back.
            Using oTS As New Transactions.TransactionScope(Transactions.TransactionScopeOption.Required)

                Using oConn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                    oConn.Open()

                    Using oComm As New SqlClient.SqlCommand("", oConn)

                        ' A phase with no BuildingSitesPhases row updates nothing and raises no
                        ' error, because UPDATE never inserts.
                        For i = 0 To Phases.Count - 1
                            oSB.AppendLine("update BuildingSitesPhases ")
                            oSB.AppendLine("set PhaseStatusId = @psId" & CStr(i) & " ")
                            oSB.AppendLine("where BuildingSiteId = @bsId and PhaseId = @pId" & CStr(i) & "; ")

                            oComm.Parameters.AddWithValue("pId" & CStr(i), Me.Phases(i).Id)
                            oComm.Parameters.AddWithValue("psId" & CStr(i), Me.Phases(i).Status.Id)
                        Next

                        ' bsId is added once and referenced by every statement, both the phase
                        ' updates and the site update.
                        oComm.Parameters.AddWithValue("bsId", Me.BuildingSite.Id)

                        oSB.AppendLine("update BuildingSites ")
                        oSB.AppendLine("set progress = @prg ")
                        oSB.AppendLine("where BuildingSiteId = @bsId; ")

                        oComm.Parameters.AddWithValue("prg", Me.BuildingSite.Progress)

                        oComm.CommandText = oSB.ToString

                        oComm.ExecuteNonQuery()
                        oTS.Complete()
                    End Using

                End Using

            End Using

        Catch ex As Exception
            ri.SetFromException(ex)
        End Try

        Return ri
    End Function

    ''' <summary>
    ''' Uses the Ids passed in, not this instance's BuildingSite or Phases. The first site that
    ''' fails to load stops the export and returns that failure.
    ''' </summary>
    Public Function GenerateExcel(BuildingSitesIds As List(Of Integer), ByVal requestingUserToken As String) As SSTools.LogHelper.ResponseInfo
        Dim ri As New SSTools.LogHelper.ResponseInfo
        Try
            ' A fresh stream is created before anything loads, so an early return leaves
            ' ExcelStream empty.
            Me.ExcelStream = New MemoryStream
            Dim timeSchedulers As New List(Of TimeScheduler)
            For Each bsId In BuildingSitesIds
                timeSchedulers.Add(New TimeScheduler)
                ' The Id must be set before LoadBuildingSite(Full), which fills the details used
                ' below (ODL, dates, Operators). Load also needs that Id to be greater than 0.
                timeSchedulers.Last.BuildingSite.Id = bsId
                ri = timeSchedulers.Last.BuildingSite.LoadBuildingSite(BuildingSite.LoadType.Full)
                If ri.StatusCode <> SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then
                    Return ri
                Else
                    ri = timeSchedulers.Last.Load()
                    If ri.StatusCode <> SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then
                        Return ri
                    End If
                End If
            Next

            ' Sheet layout: row 0 holds the title, row 1 the headers, then two rows per site from
            ' row 2, then a note row and a legend of statuses.
            Dim Book As New WorkBook
            Book.NumSheets = 1
            Book.Sheet = 0

            Book.setSheetName(0, "Cronoprogramma")

            Book.setText(0, 0, "SITUAZIONE LAVORI AL")
            ' The title is merged across columns 0 to 2, and today's date goes in column 3.
            FunzioniExcel.unisciCelle(Book, 0, 0, 0, 2)
            Book.setText(0, 3, CStr(Now.Date))
            Dim rs As RangeStyle
            rs = Book.getRangeStyle(0, 1, 0, 1)
            rs.CustomFormat = "dd/MM/yyyy"
            Book.setRangeStyle(rs, 0, 1, 0, 1)
            FunzioniExcel.SetFont(Book, 0, 0, 0, 10, 14, "Calibri", True)

            ' Columns 0 to 7 are fixed, followed by one column per phase and five trailing
            ' columns. With 10 phases, the phases fill 8 to 17, Percentuale is 18, Avanz 19,
            ' COMMENTI 20, DL 21 and S.L. 22. numColX ends on the last index, 22, not one past it.
            Dim numRowX As Integer = 1
            Dim numColX As Integer = 0
            Book.setText(numRowX, numColX, "Numero")
            numColX += 1
            Book.setText(numRowX, numColX, "Appaltatore")
            numColX += 1
            Book.setText(numRowX, numColX, "ODL")
            numColX += 1
            Book.setText(numRowX, numColX, "Descrizione")
            numColX += 1
            Book.setText(numRowX, numColX, "CENTRO")
            numColX += 1
            Book.setText(numRowX, numColX, "data inizio lavori" & vbCr & "--------" & vbCr & "giorni")
            numColX += 1
            Book.setText(numRowX, numColX, "data inserimento" & vbCr & "--------" & vbCr & "giorni")
            numColX += 1
            Book.setText(numRowX, numColX, "data fine lavori" & vbCr & "--------" & vbCr & "giorni")
            numColX += 1
            ' Phase headers come only from the first site, sorted by Order. Each site's cells are
            ' written in that site's own Order sequence, so the columns line up only when every
            ' site has the same active phases.
            If timeSchedulers.Any AndAlso timeSchedulers.First.Phases.Any Then
                For Each ph In timeSchedulers.First.Phases.OrderBy(Function(x) x.Order)
                    Book.setText(numRowX, numColX, ph.Description)
                    numColX += 1
                Next
            End If

            Book.setText(numRowX, numColX, "Percentuale avanzamento")
            numColX += 1

            Book.setText(numRowX, numColX, "Avanz. in linea cronoprogramma")
            numColX += 1
            Book.setText(numRowX, numColX, "COMMENTI - NOTE SUI LAVORI")
            numColX += 1

            Book.setText(numRowX, numColX, "DL")
            numColX += 1
            Book.setText(numRowX, numColX, "S.L.")

            FunzioniExcel.colora(Book, numRowX, 0, numRowX, numColX, 197, 217, 241)
            FunzioniExcel.SetFont(Book, numRowX, 0, numRowX, numColX, 11, "Calibri", False)
            FunzioniExcel.formattazioneCentrale(Book, numRowX, 0, numRowX, numColX)
            FunzioniExcel.bordiEsterniInterni(Book, numRowX, 0, numRowX, numColX, True, True, True, 1, 1)

            ' Text is rotated in column 0, column 4 and columns 8 to numColX-3. With 10 phases
            ' that range is 8 to 19, which covers the phase columns plus Percentuale and Avanz.
            FunzioniExcel.SetOrientation(Book, numRowX, 0, numRowX, 0, 90)
            FunzioniExcel.SetOrientation(Book, numRowX, 4, numRowX, 4, 90)
            If timeSchedulers.Any AndAlso timeSchedulers.First.Phases.Any Then FunzioniExcel.SetOrientation(Book, numRowX, 8, numRowX, numColX - 3, 90)

            ' Data starts at row 2. Each site spans numRowX and numRowX+1, and most of its cells
            ' are merged vertically across the pair.
            numColX = 0
            numRowX += 1
            Dim siteNumber As Integer = 1
            For Each ts In timeSchedulers
                Book.setNumber(numRowX, numColX, siteNumber)
                FunzioniExcel.unisciCelle(Book, numRowX, numColX, numRowX + 1, numColX, True)
                numColX += 1
                Book.setText(numRowX, numColX, Contact.GetBusinessNameOrEmpty(ts.BuildingSite.EnterpriseId))
                FunzioniExcel.unisciCelle(Book, numRowX, numColX, numRowX + 1, numColX, True)
                numColX += 1
                Book.setText(numRowX, numColX, ts.BuildingSite.ODL)
                FunzioniExcel.unisciCelle(Book, numRowX, numColX, numRowX + 1, numColX, True)
                numColX += 1
                Book.setText(numRowX, numColX, ts.BuildingSite.Description)
                FunzioniExcel.unisciCelle(Book, numRowX, numColX, numRowX + 1, numColX, True)
                numColX += 1
                Book.setText(numRowX, numColX, ts.BuildingSite.WorkCenter.Code)
                FunzioniExcel.unisciCelle(Book, numRowX, numColX, numRowX + 1, numColX, True)
                ' Draws borders around columns 0 to 4 over both rows of the site.
                FunzioniExcel.bordiEsterniInterni(Book, numRowX, 0, numRowX + 1, numColX, True, True, True, 1, 1)
                numColX += 1
                ' The top cell shows the date as dd/MM/yy. The bottom cell shows today minus that
                ' date in days, so 3 days ago gives 3 and a future date gives a negative number. A
                ' missing date puts "X" in the top cell only.
                If ts.BuildingSite.StartDate.HasValue Then
                    Book.setText(numRowX, numColX, ts.BuildingSite.StartDate.Value.ToString("dd/MM/yy"))
                    Book.setNumber(numRowX + 1, numColX, DateDiff(DateInterval.Day, ts.BuildingSite.StartDate.Value, Now.Date))
                    FunzioniExcel.SetFont(Book, numRowX, numColX, numRowX + 1, numColX, 11, "Calibri", False)
                Else
                    Book.setText(numRowX, numColX, "X")
                    FunzioniExcel.SetFont(Book, numRowX, numColX, numRowX + 1, numColX, 11, "Calibri", False)
                End If
                FunzioniExcel.bordiEsterniInterni(Book, numRowX, numColX, numRowX + 1, numColX, True, True, True, 1, 4)
                numColX += 1
                If ts.BuildingSite.InsertDate.HasValue Then
                    Book.setText(numRowX, numColX, ts.BuildingSite.InsertDate.Value.ToString("dd/MM/yy"))
                    Book.setNumber(numRowX + 1, numColX, DateDiff(DateInterval.Day, ts.BuildingSite.InsertDate.Value, Now.Date))
                    FunzioniExcel.SetFont(Book, numRowX, numColX, numRowX + 1, numColX, 11, "Calibri", False)
                    ' A positive day count, meaning the date has already passed, is made bold red.
                    ' This is done for the insert and end dates but not for the start date.
                    If DateDiff(DateInterval.Day, ts.BuildingSite.InsertDate.Value, Now.Date) > 0 Then
                        FunzioniExcel.SetFont(Book, numRowX + 1, numColX, numRowX + 1, numColX, 11, "Calibri", True, , Drawing.Color.Red.ToArgb)
                    End If
                Else
                    Book.setText(numRowX, numColX, "X")
                    FunzioniExcel.SetFont(Book, numRowX, numColX, numRowX + 1, numColX, 11, "Calibri", False)
                End If
                FunzioniExcel.bordiEsterniInterni(Book, numRowX, numColX, numRowX + 1, numColX, True, True, True, 1, 4)
                numColX += 1
                If ts.BuildingSite.EndDate.HasValue Then
                    Book.setText(numRowX, numColX, ts.BuildingSite.EndDate.Value.ToString("dd/MM/yy"))
                    Book.setNumber(numRowX + 1, numColX, DateDiff(DateInterval.Day, ts.BuildingSite.EndDate.Value, Now.Date))
                    FunzioniExcel.SetFont(Book, numRowX, numColX, numRowX + 1, numColX, 11, "Calibri", False)
                    If DateDiff(DateInterval.Day, ts.BuildingSite.EndDate.Value, Now.Date) > 0 Then
                        FunzioniExcel.SetFont(Book, numRowX + 1, numColX, numRowX + 1, numColX, 11, "Calibri", True, , Drawing.Color.Red.ToArgb)
                    End If
                Else
                    Book.setText(numRowX, numColX, "X")
                    FunzioniExcel.SetFont(Book, numRowX, numColX, numRowX + 1, numColX, 11, "Calibri", False)
                End If
                FunzioniExcel.bordiEsterniInterni(Book, numRowX, numColX, numRowX + 1, numColX, True, True, True, 1, 4)
                numColX += 1

                ' The check uses the first site, matching the header. If the first site has no
                ' phases, no site gets phase cells.
                If timeSchedulers.Any AndAlso timeSchedulers.First.Phases.Any Then
                    For Each ph In ts.Phases.OrderBy(Function(x) x.Order)
                        ' Status NA is shown as "X" here and in the legend. Both places must use
                        ' the same Id.
                        If ph.Status.Id = PhaseStatus.StatusEnum.NA Then Book.setText(numRowX, numColX, "X")
                        ' The status Color is parsed as HTML colour notation and fills both merged
                        ' rows of the phase cell.
                        FunzioniExcel.unisciCelle(Book, numRowX, numColX, numRowX + 1, numColX, True)
                        FunzioniExcel.colora(Book, numRowX, numColX, numRowX + 1, numColX, Drawing.ColorTranslator.FromHtml(ph.Status.Color).ToArgb)
                        numColX += 1
                    Next
                End If
                ' Math.Round with no mode rounds half to even, so a progress of 62.5 shows as
                ' "62%" and 63.5 as "64%".
                Book.setText(numRowX, numColX, Math.Round(ts.BuildingSite.Progress, 0) & "%")

                FunzioniExcel.unisciCelle(Book, numRowX, numColX, numRowX + 1, numColX, True)
                numColX += 1
                ' The Avanz and COMMENTI columns are merged but left blank.
                FunzioniExcel.unisciCelle(Book, numRowX, numColX, numRowX + 1, numColX, True)
                numColX += 1
                FunzioniExcel.unisciCelle(Book, numRowX, numColX, numRowX + 1, numColX, True)
                numColX += 1
                Dim DL As New List(Of User)
                Try
                    ' Lists, as "Name Surname" joined by ", ", the operators that have any role
                    ' with Code "DL". Any exception here is swallowed so the cell stays blank and
                    ' the export continues.
                    DL = ts.BuildingSite.Operators.Where(Function(x) x.Roles.Items.Where(Function(y) y.Code = "DL").ToList.Count > 0).ToList
                    If DL.Count > 0 Then
                        Book.setText(numRowX, numColX, String.Join(", ", DL.Select(Function(x) String.Concat(x.Name, " ", x.Surname)).ToList))
                    End If
                Catch exDL As Exception
                End Try
                FunzioniExcel.unisciCelle(Book, numRowX, numColX, numRowX + 1, numColX, True)
                numColX += 1
                Try
                    ' The S.L. column uses the same lookup with role code "ADL" and reuses the DL
                    ' variable.
                    DL = ts.BuildingSite.Operators.Where(Function(x) x.Roles.Items.Where(Function(y) y.Code = "ADL").ToList.Count > 0).ToList
                    If DL.Count > 0 Then
                        Book.setText(numRowX, numColX, String.Join(", ", DL.Select(Function(x) String.Concat(x.Name, " ", x.Surname)).ToList))
                    End If
                Catch exADL As Exception
                End Try

                FunzioniExcel.unisciCelle(Book, numRowX, numColX, numRowX + 1, numColX, True)
                ' Borders run from column 8, the first phase column, to the last column of the
                ' site.
                FunzioniExcel.bordiEsterniInterni(Book, numRowX, 8, numRowX + 1, numColX, True, True, True, 1, 1)

                ' Moves two rows down for the next site. siteNumber gives a 1-based Numero.
                numRowX += 2
                numColX = 0
                siteNumber += 1

            Next

            'formato colonne
            numColX = 0
            ' After the loop, numRowX is one past the last site's second row, so the font ranges
            ' from row 2 cover all site rows.
            Book.setColWidth(numColX, 1600)
            FunzioniExcel.SetFont(Book, 2, numColX, numRowX, numColX, 14, "Calibri", True)
            numColX += 1
            Book.setColWidth(numColX, 4000)
            FunzioniExcel.SetFont(Book, 2, numColX, numRowX, numColX, 11, "Calibri", False)
            numColX += 1
            Book.setColWidth(numColX, 4000)
            FunzioniExcel.SetFont(Book, 2, numColX, numRowX, numColX, 11, "Calibri", False)
            numColX += 1
            Book.setColWidth(numColX, 7000)
            FunzioniExcel.SetFont(Book, 2, numColX, numRowX, numColX, 10, "Calibri", False)
            numColX += 1
            Book.setColWidth(numColX, 1500)
            FunzioniExcel.SetFont(Book, 2, numColX, numRowX, numColX, 10, "Calibri", False)
            numColX += 1
            Book.setColWidth(numColX, 2400)
            numColX += 1
            Book.setColWidth(numColX, 2400)
            numColX += 1
            Book.setColWidth(numColX, 2400)
            numColX += 1
            If timeSchedulers.Any AndAlso timeSchedulers.First.Phases.Any Then
                For Each ph In timeSchedulers.First.Phases.OrderBy(Function(x) x.Order)
                    Book.setColWidth(numColX, 1100)
                    numColX += 1
                Next
                ' Makes all phase columns bold at size 11. numColX-1 is the last phase column.
                FunzioniExcel.SetFont(Book, 2, 8, numRowX, numColX - 1, 11, "Calibri", True)
            End If

            Book.setColWidth(numColX, 1800)
            FunzioniExcel.SetFont(Book, 2, numColX, numRowX, numColX, 11, "Calibri", False)
            numColX += 1
            Book.setColWidth(numColX, 1800)
            FunzioniExcel.SetFont(Book, 2, numColX, numRowX, numColX, 14, "Calibri", True)
            numColX += 1
            Book.setColWidth(numColX, 8000)
            FunzioniExcel.SetFont(Book, 2, numColX, numRowX, numColX, 10, "Calibri", False)
            numColX += 1
            Book.setColWidth(numColX, 6000)
            FunzioniExcel.SetFont(Book, 2, numColX, numRowX, numColX, 10, "Calibri", False)
            numColX += 1
            Book.setColWidth(numColX, 6000)
            FunzioniExcel.SetFont(Book, 2, numColX, numRowX, numColX, 10, "Calibri", False)
            FunzioniExcel.formattazioneCentrale(Book, 2, 0, numRowX, numColX)
            ' The header row is made tall to fit the rotated text, and each site row gets a fixed
            ' height.
            Book.setRowHeight(1, 2300)
            For i = 2 To numRowX
                Book.setRowHeight(i, 700)
            Next

            ' The note row shows a sample 5 in bold red in column 1, next to text explaining that
            ' red marks days past the expected date.
            numRowX += 1
            numColX = 1
            Book.setNumber(numRowX, numColX, 5)
            FunzioniExcel.SetFont(Book, numRowX, numColX, numRowX, numColX, 11, "Calibri", True, , Drawing.Color.Red.ToArgb)
            FunzioniExcel.bordiEsterniInterni(Book, numRowX, numColX, numRowX, numColX, True, True, True, 1, 1)
            FunzioniExcel.formattazioneCentrale(Book, numRowX, numColX, numRowX, numColX)
            Book.setText(numRowX, numColX + 1, "In rosso i giorni eccedenti la data prevista")


            'legenda
            numRowX += 2
            ' The legend has one row per status in column 1. Each swatch takes the status Color,
            ' and NA also shows "X" so it matches the grid. The description goes in column 2.
            Dim oStatusList As New PhaseStatusList
            oStatusList.Load(New PhaseStatusList_SearchParameters)
            For Each stato As PhaseStatus In oStatusList.Items
                If stato.Id = PhaseStatus.StatusEnum.NA Then
                    FunzioniExcel.colora(Book, numRowX, numColX, numRowX, numColX, Drawing.ColorTranslator.FromHtml(stato.Color).ToArgb)

                    Book.setText(numRowX, numColX, "X")
                    FunzioniExcel.formattazioneCentrale(Book, numRowX, numColX, numRowX, numColX)
                Else
                    FunzioniExcel.colora(Book, numRowX, numColX, numRowX, numColX, Drawing.ColorTranslator.FromHtml(stato.Color).ToArgb)
                End If
                FunzioniExcel.bordiEsterniInterni(Book, numRowX, numColX, numRowX, numColX, True, True, True, 1, 1)
                Book.setText(numRowX, numColX + 1, stato.Description)
                numRowX += 1
            Next


            ' The sheet opens zoomed to 70 percent.
            Book.ViewScale = 70
            ' The workbook is saved as XLSX into the stream and rewound so it is ready to read.
            Book.writeXLSX(ExcelStream)
            ExcelStream.Position = 0

        Catch ex As Exception
            ' If the exception happens before writeXLSX, ExcelStream stays empty.
            ri.SetFromException(ex)
        End Try

        Return ri
    End Function

End Class
