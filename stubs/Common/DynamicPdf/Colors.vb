' Stands in for the colours of the commercial PDF library ceTe.DynamicPDF (Color, Grayscale,
' RgbColor, WebColor), which no registry serves. Written from src/PrintAtHomePdfGenerator.vb
' (Grayscale.Black, New WebColor(templateColour)); handed on to PDFsharp's XColor.
Imports System.Globalization
Imports PdfSharp.Drawing

Namespace ceTe.DynamicPDF

    Public MustInherit Class Color
        Friend MustOverride Function ToXColor() As XColor
    End Class

    ''' <summary>A grey level from 0 (black) to 1 (white).</summary>
    Public Class Grayscale
        Inherits Color

        Public ReadOnly Property Level As Single

        Public Sub New(level As Single)
            Me.Level = Math.Max(0, Math.Min(1, level))
        End Sub

        Public Shared ReadOnly Property Black As Grayscale = New Grayscale(0)
        Public Shared ReadOnly Property White As Grayscale = New Grayscale(1)

        Friend Overrides Function ToXColor() As XColor
            Dim v As Integer = CInt(Math.Round(Level * 255))
            Return XColor.FromArgb(v, v, v)
        End Function
    End Class

    ''' <summary>A colour of red, green and blue parts, each from 0 to 1.</summary>
    Public Class RgbColor
        Inherits Color

        Public ReadOnly Property Red As Single
        Public ReadOnly Property Green As Single
        Public ReadOnly Property Blue As Single

        Public Sub New(red As Single, green As Single, blue As Single)
            Me.Red = Math.Max(0, Math.Min(1, red))
            Me.Green = Math.Max(0, Math.Min(1, green))
            Me.Blue = Math.Max(0, Math.Min(1, blue))
        End Sub

        Friend Overrides Function ToXColor() As XColor
            Return XColor.FromArgb(CInt(Math.Round(Red * 255)), CInt(Math.Round(Green * 255)), CInt(Math.Round(Blue * 255)))
        End Function
    End Class

    ''' <summary>
    ''' A colour written as on the web: "#RRGGBB", "RRGGBB", "#RGB" or a colour name such as "red"
    ''' or "navy". Anything else throws FormatException.
    ''' </summary>
    Public Class WebColor
        Inherits RgbColor

        Public Sub New(webColor As String)
            MyBase.New(Parse(webColor)(0), Parse(webColor)(1), Parse(webColor)(2))
        End Sub

        Private Shared Function Parse(text As String) As Single()
            Dim value As String = If(text, "").Trim()
            Dim hex As String = value.TrimStart("#"c)
            If hex.Length = 3 AndAlso IsHex(hex) Then
                hex = New String({hex(0), hex(0), hex(1), hex(1), hex(2), hex(2)})
            End If
            If hex.Length = 6 AndAlso IsHex(hex) Then
                Return {Integer.Parse(hex.Substring(0, 2), NumberStyles.HexNumber) / 255.0F,
                        Integer.Parse(hex.Substring(2, 2), NumberStyles.HexNumber) / 255.0F,
                        Integer.Parse(hex.Substring(4, 2), NumberStyles.HexNumber) / 255.0F}
            End If
            Dim named As Integer = 0
            If Not value.StartsWith("#") AndAlso NamedColours.TryGetValue(value, named) Then
                Return {((named >> 16) And &HFF) / 255.0F, ((named >> 8) And &HFF) / 255.0F, (named And &HFF) / 255.0F}
            End If
            Throw New FormatException("Not a web colour: '" & text & "'.")
        End Function

        Private Shared Function IsHex(text As String) As Boolean
            Return text.All(Function(c) Uri.IsHexDigit(c))
        End Function

        ' The sixteen HTML colour names and a few common others.
        Private Shared ReadOnly NamedColours As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
            {"black", &H0}, {"silver", &HC0C0C0}, {"gray", &H808080}, {"grey", &H808080}, {"white", &HFFFFFF},
            {"maroon", &H800000}, {"red", &HFF0000}, {"purple", &H800080}, {"fuchsia", &HFF00FF},
            {"green", &H8000}, {"lime", &HFF00}, {"olive", &H808000}, {"yellow", &HFFFF00},
            {"navy", &H80}, {"blue", &HFF}, {"teal", &H8080}, {"aqua", &HFFFF},
            {"orange", &HFFA500}, {"darkgray", &HA9A9A9}, {"darkgrey", &HA9A9A9}, {"lightgray", &HD3D3D3},
            {"lightgrey", &HD3D3D3}, {"darkred", &H8B0000}, {"darkblue", &H8B}, {"darkgreen", &H6400},
            {"gold", &HFFD700}, {"brown", &HA52A2A}, {"pink", &HFFC0CB}, {"cyan", &HFFFF}, {"magenta", &HFF00FF}}
    End Class

End Namespace
