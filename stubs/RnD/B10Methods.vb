' Stand-in for the LIMS business layer's method definitions: versioned, with the parameter definitions and sample types that use them, their method cells and assignable components.
Imports System.Web.Http.OData.Query
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class MethodDefinitionHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property ShortDescription As String
        Public Property Active As Boolean
    End Class

    Partial Public Class MethodDefinitionFullDTO
        Public Property ShortDescription As String
        Public Property Active As Boolean
        Public Property Attributes As List(Of AttributeValueListDTO)
    End Class

    Public Class MethodCellInformationDTO : Inherits BaseDTO
        Public Property MethodId As Decimal?
        Public Property CellId As Decimal?
        Public Property ShortDescription As String
    End Class

    Public Class EquipmentTypeIdsDTO : Inherits BaseDTO
        Public Property EquipmentTypeIds As New List(Of Decimal)
    End Class

    Public Class EquipmentTypeComponentDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property EquipmentType As Decimal?
        Public Property Component As Decimal?
    End Class

    Partial Public Class SampleTypeFullDTO
        Public Property ParameterProfiles As New List(Of SampleTypeParameterProfileFullDTO)
    End Class

    Partial Public Class SampleTypeParameterProfileFullDTO
        Public Property ParameterProfile As Decimal?
        Public Property ParameterProfileVersion As Decimal?
    End Class
End Namespace

