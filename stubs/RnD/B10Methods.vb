' Stand-in for the LIMS business layer's method definitions: versioned, with the parameter definitions and sample types that use them, their method cells and assignable components.
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class MethodDefinitionHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property Description As String
        Public Property Active As Boolean
    End Class

    Partial Public Class MethodDefinitionFullDTO
        Public Property Description As String
        Public Property Active As Boolean
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property MethodDefinition As MethodDefinitionService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property MethodDefinition As MethodDefinitionService Implements Interfaces.Factory.IBusinessObjectFactory.MethodDefinition
            Get
                Return New MethodDefinitionService(Me)
            End Get
        End Property
    End Class

    Public Class MethodDefinitionService
        Inherits VersionedTable(Of MethodDefinitionFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Shared Function Header(aItem As MethodDefinitionFullDTO) As MethodDefinitionHeaderDTO
            Return New MethodDefinitionHeaderDTO With {.Id = aItem.Id, .Version = aItem.Version, .Description = aItem.Description, .Active = aItem.Active}
        End Function
    End Class
End Namespace
