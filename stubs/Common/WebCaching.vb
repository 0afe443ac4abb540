' Stands in for the maker's web library Calrevel.Web (its caching part, Calrevel.Web.Caching),
' which no registry serves. Written from its caller: DataServices.ConstructorsAndClients.vb:38 makes a
' MemoryCache(Of DataSet) per DataServices, and DataServices.ShowtimesAndConcessions.vb:692 reads it with
' Get(key, loader, timeToLive).
Imports System.Collections.Concurrent

Namespace Calrevel.Web.Caching

    Public Interface ICache(Of T)
        ''' <summary>
        ''' The value kept under key while it is younger than its time to live; otherwise runs the
        ''' loader, keeps its result for timeToLive and returns it. A loader result of Nothing is
        ''' returned but not kept, so the next call tries again.
        ''' </summary>
        Function [Get](key As String, loader As Func(Of T), timeToLive As TimeSpan) As T
    End Interface

    ''' <summary>An in-memory ICache: entries expire by time; a key's loader runs once at a time.</summary>
    Public Class MemoryCache(Of T)
        Implements ICache(Of T)

        Private Class Entry
            Public Value As T
            Public ExpiresUtc As DateTime
        End Class

        Private ReadOnly _entries As New ConcurrentDictionary(Of String, Entry)(StringComparer.Ordinal)
        Private ReadOnly _keyLocks As New ConcurrentDictionary(Of String, Object)(StringComparer.Ordinal)

        Public Function [Get](key As String, loader As Func(Of T), timeToLive As TimeSpan) As T Implements ICache(Of T).Get
            If key Is Nothing Then Throw New ArgumentNullException(NameOf(key))
            If loader Is Nothing Then Throw New ArgumentNullException(NameOf(loader))

            Dim found As Entry = Nothing
            If TryGetLive(key, found) Then Return found.Value

            SyncLock _keyLocks.GetOrAdd(key, Function(k) New Object())
                If TryGetLive(key, found) Then Return found.Value
                Dim value As T = loader()
                If value IsNot Nothing AndAlso timeToLive > TimeSpan.Zero Then
                    _entries(key) = New Entry With {.Value = value, .ExpiresUtc = DateTime.UtcNow.Add(timeToLive)}
                End If
                Return value
            End SyncLock
        End Function

        ''' <summary>Forgets the value kept under key, if any.</summary>
        Public Sub Remove(key As String)
            If key Is Nothing Then Return
            Dim gone As Entry = Nothing
            _entries.TryRemove(key, gone)
        End Sub

        ''' <summary>Forgets every value.</summary>
        Public Sub Clear()
            _entries.Clear()
        End Sub

        Private Function TryGetLive(key As String, ByRef found As Entry) As Boolean
            If _entries.TryGetValue(key, found) Then
                If found.ExpiresUtc > DateTime.UtcNow Then Return True
                Dim gone As Entry = Nothing
                _entries.TryRemove(key, gone)
            End If
            found = Nothing
            Return False
        End Function

    End Class

End Namespace
