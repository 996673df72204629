' Stand-in for System.Web.Optimization: the application's bundle table.
Namespace System.Web.Optimization
    Public Class BundleCollection
        Inherits Collections.ObjectModel.Collection(Of String)
    End Class

    Public Class BundleTable
        Public Shared ReadOnly Property Bundles As New BundleCollection
    End Class
End Namespace
