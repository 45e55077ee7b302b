' Builds a weekly construction-site report as a Word document in memory with Syncfusion DocIO. Its
' data comes from a BuildingSite, the customer Contact, the week's Report entries and a
' TimeScheduler, all set on the public properties. A caller fills those properties, calls loadProp
' so bsClient is loaded from bs.CustomerId, then calls createWordWeekly, which writes the finished
' .docx into wordWeeklyReportStream rewound to position 0. createWordWeekly lays out the page top
' to bottom and hands the header and footer to InsertPageHeader, the photo grid to photoTable and
' the phase chart with its legend to timeSchedulerTable, while setBasicFont and the two shape
' helpers give the blocks a shared Arial style and separator bars. Any exception raised while the
' document is built is caught and reported through the returned LogHelper.ResponseInfo.
Imports System.Math
Imports Syncfusion.DocIO.DLS
Imports Syncfusion.DocIO
Imports System.Drawing
Imports SSTools

Imports System.IO
''' <summary>
''' Holds the inputs of one weekly report and its output stream; an instance is filled, loaded and
''' then rendered, and each createWordWeekly call replaces the stream.
''' </summary>
Public Class WeeklyReport
    ''' <summary>
    ''' The building site whose codes, dates, progress, subcontractors and work centre feed most of
    ''' the document; the constructor gives it a fresh empty instance, so callers replace or fill it
    ''' before rendering.
    ''' </summary>
    Public Property bs As BuildingSite
    ''' <summary>
    ''' Customer contact printed under "Committente"; it gets its data only through loadProp, which
    ''' loads it by bs.CustomerId.
    ''' </summary>
    Public Property bsClient As Contact
    ''' <summary>
    ''' The week's reports in display order: each non-empty InspectionDescription becomes one bullet
    ''' and every InspectionAttachment becomes one photo cell.
    ''' </summary>
    Public Property reportWeek As List(Of Report)
    ''' <summary>
    ''' Printed as is after "Rapporto della settimana n°"; nothing in createWordWeekly computes it,
    ''' so a value never assigned prints 0.
    ''' </summary>
    Public Property weekNumber As Integer
    ''' <summary>
    ''' Start and end of the week as ready-made strings; they are appended verbatim, so their date
    ''' format is whatever the caller produced.
    ''' </summary>
    Public Property dtFrom As String
    Public Property dtTo As String
    ''' <summary>
    ''' Phases for the progress chart; the constructor leaves it Nothing, and createWordWeekly needs
    ''' it set because timeSchedulerTable reads its Phases directly.
    ''' </summary>
    Public Property timeScheduler As TimeScheduler

    ''' <summary>
    ''' Output of createWordWeekly: a new MemoryStream is assigned at the start of every call, so
    ''' after a failed build this stream holds no complete document and the returned response
    ''' carries the error.
    ''' </summary>
    Public Property wordWeeklyReportStream As IO.MemoryStream

    ''' <summary>
    ''' Creates empty bs, bsClient and reportWeek so those properties are not Nothing on a fresh
    ''' object; timeScheduler and the stream stay Nothing until assigned.
    ''' </summary>
    Public Sub New()
        bs = New BuildingSite()
        bsClient = New Contact()
        reportWeek = New List(Of Report)
    End Sub

    ''' <summary>
    ''' Loads bsClient for the current bs.CustomerId and returns the Load result unchanged; call it
    ''' after bs is set and before createWordWeekly, otherwise the name under "Committente" comes
    ''' from a contact that was never loaded.
    ''' </summary>
    Public Function loadProp() As LogHelper.ResponseInfo
        ' This instance is immediately replaced by the response from loadBsClient.
        Dim rispostaRequest As New LogHelper.ResponseInfo
        'bsClient
        rispostaRequest = loadBsClient(bs.CustomerId)

        Return rispostaRequest
    End Function
    ''' <summary>
    ''' Renders the whole report into wordWeeklyReportStream and returns a ResponseInfo that
    ''' SetFromException fills if any step throws. Blocks are appended in reading order: header and
    ''' footer, identification tables, title and dates, client and site details, work description,
    ''' contractor data, planned work, performed activities as bullets, photo grid, schedule chart
    ''' with legend, accounting text, communications and signatures. Most blocks end with a
    ''' black-over-grey separator from setShapesLine and setShapes followed by empty paragraphs for
    ''' spacing, so a new block should follow the same pattern to keep the layout uniform.
    ''' </summary>
    Public Function createWordWeekly() As LogHelper.ResponseInfo
        Dim rispostaRequest As New LogHelper.ResponseInfo

        'ALLEGATI E OPERE
        Try
            '********** Create a new Word Document. *********** 
            wordWeeklyReportStream = New IO.MemoryStream()
            Dim document As WordDocument = New WordDocument()

            '********** Add an empty Section in the Word document. ***********
            Dim section As IWSection = document.AddSection()

            'Set the page margin. Other margins left, top, right can also be set with All.
            section.PageSetup.Margins.All = 30


            ' Header and footer are stored in the section's HeadersFooters, so they repeat on
            ' every page of this single-section document.
            InsertPageHeader(document, section)

            '********** Add a Paragraph to the section **********
            Dim para As IWParagraph = section.AddParagraph()


            ' One row of four cells: label and value for the project code bs.REL, then label and
            ' value for the job code; widths 150 + 200 + 70 + 110 = 530 points.
            Dim table As IWTable = section.AddTable()
            table.ResetCells(1, 4)
            ' Without borders the table only serves to align labels and values in columns.
            table.TableFormat.Borders.BorderType = BorderStyle.None

            Dim celCodiceProgetto As WTableCell = table(0, 0)
            celCodiceProgetto.Width = 150
            ' Opting out of the table's paddings lets this first cell set its left padding to 0,
            ' so the label starts flush at the left edge; the first cell of the later label tables
            ' does the same.
            celCodiceProgetto.CellFormat.SamePaddingsAsTable = False
            celCodiceProgetto.CellFormat.Paddings.Left = 0
            Dim labelCodiceProgetto As WTextRange = DirectCast(celCodiceProgetto.AddParagraph().AppendText("Riferimento - Codice progetto:"), WTextRange)
            ' The arguments are size in points, bold, italic: labels here are 9 pt italic and
            ' values 9 pt bold, while the later detail tables use 12 pt bold values.
            setBasicFont(labelCodiceProgetto, 9, False, True)

            Dim celCodiceProgettoVal As WTableCell = table(0, 1)
            celCodiceProgettoVal.Width = 200
            Dim paraCodiceProgetto As WParagraph = 
                DirectCast(celCodiceProgettoVal.AddParagraph(), WParagraph)
            Dim txtCodiceProgetto As WTextRange = 
                DirectCast(paraCodiceProgetto.AppendText(bs.REL), WTextRange)
            paraCodiceProgetto.ParagraphFormat.
                HorizontalAlignment = HorizontalAlignment.Left
            setBasicFont(txtCodiceProgetto, 9, True, False)

            Dim celCommessa As WTableCell = table(0, 2)
            celCommessa.Width = 70
            Dim labelCommessa As WTextRange = DirectCast(celCommessa.AddParagraph().AppendText("Commessa:"), WTextRange)
            setBasicFont(labelCommessa, 9, False, True)

            Dim celCommessaVal As WTableCell = table(0, 3)
            celCommessaVal.Width = 110
            Dim paraCommessa As WParagraph = DirectCast(celCommessaVal.AddParagraph(), WParagraph)
            Dim txtCommessa As WTextRange = DirectCast(paraCommessa.AppendText(bs.JobCode), WTextRange)
            paraCommessa.ParagraphFormat.HorizontalAlignment = HorizontalAlignment.Left
            setBasicFont(txtCommessa, 9, True, False)


            para = 
                DirectCast(section.AddParagraph(), WParagraph)

            ' Title row: a 420-point cell with the week title mixing 14 pt bold and 10 pt plain
            ' runs, and a 110-point cell with the date; 420 + 110 = 530 points.
            Dim tableTitle As IWTable = section.AddTable()
            tableTitle.ResetCells(1, 2)
            tableTitle.TableFormat.Borders.BorderType = BorderStyle.None

            Dim celDates As WTableCell = tableTitle(0, 0)
            celDates.Width = 420
            celDates.CellFormat.SamePaddingsAsTable = False
            celDates.CellFormat.Paddings.Left = 0
            celDates.CellFormat.Paddings.Bottom = 5
            Dim paraTitleDate As IWParagraph = celDates.AddParagraph()
            ' weekNumber is concatenated as text, so a value left at 0 prints "n° 0".
            Dim titleDate As WTextRange = DirectCast(paraTitleDate.AppendText("Rapporto della settimana n° " & weekNumber), WTextRange)
            setBasicFont(titleDate, 14, True, False)
            Dim titleDate1 As WTextRange = DirectCast(paraTitleDate.AppendText(" della "), WTextRange)
            setBasicFont(titleDate1, 10, False, False)
            Dim titleDate2 As WTextRange = DirectCast(paraTitleDate.AppendText("Direzione Lavori"), WTextRange)
            setBasicFont(titleDate2, 14, True, False)

            Dim celDate As WTableCell = tableTitle(0, 1)
            celDate.Width = 110
            Dim paraDate As WParagraph = 
                DirectCast(celDate.AddParagraph(), WParagraph)
            Dim labelDate As WTextRange = DirectCast(paraDate.AppendText("Data "), WTextRange)
            setBasicFont(labelDate, 10, False, True)

            ' The date printed is the generation date from the machine clock in dd/MM/yyyy,
            ' independent of dtFrom and dtTo.
            Dim txtDate As WTextRange = DirectCast(paraDate.AppendText(Now.ToString("dd/MM/yyyy")), WTextRange)
            setBasicFont(txtDate, 12, True, False)

            para = DirectCast(section.AddParagraph(), WParagraph)
            Dim label As WTextRange = DirectCast(para.AppendText("Settimana dal "), WTextRange)
            setBasicFont(label, 12, False, True)
            Dim txt As WTextRange = DirectCast(para.AppendText(dtFrom), WTextRange)
            setBasicFont(txt, 12, True, False)
            Dim labelal As WTextRange = DirectCast(para.AppendText(" al "), WTextRange)
            setBasicFont(labelal, 12, False, True)
            Dim txtal As WTextRange = DirectCast(para.AppendText(dtTo), WTextRange)
            setBasicFont(txtal, 12, True, False)

            ' Separator: both shapes go into this one paragraph at the same offsets, a 1-point
            ' black bar and a 5-point light grey bar, and the two paragraphs after it add space
            ' below the bars.
            para = TryCast(section.AddParagraph(), WParagraph)
            Dim shape2 = setShapesLine(para)
            Dim shape = setShapes(para)
            para = TryCast(section.AddParagraph(), WParagraph)
            para = DirectCast(section.AddParagraph(), WParagraph)

            ' Client row with label and value for the customer name and the work centre, 70 + 250
            ' + 50 + 160 = 530 points; every cell is bottom-aligned so the 9 pt labels line up
            ' with the bottom of the 12 pt values.
            Dim tableSub As IWTable = section.AddTable()
            tableSub.ResetCells(1, 4)
            tableSub.TableFormat.Borders.BorderType = BorderStyle.None
            tableSub.TableFormat.Paddings.Bottom = 5

            Dim celCommittente As WTableCell = tableSub(0, 0)
            celCommittente.CellFormat.VerticalAlignment = VerticalAlignment.Bottom
            celCommittente.Width = 70
            celCommittente.CellFormat.SamePaddingsAsTable = False
            celCommittente.CellFormat.Paddings.Left = 0
            Dim labelCommittente As WTextRange = DirectCast(celCommittente.AddParagraph().AppendText("Committente:"), WTextRange)
            setBasicFont(labelCommittente, 9, False, True)

            Dim celCommittenteVal As WTableCell = tableSub(0, 1)
            celCommittenteVal.Width = 250
            celCommittenteVal.CellFormat.VerticalAlignment = VerticalAlignment.Bottom
            Dim txtCommittente As WTextRange = DirectCast(celCommittenteVal.AddParagraph().AppendText(bsClient.BusinessName), WTextRange)
            setBasicFont(txtCommittente, 12, True, False)

            Dim celCentro As WTableCell = tableSub(0, 2)
            celCentro.Width = 50
            celCentro.CellFormat.VerticalAlignment = VerticalAlignment.Bottom
            Dim labelCentro As WTextRange = DirectCast(celCentro.AddParagraph().AppendText("Centro:"), WTextRange)
            setBasicFont(labelCentro, 9, False, True)

            Dim celCentroVal As WTableCell = tableSub(0, 3)
            celCentroVal.Width = 160
            celCentroVal.CellFormat.VerticalAlignment = VerticalAlignment.Bottom
            ' bs.WorkCenter must be set; a Nothing value raises an exception here that ends the
            ' build in the Catch.
            Dim txtCentro As WTextRange = DirectCast(celCentroVal.AddParagraph().AppendText(bs.WorkCenter.Description), WTextRange)
            setBasicFont(txtCentro, 12, True, False)

            para = DirectCast(section.AddParagraph(), WParagraph)
            Dim textSede As WTextRange = DirectCast(para.AppendText("Sede: "), WTextRange)
            setBasicFont(textSede, 9, False, True)
            ' The office comes from a second Contact loaded by the same CustomerId, not from
            ' bsClient. If that load does not return OK or Office is blank, only the "Sede:" label
            ' is printed and the outcome is not recorded in the response.
            Dim clienteSede As New Contact
            clienteSede.Id = bs.CustomerId
            If (clienteSede.Load().StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK) Then
                If Not String.IsNullOrWhiteSpace(clienteSede.Office) Then
                    Dim textIndirizzoSede As WTextRange = DirectCast(para.AppendText(clienteSede.Office), WTextRange)
                    setBasicFont(textIndirizzoSede, 12, True, False)
                End If
            End If

            para = TryCast(section.AddParagraph(), WParagraph)
            Dim shape1 = setShapesLine(para)
            Dim shape12 = setShapes(para)
            para = TryCast(section.AddParagraph(), WParagraph)
            para = DirectCast(section.AddParagraph(), WParagraph)

            Dim labelDescLavoro As IWTextRange = para.AppendText("Descrizione del lavoro:")
            setBasicFont(labelDescLavoro, 9, False, True)
            para = DirectCast(section.AddParagraph(), WParagraph)

            para = DirectCast(section.AddParagraph(), WParagraph)
            ' Short and long descriptions are joined with " - "; VB's & treats Nothing as an empty
            ' string, so a missing part still leaves the dash.
            Dim descLavoro As IWTextRange = para.AppendText(bs.DescriptionShort & " - " & bs.Description)
            setBasicFont(descLavoro, 12, True, False)
            para = TryCast(section.AddParagraph(), WParagraph)
            Dim shape4 As Shape = setShapesLine(para)
            Dim shape3 As Shape = setShapes(para)

            para = TryCast(section.AddParagraph(), WParagraph)
            ' The contractor's business name is looked up by bs.EnterpriseId and written into the
            ' second cell of the next table.
            Dim impresaTitolare = Contact.GetBusinessNameOrEmpty(bs.EnterpriseId)
            para = DirectCast(section.AddParagraph(), WParagraph)



            ' Contractor row of six cells, label plus value for contractor, contract code and ODL;
            ' widths 50 + 180 + 55 + 110 + 35 + 100 = 530 points.
            Dim tableDataImpresa As IWTable = section.AddTable()
            tableDataImpresa.ResetCells(1, 6)
            tableDataImpresa.TableFormat.Borders.BorderType = BorderStyle.None
            tableDataImpresa.TableFormat.Paddings.Bottom = 5

            Dim celImpresa As WTableCell = tableDataImpresa(0, 0)
            celImpresa.CellFormat.VerticalAlignment = VerticalAlignment.Bottom
            celImpresa.Width = 50
            celImpresa.CellFormat.SamePaddingsAsTable = False
            celImpresa.CellFormat.Paddings.Left = 0
            Dim labelImpresa As WTextRange =
                DirectCast(celImpresa.AddParagraph().AppendText("Impresa:"), WTextRange)
            setBasicFont(labelImpresa, 9, False, True)

            Dim celImpresaVal As WTableCell = tableDataImpresa(0, 1)
            celImpresaVal.Width = 180
            celImpresaVal.CellFormat.VerticalAlignment = VerticalAlignment.Bottom
            Dim txtImpresa As WTextRange = DirectCast(celImpresaVal.AddParagraph().AppendText(impresaTitolare), WTextRange)
            setBasicFont(txtImpresa, 12, True, False)

            Dim celContratto As WTableCell = tableDataImpresa(0, 2)
            celContratto.Width = 55
            celContratto.CellFormat.VerticalAlignment = VerticalAlignment.Bottom
            Dim labelContratto As WTextRange =
                DirectCast(celContratto.AddParagraph().AppendText("Contratto:"), WTextRange)
            setBasicFont(labelContratto, 9, False, True)

            Dim celContrattoVal As WTableCell = tableDataImpresa(0, 3)
            celContrattoVal.Width = 110
            celContrattoVal.CellFormat.VerticalAlignment = VerticalAlignment.Bottom
            Dim txtContratto As WTextRange =
                DirectCast(celContrattoVal.AddParagraph().AppendText(bs.ContractCode), WTextRange)
            setBasicFont(txtContratto, 12, True, False)

            Dim celOdl As WTableCell = tableDataImpresa(0, 4)
            celOdl.Width = 35
            celOdl.CellFormat.VerticalAlignment = VerticalAlignment.Bottom
            Dim labelODL As WTextRange = DirectCast(celOdl.AddParagraph().AppendText("ODL:"), WTextRange)
            setBasicFont(labelODL, 9, False, True)

            Dim celOdlVal As WTableCell = tableDataImpresa(0, 5)
            celOdlVal.Width = 100

            celOdlVal.CellFormat.VerticalAlignment = VerticalAlignment.Bottom
            Dim txtOdl As WTextRange =
                DirectCast(celOdlVal.AddParagraph().AppendText(bs.ODL), WTextRange)
            setBasicFont(txtOdl, 12, True, False)


            ' Subcontractor names joined with ", " in list order; an empty SubContractors list
            ' gives an empty string, so only the label shows, while a Nothing list makes Select
            ' throw.
            Dim subcontractorsString = String.Join(", ", bs.SubContractors.Select(Function(k) k.BusinessName).ToList)

            para = DirectCast(section.AddParagraph(), WParagraph)
            Dim labelSubContr As WTextRange =
                DirectCast(para.AppendText("Subappaltatori: "), WTextRange)
            setBasicFont(labelSubContr, 9, False, True)
            Dim txtSubContr As WTextRange =
                DirectCast(para.AppendText(subcontractorsString), WTextRange)
            setBasicFont(txtSubContr, 12, True, False)

            para = TryCast(section.AddParagraph(), WParagraph)
            Dim shape7 As Shape = setShapesLine(para)
            Dim shape8 As Shape = setShapes(para)


            'programma Lavori Impresa 
            para = TryCast(section.AddParagraph(), WParagraph)
            para = DirectCast(section.AddParagraph(), WParagraph)

            Dim labelProgrammaLavoriImpresa As WTextRange =
                DirectCast(para.AppendText("Programma Lavori impresa"), WTextRange)
            setBasicFont(labelProgrammaLavoriImpresa, 12, True, True)
            ' Section headings are 12 pt bold italic and underlined; the same pattern of text,
            ' setBasicFont and UnderlineStyle recurs for each heading below.
            labelProgrammaLavoriImpresa.CharacterFormat.UnderlineStyle = UnderlineStyle.Single

            para = DirectCast(section.AddParagraph(), WParagraph)
            para = DirectCast(section.AddParagraph(), WParagraph)
            Dim textProgrammaLavoriImpresa As WTextRange =
                DirectCast(para.AppendText(
                    "L'appaltatore, nella settimana lavorativa sopra indicata, aveva previsto di eseguire le attività lavorative indicate nel seguente cronoprogramma:"), 
                    WTextRange)
            setBasicFont(textProgrammaLavoriImpresa, 10, False, False)
            para = TryCast(section.AddParagraph(), WParagraph)
            Dim shape21 As Shape = setShapesLine(para)
            Dim shape22 As Shape = setShapes(para)

            para = TryCast(section.AddParagraph(), WParagraph)
            para = DirectCast(section.AddParagraph(), WParagraph)


            Dim labelAttivitaNelPeriodo As WTextRange =
                DirectCast(para.AppendText("Attività eseguite nel periodo"), WTextRange)
            setBasicFont(labelAttivitaNelPeriodo, 12, True, True)
            labelAttivitaNelPeriodo.CharacterFormat.UnderlineStyle = UnderlineStyle.Single

            para = DirectCast(section.AddParagraph(), WParagraph)

            para = DirectCast(section.AddParagraph(), WParagraph)
            Dim textAttivitaNelPeriodo As WTextRange =
                DirectCast(para.AppendText(
                    "L'Appaltatore nella settimana lavorativa di riferimento ha eseguito le seguenti attività lavorative:"), 
                    WTextRange)
            setBasicFont(textAttivitaNelPeriodo, 10, False, False)

            para = DirectCast(section.AddParagraph(), WParagraph)

            para = DirectCast(section.AddParagraph(), WParagraph)


            ' Each report with a non-empty InspectionDescription turns the current paragraph into
            ' a bullet, fills it, then opens a fresh paragraph for the next one; reports without a
            ' description are skipped and the same paragraph is reused. VB string comparison
            ' treats Nothing as "", so Nothing descriptions are skipped too. Example: descriptions
            ' "A", "" and "C" give two bullets, A then C.
            For Each report In reportWeek
                If report.InspectionDescription <> "" Then
                    para.ListFormat.ApplyDefBulletStyle()

                    Dim txtattività As WTextRange =
                            DirectCast(para.AppendText(report.InspectionDescription), WTextRange)
                    setBasicFont(txtattività, 10, False, False)
                    ' Joins this bullet paragraph to the list of the previous one, so all
                    ' activities form one continuous list.
                    para.ListFormat.ContinueListNumbering()
                    para = DirectCast(section.AddParagraph(), WParagraph)
                End If
            Next


            para = DirectCast(section.AddParagraph(), WParagraph)

            para = TryCast(section.AddParagraph(), WParagraph)
            Dim shape23 As Shape = setShapesLine(para)
            Dim shape9 As Shape = setShapes(para)

            para = TryCast(section.AddParagraph(), WParagraph)


            ' Flattens the attachments of every report into one list, in report order and then
            ' attachment order, copying Description, Attachment and AttachmentList into new
            ' ReportAttachment objects; photoTable reads only Attachment and Description. Example:
            ' reports with 2 and 3 attachments give five photos laid out in three rows.
            Dim foto As New List(Of ReportAttachment)()

            For Each report In reportWeek
                For Each item In report.InspectionAttachments
                    Dim app As New ReportAttachment
                    app.Description = item.Description
                    app.Attachment = item.Attachment
                    app.AttachmentList = item.AttachmentList
                    foto.Add(app)
                Next

            Next

            para = DirectCast(section.AddParagraph(), WParagraph)

            Dim labelDocFotografica As WTextRange =
                    DirectCast(para.AppendText("Documentazione fotografica del periodo:"), WTextRange)
            setBasicFont(labelDocFotografica, 12, True, True)
            labelDocFotografica.CharacterFormat.UnderlineStyle = UnderlineStyle.Single

            para = DirectCast(section.AddParagraph(), WParagraph)

            'inserimento foto
            para = DirectCast(section.AddParagraph(), WParagraph)
            ' The photo grid is added to the section as its own table after this empty paragraph.
            photoTable(para, section, foto)

            para = DirectCast(section.AddParagraph(), WParagraph)
            para = TryCast(section.AddParagraph(), WParagraph)
            Dim shape11 As Shape = setShapesLine(para)
            Dim shape10 As Shape = setShapes(para)

            para = TryCast(section.AddParagraph(), WParagraph)
            para = DirectCast(section.AddParagraph(), WParagraph)

            para = DirectCast(section.AddParagraph(), WParagraph)

            Dim titoloAvanzamentoLavori As WTextRange =
                DirectCast(para.AppendText("Avanzamento lavori:"), WTextRange)
            setBasicFont(titoloAvanzamentoLavori, 12, True, True)
            titoloAvanzamentoLavori.CharacterFormat.UnderlineStyle = UnderlineStyle.Single

            para = DirectCast(section.AddParagraph(), WParagraph)
            para = DirectCast(section.AddParagraph(), WParagraph)

            Dim sottoTitoloAvanzamentoLavoriGrafica As WTextRange =
                DirectCast(para.AppendText("Visualizzazione grafica dell’avanzamento lavori."), WTextRange)
            setBasicFont(sottoTitoloAvanzamentoLavoriGrafica, 10, False, False)
            para = DirectCast(section.AddParagraph(), WParagraph)

            Dim testoAvanzamentoLavoriPerc As WTextRange =
                DirectCast(para.AppendText("L'appaltatore nella settimana di riferimento ha eseguito le attività lavorative sopra descritte che portano l'avanzamento lavori stimato al"), WTextRange)
            setBasicFont(testoAvanzamentoLavoriPerc, 10, False, False)
            Dim valoreAvanzamento As WTextRange =
               DirectCast(para.AppendText(" " & bs.Progress & "%"), WTextRange)
            setBasicFont(valoreAvanzamento, 10, True, False)

            'tabella con attivita che compingono il cronoprogramma
            para = DirectCast(section.AddParagraph(), WParagraph)
            ' Adds the phase chart and its legend as two tables after this paragraph;
            ' timeScheduler must be set before this call.
            timeSchedulerTable(para, section)
            para = DirectCast(section.AddParagraph(), WParagraph)
            para = TryCast(section.AddParagraph(), WParagraph)
            Dim shape13 As Shape = setShapesLine(para)
            Dim shape16 As Shape = setShapes(para)

            para = TryCast(section.AddParagraph(), WParagraph)
            para = DirectCast(section.AddParagraph(), WParagraph)
            Dim labelAvanzamentoLavoriContabile As WTextRange =
                DirectCast(para.AppendText("Avanzamento contabile lavori:"), WTextRange)
            setBasicFont(labelAvanzamentoLavoriContabile, 12, True, True)
            labelAvanzamentoLavoriContabile.CharacterFormat.UnderlineStyle = UnderlineStyle.Single

            para = DirectCast(section.AddParagraph(), WParagraph)
            para = DirectCast(section.AddParagraph(), WParagraph)

            Dim testoAvanzamentoContabilePerc As WTextRange =
                DirectCast(para.AppendText(
                    "L'Appaltatore nella settimana di riferimento ha eseguito le attività lavorative sopra descritte che portano l’avanzamento lavori stimato a"), 
                    WTextRange)
            setBasicFont(testoAvanzamentoContabilePerc, 10, False, False)

            Dim valoreAvanzamentoContabile As WTextRange =
               DirectCast(para.AppendText(" 0,00 €"), WTextRange)
            setBasicFont(valoreAvanzamentoContabile, 10, True, False)

            para = DirectCast(section.AddParagraph(), WParagraph)
            Dim testoPercentualeAvanzamento As WTextRange =
                DirectCast(para.AppendText("La percentuale contabile di avanzamento lavori stimato è pertanto del "), WTextRange)
            setBasicFont(testoPercentualeAvanzamento, 10, False, False)
            ' The accounting percentage prints the same bs.Progress value as the progress section
            ' above.
            Dim valorePercentualeAvanzamento As WTextRange =
               DirectCast(para.AppendText(" " & bs.Progress & "%"), WTextRange)
            setBasicFont(valorePercentualeAvanzamento, 10, True, False)

            para = DirectCast(section.AddParagraph(), WParagraph)
            Dim testoBuoni As WTextRange =
                DirectCast(para.AppendText("Nella settimana "), WTextRange)
            setBasicFont(testoBuoni, 10, False, False)
            Dim testoNot As WTextRange =
               DirectCast(para.AppendText(" non sono/sono"), WTextRange)
            setBasicFont(testoNot, 10, True, False)

            Dim testoBuoni1 As WTextRange =
                DirectCast(para.AppendText(" stati presentati buoni per lavorazioni in economia "), WTextRange)
            setBasicFont(testoBuoni1, 10, False, False)
            Dim testoBuoniVal As WTextRange =
               DirectCast(para.AppendText("per un importo stimato di 0,00 €"), WTextRange)
            setBasicFont(testoBuoniVal, 10, True, False)

            para = TryCast(section.AddParagraph(), WParagraph)
            Dim shape17 As Shape = setShapesLine(para)
            Dim shape18 As Shape = setShapes(para)
            para = TryCast(section.AddParagraph(), WParagraph)
            para = DirectCast(section.AddParagraph(), WParagraph)
            Dim labelComunicazioni As WTextRange =
                 DirectCast(para.AppendText("Comunicazioni:"), WTextRange)
            setBasicFont(labelComunicazioni, 12, True, True)
            labelComunicazioni.CharacterFormat.UnderlineStyle = UnderlineStyle.Single

            para = DirectCast(section.AddParagraph(), WParagraph)
            para = DirectCast(section.AddParagraph(), WParagraph)

            Dim testoComunicazione As WTextRange =
             DirectCast(para.AppendText("Nessuna"), WTextRange)
            setBasicFont(testoComunicazione, 10, False, False)

            para = DirectCast(section.AddParagraph(), WParagraph)
            para = DirectCast(section.AddParagraph(), WParagraph)


            Dim testoCronoprogramma1 As WTextRange =
             DirectCast(para.AppendText("Le attività lavorative sino ad ora realizzate risultano essere "), WTextRange)
            setBasicFont(testoCronoprogramma1, 10, False, False)

            Dim testoCronoprogrammaNO As WTextRange =
                          DirectCast(para.AppendText(" in linea/non in linea"), WTextRange)
            setBasicFont(testoCronoprogrammaNO, 10, True, False)

            Dim testoCronoprogramma2 As WTextRange =
                        DirectCast(para.AppendText(" con la programmazione prevista da cronoprogramma lavori "), WTextRange)
            setBasicFont(testoCronoprogramma2, 10, False, False)

            Dim testoCronoprogrammaRev As WTextRange =
                        DirectCast(para.AppendText(" Rev. 0"), WTextRange)
            setBasicFont(testoCronoprogrammaRev, 10, True, False)

            Dim testoCronoprogramma3 As WTextRange =
                       DirectCast(para.AppendText(" presentato."), WTextRange)
            setBasicFont(testoCronoprogramma3, 10, False, False)

            para = DirectCast(section.AddParagraph(), WParagraph)

            para = DirectCast(section.AddParagraph(), WParagraph)

            para = DirectCast(section.AddParagraph(), WParagraph)

            ' Signature row: table padding of 50 on the left and two 250-point cells for the
            ' "D.L." and "A.D.L." labels, styled by setFontEtichetta instead of setBasicFont.
            Dim tableFirme As IWTable = section.AddTable()

            tableFirme.TableFormat.Borders.BorderType = BorderStyle.None
            tableFirme.TableFormat.Paddings.Left = 50

            tableFirme.ResetCells(1, 2)
            Dim celLDLBL As WTableCell = tableFirme(0, 0)
            celLDLBL.Width = 250
            Dim labelDL As WTextRange =
                 DirectCast(celLDLBL.AddParagraph().AppendText("D.L."), WTextRange)
            setFontEtichetta(labelDL)

            Dim celADLBL As WTableCell = tableFirme(0, 1)
            celADLBL.Width = 250
            Dim labelADL As WTextRange =
                 DirectCast(celADLBL.AddParagraph().AppendText("A.D.L."), WTextRange)
            setFontEtichetta(labelADL)

            '********** Save the document to the stream. **********
            document.Save(wordWeeklyReportStream, FormatType.Docx)
            wordWeeklyReportStream.Position = 0
            '********** Close the Word document. **********	 
            document.Close()

        Catch ex As Exception
            ' Exceptions from any step above, such as a missing logo file, an attachment stream
            ' that is not an image or a Nothing property, are stored in the response, and the
            ' method still returns normally.
            rispostaRequest.SetFromException(ex)
        End Try
        Return rispostaRequest
    End Function

    ''' <summary>
    ''' Builds the page header and the page-number footer. The header is one 60-point-high row of
    ''' three vertically centred cells: the left logo at 170 x 50, a centred two-line title in a
    ''' 250-point cell, and the right logo at 60 x 50.5 in an 80.5-point cell. Both logos are read
    ''' with Image.FromFile from the PdfFiles folder under SettingsManager.CustomPaths.ExtraFiles,
    ''' so a missing file throws and ends the whole report through the Catch in createWordWeekly.
    ''' </summary>
    Private Sub InsertPageHeader(document As WordDocument, section As IWSection)
        'Insert table as page header content.
        Dim paragraphHeader As IWParagraph = New WParagraph(document)

        Dim tableHeader As IWTable = section.HeadersFooters.Header.AddTable()
        Dim headerRowFormat As RowFormat = New RowFormat()
        headerRowFormat.Borders.BorderType = BorderStyle.Single
        tableHeader.ResetCells(1, 3)

        tableHeader.Rows(0).Height = 60
        paragraphHeader = tableHeader(0, 0).AddParagraph()

        Dim image As WPicture =
            DirectCast(paragraphHeader.AppendPicture(System.Drawing.Image.FromFile(
                        Path.Combine(SettingsManager.CustomPaths.ExtraFiles, "PdfFiles", "logo-weltelin.jpg"))), WPicture)
        image.Width = 170
        image.Height = 50
        tableHeader(0, 0).CellFormat.VerticalAlignment = VerticalAlignment.Middle

        paragraphHeader = tableHeader(0, 1).AddParagraph()
        tableHeader(0, 1).Width = 250
        Dim hdText As IWTextRange = paragraphHeader.AppendText("Rapporto Settimanale Cantiere")
        setBasicFont(hdText, 14, True, False)
        paragraphHeader.ParagraphFormat.HorizontalAlignment = HorizontalAlignment.Center
        paragraphHeader = tableHeader(0, 1).AddParagraph()
        Dim hdText1 As IWTextRange = paragraphHeader.AppendText("(Direzione Lavori)")
        setBasicFont(hdText1, 12, False, False)
        paragraphHeader.ParagraphFormat.HorizontalAlignment = HorizontalAlignment.Center
        tableHeader(0, 1).CellFormat.VerticalAlignment = VerticalAlignment.Middle

        paragraphHeader = tableHeader(0, 2).AddParagraph()
        paragraphHeader.ParagraphFormat.HorizontalAlignment = HorizontalAlignment.Center
        tableHeader(0, 2).Width = 80.5F

        Dim image2 As WPicture =
            DirectCast(paragraphHeader.AppendPicture(System.Drawing.Image.FromFile(
                        Path.Combine(SettingsManager.CustomPaths.ExtraFiles, "PdfFiles", "logo-ixnelio.jpg"))), WPicture)
        image2.Width = 60
        image2.Height = 50.5F
        tableHeader(0, 2).CellFormat.VerticalAlignment = VerticalAlignment.Middle


        ' Two empty header paragraphs after the table add space between the header and the body
        ' text.
        section.HeadersFooters.Header.AddParagraph()
        section.HeadersFooters.Header.AddParagraph()

        'Create a paragraph and add HeaderFooter fields.
        Dim paragraphFooter As WParagraph = New WParagraph(document)
        paragraphFooter.ParagraphFormat.Tabs.AddTab(523, TabJustification.Right, TabLeader.NoLeader)
        paragraphFooter.AppendText("Page ")
        Dim currentpage As IWField =
            paragraphFooter.AppendField("Page", FieldType.FieldPage)

        'Insert the footer paragraph into footer of the section.
        section.HeadersFooters.Footer.Paragraphs.Add(paragraphFooter)

        section.PageSetup.PageNumberStyle = PageNumberStyle.Arabic

    End Sub
    ''' <summary>
    ''' Appends the 5-point light grey bar of a separator: a 530 x 5 rectangle without outline,
    ''' anchored to the given paragraph at horizontal 0 and vertical 15. The parameter has no
    ''' declared type, so AppendShape is bound at run time to whatever object is passed; callers
    ''' pass the paragraph they have just added.
    ''' </summary>
    Private Function setShapes(paragrafo) As Shape
        Dim linea3 As Shape = paragrafo.AppendShape(AutoShapeType.Rectangle, 530, 5)
        linea3.VerticalPosition = 15
        linea3.HorizontalPosition = 0
        linea3.FillFormat.Color = System.Drawing.Color.LightGray
        linea3.LineFormat.Line = False
        Return linea3
    End Function
    ''' <summary>
    ''' Appends the 1-point black bar of a separator at the same offsets as setShapes; every caller
    ''' calls this first and setShapes second on the same paragraph, so the two bars form one
    ''' separator.
    ''' </summary>
    Private Function setShapesLine(paragrafo) As Shape
        Dim linea3 As Shape = paragrafo.AppendShape(AutoShapeType.Rectangle, 530, 1)
        linea3.VerticalPosition = 15
        linea3.HorizontalPosition = 0
        linea3.FillFormat.Color = System.Drawing.Color.Black
        linea3.LineFormat.Line = False
        Return linea3
    End Function

    ''' <summary>
    ''' Shared run formatting: sets the font to Arial and the size in points, bold and italic
    ''' together on one range. Calls such as (label, 9, False, True) give the italic labels and
    ''' (value, 12, True, False) the bold values. Text colour is not touched, so a colour set before
    ''' this call survives.
    ''' </summary>
    Private Sub setBasicFont(campo As WTextRange, grandezza As Integer, bold As Boolean, italic As Boolean)
        campo.CharacterFormat.FontName = "Arial"
        campo.CharacterFormat.FontSize = grandezza
        campo.CharacterFormat.Bold = bold
        campo.CharacterFormat.Italic = italic
    End Sub
    ''' <summary>
    ''' Formats the signature labels as 9 pt Arial italic and leaves bold at the run's default; the
    ''' untyped parameter makes these property accesses late-bound.
    ''' </summary>
    Private Sub setFontEtichetta(etichetta)
        etichetta.CharacterFormat.Italic = True
        etichetta.CharacterFormat.FontName = "Arial"
        etichetta.CharacterFormat.FontSize = 9
    End Sub

    ''' <summary>
    ''' Sets bsClient's Id to the given customer and loads it in place, returning the Load response
    ''' so loadProp can pass it on; after a failed load bsClient still carries the new Id.
    ''' </summary>
    Private Function loadBsClient(cliente) As LogHelper.ResponseInfo
        Dim rispostaRequest As New LogHelper.ResponseInfo

        bsClient.Id = cliente
        rispostaRequest = bsClient.Load()

        Return rispostaRequest
    End Function
    ''' <summary>
    ''' Draws the schedule as a two-row table, headers in row 0 and values in row 1. Columns 0 to 2
    ''' hold the start, insertion and end dates, each with the date, a dashed line and the day count
    ''' to today. From column 3 on there is one narrow column per phase, sorted by Order, with its
    ''' description written vertically above a status cell, and a legend table follows. Example: 10
    ''' phases give ResetCells(2, 13), with phases in columns 3 to 12.
    ''' </summary>
    Private Sub timeSchedulerTable(paragraph As WParagraph, section As WSection)

        ' The phase count fixes the column count, so timeScheduler and its Phases must not be
        ' Nothing; with zero phases only the three date columns are drawn.
        Dim numberPhasesI As Integer = timeScheduler.Phases.Count

        Dim table As WTable = DirectCast(section.AddTable(), WTable)
        table.ResetCells(2, numberPhasesI + 3)
        table.TableFormat.LeftIndent = 0
        'inserimento data inizio lavori
        Dim cellInizioLavori As WTableCell = table(0, 0)
        cellInizioLavori.Width = 50
        cellInizioLavori.CellFormat.VerticalAlignment = VerticalAlignment.Middle
        ' Header cells share this light blue background, repeated for each date and phase header
        ' below.
        cellInizioLavori.CellFormat.BackColor = System.Drawing.Color.FromArgb(170, 203, 253)

        Dim paraDataInizio As WParagraph = DirectCast(cellInizioLavori.AddParagraph(), WParagraph)
        Dim labelInizioLavori As WTextRange = DirectCast(paraDataInizio.AppendText("data inizio lavori"), WTextRange)
        setBasicFont(labelInizioLavori, 8, False, False)

        Dim txtInizioLavori As WTextRange = DirectCast(cellInizioLavori.AddParagraph().AppendText("-------"), WTextRange)
        setBasicFont(txtInizioLavori, 8, False, False)
        Dim txtInizioLavori1 As WTextRange = DirectCast(cellInizioLavori.AddParagraph().AppendText("giorni"), WTextRange)
        setBasicFont(txtInizioLavori1, 8, False, False)

        'numeri giorni da data inizio
        Dim cellNumberInizioLavori As WTableCell = table(1, 0)
        cellNumberInizioLavori.CellFormat.VerticalAlignment = VerticalAlignment.Middle
        cellNumberInizioLavori.Width = 50

        Dim paraNumberDataInizio As WParagraph =
            DirectCast(cellNumberInizioLavori.AddParagraph(), WParagraph)
        ' Without a start date the value cell keeps only an empty paragraph; the insertion and end
        ' dates below behave the same way.
        If bs.StartDate.HasValue Then

            Dim txtnumberInizioLavori As WTextRange = DirectCast(paraNumberDataInizio.AppendText(
                        bs.StartDate.Value.ToString("dd/MM/yy")), WTextRange)
            setBasicFont(txtnumberInizioLavori, 8, False, False)

            Dim txtnumberInizioLavori1 As WTextRange =
                DirectCast(cellNumberInizioLavori.AddParagraph().AppendText("-------"), WTextRange)
            setBasicFont(txtnumberInizioLavori1, 8, False, False)

            Dim txtNumberDayStartDate As WTextRange =
            DirectCast(cellNumberInizioLavori.AddParagraph().AppendText(DateDiff(DateInterval.Day, bs.StartDate.Value, Now.Date)), WTextRange)
            setBasicFont(txtNumberDayStartDate, 8, False, False)

        End If


        'inserimento data inserimento 
        Dim cellInsertDate As WTableCell = table(0, 1)
        cellInsertDate.Width = 55
        cellInsertDate.CellFormat.VerticalAlignment = VerticalAlignment.Middle
        cellInsertDate.CellFormat.BackColor = System.Drawing.Color.FromArgb(170, 203, 253)

        Dim paraInsertDate As WParagraph = DirectCast(cellInsertDate.AddParagraph(), WParagraph)
        Dim labelInsertDate As WTextRange = DirectCast(paraInsertDate.AppendText("data inserimento"), WTextRange)
        setBasicFont(labelInsertDate, 8, False, False)

        Dim labelInsertDate1 As WTextRange = DirectCast(cellInsertDate.AddParagraph().AppendText("-------"), WTextRange)
        setBasicFont(labelInsertDate1, 8, False, False)
        Dim labelInsertDate2 As WTextRange = DirectCast(cellInsertDate.AddParagraph().AppendText("giorni"), WTextRange)
        setBasicFont(labelInsertDate2, 8, False, False)


        'numeri giorni da data inserimento
        Dim cellNumberInsertDate As WTableCell = table(1, 1)
        cellNumberInsertDate.CellFormat.VerticalAlignment = VerticalAlignment.Middle
        cellNumberInsertDate.Width = 55


        Dim paraNumberInsertDate As WParagraph =
            DirectCast(cellNumberInsertDate.AddParagraph(), WParagraph)

        If bs.InsertDate.HasValue Then

            Dim txtnumberInsertDate As WTextRange =
                            DirectCast(paraNumberInsertDate.AppendText(
                    bs.InsertDate.Value.ToString("dd/MM/yy")), WTextRange)
            setBasicFont(txtnumberInsertDate, 8, False, False)

            Dim txtnumberInsertDate1 As WTextRange = DirectCast(cellNumberInsertDate.AddParagraph().AppendText("-------"), WTextRange)
            setBasicFont(txtnumberInsertDate1, 8, False, False)

            Dim txtNumberDayInsertDate As WTextRange =
(DirectCast(cellNumberInsertDate.AddParagraph().AppendText(DateDiff(DateInterval.Day, bs.InsertDate.Value, Now.Date)), WTextRange))

            ' Day counts for the insertion and end dates turn red when positive, meaning the date
            ' is already past; today gives 0 and a future date a negative number, both in the
            ' default colour. The start-date count has no such check. setBasicFont runs afterwards
            ' but does not reset the colour.
            If (DateDiff(DateInterval.Day, bs.InsertDate.Value, Now.Date) > 0) Then txtNumberDayInsertDate.CharacterFormat.TextColor = System.Drawing.Color.Red

            setBasicFont(txtNumberDayInsertDate, 8, False, False)

        End If

        'inserimento data fine
        Dim cellEndDate As WTableCell = table(0, 2)
        cellEndDate.Width = 45
        cellEndDate.CellFormat.VerticalAlignment = VerticalAlignment.Middle
        cellEndDate.CellFormat.BackColor = System.Drawing.Color.FromArgb(170, 203, 253)

        Dim paraEndDate As WParagraph = DirectCast(cellEndDate.AddParagraph(), WParagraph)
        Dim labelInsertDate3 As WTextRange = DirectCast(paraEndDate.AppendText("data fine lavori"), WTextRange)
        setBasicFont(labelInsertDate3, 8, False, False)

        Dim labelInsertDate4 As WTextRange = DirectCast(cellEndDate.AddParagraph().AppendText("-------"), WTextRange)
        setBasicFont(labelInsertDate4, 8, False, False)
        Dim labelInsertDate5 As WTextRange = DirectCast(cellEndDate.AddParagraph().AppendText("giorni"), WTextRange)
        setBasicFont(labelInsertDate5, 8, False, False)


        'numeri giorni da data fine
        Dim cellNumberEndDate As WTableCell = table(1, 2)
        cellNumberEndDate.CellFormat.VerticalAlignment = VerticalAlignment.Middle
        cellNumberEndDate.Width = 45
        Dim paraNumberEndDate As WParagraph =
            DirectCast(cellNumberEndDate.AddParagraph(), WParagraph)

        If bs.EndDate.HasValue Then
            Dim txtNumberEndDate As WTextRange =
            DirectCast(paraNumberEndDate.AppendText(
                    bs.EndDate.Value.ToString("dd/MM/yy")), WTextRange)
            setBasicFont(txtNumberEndDate, 8, False, False)
            Dim txtNumberEndDate1 As WTextRange = DirectCast(cellNumberEndDate.AddParagraph().AppendText("-------"), WTextRange)
            setBasicFont(txtNumberEndDate1, 8, False, False)

            Dim txtNumberDayEndDate As WTextRange =
      DirectCast(cellNumberEndDate.AddParagraph().AppendText(DateDiff(DateInterval.Day, bs.EndDate.Value, Now.Date)), WTextRange)

            ' Example: an end date 5 days before today prints 5 in red, and one 5 days ahead
            ' prints -5 in the default colour.
            If (DateDiff(DateInterval.Day, bs.EndDate.Value, Now.Date) > 0) Then txtNumberDayEndDate.CharacterFormat.TextColor = System.Drawing.Color.Red
            setBasicFont(txtNumberDayEndDate, 8, False, False)

        End If


        'stabilisco la dimensione della fase
        Dim i As Integer = 3
        Dim sizePhase As Integer = 15
        ' The date columns take 50 + 55 + 45 = 150 points. At 15 points, 25 phases fill 375 for
        ' 525 in total, while 26 would need 540; from 26 phases on the width drops to 12, so 26
        ' phases take 312 for 462.
        If numberPhasesI >= 26 Then sizePhase = 12

        ' Phases are drawn in ascending Order; OrderBy is stable, so phases with equal Order keep
        ' their order from the Phases collection.
        For Each phase As PhaseWithStatus In timeScheduler.Phases.OrderBy(Function(x) x.Order)

            'descrizione fase
            Dim celDescScheduler As WTableCell = table(0, i)
            celDescScheduler.CellFormat.SamePaddingsAsTable = False
            celDescScheduler.CellFormat.Paddings.Left = 0.5
            celDescScheduler.Width = sizePhase
            ' Rotated text lets each description run up the 100-point-high header row instead of
            ' across the narrow column.
            celDescScheduler.CellFormat.TextDirection = TextDirection.VerticalBottomToTop
            celDescScheduler.CellFormat.VerticalAlignment = VerticalAlignment.Top
            celDescScheduler.CellFormat.BackColor = System.Drawing.Color.FromArgb(170, 203, 253)

            Dim paraCelDescScheduler As WParagraph = DirectCast(celDescScheduler.AddParagraph(), WParagraph)
            Dim txtDesc As WTextRange = DirectCast(paraCelDescScheduler.AppendText(phase.Description), WTextRange)

            setBasicFont(txtDesc, 8, False, False)
            paraCelDescScheduler.ParagraphFormat.HorizontalAlignment =
                HorizontalAlignment.Center

            'stato fase
            Dim cellStateScheduler As WTableCell = table(1, i)
            cellStateScheduler.CellFormat.SamePaddingsAsTable = False
            cellStateScheduler.CellFormat.Paddings.Left = 0.5

            cellStateScheduler.Width = sizePhase
            cellStateScheduler.CellFormat.VerticalAlignment = VerticalAlignment.Middle

            ' Status NA is drawn as an uncoloured cell with an X, which the legend's last pair
            ' labels "N.A.". Every other status is filled with its own Color.
            If (phase.Status.Id = PhaseStatus.StatusEnum.NA) Then

                Dim paraState As WParagraph = DirectCast(cellStateScheduler.AddParagraph(), WParagraph)
                Dim txtState As WTextRange = DirectCast(paraState.AppendText("X"), WTextRange)
                setBasicFont(txtState, 8, False, False)
            Else
                ' The status Color string is parsed as an HTML colour. The legend below uses fixed
                ' colour literals, so the chart and legend match only when statuses carry those
                ' same strings.
                cellStateScheduler.CellFormat.BackColor = ColorTranslator.FromHtml(phase.Status.Color)


            End If


            i += 1

        Next

        ' Fixed heights of 100 and 60 points; IsBreakAcrossPages = False on both rows keeps each
        ' row whole instead of splitting it at a page break.
        Dim row1 As WTableRow = table.Rows(0)
        row1.Height = 100
        Dim row2 As WTableRow = table.Rows(1)
        row2.Height = 60

        For Each row As WTableRow In table.Rows
            row.RowFormat.IsBreakAcrossPages = False
        Next

        ' Assigning to the ByVal parameter only adds an empty paragraph to the section, between
        ' the chart and the legend table; the caller's paragraph variable is unchanged.
        paragraph = DirectCast(section.AddParagraph(), WParagraph)



        ' Legend: one right-aligned, borderless row of eight cells forming four pairs of swatch
        ' and label; three swatches are filled with fixed colours, and the fourth is a bordered
        ' cell with an X labelled "N.A.".
        Dim tableLegend As IWTable = section.AddTable()
        tableLegend.ResetCells(1, 8)
        tableLegend.TableFormat.Borders.BorderType = BorderStyle.None
        tableLegend.TableFormat.
            HorizontalAlignment = RowAlignment.Right

        Dim box1legend As WTableCell = tableLegend(0, 0)
        box1legend.Width = 20
        box1legend.CellFormat.
            BackColor = ColorTranslator.
            FromHtml("#1bf71f")

        Dim dataBox1Legend As WTableCell = tableLegend(0, 1)
        dataBox1Legend.Width = 50
        dataBox1Legend.CellFormat.VerticalAlignment = VerticalAlignment.Middle
        Dim txtdataBox1Legend As IWParagraph = dataBox1Legend.AddParagraph()
        Dim dataBox1Legend2 As IWTextRange = txtdataBox1Legend.AppendText("Eseguito")
        setBasicFont(dataBox1Legend2, 8, False, False)

        Dim box2legend As WTableCell = tableLegend(0, 2)
        box2legend.Width = 20
        box2legend.CellFormat.
            BackColor = ColorTranslator.
            FromHtml("#f7e31b")

        Dim dataBox2Legend As WTableCell = tableLegend(0, 3)
        dataBox2Legend.Width = 50
        dataBox2Legend.CellFormat.VerticalAlignment = VerticalAlignment.Middle
        Dim txtdataBox2Legend As IWParagraph = dataBox2Legend.AddParagraph()
        Dim dataBox2Legend2 As IWTextRange = txtdataBox2Legend.AppendText("In corso")
        setBasicFont(dataBox2Legend2, 8, False, False)

        Dim box3legend As WTableCell = tableLegend(0, 4)
        box3legend.Width = 20
        box3legend.CellFormat.
            BackColor = ColorTranslator.
            FromHtml("#ff2222")
        Dim dataBox3Legend As WTableCell = tableLegend(0, 5)
        dataBox3Legend.Width = 60
        dataBox3Legend.CellFormat.VerticalAlignment = VerticalAlignment.Middle
        Dim txtdataBox3Legend As IWParagraph = dataBox3Legend.AddParagraph()
        Dim dataBox3Legend2 As IWTextRange = txtdataBox3Legend.AppendText("Da fare")
        setBasicFont(dataBox3Legend2, 8, False, False)


        Dim box4legend As WTableCell = tableLegend(0, 6)
        box4legend.Width = 20
        box4legend.CellFormat.Borders.BorderType = BorderStyle.Single
        box4legend.CellFormat.VerticalAlignment = VerticalAlignment.Middle
        Dim txtdataBox4Legend As IWParagraph = box4legend.AddParagraph()
        Dim dataBox4Legend2 As IWTextRange = txtdataBox4Legend.AppendText("X")
        setBasicFont(dataBox4Legend2, 8, False, False)

        Dim descripbox4legend As WTableCell = tableLegend(0, 7)
        descripbox4legend.Width = 40
        descripbox4legend.CellFormat.VerticalAlignment = VerticalAlignment.Middle
        Dim txtdescription As IWParagraph = descripbox4legend.AddParagraph()
        Dim txtdescription2 As IWTextRange = txtdescription.AppendText("N.A.")
        setBasicFont(txtdescription2, 8, False, False)

        Dim rowlegend As WTableRow = tableLegend.Rows(0)
        ' Fixing the row at 20 points makes the 20-point-wide swatches roughly square.
        rowlegend.Height = 20
    End Sub

    ''' <summary>
    ''' Lays out the photos two per row in a double-bordered table with 1-point padding. Each
    ''' 260-point cell holds the image, an empty paragraph and the 8 pt italic description, aligned
    ''' to the cell bottom. With an empty list the table is still added but gets no rows.
    ''' </summary>
    Private Sub photoTable(paragraph As WParagraph, section As WSection, foto As List(Of ReportAttachment))
        Dim table As WTable = DirectCast(section.AddTable(), WTable)
        table.TableFormat.Borders.BorderType = BorderStyle.Double
        table.TableFormat.Paddings.All = 1
        If (foto.Count > 0) Then


            Dim i As Integer = 0
            Dim row As WTableRow
            For Each report_attachment In foto
                ' Index 0 creates the first row, every later even index starts a new one, and odd
                ' indexes add a second cell to the current row. Example: five photos at indexes 0
                ' to 4 give rows [0,1], [2,3] and [4], the last holding a single cell.
                If (i = 0) Then
                    row = table.AddRow()
                End If

                If ((i <> 0) And (i Mod 2) = 0) Then
                    ' Passing False for the second argument adds the row without pre-created
                    ' cells, so the cells added by AddCell are the only ones in it.
                    row = table.AddRow(True, False)
                End If
                Dim cell = row.AddCell()
                cell.Width = 260
                Dim imm As Bitmap =
                    New Bitmap(report_attachment.Attachment.StreamFile)
                ' The height bound is SetDim(5000000) = 5000000 * 595 / 210, about 14166667 after
                ' CInt, so in practice only the 255-pixel width sets the scale. Example: a 1020 x
                ' 768 photo gets ratio 0.25 and becomes 255 x 192, and a 200-pixel-wide photo is
                ' enlarged to 255.
                imm = ScaleImage(imm, 255, CInt(SetDim(5000000)))
                Dim paragraphImage As WParagraph = DirectCast(cell.AddParagraph(), WParagraph)
                Dim picture1 As WPicture = DirectCast(paragraphImage.AppendPicture(imm), WPicture)
                paragraphImage.ParagraphFormat.HorizontalAlignment = HorizontalAlignment.Center

                cell.AddParagraph()

                Dim paradescrImage As WParagraph = DirectCast(cell.AddParagraph(), WParagraph)
                paradescrImage.ParagraphFormat.HorizontalAlignment = HorizontalAlignment.Center
                'commenti
                Dim descrImage As WTextRange =
                    DirectCast(paradescrImage.AppendText(report_attachment.
                        Description), 
                         WTextRange)
                setBasicFont(descrImage, 8, False, True)

                cell.CellFormat.VerticalAlignment = VerticalAlignment.Bottom


                i += 1
            Next

        End If
    End Sub
    ''' <summary>
    ''' Returns a new Bitmap scaled by one ratio, the smaller of maxWidth/width and
    ''' maxHeight/height, so the aspect ratio is kept and the result fits both bounds; ratios above
    ''' 1 enlarge. The / operator gives a Double, and CInt rounds to the nearest integer with halves
    ''' going to even. Example: 1000 x 600 into 255 x 255 gives ratios 0.255 and 0.425, hence 255 x
    ''' 153.
    ''' </summary>
    Private Function ScaleImage(ByVal image As Image, ByVal maxWidth As Integer, ByVal maxHeight As Integer) As Image
        Dim ratioX = maxWidth / image.Width
        Dim ratioY = maxHeight / image.Height
        Dim ratio = Math.Min(ratioX, ratioY)

        Dim newWidth = CInt(image.Width * ratio)
        Dim newHeight = CInt(image.Height * ratio)

        Dim newImage = New Bitmap(newWidth, newHeight)
        ' Using disposes the Graphics once the scaled copy is drawn; the input image is only read,
        ' and the returned bitmap is left to the caller.
        Using g = Graphics.FromImage(newImage)
            g.DrawImage(image, 0, 0, newWidth, newHeight)
        End Using

        Return newImage
    End Function

    ''' <summary>
    ''' Multiplies by 595 and divides by 210 in Single arithmetic; for example 210 gives 595 and 100
    ''' gives about 283.33.
    ''' </summary>
    Private Function SetDim(Millimetri As Single) As Single
        Return Millimetri * 595 / 210
    End Function


    ''' <summary>
    ''' Returns the week number within the month, counted from the month's first Monday with weeks
    ''' running Monday to Sunday; dates before that Monday are counted in the previous month's
    ''' weeks. Example: in a month starting on a Thursday, the first Monday is the 5th, so the 20th
    ''' gives (15 \ 7) + 1 = 3.
    ''' </summary>
    Public Function GetWeekOfMonth(time As DateTime) As Integer
        Dim target As Date = time
        Dim wDay As Date = New DateTime(target.Year, target.Month, 1)
        ' With Sunday as 0, (8 - DayOfWeek) Mod 7 is the number of days from the 1st to the first
        ' Monday: a Monday 1st gives 0, a Sunday 1st gives 1, a Saturday 1st gives 2, a Tuesday
        ' 1st gives 6.
        Dim firstMonday As Date = wDay.AddDays((8 - wDay.DayOfWeek) Mod 7)
        If firstMonday > target Then
            wDay = wDay.AddMonths(-1)
            ' A target before this month's first Monday can only be the 1st to the 6th, and it is
            ' measured from the previous month's first Monday, so the result can reach 6; e.g. a
            ' previous month of 31 days whose first Monday was the 1st puts the 6th 36 days later,
            ' giving 6.
            firstMonday = wDay.AddDays((8 - wDay.DayOfWeek) Mod 7)
        End If

        ' Whole days since the first Monday, divided by 7 with integer division, plus 1: days 0 to
        ' 6 are week 1 and days 7 to 13 week 2. A time of day on the target is dropped because
        ' TimeSpan.Days counts only whole days.
        Return ((target - firstMonday).Days \ 7) + 1
    End Function
End Class
