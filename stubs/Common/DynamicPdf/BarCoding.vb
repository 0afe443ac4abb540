' Stands in for the barcodes of the commercial PDF library ceTe.DynamicPDF
' (ceTe.DynamicPDF.PageElements.BarCoding: BarCode, Code39, QrCode), which no registry serves.
' Written from src/PrintAtHomePdfGenerator.vb BuildPdfBarcodes:
'   New Code39(value, x, y, height, widthRatio)  a Code 39 barcode; the fifth argument (the
'       template's widthRatio) is the width of a narrow bar in points (0 or less: 1 point); wide bars
'       and the gap between characters are 3 and 1 narrow bars; the value is drawn beneath (ShowText).
'   New QrCode(value, x, y, height)   a QR code (error correction M) whose dark square is height
'       points wide (0 or less: 2 points a module); the matrix comes from QRCoder.
' Both are drawn as filled rectangles with PDFsharp, top-left corner at (X, Y).
Imports PdfSharp.Drawing
Imports QRCoder

Namespace ceTe.DynamicPDF.PageElements.BarCoding

    Public MustInherit Class BarCode
        Inherits PageElement

        Public Property Value As String
        Public Property Height As Single
        Public Property Color As Color = Grayscale.Black

        Protected Sub New(value As String, x As Single, y As Single, height As Single)
            MyBase.New(x, y)
            Me.Value = If(value, "")
            Me.Height = height
        End Sub

        ''' <summary>The barcode's width in points.</summary>
        Public MustOverride Function GetSymbolWidth() As Single

    End Class

    Public Class Code39
        Inherits BarCode

        ' Each character: 9 elements (bar, space, bar, ...); "1" marks a wide one.
        Private Shared ReadOnly Patterns As New Dictionary(Of Char, String) From {
            {"0"c, "000110100"}, {"1"c, "100100001"}, {"2"c, "001100001"}, {"3"c, "101100000"},
            {"4"c, "000110001"}, {"5"c, "100110000"}, {"6"c, "001110000"}, {"7"c, "000100101"},
            {"8"c, "100100100"}, {"9"c, "001100100"}, {"A"c, "100001001"}, {"B"c, "001001001"},
            {"C"c, "101001000"}, {"D"c, "000011001"}, {"E"c, "100011000"}, {"F"c, "001011000"},
            {"G"c, "000001101"}, {"H"c, "100001100"}, {"I"c, "001001100"}, {"J"c, "000011100"},
            {"K"c, "100000011"}, {"L"c, "001000011"}, {"M"c, "101000010"}, {"N"c, "000010011"},
            {"O"c, "100010010"}, {"P"c, "001010010"}, {"Q"c, "000000111"}, {"R"c, "100000110"},
            {"S"c, "001000110"}, {"T"c, "000010110"}, {"U"c, "110000001"}, {"V"c, "011000001"},
            {"W"c, "111000000"}, {"X"c, "010010001"}, {"Y"c, "110010000"}, {"Z"c, "011010000"},
            {"-"c, "010000101"}, {"."c, "110000100"}, {" "c, "011000100"}, {"$"c, "010101000"},
            {"/"c, "010100010"}, {"+"c, "010001010"}, {"%"c, "000101010"}, {"*"c, "010010100"}}

        Private Const WIDE As Single = 3

        ''' <summary>Width of a narrow bar, in points.</summary>
        Public Property XDimension As Single
        ''' <summary>Draws the value beneath the bars.</summary>
        Public Property ShowText As Boolean = True
        Public Property FontSize As Single = 8

        ''' <summary>Lower-case letters are taken as capitals; other characters that Code 39 lacks throw ArgumentException.</summary>
        Public Sub New(value As String, x As Single, y As Single, height As Single, xDimension As Single)
            MyBase.New(If(value, "").ToUpperInvariant(), x, y, height)
            Me.XDimension = If(xDimension > 0, xDimension, 1)
            For Each c In Me.Value
                If c = "*"c OrElse Not Patterns.ContainsKey(c) Then
                    Throw New ArgumentException("Code 39 cannot show the character '" & c & "' of '" & value & "'.", NameOf(value))
                End If
            Next
        End Sub

        Public Sub New(value As String, x As Single, y As Single, height As Single)
            Me.New(value, x, y, height, 1)
        End Sub

        Private Function Encoded() As String
            Return "*" & Value & "*"
        End Function

        Public Overrides Function GetSymbolWidth() As Single
            ' Per character: 6 narrow and 3 wide elements, then a narrow gap (none after the last).
            Dim count As Integer = Encoded().Length
            Return XDimension * (count * (6 + 3 * WIDE) + (count - 1))
        End Function

        Friend Overrides Sub Draw(gfx As XGraphics)
            Dim brush As New XSolidBrush(Color.ToXColor())
            Dim left As Double = X
            Dim text As String = Encoded()
            For i As Integer = 0 To text.Length - 1
                Dim pattern As String = Patterns(text(i))
                For e As Integer = 0 To 8
                    Dim w As Double = XDimension * If(pattern(e) = "1"c, WIDE, 1)
                    If e Mod 2 = 0 Then gfx.DrawRectangle(brush, left, Y, w, Height)
                    left += w
                Next
                left += XDimension
            Next
            If ShowText AndAlso Value.Length > 0 Then
                Dim xfont As XFont = ceTe.DynamicPDF.Font.Helvetica.ToXFont(FontSize)
                Dim textWidth As Double = gfx.MeasureString(Value, xfont).Width
                gfx.DrawString(Value, xfont, brush, X + (GetSymbolWidth() - textWidth) / 2, Y + Height + 1, XStringFormats.TopLeft)
            End If
        End Sub

    End Class

    Public Class QrCode
        Inherits BarCode

        Private ReadOnly _modules As List(Of BitArray)
        Private Const QUIET As Integer = 4

        ''' <summary>The value as a QR code whose dark square is size points wide (0 or less: 2 points a module).</summary>
        Public Sub New(value As String, x As Single, y As Single, size As Single)
            MyBase.New(value, x, y, size)
            Using generator As New QRCodeGenerator()
                Using data As QRCodeData = generator.CreateQrCode(Me.Value, QRCodeGenerator.ECCLevel.M)
                    _modules = data.ModuleMatrix.Select(Function(row) New BitArray(row)).ToList()
                End Using
            End Using
        End Sub

        Public Sub New(value As String, x As Single, y As Single)
            Me.New(value, x, y, 0)
        End Sub

        ''' <summary>Modules a side, without the quiet zone.</summary>
        Private ReadOnly Property ModuleCount As Integer
            Get
                Return _modules.Count - 2 * QUIET
            End Get
        End Property

        Private ReadOnly Property ModuleSize As Double
            Get
                Return If(Height > 0, Height / ModuleCount, 2.0)
            End Get
        End Property

        Public Overrides Function GetSymbolWidth() As Single
            Return CSng(ModuleSize * ModuleCount)
        End Function

        Friend Overrides Sub Draw(gfx As XGraphics)
            Dim brush As New XSolidBrush(Color.ToXColor())
            Dim size As Double = ModuleSize
            Dim n As Integer = ModuleCount
            For r As Integer = 0 To n - 1
                Dim row As BitArray = _modules(r + QUIET)
                Dim c As Integer = 0
                While c < n
                    If row(c + QUIET) Then
                        ' One rectangle for each run of dark modules, a hair taller and wider so no seams show.
                        Dim start As Integer = c
                        While c < n AndAlso row(c + QUIET)
                            c += 1
                        End While
                        gfx.DrawRectangle(brush, X + start * size, Y + r * size, (c - start) * size + 0.01, size + 0.01)
                    Else
                        c += 1
                    End If
                End While
            Next
        End Sub

    End Class

End Namespace
