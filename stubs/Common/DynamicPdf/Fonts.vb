' Stands in for the fonts of the commercial PDF library ceTe.DynamicPDF (Font with its built-in
' fonts, and ceTe.DynamicPDF.Text.OpenTypeFont), which no registry serves. Written from
' src/PrintAtHomePdfGenerator.vb: New OpenTypeFont("<truetypefont>.ttf") and the CJK fonts
' Font.SinoTypeSongLight, MonotypeHeiMedium, HeiseiKakuGothicW5, HanyangSystemsGothicMedium.
'
' Every font is a TrueType file (.ttf, .ttc, or .otf with TrueType outlines: PDFsharp reads no CFF). FontFiles is the font resolver that PDFsharp 6 needs off
' Windows: it finds a file by name, looking in this order
'   1. the name as a path (absolute, or relative to the working folder);
'   2. <CALREVEL_ROOT>/Fonts, then the system's font folders (Windows' Fonts folder,
'      /usr/share/fonts, /usr/local/share/fonts, ~/.fonts, ~/.local/share/fonts), by file name,
'      ignoring case;
'   3. a free look-alike: Arial/Helvetica-like names -> Liberation Sans or DejaVu Sans, Times-like ->
'      Liberation Serif or DejaVu Serif, Courier-like -> Liberation Mono or DejaVu Sans Mono
'      (bold where the name says so);
'   4. DejaVu Sans, else any TrueType file found.
' The built-in CJK fonts look for a free CJK TrueType file (Droid Sans Fallback, WenQuanYi, Noto CJK,
' IPA, Nanum, UnDotum); without one they fall back as in 4 and CJK characters show as missing glyphs.
' On Debian: apt-get install fonts-dejavu-core (and fonts-droid-fallback for CJK).
Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Namespace ceTe.DynamicPDF

    ''' <summary>A font: which file draws it.</summary>
    Public MustInherit Class Font

        ''' <summary>The font file's full path, found when first needed.</summary>
        Friend MustOverride Function ResolveFile() As String

        Private _xFonts As New Dictionary(Of Double, XFont)

        ''' <summary>The PDFsharp font of this file at this size.</summary>
        Friend Function ToXFont(size As Single) As XFont
            If size <= 0 Then size = 12
            SyncLock _xFonts
                Dim found As XFont = Nothing
                If Not _xFonts.TryGetValue(size, found) Then
                    FontFiles.EnsureResolver()
                    found = New XFont(FontFiles.FamilyNameFor(ResolveFile()), size, XFontStyleEx.Regular, New XPdfFontOptions(PdfFontEncoding.Unicode))
                    _xFonts(size) = found
                End If
                Return found
            End SyncLock
        End Function

        Public Shared ReadOnly Property Helvetica As Font = New NamedFont("Helvetica", "Helvetica.ttf")
        Public Shared ReadOnly Property HelveticaBold As Font = New NamedFont("Helvetica-Bold", "Helvetica-Bold.ttf")
        Public Shared ReadOnly Property TimesRoman As Font = New NamedFont("Times-Roman", "Times.ttf")
        Public Shared ReadOnly Property Courier As Font = New NamedFont("Courier", "Courier.ttf")

        ''' <summary>Simplified Chinese.</summary>
        Public Shared ReadOnly Property SinoTypeSongLight As Font = New NamedFont("SinoTypeSongLight", FontFiles.ChineseCandidates)
        ''' <summary>Traditional Chinese.</summary>
        Public Shared ReadOnly Property MonotypeHeiMedium As Font = New NamedFont("MonotypeHeiMedium", FontFiles.ChineseCandidates)
        ''' <summary>Japanese.</summary>
        Public Shared ReadOnly Property HeiseiKakuGothicW5 As Font = New NamedFont("HeiseiKakuGothicW5", FontFiles.JapaneseCandidates)
        ''' <summary>Korean.</summary>
        Public Shared ReadOnly Property HanyangSystemsGothicMedium As Font = New NamedFont("HanyangSystemsGothicMedium", FontFiles.KoreanCandidates)

        ''' <summary>A built-in font: the first of its candidate files that exists, else a look-alike.</summary>
        Private Class NamedFont
            Inherits Font

            Private ReadOnly _name As String
            Private ReadOnly _candidates As String()
            Private _file As String

            Public Sub New(name As String, ParamArray candidates As String())
                _name = name
                _candidates = candidates
            End Sub

            Friend Overrides Function ResolveFile() As String
                If _file Is Nothing Then _file = FontFiles.Find(_candidates)
                Return _file
            End Function

            Public Overrides Function ToString() As String
                Return _name
            End Function
        End Class

    End Class

    ''' <summary>
    ''' Finds font files and serves them to PDFsharp. A family name of the form "file:&lt;full path&gt;"
    ''' stands for that file.
    ''' </summary>
    Friend NotInheritable Class FontFiles
        Implements IFontResolver

        Private Const FILE_PREFIX As String = "file:"

        Friend Shared ReadOnly ChineseCandidates As String() = {"DroidSansFallbackFull.ttf", "DroidSansFallback.ttf", "wqy-microhei.ttc", "wqy-zenhei.ttc"}
        Friend Shared ReadOnly JapaneseCandidates As String() = {"ipag.ttf", "ipagp.ttf", "ipaexg.ttf", "DroidSansFallbackFull.ttf", "DroidSansFallback.ttf"}
        Friend Shared ReadOnly KoreanCandidates As String() = {"NanumGothic.ttf", "UnDotum.ttf", "DroidSansFallbackFull.ttf", "DroidSansFallback.ttf"}

        Private Shared ReadOnly _instance As New FontFiles()
        Private Shared ReadOnly _lock As New Object()
        Private Shared _index As Dictionary(Of String, String)
        Private Shared ReadOnly _bytes As New Dictionary(Of String, Byte())(StringComparer.Ordinal)
        Private Shared _installed As Boolean

        ''' <summary>Makes PDFsharp ask this resolver (as its resolver, or as its fallback when the host set one).</summary>
        Friend Shared Sub EnsureResolver()
            SyncLock _lock
                If _installed Then Return
                If GlobalFontSettings.FontResolver Is Nothing Then
                    GlobalFontSettings.FontResolver = _instance
                ElseIf GlobalFontSettings.FontResolver IsNot _instance AndAlso GlobalFontSettings.FallbackFontResolver Is Nothing Then
                    GlobalFontSettings.FallbackFontResolver = _instance
                End If
                _installed = True
            End SyncLock
        End Sub

        Friend Shared Function FamilyNameFor(fullPath As String) As String
            Return FILE_PREFIX & fullPath
        End Function

        ''' <summary>The full path of the font file that name stands for (see the top of this file).</summary>
        Friend Shared Function Find(ParamArray names As String()) As String
            For Each name In names
                Dim exact As String = FindExact(name)
                If exact IsNot Nothing Then Return exact
            Next
            For Each name In names
                Dim alike As String = FindLookAlike(name)
                If alike IsNot Nothing Then Return alike
            Next
            Dim fallback As String = FindDefault()
            If fallback IsNot Nothing Then Return fallback
            Throw New FileNotFoundException("No font file found for '" & String.Join("', '", names) &
                                            "' and no TrueType font is installed (on Debian: apt-get install fonts-dejavu-core).")
        End Function

        Private Shared Function FindExact(name As String) As String
            If String.IsNullOrWhiteSpace(name) Then Return Nothing
            name = name.Trim()
            Try
                If File.Exists(name) Then Return Path.GetFullPath(name)
            Catch ex As ArgumentException
            End Try
            Dim found As String = Nothing
            If Index().TryGetValue(Path.GetFileName(name), found) Then Return found
            Return Nothing
        End Function

        Private Shared Function FindLookAlike(name As String) As String
            If String.IsNullOrWhiteSpace(name) Then Return Nothing
            Dim stem As String = Path.GetFileNameWithoutExtension(name.Trim()).ToLowerInvariant()
            Dim bold As Boolean = stem.Contains("bold") OrElse stem.EndsWith("bd")
            Dim kind As String
            If stem.StartsWith("times") OrElse stem.StartsWith("georgia") OrElse stem.Contains("serif") AndAlso Not stem.Contains("sans") OrElse stem.StartsWith("garamond") OrElse stem.StartsWith("cambria") Then
                kind = "serif"
            ElseIf stem.StartsWith("cour") OrElse stem.Contains("mono") OrElse stem.StartsWith("consola") OrElse stem.StartsWith("lucidaconsole") Then
                kind = "mono"
            Else
                kind = "sans"
            End If
            Dim candidates As String()
            Select Case kind
                Case "serif"
                    candidates = If(bold, {"LiberationSerif-Bold.ttf", "DejaVuSerif-Bold.ttf", "LiberationSerif-Regular.ttf", "DejaVuSerif.ttf"},
                                          {"LiberationSerif-Regular.ttf", "DejaVuSerif.ttf"})
                Case "mono"
                    candidates = If(bold, {"LiberationMono-Bold.ttf", "DejaVuSansMono-Bold.ttf", "LiberationMono-Regular.ttf", "DejaVuSansMono.ttf"},
                                          {"LiberationMono-Regular.ttf", "DejaVuSansMono.ttf"})
                Case Else
                    candidates = If(bold, {"LiberationSans-Bold.ttf", "DejaVuSans-Bold.ttf", "LiberationSans-Regular.ttf", "DejaVuSans.ttf"},
                                          {"LiberationSans-Regular.ttf", "DejaVuSans.ttf"})
            End Select
            For Each candidate In candidates
                Dim found As String = Nothing
                If Index().TryGetValue(candidate, found) Then Return found
            Next
            Return Nothing
        End Function

        Private Shared Function FindDefault() As String
            Dim found As String = Nothing
            For Each candidate In {"DejaVuSans.ttf", "LiberationSans-Regular.ttf", "FreeSans.ttf"}
                If Index().TryGetValue(candidate, found) Then Return found
            Next
            Return Index().Values.Where(Function(p) p.EndsWith(".ttf", StringComparison.OrdinalIgnoreCase)).OrderBy(Function(p) p, StringComparer.Ordinal).FirstOrDefault()
        End Function

        ''' <summary>File name (ignoring case) to full path, over every font folder; built once.</summary>
        Private Shared Function Index() As Dictionary(Of String, String)
            SyncLock _lock
                If _index IsNot Nothing Then Return _index
                Dim files As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each folder In FontFolders()
                    Try
                        If Not Directory.Exists(folder) Then Continue For
                        For Each file In Directory.EnumerateFiles(folder, "*.*", SearchOption.AllDirectories)
                            Dim ext As String = Path.GetExtension(file).ToLowerInvariant()
                            If ext = ".ttf" OrElse ext = ".otf" OrElse ext = ".ttc" Then
                                Dim name As String = Path.GetFileName(file)
                                If Not files.ContainsKey(name) Then files.Add(name, file)
                            End If
                        Next
                    Catch ex As IOException
                    Catch ex As UnauthorizedAccessException
                    End Try
                Next
                _index = files
                Return _index
            End SyncLock
        End Function

        Private Shared Iterator Function FontFolders() As IEnumerable(Of String)
            Yield Path.Combine(Calrevel.Common.Config.GetCalrevelRootPath(), "Fonts")
            Dim windowsFonts As String = Environment.GetFolderPath(Environment.SpecialFolder.Fonts)
            If Not String.IsNullOrEmpty(windowsFonts) Then Yield windowsFonts
            Yield "/usr/share/fonts"
            Yield "/usr/local/share/fonts"
            Dim home As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
            If Not String.IsNullOrEmpty(home) Then
                Yield Path.Combine(home, ".fonts")
                Yield Path.Combine(home, ".local", "share", "fonts")
            End If
        End Function

        ' PDFsharp asks for a family; a "file:" family is that file, any other name is looked up.
        Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Dim file As String
            If familyName IsNot Nothing AndAlso familyName.StartsWith(FILE_PREFIX, StringComparison.Ordinal) Then
                file = familyName.Substring(FILE_PREFIX.Length)
            Else
                Try
                    file = Find(If(familyName, "") & If(isBold, "-Bold", "") & ".ttf", If(familyName, "") & ".ttf")
                Catch ex As FileNotFoundException
                    Return Nothing
                End Try
            End If
            Return New FontResolverInfo(FILE_PREFIX & file, isBold AndAlso Not file.ToLowerInvariant().Contains("bold"), isItalic)
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            If faceName Is Nothing OrElse Not faceName.StartsWith(FILE_PREFIX, StringComparison.Ordinal) Then Return Nothing
            Dim file As String = faceName.Substring(FILE_PREFIX.Length)
            SyncLock _bytes
                Dim data As Byte() = Nothing
                If Not _bytes.TryGetValue(file, data) Then
                    data = System.IO.File.ReadAllBytes(file)
                    _bytes(file) = data
                End If
                Return data
            End SyncLock
        End Function

    End Class

End Namespace

Namespace ceTe.DynamicPDF.Text

    ''' <summary>
    ''' A TrueType or OpenType font from a file, e.g. New OpenTypeFont("Arial.ttf"): the file is
    ''' looked for as described at the top of this file, and a look-alike is used when it is missing.
    ''' </summary>
    Public Class OpenTypeFont
        Inherits Font

        Private ReadOnly _fileName As String
        Private _file As String

        Public Sub New(fileName As String)
            If String.IsNullOrWhiteSpace(fileName) Then Throw New ArgumentException("A font file name is needed.", NameOf(fileName))
            _fileName = fileName
            ResolveFile()
        End Sub

        Public ReadOnly Property FileName As String
            Get
                Return _fileName
            End Get
        End Property

        Friend Overrides Function ResolveFile() As String
            If _file Is Nothing Then _file = FontFiles.Find(_fileName)
            Return _file
        End Function

    End Class

End Namespace
