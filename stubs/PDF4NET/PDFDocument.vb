' Stand-in for the PDF library that PdfManager uses (document and pages), written on PDFsharp.
Namespace O2S.Components.PDF4NET

    Public Enum PDFPageSize
        A4
    End Enum

    ''' <summary>PDF version; the value is the version number times ten.</summary>
    Public Enum PDFVersion
        V1_3 = 13
    End Enum

    Public Class PDFDocumentInformation
        Public Property Author As String
        Public Property Creator As String
        Public Property CreationDate As Date
    End Class

    Public Class PDFViewerPreferences
        Public Property HideToolbar As Boolean
        Public Property HideMenubar As Boolean
        Public Property HideWindowUI As Boolean
    End Class

    ''' <summary>
    ''' A document whose pages are drawn through their Canvas and written out by Save.
    ''' </summary>
    Public Class PDFDocument
        Private ReadOnly document As New Global.PdfSharp.Pdf.PdfDocument
        Private ReadOnly pageList As New List(Of PDFPage)

        ''' <summary>Licence key; only kept.</summary>
        Public Property SerialNumber As String
        Public Property PageSize As PDFPageSize = PDFPageSize.A4
        Public Property PDFVersion As PDFVersion = PDFVersion.V1_3
        Public Property DocumentInformation As New PDFDocumentInformation
        Public Property ViewerPreferences As New PDFViewerPreferences

        Public ReadOnly Property Pages As IReadOnlyList(Of PDFPage)
            Get
                Return pageList
            End Get
        End Property

        ''' <summary>Appends a page of the document's PageSize.</summary>
        Public Function AddPage() As PDFPage
            Dim page = document.AddPage()
            page.Size = [Enum].Parse(Of Global.PdfSharp.PageSize)(PageSize.ToString())
            Dim result As New PDFPage(page)
            pageList.Add(result)
            Return result
        End Function

        ''' <summary>Writes the PDF to the stream and leaves the stream open.</summary>
        Public Sub Save(stream As System.IO.Stream)
            For Each page In pageList
                page.Canvas.Close()
            Next
            document.Version = PDFVersion
            document.Info.Author = If(DocumentInformation.Author, "")
            document.Info.Creator = If(DocumentInformation.Creator, "")
            document.Info.CreationDate = DocumentInformation.CreationDate
            document.ViewerPreferences.HideToolbar = ViewerPreferences.HideToolbar
            document.ViewerPreferences.HideMenubar = ViewerPreferences.HideMenubar
            document.ViewerPreferences.HideWindowUI = ViewerPreferences.HideWindowUI
            document.Save(stream, False)
        End Sub
    End Class

    ''' <summary>
    ''' A page of a document, or, made with New, a page outside any document that can only measure.
    ''' </summary>
    Public Class PDFPage
        Public ReadOnly Property Canvas As Graphics.PDFCanvas

        Public Sub New()
            Canvas = New Graphics.PDFCanvas(Nothing)
        End Sub

        Friend Sub New(page As Global.PdfSharp.Pdf.PdfPage)
            Canvas = New Graphics.PDFCanvas(page)
        End Sub
    End Class

End Namespace
