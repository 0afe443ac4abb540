''' <summary>
''' Implements a static cache that can hold any type of object wrapped in the CacheObject class.
''' </summary>
''' <remarks>
''' Please use Calrevel.Web.Caching.ICache(Of T).
''' </remarks>
<Obsolete("Please use Calrevel.Web.Caching.ICache<T> instead")>
Friend Module Cache
    ''' <summary>
    ''' A single dictionary is shared by every caller in the application domain. Nothing purges it
    ''' in the background, so an expired entry stays in memory until Get, TryGet or Exists is called
    ''' for its key, or Remove is called.
    ''' </summary>
    Private ReadOnly m_dictCache As New Dictionary(Of String, CacheObject)
    Private _DefaultExpirationTime As TimeSpan
    ''' <summary>
    ''' The module constructor runs once before first use. The one-hour default applies only to Add
    ''' calls that give no expiration time.
    ''' </summary>
    Sub New()
        DefaultExpirationTime = TimeSpan.FromHours(1)
    End Sub
    Public Property DefaultExpirationTime() As TimeSpan
        Get
            Return _DefaultExpirationTime
        End Get
        Set(ByVal Value As TimeSpan)
            _DefaultExpirationTime = Value
        End Set
    End Property

    ''' <summary>
    ''' Retrieves a value from the cache
    ''' </summary>
    ''' <param name="Key">Value key</param>
    ''' <returns>Object if present, nothing otherwise</returns>
    <Obsolete("Please use TryGet instead.")>
    Public Function [Get](ByVal Key As String) As Object
        Dim obj As CacheObject = Nothing
        SyncLock m_dictCache
            If m_dictCache.TryGetValue(Key, obj) AndAlso Not obj.Expired Then
                Return obj.Value
            End If
            ' This runs on both a miss and an expiry. Removing a key that is absent is a no-op, so a
            ' plain miss raises no error.
            m_dictCache.Remove(Key)
        End SyncLock
        Return Nothing
    End Function

    Public Function TryGet(ByVal Key As String, ByRef Value As Object) As Boolean
        Dim obj As CacheObject = Nothing
        SyncLock m_dictCache
            If m_dictCache.TryGetValue(Key, obj) AndAlso Not obj.Expired Then
                Value = obj.Value
                Return True
            End If
            Value = Nothing
            m_dictCache.Remove(Key)
        End SyncLock
        Return False
    End Function

    ''' <summary>
    ''' Inserts or updates the value to the cache
    ''' </summary>
    ''' <param name="Key">Value key</param>
    ''' <param name="Value">The object</param>
    Public Sub Add(ByVal Key As String, ByVal Value As Object)
        Add(Key, Value, DefaultExpirationTime)
    End Sub

    ''' <summary>
    ''' Inserts or updates the value to the cache
    ''' </summary>
    ''' <param name="Key">Value key</param>
    ''' <param name="Value">The object</param>
    ''' <param name="ExpirationTime">The time after which the value expires</param>
    Public Sub Add(ByVal Key As String, ByVal Value As Object, ByVal ExpirationTime As TimeSpan)
        Dim obj As CacheObject
        SyncLock m_dictCache
            If m_dictCache.ContainsKey(Key) Then
                obj = m_dictCache(Key)
                obj.Value = Value
                ' An update restarts the expiry window. With a one-hour lifetime, an entry updated 50
                ' minutes after insertion lives for another full hour from the update.
                obj.TimeStamp = DateTime.Now
            Else
                obj = New CacheObject(Key, Value)
            End If
            ' Every Add replaces the lifetime. The overload without a time therefore resets a longer
            ' custom lifetime back to DefaultExpirationTime.
            obj.ExpirationTime = ExpirationTime
            m_dictCache(Key) = obj
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes an item from the cache
    ''' </summary>
    ''' <param name="Key">Value key</param>
    Public Sub Remove(ByVal Key As String)
        SyncLock m_dictCache
            m_dictCache.Remove(Key)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Checks if an item exists in the cache
    ''' </summary>
    ''' <param name="Key">Value key</param>
    ''' <returns>Boolean</returns>
    <Obsolete("Please use TryGet instead.")>
    Public Function Exists(ByVal Key As String) As Boolean
        Dim obj As CacheObject = Nothing
        SyncLock m_dictCache
            If m_dictCache.TryGetValue(Key, obj) AndAlso Not obj.Expired Then
                Return True
            End If
            m_dictCache.Remove(Key)
        End SyncLock
        Return False
    End Function
End Module

''' <summary>
''' Represents a cacheable object with expiration time configuration.
''' </summary>
Friend Class CacheObject
    Private _TimeStamp As Date
    Private _Key As String
    Private _Value As Object
    Private _ExpirationTime As TimeSpan

    ''' <summary>
    ''' The constructor for the object.
    ''' </summary>
    ''' <param name="Key">Value key</param>
    ''' <param name="Value">The object</param>
    Public Sub New(ByVal Key As String, ByVal Value As Object)
        Me.Key = Key
        Me.Value = Value
        Me.TimeStamp = DateTime.Now
    End Sub

    ''' <summary>
    ''' The date time when the object was stored to cache.
    ''' </summary>
    Public Property TimeStamp() As Date
        Get
            Return _TimeStamp
        End Get
        Set(ByVal Value As Date)
            _TimeStamp = Value
        End Set
    End Property

    ''' <summary>
    '''Value key.
    ''' </summary>
    Public Property Key() As String
        Get
            Return _Key
        End Get
        Set(ByVal Value As String)
            _Key = Value
        End Set
    End Property

    ''' <summary>
    ''' Object value stored on the cache.
    ''' </summary>
    Public Property Value() As Object
        Get
            Return _Value
        End Get
        Set(ByVal Value As Object)
            _Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Specifies the expiration time interval
    ''' </summary>
    Public Property ExpirationTime() As TimeSpan
        Get
            Return _ExpirationTime
        End Get
        Set(ByVal Value As TimeSpan)
            _ExpirationTime = Value
        End Set
    End Property

    ''' <summary>
    ''' Indicates whether the cached object has outlived its expiration time
    ''' </summary>
    Public ReadOnly Property Expired() As Boolean
        Get
            ' An entry counts as expired only once the time is strictly past TimeStamp plus
            ' ExpirationTime, measured on the local clock. With a zero lifetime it is still
            ' returned until DateTime.Now moves forward.
            Return Me.TimeStamp + Me.ExpirationTime < DateTime.Now
        End Get
    End Property
End Class
