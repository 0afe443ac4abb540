' Stands in for the page elements of the commercial PDF library ceTe.DynamicPDF
' (ceTe.DynamicPDF.PageElements: TextArea, Image, Rectangle), which no registry serves. Written from
' src/PrintAtHomePdfGenerator.vb (BuildPdfImages, BuildPdfTextAreas); drawn with PDFsharp.
Imports System.IO
Imports PdfSharp.Drawing

Namespace ceTe.DynamicPDF.PageElements

    ''' <summary>
    ''' Text in a box: broken into lines at line breaks and between words to fit Width, each line
    ''' placed by Align, the block placed in the box by VAlign. Lines that do not fit in Height are
    ''' left out (when Height is 0 or less, none are). Leading is 1.2 times the font size.
    ''' </summary>
    Public Class TextArea
        Inherits PageElement

        Public Property Text As String
        Public Property Width As Single
        Public Property Height As Single
        Public Property Font As Font
        Public Property FontSize As Single
        Public Property TextColor As Color
        Public Property Align As TextAlign = ceTe.DynamicPDF.TextAlign.Left
        Public Property VAlign As ceTe.DynamicPDF.VAlign = ceTe.DynamicPDF.VAlign.Top

        Public Sub New(text As String, x As Single, y As Single, width As Single, height As Single, font As Font, fontSize As Single, textColor As Color)
            MyBase.New(x, y)
            Me.Text = text
            Me.Width = width
            Me.Height = height
            Me.Font = If(font, ceTe.DynamicPDF.Font.Helvetica)
            Me.FontSize = fontSize
            Me.TextColor = If(textColor, Grayscale.Black)
        End Sub

        Public Sub New(text As String, x As Single, y As Single, width As Single, height As Single)
            Me.New(text, x, y, width, height, ceTe.DynamicPDF.Font.Helvetica, 12, Grayscale.Black)
        End Sub

        Friend Overrides Sub Draw(gfx As XGraphics)
            If String.IsNullOrEmpty(Text) Then Return
            Dim size As Single = If(FontSize > 0, FontSize, 12)
            Dim xfont As XFont = Font.ToXFont(size)
            Dim brush As New XSolidBrush(TextColor.ToXColor())
            Dim leading As Double = size * 1.2
            Dim lines As List(Of String) = BreakLines(gfx, xfont)

            If Height > 0 Then
                Dim fit As Integer = CInt(Math.Floor((Height + (leading - size) + 0.001) / leading))
                If fit < lines.Count Then lines.RemoveRange(Math.Max(0, fit), lines.Count - Math.Max(0, fit))
            End If
            If lines.Count = 0 Then Return

            Dim blockHeight As Double = (lines.Count - 1) * leading + size
            Dim top As Double = Y
            If Height > 0 Then
                Select Case VAlign
                    Case ceTe.DynamicPDF.VAlign.Center
                        top = Y + (Height - blockHeight) / 2
                    Case ceTe.DynamicPDF.VAlign.Bottom
                        top = Y + Height - blockHeight
                End Select
            End If

            For i As Integer = 0 To lines.Count - 1
                Dim line As String = lines(i)
                Dim lineWidth As Double = If(line.Length = 0, 0, gfx.MeasureString(line, xfont).Width)
                Dim left As Double = X
                If Width > 0 Then
                    Select Case Align
                        Case ceTe.DynamicPDF.TextAlign.Center
                            left = X + (Width - lineWidth) / 2
                        Case ceTe.DynamicPDF.TextAlign.Right
                            left = X + Width - lineWidth
                    End Select
                End If
                If line.Length > 0 Then
                    gfx.DrawString(line, xfont, brush, left, top + i * leading, XStringFormats.TopLeft)
                End If
            Next
        End Sub

        ' Lines as drawn: split at line breaks, then between words (or inside a word too long for a line).
        Private Function BreakLines(gfx As XGraphics, xfont As XFont) As List(Of String)
            Dim result As New List(Of String)
            Dim paragraphs As String() = Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
            For Each paragraph In paragraphs
                If Width <= 0 Then
                    result.Add(paragraph)
                    Continue For
                End If
                Dim words As String() = paragraph.Split(" "c)
                Dim current As String = Nothing
                For Each word In words
                    Dim candidate As String = If(current Is Nothing, word, current & " " & word)
                    If gfx.MeasureString(candidate, xfont).Width <= Width + 0.01 Then
                        current = candidate
                        Continue For
                    End If
                    If current IsNot Nothing Then result.Add(current)
                    current = word
                    ' A word wider than the line is cut into pieces that fit.
                    While current.Length > 1 AndAlso gfx.MeasureString(current, xfont).Width > Width + 0.01
                        Dim cut As Integer = current.Length - 1
                        While cut > 1 AndAlso gfx.MeasureString(current.Substring(0, cut), xfont).Width > Width + 0.01
                            cut -= 1
                        End While
                        result.Add(current.Substring(0, cut))
                        current = current.Substring(cut)
                    End While
                Next
                result.Add(If(current, ""))
            Next
            Return result
        End Function

    End Class

    ''' <summary>
    ''' A picture from a file (JPEG, PNG or BMP), its top-left corner at (X, Y). Its size is the
    ''' picture's own (by its resolution) times the scale, unless Width or Height are set.
    ''' </summary>
    Public Class Image
        Inherits PageElement

        Private ReadOnly _image As XImage
        Private _width As Single
        Private _height As Single

        Public ReadOnly Property FilePath As String

        Public Sub New(filePath As String, x As Single, y As Single, scale As Single)
            MyBase.New(x, y)
            If Not File.Exists(filePath) Then Throw New FileNotFoundException("Image file not found: " & filePath, filePath)
            Me.FilePath = filePath
            ' Read into memory, so the file is not held open.
            _image = XImage.FromStream(New MemoryStream(File.ReadAllBytes(filePath)))
            If scale <= 0 Then scale = 1
            _width = CSng(_image.PointWidth * scale)
            _height = CSng(_image.PointHeight * scale)
        End Sub

        Public Sub New(filePath As String, x As Single, y As Single)
            Me.New(filePath, x, y, 1)
        End Sub

        Public Property Width As Single
            Get
                Return _width
            End Get
            Set(value As Single)
                _width = value
            End Set
        End Property

        Public Property Height As Single
            Get
                Return _height
            End Get
            Set(value As Single)
                _height = value
            End Set
        End Property

        Friend Overrides Sub Draw(gfx As XGraphics)
            If _width <= 0 OrElse _height <= 0 Then Return
            gfx.DrawImage(_image, X, Y, _width, _height)
        End Sub

    End Class

    ''' <summary>The outline of a box (and its inside when FillColor is set).</summary>
    Public Class Rectangle
        Inherits PageElement

        Public Property Width As Single
        Public Property Height As Single
        Public Property BorderColor As Color
        Public Property BorderWidth As Single = 1
        Public Property FillColor As Color

        Public Sub New(x As Single, y As Single, width As Single, height As Single, borderColor As Color)
            MyBase.New(x, y)
            Me.Width = width
            Me.Height = height
            Me.BorderColor = If(borderColor, Grayscale.Black)
        End Sub

        Public Sub New(x As Single, y As Single, width As Single, height As Single)
            Me.New(x, y, width, height, Grayscale.Black)
        End Sub

        Friend Overrides Sub Draw(gfx As XGraphics)
            If FillColor IsNot Nothing Then
                gfx.DrawRectangle(New XSolidBrush(FillColor.ToXColor()), X, Y, Width, Height)
            End If
            If BorderColor IsNot Nothing AndAlso BorderWidth > 0 Then
                gfx.DrawRectangle(New XPen(BorderColor.ToXColor(), BorderWidth), X, Y, Width, Height)
            End If
        End Sub

    End Class

End Namespace
