' Stand-in for Microsoft.Web.Http.Data: one entry of a posted change set (the entity as the client edited it and as it was loaded).
Namespace Microsoft.Web.Http.Data
    Public Class ChangeSetEntry
        Public Property Id As Integer
        Public Property Operation As String
        Public Property Entity As Object
        Public Property OriginalEntity As Object
    End Class

    Public Module ChangeSetExtensions
    End Module
End Namespace
