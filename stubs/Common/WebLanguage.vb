' Stands in for the maker's web library Calrevel.Web (its language part, Calrevel.Web.Language),
' which no registry serves. Written from its caller, PrintAtHomePdfGenerator.vb (CreatePdf and
' LoadTicketXmlTemplate read UserLanguageTag and IsAlternateLanguage to pick a print template).
Namespace Calrevel.Web.Language

    ''' <summary>The language that the web site's user reads in.</summary>
    Public Class UserLanguageContext

        ''' <summary>A culture tag such as "fr-FR"; empty for the site's own language.</summary>
        Public Property UserLanguageTag As String = ""

        ''' <summary>True when the user chose the site's alternate language.</summary>
        Public Property IsAlternateLanguage As Boolean

        Public Sub New()
        End Sub

        Public Sub New(userLanguageTag As String, Optional isAlternateLanguage As Boolean = False)
            Me.UserLanguageTag = If(userLanguageTag, "")
            Me.IsAlternateLanguage = isAlternateLanguage
        End Sub

    End Class

End Namespace
