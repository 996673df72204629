' Stand-in pieces that B5 (B5Specifications.vb) declares the same way: the Interspec material and specification services; drop this file when merging B5.
Namespace RnD.BusinessLayer
    Partial Public Class InterspecServices
        Public ReadOnly Property Material As MaterialService
            Get
                Return New MaterialService(mUow)
            End Get
        End Property
    End Class

    Partial Public Class MaterialService
        Protected ReadOnly Uow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            Uow = aUow
        End Sub
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Interspec.BillOfMaterial
    Public Class BillOfMaterialExplosionParametersDTO
    End Class

    Public Class BillOfMaterialHeaderDTO : Inherits RnD.Common.Interfaces.BaseDTO
    End Class
End Namespace
