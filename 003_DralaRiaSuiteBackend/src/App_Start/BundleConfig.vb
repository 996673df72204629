Imports System.Web.Optimization

Namespace Global.RnDSuiteBackend
    Public Class BundleConfig
        ''' The back end serves no pages, so there are no script or style bundles to register.
        Public Shared Sub RegisterBundles(ByVal bundles As BundleCollection)
        End Sub
    End Class
End Namespace
