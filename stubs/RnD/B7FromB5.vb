' Stand-in pieces that B5 (B5Specifications.vb, B5BillsOfMaterial.vb) declares the same way: Interspec material and specification services, specification keys and values, bill-of-material parameters; drop this file when merging B5.
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces.Model

Namespace RnD.BusinessLayer
    Partial Public Class InterspecServices
        Public ReadOnly Property Material As MaterialService
            Get
                Return New MaterialService(mUow)
            End Get
        End Property
        Public ReadOnly Property Specification As SpecificationService
            Get
                Return New SpecificationService(mUow)
            End Get
        End Property
    End Class

    Partial Public Class MaterialService
        Protected ReadOnly Uow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            Uow = aUow
        End Sub
    End Class

    Partial Public Class SpecificationService
        Inherits Table(Of SpecificationKeysDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Public Function GetParameterValuesFromSpec(aMaterials As List(Of SpecificationKeysDTO), aItems As List(Of String)) As IQueryable(Of ParameterPPSGSpecificationDTO)
            Return Uow.Table(Of ParameterPPSGSpecificationDTO)().All().Where(Function(p) aMaterials.Any(Function(m) Equals(m.Id, p.Specification) AndAlso Equals(m.Version, p.SpecificationVersion)) AndAlso aItems.Contains(p.Item)).AsQueryable()
        End Function
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Interspec.Model
    Partial Public Class SpecificationKeysDTO
        Public Property Version As Decimal?
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class ParameterPPSGSpecificationDTO
        Public Property Specification As Decimal?
        Public Property SpecificationVersion As Decimal?
        Public Property Item As String
        Public Property Value As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Interspec.BillOfMaterial
    Public Class BillOfMaterialExplosionParametersDTO
        Public Property SpecId As Decimal?
        Public Property SpecVersion As Decimal?
        Public Property Quantity As Decimal?
    End Class

    Public Class BillOfMaterialHeaderDTO : Inherits RnD.Common.Interfaces.BaseDTO
        Public Property Specification As Decimal?
        Public Property SpecificationVersion As Decimal?
    End Class
End Namespace
