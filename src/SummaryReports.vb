' Builds a Word summary of a building site's daily reports. srLoad fills the shared properties
' from the database and from the site and contact loaders, and createWordFile then reads bs,
' bsClient and bsReportList to lay out a one-section DOCX into summaryReportStream. Callers must
' set bsId, call srLoad and check its status before calling createWordFile. Every step returns a
' ResponseInfo, and the SQL loaders and createWordFile catch exceptions and report them through
' that status. The document is a stack of borderless 540-point-wide tables separated by bars, then
' a 31-column calendar for each month of the site's duration marking days with an active report, a
' grand total, signature labels, a logo header and a page-number footer.
Imports System.Drawing
Imports System.IO
Imports Syncfusion.DocIO
Imports Syncfusion.DocIO.DLS

Public Class SummaryReports

    ''' <summary>
    ''' Creates empty containers so the loaders can set Id on bs and bsClient and append to the two
    ''' lists without null checks. summaryReportStream stays Nothing until createWordFile runs.
    ''' </summary>
    Public Sub New()
        bs = New BuildingSite
        bsUserRole = New List(Of bsRoleUser)
        bsClient = New Contact
        bsReportList = New List(Of Report)
    End Sub

    Public Enum RoleEnum
        DL = 2 'Direzione Lavori
        ADL = 4 'Assistente Direzione Lavori
        IspS = 5 'Ispettore di stabilimento
        CSE = 7 'Coordinatore sicurezza in esecuzione
        TP = 8 'Unità Territoriale Tecnico Prevenzione
        PE = 9 'Personale Esterno
        AM = 10 'Ambiente
    End Enum

    Public Property bs As BuildingSite
    ''' <summary>
    ''' Id of the site to report on. It must be set before srLoad, which copies it into bs.Id.
    ''' </summary>
    Public Property bsId As Integer
    ''' <summary>
    ''' Holds one entry per role id, each carrying the users found with that role on the site;
    ''' loadUserRole fills it.
    ''' </summary>
    Public Property bsUserRole As List(Of bsRoleUser)
    Public Property bsClient As Contact
    ''' <summary>
    ''' Active reports of the site with only Id and ReportDate set; createWordFile marks calendar
    ''' days from this list.
    ''' </summary>
    Public Property bsReportList As List(Of Report)
    ''' <summary>
    ''' Holds the finished DOCX, rewound to position 0 for the caller to read. Each createWordFile
    ''' call replaces it with a new stream.
    ''' </summary>
    Public Property summaryReportStream As MemoryStream

#Region "Carica dati"
    ''' <summary>
    ''' Loads everything the document needs, in this order: the full building site (which supplies
    ''' Operators and CustomerId for the next steps), the operators' roles, the client contact and
    ''' the active reports. Each step runs only while the previous status is OK, so the returned
    ''' status is that of the first failing step, or of the last step when all succeed.
    ''' </summary>
    Public Function srLoad() As SSTools.LogHelper.ResponseInfo
        Dim rv As New SSTools.LogHelper.ResponseInfo

        bs.Id = bsId : rv = bs.LoadBuildingSite(BuildingSite.LoadType.Full)
        If rv.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then
            rv = loadUserRole(bs.Operators)
            If rv.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then rv = loadBsClient(bs.CustomerId)
            If rv.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then rv = loadBsReports()
        End If

        Return rv
    End Function

    ''' <summary>
    ''' Runs one query per operator to read that user's roles on this site, then merges the rows
    ''' into bsUserRole so each role appears once with all its users. operatori is late-bound as
    ''' Object, and each element is treated as a User.
    ''' </summary>
    Private Function loadUserRole(ByVal operatori As Object) As SSTools.LogHelper.ResponseInfo
        Dim rv As New SSTools.LogHelper.ResponseInfo
        Dim sqlString As New System.Text.StringBuilder
        Try

            Using cn As New SqlClient.SqlConnection(Engine.SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand(sqlString.ToString, cn)

                    ' x makes each iteration's parameter names unique, because the same command is
                    ' reused and its Parameters collection is never cleared. With two operators
                    ' the command holds @BuildingSiteId0, @userId0, @BuildingSiteId1 and @userId1,
                    ' and the second query text refers only to the names ending in 1.
                    Dim x As Integer = 0
                    For Each u As User In operatori
                        sqlString.Clear()
                        sqlString.AppendLine("select dbo.Users.userId,Name,Surname, roles.* ")
                        ' The Roles inner join drops assignments with no matching role. The WHERE
                        ' filter on dbo.Users.UserId also removes rows where the left join found
                        ' no user, so only rows with a known user come back.
                        sqlString.AppendLine("FROM dbo.UsersBuildingSiteRoles INNER JOIN dbo.Roles ON dbo.UsersBuildingSiteRoles.RoleId = dbo.Roles.RoleId LEFT JOIN dbo.Users ON dbo.UsersBuildingSiteRoles.UserId = dbo.Users.UserId ")
                        sqlString.AppendLine("where BuildingSiteId = @BuildingSiteId" + x.ToString + " AND dbo.Users.UserId = @userId" + x.ToString + " ")

                        cmd.Parameters.AddWithValue("@BuildingSiteId" + x.ToString, bs.Id)
                        cmd.Parameters.AddWithValue("@userId" + x.ToString, u.Id)

                        cmd.CommandText = sqlString.ToString
                        Using dtr As SqlClient.SqlDataReader = cmd.ExecuteReader
                            While dtr.Read
                                Dim role As New bsRoleUser
                                role.roleId = dtr("RoleId")
                                role.roleDescription = dtr("Description")
                                ' userR is keyed by user id and stores the name and surname joined
                                ' by a space.
                                role.userR.Add(dtr("userId"), dtr("Name") & " " & dtr("Surname"))

                                ' The lookup by role id decides between adding a new role entry
                                ' and merging the user into the existing one. New entries are
                                ' added only when none exists, so bsUserRole never holds two
                                ' entries with the same role id.
                                Dim roleList As List(Of bsRoleUser) = bsUserRole.Where(Function(ru) ru.roleId = dtr("RoleId")).ToList
                                If roleList.Count = 0 Then
                                    bsUserRole.Add(role)
                                Else
                                    Dim userList As List(Of bsRoleUser) = roleList.Where(Function(y) y.userR(dtr("userId")) = role.userR(dtr("userId"))).ToList
                                    If userList.Count = 0 Then
                                        ' Merges the user into the single existing entry for this
                                        ' role, under the user's id.
                                        roleList(0).userR.Add(dtr("userId"), dtr("Name") & " " & dtr("Surname"))
                                    End If
                                End If

                            End While
                        End Using
                        x += 1
                    Next

                End Using
            End Using
        Catch ex As Exception
            rv.SetFromException(ex)
        End Try
        Return rv
    End Function

    ''' <summary>
    ''' Sets the contact id to the site's CustomerId and returns Contact.Load's status unchanged.
    ''' There is no local Try, so nothing Load raises is caught here.
    ''' </summary>
    Private Function loadBsClient(ByVal cliente As Object) As SSTools.LogHelper.ResponseInfo
        Dim rv As New SSTools.LogHelper.ResponseInfo
        bsClient.Id = cliente : rv = bsClient.Load
        Return rv
    End Function

    ''' <summary>
    ''' Reads only this site's reports whose status is Active, copying ReportId and ReportDate into
    ''' new Report objects appended to bsReportList. The query has no ORDER BY, which is fine
    ''' because createWordFile only filters the list by date.
    ''' </summary>
    Private Function loadBsReports() As SSTools.LogHelper.ResponseInfo
        Dim rv As New SSTools.LogHelper.ResponseInfo
        Dim sqlString As New System.Text.StringBuilder
        Try
            Using cn As New SqlClient.SqlConnection(Engine.SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand(sqlString.ToString, cn)

                    sqlString.AppendLine("SELECT ")
                    sqlString.AppendLine("* ")
                    sqlString.AppendLine("FROM reports ")
                    sqlString.AppendLine("WHERE BuildingSiteId = @bsSiteId AND ReportStatusId = @repStatus")

                    cmd.Parameters.AddWithValue("@bsSiteId", bs.Id)
                    ' The enum member is passed as the parameter value, so ReportStatusId is
                    ' compared with Active's numeric value.
                    cmd.Parameters.AddWithValue("@repStatus", Report.ReportStatusEnum.Active)
                    cmd.CommandText = sqlString.ToString
                    Using dtr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        While dtr.Read
                            Dim rep As New Report
                            rep.Id = dtr("ReportId")
                            rep.ReportDate = dtr("ReportDate")
                            bsReportList.Add(rep)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            rv.SetFromException(ex)
        End Try
        Return rv
    End Function

#End Region

#Region "Crea file word"

    ''' <summary>
    ''' Lays the report out top to bottom in one section with 20-point margins. Each info row's cell
    ''' widths add up to 540 points, the width of the separator bars; for example, the reference row
    ''' is 135+100+40+100+65+100. The document is saved as DOCX into a fresh summaryReportStream,
    ''' and exceptions come back in the status instead of being thrown.
    ''' </summary>
    Public Function createWordFile() As SSTools.LogHelper.ResponseInfo
        Dim rv As New SSTools.LogHelper.ResponseInfo
        Try

            'Initialize a new instance of WordDocument 
            summaryReportStream = New MemoryStream
            Dim document As WordDocument
            document = New WordDocument()
            Dim section As WSection = document.AddSection()

            Dim par1 As WParagraph = section.AddParagraph()
            section.PageSetup.Margins.All = 20.0F

            Dim rettangolo As Syncfusion.DocIO.DLS.Shape
            Dim linea As Syncfusion.DocIO.DLS.Shape
            ' A separator is two shapes appended to an otherwise empty paragraph; the empty
            ' paragraphs around it give it vertical room.
            rettangolo = setShapes(par1)
            linea = setShapesLine(par1)

            par1 = section.AddParagraph()

            'Instanciate WParagraph class
            Dim par As WParagraph = section.AddParagraph()
            par.ParagraphFormat.HorizontalAlignment = HorizontalAlignment.Center
            Dim t As WTextRange = par.AppendText("Riepilogo Rapportini Giornalieri della Direzione Lavori")
            t.CharacterFormat.FontSize = 20.0F
            t.CharacterFormat.FontName = "Arial"

            par1 = section.AddParagraph()
            linea = setShapesLine(par1)
            rettangolo = setShapes(par1)
            par1 = section.AddParagraph()

            par = section.AddParagraph()
            Dim tabellaInfo As WTable = section.AddTable()
            ' ResetCells(1, 2) builds one row of two cells, and the widths 200 + 340 fill the
            ' 540-point line.
            tabellaInfo.ResetCells(1, 2)

            tabellaInfo.TableFormat.Borders.BorderType = BorderStyle.None
            Dim tc As WTableCell = tabellaInfo(0, 0)
            tc.Width = 200
            Dim wtr As WTextRange = tc.AddParagraph.AppendText("Descrizione del lavoro:")
            setFontEtichetta(wtr)
            Dim tc1 As WTableCell = tabellaInfo(0, 1)
            tc1.Width = 340
            wtr = tc1.AddParagraph.AppendText(bs.DescriptionShort + " - " + bs.Description)
            setFontCampo(wtr)

            par1 = section.AddParagraph()
            linea = setShapesLine(par1)
            rettangolo = setShapes(par1)
            par1 = section.AddParagraph()

            par = section.AddParagraph()
            Dim tabellaInfo2 As WTable = section.AddTable()
            tabellaInfo2.ResetCells(1, 6)

            tabellaInfo2.TableFormat.Borders.BorderType = BorderStyle.None

            Dim wtr2 As WTextRange
            Dim tc12 As WTableCell
            Dim tc2 As WTableCell
            tc2 = tabellaInfo2(0, 0)
            tc2.Width = 135
            wtr2 = tc2.AddParagraph.AppendText("Riferimento - Codice progetto")
            setFontEtichetta(wtr2)
            tc12 = tabellaInfo2(0, 1)
            tc12.Width = 100
            wtr2 = tc12.AddParagraph.AppendText(bs.REL)
            setFontCampo(wtr2)

            tc2 = tabellaInfo2(0, 2)
            tc2.Width = 40
            wtr2 = tc2.AddParagraph.AppendText("O.D.L.")
            setFontEtichetta(wtr2)
            tc12 = tabellaInfo2(0, 3)
            tc12.Width = 100
            wtr2 = tc12.AddParagraph.AppendText(bs.ODL)
            setFontCampo(wtr2)

            tc2 = tabellaInfo2(0, 4)
            tc2.Width = 65
            wtr2 = tc2.AddParagraph.AppendText("Commessa")
            setFontEtichetta(wtr2)
            tc12 = tabellaInfo2(0, 5)
            tc12.Width = 100
            wtr2 = tc12.AddParagraph.AppendText(bs.JobCode)
            setFontCampo(wtr2)

            par1 = section.AddParagraph()
            linea = setShapesLine(par1)
            rettangolo = setShapes(par1)
            par1 = section.AddParagraph()

            par = section.AddParagraph()
            Dim tabellaInfo3 As WTable = section.AddTable()
            tabellaInfo3.ResetCells(1, 6)

            tabellaInfo3.TableFormat.Borders.BorderType = BorderStyle.None

            Dim wtr3 As WTextRange
            Dim tc13 As WTableCell
            Dim tc3 As WTableCell
            tc3 = tabellaInfo3(0, 0)
            tc3.Width = 80
            wtr3 = tc3.AddParagraph.AppendText("Committente:")
            setFontEtichetta(wtr3)
            tc13 = tabellaInfo3(0, 1)
            tc13.Width = 150
            wtr3 = tc13.AddParagraph.AppendText(bsClient.BusinessName)
            setFontCampo(wtr3)

            tc3 = tabellaInfo3(0, 2)
            tc3.Width = 40
            wtr3 = tc3.AddParagraph.AppendText("Sede:")
            setFontEtichetta(wtr3)
            tc13 = tabellaInfo3(0, 3)
            tc13.Width = 100
            wtr3 = tc13.AddParagraph.AppendText(bs.Location)
            setFontCampo(wtr3)

            tc3 = tabellaInfo3(0, 4)
            tc3.Width = 60
            wtr3 = tc3.AddParagraph.AppendText("Centro:")
            setFontEtichetta(wtr3)
            tc13 = tabellaInfo3(0, 5)
            tc13.Width = 110
            wtr3 = tc13.AddParagraph.AppendText(bs.WorkCenter.Description)
            setFontCampo(wtr3)

            par1 = section.AddParagraph()
            linea = setShapesLine(par1)
            rettangolo = setShapes(par1)
            par1 = section.AddParagraph()

            par = section.AddParagraph()
            Dim tabellaInfo4 As WTable = section.AddTable()
            tabellaInfo4.ResetCells(1, 8)

            tabellaInfo4.TableFormat.Borders.BorderType = BorderStyle.None

            Dim wtr4 As WTextRange
            Dim tc14 As WTableCell
            Dim tc4 As WTableCell
            tc4 = tabellaInfo4(0, 0)
            tc4.Width = 50
            wtr4 = tc4.AddParagraph.AppendText("Inizio lavori:")
            setFontEtichetta(wtr4)
            tc14 = tabellaInfo4(0, 1)
            tc14.Width = 100
            ' Written as day, full month name and year; the month name comes from the current
            ' culture.
            wtr4 = tc14.AddParagraph.AppendText(bs.StartDate.Value.Day.ToString + " " + bs.StartDate.Value.ToString("MMMM") + " " + bs.StartDate.Value.Year.ToString)
            setFontCampo(wtr4)

            tc4 = tabellaInfo4(0, 2)
            tc4.Width = 50
            wtr4 = tc4.AddParagraph.AppendText("Fine lavori:")
            setFontEtichetta(wtr4)
            tc14 = tabellaInfo4(0, 3)
            tc14.Width = 100
            wtr4 = tc14.AddParagraph.AppendText(bs.EndDate.Value.Day.ToString + " " + bs.EndDate.Value.ToString("MMMM") + " " + bs.EndDate.Value.Year.ToString)
            setFontCampo(wtr4)

            tc4 = tabellaInfo4(0, 4)
            tc4.Width = 90
            wtr4 = tc4.AddParagraph.AppendText("Durata cantiere:")
            setFontEtichetta(wtr4)
            tc14 = tabellaInfo4(0, 5)
            tc14.Width = 30


            ' The calendar duration counts both ends. A site that starts on a Friday and ends the
            ' following Monday gives DateDiff 3 plus 1, so 4.
            Dim dataDurata As Integer = 0
            If IsNothing(bs.StartDate.Value) = False And IsNothing(bs.EndDate.Value) = False Then
                dataDurata = DateDiff(DateInterval.Day, bs.StartDate.Value, bs.EndDate.Value) + 1
            Else
                dataDurata = "0"
            End If
            Dim wtr41 As WTextRange = tc14.AddParagraph.AppendText(dataDurata & "")
            setFontCampo(wtr41)

            tc4 = tabellaInfo4(0, 6)
            tc4.Width = 90
            wtr4 = tc4.AddParagraph.AppendText("Giorni lavorativi:")
            setFontEtichetta(wtr4)

            tc14 = tabellaInfo4(0, 7)
            tc14.Width = 30
            Dim giorniLavorativi As Integer = 0

            ' Counts the days from start to end inclusive that are not Saturday, not Sunday and
            ' not in the national holiday list of the holidays object built for that day. For the
            ' Friday-to-Monday example with no holidays, the result is 2. Both dates are read
            ' through .Value, so they must be set; a start after the end gives 0.
            Dim dataInizio As Date = bs.StartDate.Value
            While dataInizio <= bs.EndDate.Value
                Dim hol As New holidays(dataInizio)

                If dataInizio.DayOfWeek <> DayOfWeek.Saturday And dataInizio.DayOfWeek <> DayOfWeek.Sunday And hol.nationalItalianHoliday.Contains(dataInizio.Date) = False Then
                    giorniLavorativi += 1
                End If

                dataInizio = dataInizio.AddDays(1D)
            End While
            Dim wtr42 As WTextRange = tc14.AddParagraph.AppendText(giorniLavorativi)
            setFontCampo(wtr42)

            Dim tabellaInfo5 As WTable = section.AddTable()
            tabellaInfo5.ResetCells(1, 6)
            ' The top padding separates this row from the dates row, since no separator sits
            ' between them.
            tabellaInfo5.TableFormat.Paddings.Top = 10.0F
            tabellaInfo5.TableFormat.Borders.BorderType = BorderStyle.None

            Dim wtr5 As WTextRange
            Dim tc15 As WTableCell
            Dim tc5 As WTableCell
            tc5 = tabellaInfo5(0, 0)
            tc5.Width = 120
            wtr5 = tc5.AddParagraph.AppendText("Importo lavori preventivo:")
            setFontEtichetta(wtr5)
            tc15 = tabellaInfo5(0, 1)
            tc15.Width = 90
            ' The estimate amount is rounded to two decimals and formatted by the current culture,
            ' while the final-amount cell holds fixed text.
            wtr5 = tc15.AddParagraph.AppendText("€ " + Math.Round(bs.Amount, 2).ToString)
            setFontCampo(wtr5)

            tc5 = tabellaInfo5(0, 2)
            tc5.Width = 120
            wtr5 = tc5.AddParagraph.AppendText("Importo lavori consuntivo:")
            setFontEtichetta(wtr5)
            tc15 = tabellaInfo5(0, 3)
            tc15.Width = 90
            wtr5 = tc15.AddParagraph.AppendText("€ 0,00")
            setFontCampo(wtr5)

            tc5 = tabellaInfo5(0, 4)
            tc5.Width = 90
            wtr5 = tc5.AddParagraph.AppendText("Durata prevista:")
            setFontEtichetta(wtr5)
            tc15 = tabellaInfo5(0, 5)
            tc15.Width = 30
            wtr5 = tc15.AddParagraph.AppendText(bs.AvaiableDays.ToString)
            setFontCampo(wtr5)

            par = section.AddParagraph()

            'tabella riepilogo
            Dim totRapp As Integer = 0
            ' Builds one "month_year" key for each calendar month the site touches, stepping one
            ' month at a time from the start date; totRapp collects the per-month counts for the
            ' grand total.
            Dim data As Date = bs.StartDate.Value
            Dim mesiLista As New List(Of String)
            mesiLista.Add(data.Month.ToString & "_" & data.Year.ToString)
            While data <= bs.EndDate.Value
                If mesiLista.Contains(data.Month.ToString & "_" & data.Year.ToString) <> True Then
                    mesiLista.Add(data.Month.ToString & "_" & data.Year.ToString)
                End If
                data = data.AddMonths(1)
            End While

            ' Stepping by whole months can jump past the end date before reaching its month.
            ' Starting on day 20 of month 3 and ending on day 10 of month 5, the loop adds keys 3
            ' and 4; day 20 of month 5 is then past the end and the loop stops, so this line adds
            ' month 5.
            If mesiLista.Contains(bs.EndDate.Value.Month.ToString & "_" & bs.EndDate.Value.Year.ToString) <> True Then
                mesiLista.Add(bs.EndDate.Value.Month.ToString & "_" & bs.EndDate.Value.Year.ToString)
            End If

            For Each m As String In mesiLista
                Dim giorno As Date
                Dim mStr() As String = m.Split("_")
                ' Rebuilds the first day of the month from the key, year part first and then
                ' month; the string parts are converted implicitly.
                Dim mDate As Date = New Date(mStr(1), mStr(0), 1)

                ' Each month is a two-cell row. The first is a narrow shaded cell with the short
                ' month name; the second is a 526-point cell holding a nested two-row table, whose
                ' first row holds the day grid and whose second holds the month total.
                Dim tabellaInfo6 As WTable = section.AddTable()
                tabellaInfo6.ResetCells(1, 2)
                tabellaInfo6.TableFormat.Paddings.All = 0.0F
                Dim tcmese As WTableCell = tabellaInfo6(0, 0)
                tcmese.Width = 14
                tcmese.CellFormat.SamePaddingsAsTable = False
                tcmese.CellFormat.Paddings.Left = 2
                tcmese.CellFormat.BackColor = Color.FromArgb(215, 233, 251)

                Dim wtr6 As WTextRange = tcmese.AddParagraph.AppendText(mDate.ToString("MMM").ToUpper)
                setFontTesto(wtr6)

                Dim tcgiorni As WTableCell = tabellaInfo6(0, 1)
                tcgiorni.Width = 526
                tcgiorni.OwnerRow.RowFormat.CellSpacing = 0
                Dim tabellaGiorni As WTable = tcgiorni.AddTable
                tabellaGiorni.ResetCells(2, 1)
                tabellaGiorni.TableFormat.Paddings.All = 0.0F

                Dim tcgiorni0 = tabellaGiorni.Rows(0).Cells(0)
                tcgiorni0.CellFormat.Paddings.Left = 0

                Dim tabellaGiorni0 As WTable = tcgiorni0.AddTable
                ' The grid has 31 columns and 2 rows, enough for any month: row 0 holds day
                ' numbers and row 1 the report marks. 31 × 16.9 = 523.9 points, which fits inside
                ' the 526-point cell.
                tabellaGiorni0.ResetCells(2, 31)
                tabellaGiorni0.TableFormat.Paddings.All = 0.0F
                For Each tr As WTableRow In tabellaGiorni0.Rows
                    For Each tc0 As WTableCell In tr.Cells
                        tc0.Width = 16.9
                    Next
                Next

                giorno = mDate
                Dim totRappMese As Integer = 0
                ' Walks the 31 columns from the first of the month. Columns past the month's last
                ' day get an empty paragraph, for example the last three columns of a 28-day
                ' month.
                For cell = 0 To tabellaGiorni0.Rows(0).Cells.Count - 1

                    Dim hol As New holidays(giorno)
                    If giorno.Month = mDate.Month Then
                        Dim wtr7 As WTextRange = tabellaGiorni0.Rows(0).Cells(cell).AddParagraph.AppendText(Trim(giorno.Day))
                        setFontTesto(wtr7)
                        wtr7.CharacterFormat.FontSize = 10.0F

                        ' Weekends and national holidays get one fill colour and working days
                        ' another, using the same test as the working-day count.
                        If giorno.DayOfWeek = DayOfWeek.Saturday Or giorno.DayOfWeek = DayOfWeek.Sunday Or hol.nationalItalianHoliday.Contains(giorno.Date) = True Then
                            tabellaGiorni0.Rows(0).Cells(cell).CellFormat.BackColor = Color.FromArgb(242, 199, 0)
                        Else
                            tabellaGiorni0.Rows(0).Cells(cell).CellFormat.BackColor = Color.FromArgb(142, 197, 253)
                        End If

                        ' giorno has no time part, so a report matches only when its ReportDate
                        ' equals that day at midnight. The month count rises once for each day
                        ' with at least one report, so two reports on the same day add 1.
                        Dim giornoLista As List(Of Report) = bsReportList.Where(Function(y) y.ReportDate = giorno).ToList
                        If giornoLista.Count > 0 Then
                            Dim wtr8 As WTextRange = tabellaGiorni0.Rows(1).Cells(cell).AddParagraph.AppendText("X")
                            setFontTesto(wtr8)
                            wtr8.CharacterFormat.FontSize = 18.0F
                            totRappMese += 1
                        End If
                    Else
                        Dim wtr9 As WTextRange = tabellaGiorni0.Rows(0).Cells(cell).AddParagraph.AppendText("")
                    End If

                    giorno = giorno.AddDays(1)

                Next

                For Each tc0 As WTableCell In tabellaGiorni0.Rows(0).Cells
                    If giorno.Month = mDate.Month Then
                        Dim wtr9 As WTextRange = tc0.AddParagraph.AppendText(giorno.Day)
                    Else
                        Dim wtr9 As WTextRange = tc0.AddParagraph.AppendText("")
                    End If
                    giorno = giorno.AddDays(1)
                Next

                'Totale
                Dim tcTotale As WTableCell = tabellaGiorni.Rows(1).Cells(0)
                ' Three cells: an empty 245-point spacer that pushes the content right, the month
                ' label, and the count of marked days.
                Dim tabellaTotale As WTable = tcTotale.AddTable
                tabellaTotale.ResetCells(1, 3)
                tabellaTotale.TableFormat.Paddings.All = 0.0F

                Dim tc0tot As WTableCell = tabellaTotale.Rows(0).Cells(0)
                tc0tot.Width = 245
                Dim tc1tot As WTableCell = tabellaTotale.Rows(0).Cells(1)
                tc1tot.Width = 230
                Dim wtr12 As WTextRange = tc1tot.AddParagraph.AppendText("Totale mese di " & mDate.ToString("MMMM").ToUpper & " " & mDate.ToString("yyyy").ToUpper)
                setFontTesto(wtr12)
                Dim tc2tot As WTableCell = tabellaTotale.Rows(0).Cells(2)
                tc2tot.Width = 50

                Dim wtr13 As WTextRange = tc2tot.AddParagraph.AppendText(totRappMese)
                setFontTesto(wtr13)
                par = section.AddParagraph()

                ' Keeps each month's row from splitting across a page break.
                For Each rig As WTableRow In tabellaInfo6.Rows
                    rig.RowFormat.IsBreakAcrossPages = False
                Next

                totRapp += totRappMese
            Next

            par = section.AddParagraph()

            Dim tabellaInfo7 As WTable = section.AddTable()
            tabellaInfo7.ResetCells(1, 2)

            ' Grand total in a double-bordered table; totRapp is the sum of the monthly marked-day
            ' counts.
            tabellaInfo7.TableFormat.Borders.BorderType = BorderStyle.Double
            tabellaInfo7.TableFormat.Paddings.All = 5.0F

            Dim ttc1 As WTableCell = tabellaInfo7(0, 0)
            ttc1.Width = 300
            Dim wtr11 As WTextRange = ttc1.AddParagraph.AppendText("Totale rapportini presenze")
            setFontCampo(wtr11)
            wtr11.CharacterFormat.FontSize = 16.0F
            Dim ttc2 As WTableCell = tabellaInfo7(0, 1)
            ttc2.Width = 40
            wtr11 = ttc2.AddParagraph.AppendText(totRapp)
            setFontCampo(wtr11)
            wtr11.CharacterFormat.FontSize = 16.0F

            par = section.AddParagraph()
            par = section.AddParagraph()
            par = section.AddParagraph()

            ' Signature labels for the two parties, indented 50 points.
            Dim tabellaInfo8 As WTable = section.AddTable()
            tabellaInfo8.TableFormat.Borders.BorderType = BorderStyle.None
            tabellaInfo8.TableFormat.Paddings.Left = 50
            tabellaInfo8.ResetCells(1, 2)

            Dim tcFirma1 As WTableCell = tabellaInfo8(0, 0)
            tcFirma1.Width = 250
            Dim wtrFirma1 As WTextRange = tcFirma1.AddParagraph.AppendText("per la Direzioni Lavori")
            setFontEtichetta(wtrFirma1)
            Dim tcFirma2 As WTableCell = tabellaInfo8(0, 1)
            tcFirma2.Width = 250
            Dim wtrFirma2 As WTextRange = tcFirma2.AddParagraph.AppendText("per la Committente")
            setFontEtichetta(wtrFirma2)

            ' Odd-page header: a logo image read from the ExtraFiles path and sized to 200 × 30,
            ' followed by contact text in 9-point type. If the image file is missing, the
            ' exception ends up in the returned status.
            par = section.HeadersFooters.OddHeader.AddParagraph

            'LOGO
            Dim pic As IWPicture = par.AppendPicture(System.Drawing.Image.FromFile(IO.Path.Combine(SettingsManager.CustomPaths.ExtraFiles, "PdfFiles", "dorbelio.png")))
            pic.Height = 30
            pic.Width = 200
            Dim txt As IWTextRange = par.AppendText("   Via Esempio 1 - 00000 CITTA (XX) - tel. 000 0000000 - mail: info@company.example")
            txt.CharacterFormat.FontSize = 9

            'footer pagine
            par = section.HeadersFooters.OddHeader.AddParagraph
            ' A page-number field is appended to a paragraph that is then added to the footer,
            ' with Arabic numbering set on the section.
            Dim p1 As WParagraph = section.AddParagraph
            Dim f As WField = p1.AppendField("footer", Syncfusion.DocIO.FieldType.FieldPage)
            section.PageSetup.PageNumberStyle = PageNumberStyle.Arabic
            section.HeadersFooters.Footer.Paragraphs.Add(p1)

            par = section.AddParagraph()

            'Save the document as a Word file.
            document.Save(summaryReportStream, FormatType.Docx)
            ' Rewound so the caller can read the document from the start without seeking.
            summaryReportStream.Position = 0
            'Close the Word document.
            document.Close()

        Catch ex As Exception
            rv.SetFromException(ex)
        End Try
        Return rv
    End Function

    ''' <summary>
    ''' Appends the grey bar of a separator: a 540 × 5 rectangle without an outline, at vertical
    ''' offset 15 and horizontal offset 0. The parameter is an Object, so AppendShape is resolved at
    ''' run time and the argument must be a paragraph.
    ''' </summary>
    Private Function setShapes(paragrafo As Object) As DLS.Shape
        Dim rettangolo As Syncfusion.DocIO.DLS.Shape
        rettangolo = paragrafo.AppendShape(AutoShapeType.Rectangle, 540, 5)
        rettangolo.VerticalPosition = 15
        rettangolo.HorizontalPosition = 0
        'Set the fill color for the shape.
        rettangolo.FillFormat.Color = Color.LightGray
        rettangolo.LineFormat.Line = False
        Return rettangolo
    End Function

    ''' <summary>
    ''' Same as setShapes but 2 points high and black, giving the thin line of each separator.
    ''' </summary>
    Private Function setShapesLine(paragrafo As Object) As DLS.Shape
        Dim linea As Syncfusion.DocIO.DLS.Shape
        linea = paragrafo.AppendShape(AutoShapeType.Rectangle, 540, 2)  'Set the vertical and horizontal position for the line shape.
        linea.VerticalPosition = 15
        linea.HorizontalPosition = 0
        'Set the fill color for the shape.
        linea.FillFormat.Color = Color.Black
        linea.LineFormat.Line = False
        Return linea
    End Function

    ''' <summary>
    ''' Style for values: bold Arial at size 10.
    ''' </summary>
    Private Sub setFontCampo(campo As Object)
        campo.CharacterFormat.Bold = True
        campo.CharacterFormat.FontName = "Arial"
        campo.CharacterFormat.FontSize = 10
    End Sub

    ''' <summary>
    ''' Style for labels: italic Arial at size 10, so labels and values differ by italic versus
    ''' bold.
    ''' </summary>
    Private Sub setFontEtichetta(etichetta As Object)
        'Formatta font etichetta
        etichetta.CharacterFormat.Italic = True
        etichetta.CharacterFormat.FontName = "Arial"
        etichetta.CharacterFormat.FontSize = 10
    End Sub

    ''' <summary>
    ''' Bold Arial with no size, so callers set the size afterwards when they need one, as the day
    ''' numbers (10) and report marks (18) do.
    ''' </summary>
    Private Sub setFontTesto(testo As Object)
        'Formatta font testo
        testo.CharacterFormat.Bold = True
        testo.CharacterFormat.FontName = "Arial"
    End Sub

#End Region

End Class
