' Stand-in for the receipt printer's COM library "madPrinting" (PrintMultiLine and PrintOutput,
' made by Order.InitMadPrint, Order.Cancellation.vb:15-55, and driven by Order.OfflineCreatePrintStream,
' Order.OfflinePrint.vb:36-320). A device: a plain stand-in that merges the fields it is given into the
' template's text and appends each merged print to a file, printer.log, under
' $CALREVEL_ROOT/Logs (else the temp folder).
'
' Template: the text file given to SetTemplate; fields are written {NAME}. The sections are
' marked by lines [HEADER], [DETAIL] and [FOOTER]; a file without markers is all detail.
' PrintMultiLine takes a template with a [DETAIL] section (one print stream per detail line);
' PrintOutput takes any readable template (MergeHeader/MergeDetail/MergeFooter).
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

Namespace madPrinting

    Public MustInherit Class PrintBase
        Protected ReadOnly Fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Protected Header As String = ""
        Protected Detail As String = ""
        Protected Footer As String = ""
        Protected HasSections As Boolean
        Protected ReadOnly Errors As New Collection()

        ''' <summary>Loads the template; False (with an error) when it can't be read or doesn't suit this printer.</summary>
        Public Overridable Function SetTemplate(templatePath As String) As Boolean
            Try
                Dim text As String = File.ReadAllText(templatePath)
                Dim m As Match = Regex.Match(text, "^\[(HEADER|DETAIL|FOOTER)\]\s*$", RegexOptions.Multiline)
                HasSections = m.Success
                If Not HasSections Then
                    Detail = text
                Else
                    Header = Section(text, "HEADER") : Detail = Section(text, "DETAIL") : Footer = Section(text, "FOOTER")
                End If
                Return True
            Catch ex As Exception
                AddError(ex.Message)
                Return False
            End Try
        End Function

        Private Shared Function Section(text As String, name As String) As String
            Dim m As Match = Regex.Match(text, "^\[" & name & "\]\s*?\r?\n(?<body>.*?)(?=^\[(HEADER|DETAIL|FOOTER)\]\s*$|\z)",
                                         RegexOptions.Multiline Or RegexOptions.Singleline)
            Return If(m.Success, m.Groups("body").Value, "")
        End Function

        Public Sub AddData(name As String, value As Object)
            Fields(If(name, "")) = If(value Is Nothing, "", Convert.ToString(value))
        End Sub

        ''' <summary>Errors since the start, 1-based; each entry an array whose element 6 is the message.</summary>
        Public Function GetErrors() As Collection
            Return Errors
        End Function

        Protected Sub AddError(message As String)
            Dim entry(6) As Object
            entry(0) = Errors.Count + 1 : entry(6) = message
            Errors.Add(entry)
        End Sub

        Protected Function Merge(template As String) As String
            Return Regex.Replace(template, "\{(?<name>[A-Za-z0-9_]+)\}",
                                 Function(m As Match)
                                     Dim v As String = Nothing
                                     If Fields.TryGetValue(m.Groups("name").Value, v) Then Return v
                                     Return ""
                                 End Function)
        End Function

        Protected Shared Sub Output(text As String)
            Try
                Dim root As String = Environment.GetEnvironmentVariable("CALREVEL_ROOT")
                Dim folder As String = If(String.IsNullOrEmpty(root), Path.GetTempPath(), Path.Combine(root, "Logs"))
                Directory.CreateDirectory(folder)
                File.AppendAllText(Path.Combine(folder, "printer.log"),
                                   String.Format("---- {0:yyyy-MM-dd HH:mm:ss}{1}{2}{1}", DateTime.Now, Environment.NewLine, text))
            Catch
                ' A printer that can't write its paper roll still answers the caller.
            End Try
        End Sub
    End Class

    <ComVisible(True), ProgId("madPrinting.PrintMultiLine")>
    Public Class PrintMultiLine
        Inherits PrintBase

        Private ReadOnly _streams As New Collection()

        Public Overrides Function SetTemplate(templatePath As String) As Boolean
            If Not MyBase.SetTemplate(templatePath) Then Return False
            If HasSections AndAlso Detail.Trim() = "" Then
                AddError("Template has no [DETAIL] section: " & templatePath)
                Return False
            End If
            Return True
        End Function

        ''' <summary>Merges the detail section with the current fields into a new print stream.</summary>
        Public Function ProcessDetail() As Boolean
            Try
                Dim text As String = Merge(Header) & Merge(Detail) & Merge(Footer)
                _streams.Add(text)
                Output(text)
                Return True
            Catch ex As Exception
                AddError(ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>The print streams made so far, 1-based.</summary>
        Public Function GetPrintStreams() As Collection
            Return _streams
        End Function
    End Class

    <ComVisible(True), ProgId("madPrinting.PrintOutput")>
    Public Class PrintOutput
        Inherits PrintBase

        Public Function MergeHeader() As String
            Dim text As String = Merge(Header)
            Output(text)
            Return text
        End Function

        Public Function MergeDetail() As String
            Dim text As String = Merge(Detail)
            Output(text)
            Return text
        End Function

        Public Function MergeFooter() As String
            Dim text As String = Merge(Footer)
            Output(text)
            Return text
        End Function
    End Class

End Namespace
