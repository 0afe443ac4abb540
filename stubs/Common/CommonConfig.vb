' Stands in for the maker's common library Calrevel.Common (the classes Calrevel.Common.Config and
' Calrevel.Common.Utility), which no registry serves. Only what src/ calls is here, written from
' its callers:
'   Config.Invoke({"ReadConfig", appName})   DataServices.LookupsAndConnection.vb GetCnn: the app's connection record
'   Config.GetIniSetting(app, section, key, default)   Utility.GetSetting, OfflineTask.InitSettings
'   Config.LogMessage(app, message[, messages])        Logger, Utility.ErrorMgr/trace, OfflineTask
'   Config.LogTraceMessage(app, member, stage, text)   Logger.LogTrace
'   Config.GetCalrevelRootPath()                       Order.OfflinePrint.vb (print templates)
'   Utility.CNull(value, valueIfNull)                  Concessions.vb
'
' Where things live: the folder named by the environment setting CALREVEL_ROOT, else the running
' program's folder (AppDomain base directory).
'   <root>/Calrevel.ini   the settings, an ordinary ini file ([Section], Key=Value, ; or # comments;
'                         section and key names ignore case; the file is read again when it changes)
'   <root>/Logs/          the log files: <app>_<yyyyMMdd>.log and <app>_Trace_<yyyyMMdd>.log
'
' GetIniSetting(app, section, key) reads [<app>/<section>] first, then [<section>], else the default.
' ReadConfig(app) reads the connection settings from the section [<app>], else [CalrevelWebClient]:
' keys S (or Server, DataSource), D (or Database), U (or User, UserId), P (or Password). It answers
' with the record that DataServices.GetCnn parses: the first character is the delimiter, and each
' key=value pair is followed by it, e.g. "|S=127.0.0.1,1433|D=calrevel|U=sa|P=secret|". A missing
' section or file gives "" (GetCnn then reports that the configuration could not be read).
Imports System.IO
Imports System.Text

Namespace Calrevel.Common

    Public NotInheritable Class Config

        ''' <summary>The environment setting that names the root folder.</summary>
        Public Const ROOT_SETTING As String = "CALREVEL_ROOT"
        Public Const INI_FILE_NAME As String = "Calrevel.ini"
        Public Const LOG_FOLDER_NAME As String = "Logs"
        ''' <summary>The connection section read when the app has none of its own.</summary>
        Public Const DEFAULT_APP_NAME As String = "CalrevelWebClient"

        Private Shared ReadOnly _logLock As New Object()

        Private Sub New()
        End Sub

#Region "Root folder"

        ''' <summary>CALREVEL_ROOT when set, else the running program's folder.</summary>
        Public Shared Function GetCalrevelRootPath() As String
            Dim root As String = Environment.GetEnvironmentVariable(ROOT_SETTING)
            If String.IsNullOrWhiteSpace(root) Then
                root = AppDomain.CurrentDomain.BaseDirectory
            End If
            root = Path.GetFullPath(root.Trim())
            If root.Length > 1 Then root = root.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Return root
        End Function

        ''' <summary>Full path of Calrevel.ini (it may not exist).</summary>
        Public Shared Function GetIniFilePath() As String
            Return Path.Combine(GetCalrevelRootPath(), INI_FILE_NAME)
        End Function

        ''' <summary>Full path of the log folder (it is made on the first write).</summary>
        Public Shared Function GetLogFolderPath() As String
            Return Path.Combine(GetCalrevelRootPath(), LOG_FOLDER_NAME)
        End Function

#End Region

#Region "Invoke / ReadConfig"

        ''' <summary>
        ''' Runs one command of the configuration utility. args(0) is the command; "ReadConfig" with
        ''' args(1) = app name gives the app's delimited connection record. Any other command, or a
        ''' missing argument, gives "".
        ''' </summary>
        Public Shared Function Invoke(ByVal ParamArray args As String()) As String
            If args Is Nothing OrElse args.Length = 0 OrElse args(0) Is Nothing Then Return ""
            Select Case args(0).Trim().ToUpperInvariant()
                Case "READCONFIG"
                    Dim appName As String = If(args.Length > 1, args(1), Nothing)
                    Return ReadConfig(appName)
                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>The app's connection record, or "" when the ini has no section for it.</summary>
        Public Shared Function ReadConfig(ByVal appName As String) As String
            Dim ini As IniFile = IniFile.Load(GetIniFilePath())
            If ini Is Nothing Then Return ""

            Dim section As String = Nothing
            If Not String.IsNullOrWhiteSpace(appName) AndAlso ini.HasSection(appName.Trim()) Then
                section = appName.Trim()
            ElseIf ini.HasSection(DEFAULT_APP_NAME) Then
                section = DEFAULT_APP_NAME
            Else
                Return ""
            End If

            Dim pairs As New List(Of KeyValuePair(Of String, String))
            AddPair(pairs, "S", ini.GetFirst(section, "S", "Server", "DataSource", "Data Source"))
            AddPair(pairs, "D", ini.GetFirst(section, "D", "Database", "Initial Catalog"))
            AddPair(pairs, "U", ini.GetFirst(section, "U", "User", "UserId", "User Id"))
            AddPair(pairs, "P", ini.GetFirst(section, "P", "Password"))
            If pairs.Count = 0 Then Return ""

            Dim delimiter As String = ChooseDelimiter(pairs)
            Dim record As New StringBuilder(delimiter)
            For Each pair In pairs
                record.Append(pair.Key).Append("=").Append(pair.Value).Append(delimiter)
            Next
            Return record.ToString()
        End Function

        Private Shared Sub AddPair(pairs As List(Of KeyValuePair(Of String, String)), key As String, value As String)
            If value IsNot Nothing Then pairs.Add(New KeyValuePair(Of String, String)(key, value))
        End Sub

        ' The reader splits on the first character, so it must appear in no value.
        Private Shared Function ChooseDelimiter(pairs As List(Of KeyValuePair(Of String, String))) As String
            For Each candidate In New String() {"|", "~", "^", "`", ChrW(1).ToString()}
                If Not pairs.Any(Function(p) p.Value.Contains(candidate)) Then Return candidate
            Next
            Throw New InvalidOperationException("Calrevel.ini: the connection settings use every delimiter character.")
        End Function

#End Region

#Region "Ini settings"

        ''' <summary>
        ''' Reads Key from [app/section], then from [section], of Calrevel.ini; the default when
        ''' neither has it (or there is no file). Values are trimmed; an empty value is returned as "".
        ''' </summary>
        Public Shared Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal key As String, ByVal defaultValue As String) As String
            Dim ini As IniFile = IniFile.Load(GetIniFilePath())
            If ini Is Nothing OrElse String.IsNullOrEmpty(key) Then Return defaultValue
            Dim value As String = Nothing
            If Not String.IsNullOrEmpty(appName) Then
                value = ini.GetValue(appName & "/" & section, key)
            End If
            If value Is Nothing Then value = ini.GetValue(section, key)
            Return If(value, defaultValue)
        End Function

