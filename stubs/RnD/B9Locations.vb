' Stand-in for the LIMS business layer's locations, location types, plants and supplier companies, and the location types linked to samples, requests and their types.
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class LocationHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property ShortDescription As String
        Public Property Description As String
        Public Property LocationType As Decimal?
        Public Property Active As Boolean
        Public Property IsPlant As Boolean
        Public Property IsCompany As Boolean
    End Class

    Public Class LocationFullDTO : Inherits LocationHeaderDTO
    End Class

    Partial Public Class LocationTypeDTO
        Public Property Description As String
        Public Property Active As Boolean
        Public Property Locations As List(Of LocationHeaderDTO)
    End Class

    Partial Public Class SampleTypeFullDTO
        Public Property LocationTypes As New List(Of LocationTypeDTO)
    End Class

    Partial Public Class RequestTemplateFullDTO
        Public Property LocationTypes As New List(Of LocationTypeDTO)
    End Class

    Partial Public Class RequestFullDTO
        Public Property LocationTypes As New List(Of LocationTypeDTO)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Location As LocationService
        ReadOnly Property Locations As LocationService
        ReadOnly Property LocationType As LocationTypeService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Location As LocationService Implements Interfaces.Factory.IBusinessObjectFactory.Location, Interfaces.Factory.IBusinessObjectFactory.Locations
            Get
                Return New LocationService(Me)
            End Get
        End Property
        Public ReadOnly Property LocationType As LocationTypeService Implements Interfaces.Factory.IBusinessObjectFactory.LocationType
            Get
                Return New LocationTypeService(Me)
            End Get
        End Property
    End Class

    Public Class LocationService
        Inherits Table(Of LocationFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetFull(aId As Decimal) As LocationFullDTO
            Return Find(aId)
        End Function
        Public Function GetEmpty() As LocationFullDTO
            Return New LocationFullDTO With {.Active = True}
        End Function
        Public Overloads Function GetHeaders() As IEnumerable(Of LocationHeaderDTO)
            Return All()
        End Function
        Public Function GetActiveHeaders() As IEnumerable(Of LocationHeaderDTO)
            Return All().Where(Function(l) l.Active)
        End Function
        Public Function GetLocations(aLocationType As Decimal) As IEnumerable(Of LocationHeaderDTO)
            Return All().Where(Function(l) Equals(l.LocationType, CType(aLocationType, Decimal?))).ToList()
        End Function
        Public Function GetPlants() As IEnumerable(Of LocationHeaderDTO)
            Return All().Where(Function(l) l.IsPlant).OrderBy(Function(l) l.Description).ToList()
        End Function
        Public Function GetFilteredPlants(aFilter As String, aSkip As Integer, aTake As Integer) As IEnumerable(Of LocationHeaderDTO)
            Return GetPlants().Where(Function(l) String.IsNullOrEmpty(aFilter) OrElse If(l.Description, "").IndexOf(aFilter, StringComparison.OrdinalIgnoreCase) >= 0).Skip(aSkip).Take(aTake)
        End Function
        Public Function GetCompanies() As IQueryable(Of LocationHeaderDTO)
            Return All().Where(Function(l) l.IsCompany).Cast(Of LocationHeaderDTO)().ToList().AsQueryable()
        End Function
        Public Sub UpdateLocation(aLocation As LocationFullDTO, aOriginal As LocationFullDTO)
            Save(aLocation)
        End Sub
    End Class

    Public Class LocationTypeService
        Inherits Table(Of LocationTypeDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Overloads Function GetHeaders() As IEnumerable(Of LocationTypeDTO)
            Return All()
        End Function
        Public Function GetActiveHeaders() As IEnumerable(Of LocationTypeDTO)
            Return All().Where(Function(t) t.Active)
        End Function
        Public Function GetFilteredActiveHeaders(aFilter As String, aSkip As Integer, aTake As Integer) As IEnumerable(Of LocationTypeDTO)
            Return GetActiveHeaders().Where(Function(t) String.IsNullOrEmpty(aFilter) OrElse If(t.Description, "").IndexOf(aFilter, StringComparison.OrdinalIgnoreCase) >= 0).OrderBy(Function(t) t.Description).Skip(aSkip).Take(aTake)
        End Function
        Public Function GetFull(aId As Decimal) As LocationTypeDTO
            Return Find(aId)
        End Function
        Public Function GetFullWithActiveLocations(aId As Decimal) As LocationTypeDTO
            Dim lType = Samples.Copy(Of LocationTypeDTO)(Find(aId))
            If lType IsNot Nothing Then lType.Locations = Uow.Location.GetLocations(aId).Where(Function(l) l.Active).ToList()
            Return lType
        End Function
        Public Function GetEmpty() As LocationTypeDTO
            Return New LocationTypeDTO With {.Active = True}
        End Function
        Public Sub Update(aType As LocationTypeDTO, aOriginal As LocationTypeDTO)
            Save(aType)
        End Sub
    End Class

    Partial Public Class LocationLinks
        Public Function GetSampleTypeLocations(aSampleTypeId As Decimal, aVersion As Decimal) As List(Of LocationTypeDTO)
            Return If(Uow.Table(Of SampleTypeFullDTO)().Find(aSampleTypeId, aVersion)?.LocationTypes, New List(Of LocationTypeDTO))
        End Function
        Public Function GetRequestTemplateLocations(aRequestTemplateId As Decimal, aVersion As Decimal) As List(Of LocationTypeDTO)
            Return If(Uow.Table(Of RequestTemplateFullDTO)().Find(aRequestTemplateId, aVersion)?.LocationTypes, New List(Of LocationTypeDTO))
        End Function
        Public Function GetSampleLocations(aSampleId As Decimal) As List(Of LocationTypeDTO)
            Return If(Find(aSampleId)?.LocationTypes, New List(Of LocationTypeDTO))
        End Function
        Public Function GetRequestLocations(aRequestId As Decimal) As List(Of LocationTypeDTO)
            Return If(Uow.Table(Of RequestFullDTO)().Find(aRequestId)?.LocationTypes, New List(Of LocationTypeDTO))
        End Function
    End Class

    Partial Public Class MaterialService
        ' The plants listed for the material of the specification's newest version, as locations.
        Public Function GetSpecPlants(aSpecId As Decimal) As IEnumerable(Of LocationHeaderDTO)
            Dim lSpecification = Uow.Table(Of SpecificationFullDTO)().All().Where(Function(s) Equals(s.Id, CType(aSpecId, Decimal?))).OrderBy(Function(s) s.Version).LastOrDefault()
            Dim lPlants = If(Uow.Table(Of MaterialPlantsDTO)().Find(lSpecification?.MaterialId)?.Plants, New List(Of String))
            Return Uow.Location.GetPlants().Where(Function(l) lPlants.Contains(l.ShortDescription)).ToList()
        End Function
    End Class
End Namespace
