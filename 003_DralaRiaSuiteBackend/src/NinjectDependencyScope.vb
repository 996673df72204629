Imports DralaRiaSuiteBackend
Imports System.Web.Http.Dependencies
Imports Ninject
Imports Ninject.Syntax

Namespace Global.RnDSuiteBackend
''' <summary>
''' Adapts a Ninject resolution root to Web API's IDependencyScope.
''' </summary>
Public Class NinjectDependencyScope
    Implements IDependencyScope
    Private resolver As IResolutionRoot

    Friend Sub New(resolver As IResolutionRoot)
        Me.resolver = resolver
    End Sub

    ''' <summary>
    ''' Disposes the resolver only when it is disposable, then clears it so later lookups throw
    ''' ObjectDisposedException. A second Dispose does nothing, because TryCast of Nothing gives
    ''' Nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim disposable = TryCast(resolver, IDisposable)
        If disposable IsNot Nothing Then
            disposable.Dispose()
        End If
        resolver = Nothing
    End Sub

    Public Function GetService(serviceType As Type) As Object Implements IDependencyScope.GetService
        If resolver Is Nothing Then
            Throw New ObjectDisposedException("this", "This scope has already been disposed")
        End If
        ' TryGet returns Nothing for types it cannot resolve, which lets Web API fall back to its
        ' default services instead of failing.
        Return resolver.TryGet(serviceType)
    End Function

    Public Function GetServices(serviceType As Type) As IEnumerable(Of Object) Implements IDependencyScope.GetServices
        If resolver Is Nothing Then
            Throw New ObjectDisposedException("this", "This scope has already been disposed")
        End If
        Return resolver.GetAll(serviceType)
    End Function
End Class
End Namespace
