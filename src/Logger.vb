''' <summary>
''' Sends log output for one application name to Calrevel.Common.Config. A single message and a
''' message array both go to LogMessage, each passing Nothing for the argument it does not use.
''' Trace messages reach LogTraceMessage only if trace logging was enabled in the constructor, where
''' it defaults to off. Both settings are fixed for the life of the instance.
''' </summary>
Public Class Logger
	Implements ILogger

	Private ReadOnly _appName As String
	Private ReadOnly _isTraceLoggingEnabled As Boolean

	Public Sub New(appName As String, Optional isTraceLoggingEnabled As Boolean = False)
		_appName = appName
		_isTraceLoggingEnabled = isTraceLoggingEnabled
	End Sub

	Public Sub LogMessage(message As String) Implements ILogger.LogMessage
		Calrevel.Common.Config.LogMessage(_appName, message, Nothing)
	End Sub

	Public Sub LogMessages(messages As String()) Implements ILogger.LogMessages
		Calrevel.Common.Config.LogMessage(_appName, Nothing, messages)
	End Sub

	Public Sub LogTrace(codeMember As String, codeStage As String, traceMessage As String) Implements ILogger.LogTrace
		' When disabled, it returns before any call reaches Calrevel.Common.Config.
		If Not _isTraceLoggingEnabled Then
			Return
		End If

		Calrevel.Common.Config.LogTraceMessage(_appName, codeMember, codeStage, traceMessage)
	End Sub


End Class
