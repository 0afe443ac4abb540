' Stands in for the maker's Calrevel.ServiceLocation library, which no registry serves. Written
' from its callers: ServiceLocator.Current.Get(Of T)() (Order.PaymentFinish.vb:39-41, Orders.vb:499,
' Session.vb:2374, Loggers/DiagnosticLogger.vb:20, Order.BookingSearch.vb:641) and ServiceLocator.IsSet
' (Order.BookingSearch.vb:640).
'
' The web site (the example, the tests) registers its services once at start, e.g.
'   ServiceLocator.Current.Register(Of Calrevel.Web.ILogger)(New Logger("CalrevelWebClient"))
'   ServiceLocator.Current.Register(Of ICinemaBookingService)(Function() New MyBookingService())
' A registered instance is handed out as it is; a registered factory runs on every Get.
' Get of a type that was never registered throws ActivationException (naming the type), as the
' callers use the result at once and expect a service, never Nothing. IsSet is True once a
' service has been registered (or a locator set with SetLocator); Reset forgets everything.
Imports System.Collections.Concurrent

Namespace Calrevel.ServiceLocation

    Public Interface IServiceLocator
        ''' <summary>The service registered for T; throws ActivationException when there is none.</summary>
        Function [Get](Of T)() As T
        ''' <summary>Hands out this instance for T.</summary>
        Sub Register(Of T)(instance As T)
        ''' <summary>Runs this factory for T on every Get.</summary>
        Sub Register(Of T)(factory As Func(Of T))
    End Interface

    ''' <summary>Thrown by Get for a type that has no registered service.</summary>
    Public Class ActivationException
        Inherits InvalidOperationException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>The process-wide service locator (a plain registry of instances and factories).</summary>
    Public Class ServiceLocator
        Implements IServiceLocator

        Private Shared _current As IServiceLocator
        Private Shared _explicitlySet As Boolean
        Private Shared ReadOnly _currentLock As New Object()

        Private ReadOnly _factories As New ConcurrentDictionary(Of Type, Func(Of Object))()

        ''' <summary>The locator in use: the one given to SetLocator, else a process-wide ServiceLocator.</summary>
        Public Shared ReadOnly Property Current As IServiceLocator
            Get
                SyncLock _currentLock
                    If _current Is Nothing Then _current = New ServiceLocator()
                    Return _current
                End SyncLock
            End Get
        End Property

        ''' <summary>True once a locator was set, or a service was registered with the default one.</summary>
        Public Shared ReadOnly Property IsSet As Boolean
            Get
                SyncLock _currentLock
                    If _explicitlySet Then Return True
                    Dim own As ServiceLocator = TryCast(_current, ServiceLocator)
                    Return own IsNot Nothing AndAlso own._factories.Count > 0
                End SyncLock
            End Get
        End Property

        ''' <summary>Puts another locator in place (Nothing goes back to an empty default).</summary>
        Public Shared Sub SetLocator(locator As IServiceLocator)
            SyncLock _currentLock
                _current = locator
                _explicitlySet = locator IsNot Nothing
            End SyncLock
        End Sub

        ''' <summary>Forgets the locator and every registration (for tests).</summary>
        Public Shared Sub Reset()
            SetLocator(Nothing)
        End Sub

        Public Function [Get](Of T)() As T Implements IServiceLocator.Get
            Dim factory As Func(Of Object) = Nothing
            If _factories.TryGetValue(GetType(T), factory) Then
                Return CType(factory(), T)
            End If
            Throw New ActivationException(String.Format(
                "No service is registered for {0}. Register one at start with ServiceLocator.Current.Register(Of {1})(...).",
                GetType(T).FullName, GetType(T).Name))
        End Function

        Public Sub Register(Of T)(instance As T) Implements IServiceLocator.Register
            If instance Is Nothing Then Throw New ArgumentNullException(NameOf(instance))
            Dim kept As Object = instance
            _factories(GetType(T)) = Function() kept
        End Sub

        Public Sub Register(Of T)(factory As Func(Of T)) Implements IServiceLocator.Register
            If factory Is Nothing Then Throw New ArgumentNullException(NameOf(factory))
            _factories(GetType(T)) = Function() factory()
        End Sub

    End Class

End Namespace
