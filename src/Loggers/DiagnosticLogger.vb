' Times a block of work and writes a single trace line when the block ends. The stopwatch starts
' in the constructor, and WithKeyValue attaches labelled values. Dispose stops the clock and logs
' "name completed in N milliseconds", followed by "with key: value, ..." when any values were
' added, through the ILogger taken from the service locator.
Imports System.Text

Namespace Loggers

	Public Class DiagnosticLogger
		Implements IDisposable

		Private ReadOnly _logName As String
		Private ReadOnly _logParameters As IDictionary(Of String, String)
		Private ReadOnly _sw As Stopwatch
		Private ReadOnly _logger As Calrevel.Web.ILogger

		Public Sub New(logName As String)
			_logName = logName
			_sw = Stopwatch.StartNew()
			_logger = Calrevel.ServiceLocation.ServiceLocator.Current.Get(Of Calrevel.Web.ILogger)()
			_logParameters = New Dictionary(Of String, String)()
		End Sub

		Public Sub New(logName As String, logParameters As IDictionary(Of String, String))
			Me.New(logName)
			' Replaces the empty dictionary with the caller's, so later WithKeyValue calls add
			' entries to the caller's dictionary.
			_logParameters = logParameters
		End Sub

		Public Function WithKeyValue(key As String, value As String) As DiagnosticLogger
			' With the default Dictionary, adding a key twice throws ArgumentException, so each
			' key can be added only once per instance.
			_logParameters.Add(key, value)
			Return Me
		End Function

		Public Sub Dispose() Implements IDisposable.Dispose
			_sw.Stop()
			Dim message As New StringBuilder()
			message.Append(String.Format("{0} completed in {1} milliseconds", _logName, _sw.ElapsedMilliseconds))
			If _logParameters.Count > 0 Then
				Dim parameterTexts As List(Of String) = _logParameters.Select(Function(param) String.Format("{0}: {1}", param.Key, param.Value)).ToList()
				Dim parameterList As String = String.Join(", ", parameterTexts)
				message.Append(" with " & parameterList)
			End If
			_logger.LogTrace(_logName, "", message.ToString())
		End Sub

	End Class

End Namespace
