' Stands in for the maker's web library Calrevel.Web (its logging interface), which no registry
' serves. Written from its callers: src/Logger.vb implements it; Loggers/DiagnosticLogger.vb,
' Order.BookingSearch.vb, PrintAtHomePdfGenerator.vb and Refunds/MaskedMaskedCardVerification.vb call it.
' The web site registers an implementation (normally the project's own Logger) with
' Calrevel.ServiceLocation.ServiceLocator.Current.Register(Of Calrevel.Web.ILogger)(...).
Namespace Calrevel.Web

    Public Interface ILogger
        ''' <summary>Writes one message to the app's log.</summary>
        Sub LogMessage(message As String)
        ''' <summary>Writes several messages to the app's log.</summary>
        Sub LogMessages(messages As String())
        ''' <summary>Writes one trace line (code member, stage and text).</summary>
        Sub LogTrace(codeMember As String, codeStage As String, traceMessage As String)
    End Interface

End Namespace
