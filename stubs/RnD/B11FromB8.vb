' Stand-in for the LIMS business layer's worksheet types: copies of the B8 declarations (B8Types.vb) that B11 builds on; drop this file when B8 is merged.
Imports RnD.BusinessLayer.Interfaces.Model
Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class WorksheetTypeHeaderDTO
        Public Property Version As Decimal?
    End Class

    Public Class WorksheetTypeFullDTO : Inherits WorksheetTypeHeaderDTO
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property WorksheetType As WorksheetTypeService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property WorksheetType As WorksheetTypeService Implements Interfaces.Factory.IBusinessObjectFactory.WorksheetType
            Get
                Return New WorksheetTypeService(Me)
            End Get
        End Property
    End Class

    Public Class WorksheetTypeService
        Inherits VersionedTable(Of WorksheetTypeFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
    End Class
End Namespace
