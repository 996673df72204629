Imports DralaRiaSuiteBackend
Imports System.Web.Http.Dependencies
Imports Ninject
Imports Ninject.Syntax

Namespace Global.RnDSuiteBackend
''' <summary>
''' This class is the resolver, but it is also the global scope
''' so we derive from NinjectDependencyScope.
''' </summary>
Public Class NinjectResolver
    Inherits NinjectDependencyScope
    Implements IDependencyResolver

    Private kernel As IKernel

    Public Sub New(kernel As IKernel)
        MyBase.New(kernel)
        Me.kernel = kernel
    End Sub

    Public Function BeginScope() As IDependencyScope Implements IDependencyResolver.BeginScope
        Return New NinjectDependencyScope(kernel.BeginBlock())
    End Function
End Class
End Namespace
