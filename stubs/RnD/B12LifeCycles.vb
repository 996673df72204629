' Stand-in for the LIMS business layer's life cycles (versioned, with their statuses) and life-cycle types.
Imports System.Web.Http.OData.Query
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class LifeCycleDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property Description As String
        Public Property LifeCycleType As String
        Public Property Active As Boolean
        Public Property Attributes As New List(Of AttributeDTO)
    End Class

    Public Class LifeCycleFullDTO : Inherits LifeCycleDTO
        Public Property Statuses As New List(Of Decimal)
    End Class

    Public Class LifeCycleTypeDTO : Inherits BaseDTO
        Public Property Id As String
        Public Property Description As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property LifeCycles As LifeCycleService
        ReadOnly Property LifeCycle As LifeCycleService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property LifeCycle As LifeCycleService Implements Interfaces.Factory.IBusinessObjectFactory.LifeCycle, Interfaces.Factory.IBusinessObjectFactory.LifeCycles
            Get
                Return New LifeCycleService(Me)
            End Get
        End Property
    End Class

    Public Class LifeCycleService
        Inherits VersionedTable(Of LifeCycleFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Overloads Function GetHeaders(aType As String) As IEnumerable(Of LifeCycleDTO)
            Return GetHeaders().Where(Function(l) aType Is Nothing OrElse l.LifeCycleType = aType)
        End Function
        Public Overloads Function GetHeaders() As IQueryable(Of LifeCycleDTO)
            Return All().Select(Function(l) Samples.Copy(Of LifeCycleDTO)(l)).AsQueryable()
        End Function
        Public Function GetAll(aOqo As ODataQueryOptions(Of LifeCycleDTO)) As IQueryable(Of LifeCycleDTO)
            Return CType(aOqo.ApplyTo(GetHeaders()), IQueryable(Of LifeCycleDTO))
        End Function
        Public Function GetHeader(aId As Decimal, aVersion As Decimal) As LifeCycleDTO
            Return Samples.Copy(Of LifeCycleDTO)(GetFull(aId, aVersion))
        End Function
        Public Function GetLifeCycleTypes(aOqo As ODataQueryOptions(Of LifeCycleTypeDTO)) As IQueryable(Of LifeCycleTypeDTO)
            Return CType(aOqo.ApplyTo(Uow.Table(Of LifeCycleTypeDTO)().All().AsQueryable()), IQueryable(Of LifeCycleTypeDTO))
        End Function
        Public Function CreateLifeCycle() As LifeCycleFullDTO
            Return New LifeCycleFullDTO With {.Version = 1D, .Active = True}
        End Function
        Public Sub UpdateLifeCycle(aLifeCycle As LifeCycleFullDTO, aOriginal As LifeCycleFullDTO)
            Save(aLifeCycle)
        End Sub
        ' The request classes that follow life cycles are kept with the request class hierarchy.
        Public Function HasLifeCycleOfLifeCycleType(aRequestClass As String) As Boolean
            Return Uow.RequestClassFollowers.HasLifeCycleOfLifeCycleType(aRequestClass)
        End Function
        Public Sub MaintainRequestClassLifeCycles(aOld As List(Of RequestClassDTO), aNew As List(Of RequestClassDTO))
            Uow.RequestClassFollowers.MaintainRequestClassLifeCycles(aOld, aNew)
        End Sub
    End Class
End Namespace
