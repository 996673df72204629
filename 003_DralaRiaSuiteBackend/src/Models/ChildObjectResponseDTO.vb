Imports DralaRiaSuiteBackend
Imports RnD.Common.Interfaces

Namespace Global.RnDSuiteBackend.Models
    ''' <summary>
    ''' Result of one child-object query: its Id, the queryable results, and a success flag with the
    ''' exception caught on failure.
    ''' </summary>
    Public Class ChildObjectResponseDTO(Of T As BaseDTO)
        Public Property Id As Int32
        Public Property Result As IQueryable(Of T)
        Public Property Success As Boolean
        Public Property Exception As Exception
    End Class

    ''' <summary>
    ''' Groups the child-list queries for requests and for samples.
    ''' </summary>
    Public Class ChildObjectListGets
        Inherits BaseDTO

        Public Property Requests As List(Of ChildObjectListsGetDTO)
        Public Property Samples As List(Of ChildObjectListsGetDTO)
    End Class

    ''' <summary>
    ''' One child-list query. RequestId and SampleId are nullable, so either may be absent.
    ''' LayoutFields lists field names.
    ''' </summary>
    Public Class ChildObjectListsGetDTO
        Inherits BaseDTO

        Public Property Id As Int32
        Public Property RequestId As Decimal?
        Public Property SampleId As Decimal?
        Public Property LayoutFields As List(Of String)
    End Class

End Namespace
