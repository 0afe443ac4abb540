' Stands in for the maker's task library visProcessTask (the base class ProcessTask of a task that
' a scheduler runs), which no registry serves. Written from its one subclass, src/OfflineTask.vb
' (lines 1-110): the host fills Properties (Cmd, CinemaId, AppId, ClientId, WriteTraceLog,
' Unattended, ...) and calls Execute; LastExecMsg tells why it failed.
'   Dim task As New OfflineTask()
'   task.Properties("Cmd") = "SetOfflineState"
'   If Not task.Execute() Then Console.WriteLine(task.LastExecMsg)
Namespace visProcessTask

    Public MustInherit Class ProcessTask

        ''' <summary>The task's settings by name (names ignore case; a missing one reads as Nothing).</summary>
        Public ReadOnly Property Properties As New TaskProperties()

        ''' <summary>Runs the task once; True when it succeeded.</summary>
        Public Overridable Function Execute() As Boolean
            Return False
        End Function

        ''' <summary>The message of the last run (why it failed), "" when none.</summary>
        Public Overridable ReadOnly Property LastExecMsg As String
            Get
                Return ""
            End Get
        End Property

    End Class

    ''' <summary>Settings of a task: text values by name; a name never set reads as Nothing.</summary>
    Public Class TaskProperties

        Private ReadOnly _values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(name As String) As String
            Get
                Dim value As String = Nothing
                If name IsNot Nothing Then _values.TryGetValue(name, value)
                Return value
            End Get
            Set(value As String)
                If value Is Nothing Then
                    _values.Remove(name)
                Else
                    _values(name) = value
                End If
            End Set
        End Property

        Public Function Contains(name As String) As Boolean
            Return _values.ContainsKey(name)
        End Function

        Public ReadOnly Property Names As ICollection(Of String)
            Get
                Return _values.Keys
            End Get
        End Property

        ''' <summary>Sets each name=value pair of text such as "Cmd=SetOfflineState;CinemaId=0001".</summary>
        Public Sub Parse(text As String, Optional separator As Char = ";"c)
            If String.IsNullOrEmpty(text) Then Return
            For Each part In text.Split(separator)
                Dim eq As Integer = part.IndexOf("="c)
                If eq > 0 Then Me(part.Substring(0, eq).Trim()) = part.Substring(eq + 1).Trim()
            Next
        End Sub

    End Class

End Namespace
