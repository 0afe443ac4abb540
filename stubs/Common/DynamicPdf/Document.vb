' Stands in for the commercial PDF library ceTe.DynamicPDF (Document, Page, PageList, Group,
' PageElement, PageSize, PageOrientation, TextAlign, VAlign), which no registry serves. Written from
' its caller src/PrintAtHomePdfGenerator.vb: CreatePdf builds a Document of Pages whose Elements are
' images, barcodes, text areas and rectangles, and hands the Document back; the web site then calls
' Draw (to a byte array, a stream or a file). The drawing is handed on to PDFsharp 6 (MIT, NuGet),
' QR codes to QRCoder (MIT, NuGet); see Fonts.vb for where fonts come from.
' Units are points (1/72 inch); x and y are measured from the top-left corner of the page's
' content area, i.e. inside the page margins, with y growing downwards, as in DynamicPDF.
' Document.AddLicense grants nothing: it records nothing and unlocks nothing.
Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Namespace ceTe.DynamicPDF

    Public Enum PageSize
        Letter
        A4
    End Enum

    Public Enum PageOrientation
        Portrait
        Landscape
    End Enum

    Public Enum TextAlign
        Left
        Center
        Right
    End Enum

    Public Enum VAlign
        Top
        Center
        Bottom
    End Enum

    ''' <summary>A PDF document: its pages and its information (title, author, creator).</summary>
    Public Class Document

        Public Property Title As String = ""
        Public Property Author As String = ""
        Public Property Creator As String = ""
        Public ReadOnly Property Pages As New PageList()

        ''' <summary>Accepts a licence key and does nothing with it: this stand-in needs none.</summary>
        Public Shared Sub AddLicense(licenseKey As String)
        End Sub

        ''' <summary>Draws the document and returns the PDF file's bytes.</summary>
        Public Function Draw() As Byte()
            Using buffer As New MemoryStream()
                Draw(buffer)
                Return buffer.ToArray()
            End Using
        End Function

        ''' <summary>Draws the document as a PDF file.</summary>
        Public Sub Draw(filePath As String)
            Using file As New FileStream(filePath, FileMode.Create, FileAccess.Write, FileShare.None)
                Draw(file)
            End Using
        End Sub

        ''' <summary>Draws the document into the stream (left open).</summary>
        Public Sub Draw(stream As Stream)
            If stream Is Nothing Then Throw New ArgumentNullException(NameOf(stream))
            If Pages.Count = 0 Then Throw New InvalidOperationException("The document has no pages.")
            FontFiles.EnsureResolver()
            Using pdf As New PdfDocument()
                pdf.Info.Title = If(Title, "")
                pdf.Info.Author = If(Author, "")
                pdf.Info.Creator = If(Creator, "")
                For Each page As Page In Pages
                    Dim pdfPage As PdfPage = pdf.AddPage()
                    pdfPage.Width = XUnit.FromPoint(page.Width)
                    pdfPage.Height = XUnit.FromPoint(page.Height)
                    Using gfx As XGraphics = XGraphics.FromPdfPage(pdfPage)
                        ' Elements are placed inside the margins.
                        gfx.TranslateTransform(page.Margin, page.Margin)
                        For Each element As PageElement In page.Elements
                            Dim state As XGraphicsState = gfx.Save()
                            element.DrawOn(gfx)
                            gfx.Restore(state)
                        Next
                    End Using
                Next
                pdf.Save(stream, False)
            End Using
        End Sub

    End Class

    ''' <summary>The pages of a document, in order.</summary>
    Public Class PageList
        Implements IEnumerable(Of Page)

        Private ReadOnly _pages As New List(Of Page)

        Public Sub Add(page As Page)
            If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))
            _pages.Add(page)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _pages.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Page
            Get
                Return _pages(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Page) Implements IEnumerable(Of Page).GetEnumerator
            Return _pages.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _pages.GetEnumerator()
        End Function

    End Class

    ''' <summary>One page: its size in points, its margin and its elements (drawn in the order added).</summary>
    Public Class Page

        Public ReadOnly Property Elements As New Group()
        Public ReadOnly Property Width As Single
        Public ReadOnly Property Height As Single
        Public ReadOnly Property Margin As Single

        ''' <summary>A Letter page, portrait, with margins of 50 points.</summary>
        Public Sub New()
            Me.New(PageSize.Letter, PageOrientation.Portrait, 50)
        End Sub

        Public Sub New(size As PageSize)
            Me.New(size, PageOrientation.Portrait, 50)
        End Sub

        Public Sub New(size As PageSize, orientation As PageOrientation)
            Me.New(size, orientation, 50)
        End Sub

        Public Sub New(size As PageSize, orientation As PageOrientation, margins As Single)
            Dim w, h As Single
            Select Case size
                Case PageSize.A4
                    w = 595.28F : h = 841.89F
                Case Else
                    w = 612 : h = 792
            End Select
            If orientation = PageOrientation.Landscape Then
                Width = h : Height = w
            Else
                Width = w : Height = h
            End If
            Margin = Math.Max(0, margins)
        End Sub

    End Class

    ''' <summary>The elements of a page.</summary>
    Public Class Group
        Implements IEnumerable(Of PageElement)

        Private ReadOnly _elements As New List(Of PageElement)

        Public Sub Add(element As PageElement)
            If element Is Nothing Then Throw New ArgumentNullException(NameOf(element))
            _elements.Add(element)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _elements.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As PageElement
            Get
                Return _elements(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of PageElement) Implements IEnumerable(Of PageElement).GetEnumerator
            Return _elements.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _elements.GetEnumerator()
        End Function

    End Class

    ''' <summary>Something drawn on a page at (X, Y), turned by Angle degrees clockwise about that point.</summary>
    Public MustInherit Class PageElement

        Public Property X As Single
        Public Property Y As Single
        Public Property Angle As Single

        Protected Sub New(x As Single, y As Single)
            Me.X = x
            Me.Y = y
        End Sub

        Friend Sub DrawOn(gfx As XGraphics)
            If Angle <> 0 Then gfx.RotateAtTransform(Angle, New XPoint(X, Y))
            Draw(gfx)
        End Sub

        ''' <summary>Draws the element; the graphics state is restored afterwards.</summary>
        Friend MustOverride Sub Draw(gfx As XGraphics)

    End Class

End Namespace
