' Loads the daily reports of one building site and renders them as an XLSX workbook held in
' memory. nwrLoad must run first, since it fills Items, which createExcelFile then walks report by
' report. createExcelFile leaves the finished file in newspaperReportStream, rewound to its start
' for the caller. Each report takes a block of rows: date, weather, work description and phase sit
' on the block's first row, while its labours and then its vehicles run down two shared columns.
' Errors raised while building the workbook come back in the returned ResponseInfo instead of
' propagating.
Imports System.Data.SqlClient

Public Class NewspaperWorksReport

    ''' <summary>
    ''' Reports to export. nwrLoad replaces the whole list, and createExcelFile only reads it.
    ''' </summary>
    Public Property Items As List(Of Report) = New List(Of Report)
    ''' <summary>
    ''' Set to a fresh MemoryStream on every createExcelFile call; after a successful run it holds
    ''' the XLSX bytes, positioned at zero.
    ''' </summary>
    Public Property newspaperReportStream As System.IO.MemoryStream


    ''' <summary>
    ''' Fetches the reports of building site bsId, oldest first, from page 0, then loads each
    ''' report's own details before publishing the list in Items. The returned status is that of the
    ''' list query alone; the per-item Load results are not folded into it.
    ''' </summary>
    Public Function nwrLoad(bsId, token) As SSTools.LogHelper.ResponseInfo
        Dim ri As New SSTools.LogHelper.ResponseInfo
        Dim r As New CALTADEX.Engine.ReportList
        Dim filters As New CALTADEX.Engine.ReportList_SearchParameters
        filters.BuildingSiteId = bsId

        Dim rPagination As New WCF.PaginationClass()
        rPagination.OrderField = "ReportDate"
        rPagination.OrderAsc = True
        rPagination.Page = 0
        ri = r.Load(filters, rPagination, token)
        For Each item In r.Items
            ' One further load per report, so a site with n reports costs n extra calls after the
            ' list query.
            item.Load()
        Next
        Items = r.Items
        Return ri
    End Function




    Public Function createExcelFile() As SSTools.LogHelper.ResponseInfo

        Dim ri As New SSTools.LogHelper.ResponseInfo
        Try

            ' A new stream per call, so any previous export is dropped even if this run then
            ' fails.
            newspaperReportStream = New System.IO.MemoryStream()
            Dim wb As New SmartXLS.WorkBook()
            wb.ShowGridLines = True
            Dim rowIndex As Integer = 0
            Dim colIndex As Integer = 0
            Dim lastTitleColumn = 0
            wb.setText(rowIndex, colIndex, "Data")
            colIndex += 1
            wb.setText(rowIndex, colIndex, "Meteo")
            colIndex += 1
            wb.setText(rowIndex, colIndex, "Descrizioni delle Lavorazioni")
            colIndex += 1
            wb.setText(rowIndex, colIndex, "Codice Articolo")
            colIndex += 1
            wb.setText(rowIndex, colIndex, "Descrizione Articolo")
            colIndex += 1
            wb.setText(rowIndex, colIndex, "Da Tratto")
            colIndex += 1
            wb.setText(rowIndex, colIndex, "A Tratto")
            colIndex += 1
            wb.setText(rowIndex, colIndex, "Lungh./Prod.")
            colIndex += 1
            wb.setText(rowIndex, colIndex, "UM")
            colIndex += 1
            wb.setText(rowIndex, colIndex, "Unità")
            colIndex += 1
            wb.setText(rowIndex, colIndex, "Quantità")
            colIndex += 1
            wb.setText(rowIndex, colIndex, "Tronco")
            colIndex += 1
            wb.setText(rowIndex, colIndex, "Impianto/Punto di Linea")
            colIndex += 1
            wb.setText(rowIndex, colIndex, "Fermo/Salto")
            colIndex += 1
            wb.setText(rowIndex, colIndex, "Dovuto a")
            colIndex += 1
            wb.setText(rowIndex, colIndex, "Fase")
            colIndex += 1
            wb.setText(rowIndex, colIndex, "Squadra")
            colIndex += 1
            wb.setText(rowIndex, colIndex, "Chiuso")
            colIndex += 1
            ' After eighteen increments colIndex is 18, so the last header and both style ranges
            ' below end at column 18, nineteen columns in all.
            lastTitleColumn = colIndex
            wb.setText(rowIndex, colIndex, "Osservazioni ed istruzioni del Direttore dei Lavori")
            rowIndex += 1
            ' Ends as the row just below the last report's block; with an empty Items it stays 0,
            ' so the body style then covers only the header row.
            Dim rowsIndexBound As Integer
            For Each reportItem In Items
                colIndex = 0
                wb.setText(rowIndex, colIndex, "" & reportItem.ReportDate)
                colIndex += 1
                wb.setText(rowIndex, colIndex, CALTADEX.Engine.Weather.GetDescription(reportItem.WeatherId, "n.d."))
                colIndex += 1
                wb.setText(rowIndex, colIndex, reportItem.InspectionDescription)
                ' Jumps 2 + 6 + 5 = 13 columns, from column 2 to column 15, the Fase header; the
                ' skipped columns are filled by the labour and vehicle loops or left blank.
                colIndex += 2
                colIndex += 6
                colIndex += 5
                ' The phase is reloaded from the database by id for every report; a report whose
                ' Phase is Nothing throws here and ends the whole export in the Catch.
                Dim p As New Phase
                p.Id = reportItem.Phase.Id
                p.Load()
                wb.setText(rowIndex, colIndex, p.Description)
                Dim rowIndexOnLabors = rowIndex
                Dim rowIndexOnVehicles = rowIndex
                ' Labours go into column 4 (Descrizione Articolo) and column 10 (Quantità), one
                ' row each, starting on the report's first row.
                For Each labor In reportItem.Labors
                    wb.setText(rowIndexOnLabors, 4, labor.Description)
                    wb.setText(rowIndexOnLabors, 10, labor.Quantity)
                    rowIndexOnLabors += 1
                Next
                ' Vehicles continue in the same two columns directly below the last labour.
                ' rowIndexOnLabors is then reset to the block's first row, so the Math.Max below
                ' is decided by the vehicle end row or by rowIndex + 1.
                rowIndexOnVehicles = rowIndexOnLabors
                rowIndexOnLabors = rowIndex
                For Each vehicleItem In reportItem.Vehicles
                    Dim FullDescription = ""
                    ' FatherVehicle is nullable; without a value the comparison yields Nothing,
                    ' which If treats as False, so the plain description is used.
                    If vehicleItem.FatherVehicle > 0 Then
                        Dim v As New Vehicle
                        v.Id = vehicleItem.FatherVehicle.Value
                        v.Load(Vehicle.LoadType.OnlyCurrentvehicle)

                        ' A child vehicle shows as "parent: child". Both branches end the text
                        ' with a carriage return.
                        FullDescription = v.Description & ": " & vehicleItem.Description & vbCr
                    Else
                        FullDescription = vehicleItem.Description & vbCr
                    End If

                    wb.setText(rowIndexOnVehicles, 4, FullDescription)
                    wb.setText(rowIndexOnVehicles, 10, vehicleItem.Quantity)
                    rowIndexOnVehicles += 1
                Next
                ' The vehicles follow the labours, and the next report starts below both lists,
                ' always at least one row down. For example, a report on row 5 with 3 labours and
                ' 2 vehicles fills rows 5 to 9, so the next report starts on row 10.
                rowIndex = Math.Max(Math.Max(rowIndexOnLabors, rowIndexOnVehicles), rowIndex + 1)
                rowsIndexBound = rowIndex
            Next
            ' The body style spans the header and every report row through rowsIndexBound, which
            ' is one row past the last block, and adds wrapping and inner borders.
            Dim cstyle As SmartXLS.RangeStyle = wb.getRangeStyle(0, 0, rowsIndexBound, lastTitleColumn)
            cstyle.WordWrap = True
            cstyle.HorizontalAlignment = 1
            cstyle.VerticalAlignment = 1
            cstyle.VerticalInsideBorder = 1
            cstyle.HorizontalInsideBorder = 1
            wb.setRangeStyle(cstyle, 0, 0, rowsIndexBound, lastTitleColumn)

            'titolo
            cstyle = wb.getRangeStyle(0, 0, 0, lastTitleColumn)

            ' This applies to the header row only and runs after the body style, so bold text,
            ' grey fill and bottom border are layered on top of the shared settings.
            cstyle.FontBold = True
            cstyle.Pattern = 1
            cstyle.PatternFG = Drawing.Color.FromArgb(196, 196, 196).ToArgb
            cstyle.BottomBorder = 2
            wb.setRangeStyle(cstyle, 0, 0, 0, lastTitleColumn)
            'width
            wb.setColWidth(0, 3000)
            wb.setColWidth(1, 3000)
            ' Column 2 holds the free-text work description, so it gets the widest setting.
            wb.setColWidth(2, 20000)
            wb.setColWidth(3, 3000)
            wb.setColWidth(4, 9000)
            wb.setColWidth(5, 3000)
            wb.setColWidth(6, 3000)
            wb.setColWidth(7, 3500)
            wb.setColWidth(8, 3000)
            wb.setColWidth(9, 3000)
            wb.setColWidth(10, 4000)
            wb.setColWidth(11, 3000)
            wb.setColWidth(12, 4000)

            wb.setColWidth(13, 3000)
            wb.setColWidth(14, 3000)
            wb.setColWidth(15, 4000)
            wb.setColWidth(16, 3000)
            wb.setColWidth(17, 3000)
            wb.setColWidth(18, 9000)
            wb.ViewScale = 90
            wb.writeXLSX(newspaperReportStream)
            ' Rewinds the stream so a reader of newspaperReportStream starts at the first byte
            ' rather than where writing stopped.
            newspaperReportStream.Position = 0
        Catch ex As Exception
            ' Any exception while building or writing the workbook is recorded here instead of
            ' propagating; newspaperReportStream keeps whatever had been written so far.
            ri.SetFromException(ex)
        End Try
        Return ri
    End Function
End Class
