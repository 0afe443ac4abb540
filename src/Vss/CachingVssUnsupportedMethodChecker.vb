Imports Calrevel.Caching
Imports visVSSProxy

Namespace Vss
    ''' <summary>
    ''' Uses caching to determine whether VSS supports a 
    ''' method for the cinema.  If VSS does not support the
    ''' method, then this is cached for future calls.
    ''' </summary>
    ''' <remarks>
    ''' Cache is shared between running instances of this website.  However, there is
    ''' no restriction on the number of processes running a web site, hence each process
    ''' can potentially have a cache.
    ''' 
    ''' The cache is held within the AppDomain. If the web site's application pool
    ''' recycles on points of memory/time then the cache is lost since it resides
    ''' within the AppDomain.
    ''' </remarks>
    Public Class CachingVssUnsupportedMethodChecker
        Implements IVssUnsupportedMethodChecker

        ''' <summary>
        ''' Combined with the method name in every cache key, so unsupported methods are remembered
        ''' per cinema.
        ''' </summary>
        Private ReadOnly _cinemaId As String

        Public Sub New(cinemaId As String)

            _cinemaId = cinemaId

        End Sub

        Public Function MightSupportMethod(methodName As String) As Boolean Implements IVssUnsupportedMethodChecker.MightSupportMethod

            ' Any entry under the key means the method is unsupported. No entry, whether never
            ' saved or since evicted, means the caller should try again.
            Return Cache.[Get](GenerateCacheKeyForMethod(methodName)) Is Nothing

        End Function

        Public Sub SaveMethodNotSupported(methodName As String) Implements IVssUnsupportedMethodChecker.SaveMethodNotSupported

            ' The stored object is only a placeholder; only the key's presence matters.
            Cache.Add(GenerateCacheKeyForMethod(methodName), New Object())

        End Sub

        Private Function GenerateCacheKeyForMethod(methodName As String) As String

            ' For example, "SetMemberInfo" for cinema "12" gives the key "SetMemberInfo_12".
            Return String.Format("{0}_{1}", methodName, _cinemaId)

        End Function

    End Class

End Namespace