Namespace RnD.Common.Enums
    Public Enum SaveId
        StandardText
        ExecStartDate
        ExecEndDate
        Executor
        PlanningUser
        RealCost
        RealTime
        Unit
        PlausibilityLow
        PlausibilityHigh
    End Enum
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property MethodDefinition As MethodDefinitionService
        ReadOnly Property MethodDefinitions As MethodDefinitionService
        ReadOnly Property SampleTypeMethodDefinition As SampleTypeMethodDefinitions
        ReadOnly Property MethodCell As MethodCellService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property MethodDefinition As MethodDefinitionService Implements Interfaces.Factory.IBusinessObjectFactory.MethodDefinition, Interfaces.Factory.IBusinessObjectFactory.MethodDefinitions
            Get
                Return New MethodDefinitionService(Me)
            End Get
        End Property
        Public ReadOnly Property SampleTypeMethodDefinition As SampleTypeMethodDefinitions Implements Interfaces.Factory.IBusinessObjectFactory.SampleTypeMethodDefinition
            Get
                Return New SampleTypeMethodDefinitions(Me)
            End Get
        End Property
        Public ReadOnly Property MethodCell As MethodCellService Implements Interfaces.Factory.IBusinessObjectFactory.MethodCell
            Get
                Return New MethodCellService(Me)
            End Get
        End Property
    End Class

    Public Class MethodDefinitionService
        Inherits VersionedTable(Of MethodDefinitionFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Shared Function Header(aItem As MethodDefinitionFullDTO) As MethodDefinitionHeaderDTO
            Return New MethodDefinitionHeaderDTO With {.Id = aItem.Id, .Version = aItem.Version, .ShortDescription = aItem.ShortDescription, .Active = aItem.Active}
        End Function
        ' Headers carry no attributes.
        Private Function Headers() As IQueryable(Of MethodDefinitionFullDTO)
            Dim lHeaders = All().Select(Function(m) Samples.Copy(Of MethodDefinitionFullDTO)(m)).ToList()
            lHeaders.ForEach(Sub(m) m.Attributes = Nothing)
            Return lHeaders.AsQueryable()
        End Function
        Public Function GetMethodDefinitionHeaderAttribute() As IQueryable(Of MethodDefinitionFullDTO)
            Return All().AsQueryable()
        End Function
        Public Function GetAllHeaders(aOqo As ODataQueryOptions(Of MethodDefinitionFullDTO)) As IEnumerable(Of MethodDefinitionFullDTO)
            Return CType(aOqo.ApplyTo(Headers()), IQueryable(Of MethodDefinitionFullDTO))
        End Function
        Public Function GetActiveHeaders(aOqo As ODataQueryOptions(Of MethodDefinitionFullDTO)) As IEnumerable(Of MethodDefinitionFullDTO)
            Return CType(aOqo.ApplyTo(Headers().Where(Function(m) m.Active)), IQueryable(Of MethodDefinitionFullDTO))
        End Function
        Public Function GetFilteredHeaders(aIds As List(Of Decimal?)) As List(Of MethodDefinitionFullDTO)
            Return Headers().Where(Function(m) If(aIds, New List(Of Decimal?)).Contains(m.Id)).ToList()
        End Function
        Public Function CreateMethodDefinition() As MethodDefinitionFullDTO
            Return New MethodDefinitionFullDTO With {.Version = 1D, .Active = True}
        End Function
        Public Sub UpdateMethodDefinition(aItem As MethodDefinitionFullDTO, aOriginal As MethodDefinitionFullDTO)
            Save(aItem)
        End Sub
        Private Shared Function Information(aCell As MethodCellDefinition) As MethodCellInformationDTO
            Return New MethodCellInformationDTO With {.MethodId = aCell.MethodId, .CellId = aCell.CellId, .ShortDescription = aCell.Description}
        End Function
        Public Function GetMethodCells() As List(Of MethodCellInformationDTO)
            Return Uow.Table(Of MethodCellDefinition)().All().Select(AddressOf Information).ToList()
        End Function
        Public Function GetMethodCells(aId As Decimal, aVersion As Decimal) As List(Of MethodCellInformationDTO)
            GetFull(aId, aVersion)
            Return GetMethodCells().Where(Function(c) Equals(c.MethodId, CType(aId, Decimal?))).ToList()
        End Function
        Public Function GetMethodCellsShortDesc() As List(Of String)
            Return GetMethodCells().Select(Function(c) c.ShortDescription).Distinct().OrderBy(Function(d) d).ToList()
        End Function
    End Class

    Partial Public Class SampleTypeMethodDefinitions
        ' The method definitions of the parameter definition (any version for -1; of every parameter definition without an id).
        Private Function OfParameter(aId As Decimal?, aVersion As Decimal) As IEnumerable(Of MethodDefinitionFullDTO)
            Dim lIds = Uow.ParameterDefinition.All().Where(Function(p) aId Is Nothing OrElse (Equals(p.Id, aId) AndAlso (aVersion = -1 OrElse Equals(p.Version, CType(aVersion, Decimal?))))).SelectMany(Function(p) p.MethodDefinitions).ToList()
            Return Uow.MethodDefinition.Latest().Where(Function(m) lIds.Contains(m.Id.GetValueOrDefault()))
        End Function
        Public Overloads Function GetHeaders(aId As Decimal?, aVersion As Decimal) As IEnumerable(Of MethodDefinitionHeaderDTO)
            Return OfParameter(aId, aVersion).Select(AddressOf MethodDefinitionService.Header)
        End Function
        Public Function GetAll(aId As Decimal, aVersion As Decimal) As IEnumerable(Of MethodDefinitionFullDTO)
            Return OfParameter(aId, aVersion)
        End Function
        Public Function GetAssignableMethodDefinitions(aId As Decimal, aVersion As Decimal) As IEnumerable(Of MixedMethodDTO)
            Dim lAssigned = OfParameter(aId, aVersion).Select(Function(m) m.Id).ToList()
            Return Uow.MethodDefinition.All().Where(Function(m) m.Active AndAlso Not lAssigned.Contains(m.Id)).GroupBy(Function(m) m.Id).Select(Function(g) New MixedMethodDTO With {.Id = g.Key, .Parameter = aId, .MethodId = g.Key})
        End Function
        Public Function GetSampleTypeMethodDefinition(aId As Decimal, aVersion As Decimal) As IEnumerable(Of MethodDefinitionHeaderDTO)
            Dim lProfiles = Uow.SampleType.GetFull(aId, aVersion).ParameterProfiles
            Dim lDefinitions = Uow.ParameterProfile.All().Where(Function(p) lProfiles.Any(Function(s) Equals(s.ParameterProfile, p.Id) AndAlso Equals(s.ParameterProfileVersion, p.Version))).SelectMany(Function(p) p.ParameterDefinitions).Select(Function(d) d.ParameterDefinition).ToList()
            Return lDefinitions.Distinct().SelectMany(Function(d) OfParameter(d, -1)).GroupBy(Function(m) m.Id).Select(Function(g) MethodDefinitionService.Header(g.First()))
        End Function
        Public Function GetHeader(aId As Decimal, aVersion As Decimal) As MethodDefinitionHeaderDTO
            Return MethodDefinitionService.Header(Uow.MethodDefinition.GetFull(aId, aVersion))
        End Function
    End Class

    Public Class MethodCellService
        Inherits Table(Of EquipmentTypeComponentDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetAssignableComponents(aTypes As EquipmentTypeIdsDTO) As List(Of ComponentDTO)
            Dim lIds = All().Where(Function(l) aTypes.EquipmentTypeIds.Contains(l.EquipmentType.GetValueOrDefault())).Select(Function(l) l.Component).ToList()
            Return Uow.Table(Of ComponentDTO)().All().Where(Function(c) lIds.Contains(c.Id)).ToList()
        End Function
    End Class
End Namespace