#End Region

#Region "Logging"

        ''' <summary>
        ''' Appends the message, then each of the messages, to Logs/&lt;app&gt;_&lt;yyyyMMdd&gt;.log, one
        ''' time-stamped line each (an empty message is left out when messages are given, as callers
        ''' pass "" with an array). True when written.
        ''' </summary>
        Public Shared Function LogMessage(ByVal appName As String, ByVal message As String, Optional ByVal messages As String() = Nothing) As Boolean
            Dim lines As New List(Of String)
            If message IsNot Nothing AndAlso (message.Length > 0 OrElse messages Is Nothing) Then lines.Add(message)
            If messages IsNot Nothing Then lines.AddRange(messages.Where(Function(m) m IsNot Nothing))
            If lines.Count = 0 Then Return True
            Return WriteLog(appName, "", lines)
        End Function

        ''' <summary>
        ''' Appends "member;stage;message" to Logs/&lt;app&gt;_Trace_&lt;yyyyMMdd&gt;.log. True when written.
        ''' </summary>
        Public Shared Function LogTraceMessage(ByVal appName As String, ByVal codeMember As String, ByVal codeStage As String, ByVal traceMessage As String) As Boolean
            Dim line As String = String.Format("{0};{1};{2}", codeMember, codeStage, traceMessage)
            Return WriteLog(appName, "_Trace", New List(Of String) From {line})
        End Function

        Private Shared Function WriteLog(appName As String, suffix As String, lines As List(Of String)) As Boolean
            Try
                Dim now As DateTime = DateTime.Now
                Dim folder As String = GetLogFolderPath()
                Dim fileName As String = SafeFileName(If(String.IsNullOrWhiteSpace(appName), DEFAULT_APP_NAME, appName.Trim())) &
                                         suffix & "_" & now.ToString("yyyyMMdd") & ".log"
                Dim stamp As String = now.ToString("yyyy-MM-dd HH:mm:ss.fff")
                Dim text As New StringBuilder()
                For Each line In lines
                    text.Append(stamp).Append(" ").Append(line.Replace(vbCrLf, vbLf).Replace(vbLf, Environment.NewLine & "    ")).Append(Environment.NewLine)
                Next
                SyncLock _logLock
                    Directory.CreateDirectory(folder)
                    Using stream As New FileStream(Path.Combine(folder, fileName), FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                        Dim bytes As Byte() = Encoding.UTF8.GetBytes(text.ToString())
                        stream.Write(bytes, 0, bytes.Length)
                    End Using
                End SyncLock
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Shared Function SafeFileName(name As String) As String
            Dim chars As Char() = name.ToCharArray()
            Dim invalid As Char() = Path.GetInvalidFileNameChars()
            For i As Integer = 0 To chars.Length - 1
                If Array.IndexOf(invalid, chars(i)) >= 0 OrElse chars(i) = "\"c OrElse chars(i) = "/"c OrElse chars(i) = ":"c Then chars(i) = "_"c
            Next
            Return New String(chars)
        End Function

#End Region

    End Class

    ''' <summary>Small helpers of the common library that src/ calls.</summary>
    Public NotInheritable Class Utility

        Private Sub New()
        End Sub

        ''' <summary>ValueIfNull when Value is Nothing or DBNull, else Value.</summary>
        Public Shared Function CNull(ByVal value As Object, ByVal valueIfNull As Object) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return valueIfNull
            Return value
        End Function

    End Class

    ''' <summary>
    ''' An ini file as read at one moment: sections of key/value pairs, names ignoring case. Loaded
    ''' copies are kept per path and read again when the file's time or length changes.
    ''' </summary>
    Friend NotInheritable Class IniFile

        Private Shared ReadOnly _cache As New Dictionary(Of String, IniFile)(StringComparer.Ordinal)
        Private Shared ReadOnly _cacheLock As New Object()

        Private ReadOnly _sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Private _stamp As DateTime
        Private _length As Long

        ''' <summary>The file as it is now, or Nothing when it does not exist or cannot be read.</summary>
        Public Shared Function Load(path As String) As IniFile
            Try
                Dim info As New FileInfo(path)
                If Not info.Exists Then Return Nothing
                SyncLock _cacheLock
                    Dim known As IniFile = Nothing
                    If _cache.TryGetValue(path, known) AndAlso known._stamp = info.LastWriteTimeUtc AndAlso known._length = info.Length Then
                        Return known
                    End If
                    Dim fresh As IniFile = Parse(File.ReadAllLines(path))
                    fresh._stamp = info.LastWriteTimeUtc
                    fresh._length = info.Length
                    _cache(path) = fresh
                    Return fresh
                End SyncLock
            Catch ex As IOException
                Return Nothing
            Catch ex As UnauthorizedAccessException
                Return Nothing
            End Try
        End Function

        Public Shared Function Parse(lines As IEnumerable(Of String)) As IniFile
            Dim ini As New IniFile()
            Dim current As Dictionary(Of String, String) = Nothing
            For Each raw In lines
                Dim line As String = raw.Trim()
                If line.Length = 0 OrElse line.StartsWith(";") OrElse line.StartsWith("#") Then Continue For
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    Dim name As String = line.Substring(1, line.Length - 2).Trim()
                    If Not ini._sections.TryGetValue(name, current) Then
                        current = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        ini._sections.Add(name, current)
                    End If
                    Continue For
                End If
                Dim eq As Integer = line.IndexOf("="c)
                If eq <= 0 OrElse current Is Nothing Then Continue For
                Dim key As String = line.Substring(0, eq).Trim()
                Dim value As String = line.Substring(eq + 1).Trim()
                If value.Length >= 2 AndAlso value.StartsWith("""") AndAlso value.EndsWith("""") Then value = value.Substring(1, value.Length - 2)
                ' The first line of a key wins, as with the Windows ini reader.
                If Not current.ContainsKey(key) Then current.Add(key, value)
            Next
            Return ini
        End Function

        Public Function HasSection(section As String) As Boolean
            Return section IsNot Nothing AndAlso _sections.ContainsKey(section)
        End Function

        ''' <summary>The value, or Nothing when the section or key is missing.</summary>
        Public Function GetValue(section As String, key As String) As String
            If section Is Nothing OrElse key Is Nothing Then Return Nothing
            Dim keys As Dictionary(Of String, String) = Nothing
            If Not _sections.TryGetValue(section, keys) Then Return Nothing
            Dim value As String = Nothing
            If keys.TryGetValue(key, value) Then Return value
            Return Nothing
        End Function

        ''' <summary>The value of the first of the keys that the section has, or Nothing.</summary>
        Public Function GetFirst(section As String, ParamArray keys As String()) As String
            For Each key In keys
                Dim value As String = GetValue(section, key)
                If value IsNot Nothing Then Return value
            Next
            Return Nothing
        End Function

    End Class

End Namespace
