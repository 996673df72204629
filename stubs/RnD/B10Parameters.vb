' Stand-in for the LIMS business layer's parameter definitions and parameter profiles (a profile per context and keys, listing parameter definitions with their specifications).
Imports System.Web.Http.OData.Query
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class ParameterDefinitionHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property ShortDescription As String
        Public Property Active As Boolean
    End Class

    Public Class ParameterDefinitionFullDTO : Inherits ParameterDefinitionHeaderDTO
        Public Property MethodDefinitions As New List(Of Decimal)
        Public Property Attributes As New List(Of AttributeValueListDTO)
    End Class

    Public Class AttributeValueListDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Value As String
    End Class

    Partial Public Class SpecSetDTO
        Public Property Description As String
    End Class

    Partial Public Class ParameterProfileParameterDefinitionFullDTO
        Public Property ParameterDefinition As Decimal?
        Public Property Sequence As Decimal?
        Public Property Specs As New List(Of SpecSetDTO)
    End Class

    Public Class ParameterProfileHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property Context As Decimal?
        Public Property Key1 As String
        Public Property Key2 As String
        Public Property Key3 As String
        Public Property Key4 As String
        Public Property Key5 As String
        Public Property ShortDescription As String
        Public Property IsActive As Boolean
    End Class

    Public Class ParameterProfileFullDTO : Inherits ParameterProfileHeaderDTO
        Public Property ParameterDefinitions As New List(Of ParameterProfileParameterDefinitionFullDTO)
        Public Property Attributes As List(Of AttributeValueListDTO)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property ParameterDefinition As ParameterDefinitionService
        ReadOnly Property ParameterDefinitions As ParameterDefinitionService
        ReadOnly Property SampleTypeParameterDefinition As SampleTypeParameterDefinitions
        ReadOnly Property ParameterProfileParameterDefinitionSpecs As ParameterProfileService
        ReadOnly Property ParameterProfile As ParameterProfileService
        ReadOnly Property ParameterProfiles As ParameterProfileService
        ReadOnly Property ParameterProfileParameterDefinition As ParameterProfileParameterDefinitionService
        ReadOnly Property SampleTypeParameterProfiles As SampleTypeParameterProfileService
        ReadOnly Property SampleTypeParameterProfile As SampleTypeParameterProfileService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property ParameterDefinition As ParameterDefinitionService Implements Interfaces.Factory.IBusinessObjectFactory.ParameterDefinition, Interfaces.Factory.IBusinessObjectFactory.ParameterDefinitions
            Get
                Return New ParameterDefinitionService(Me)
            End Get
        End Property
        Public ReadOnly Property SampleTypeParameterDefinition As SampleTypeParameterDefinitions Implements Interfaces.Factory.IBusinessObjectFactory.SampleTypeParameterDefinition
            Get
                Return New SampleTypeParameterDefinitions(Me)
            End Get
        End Property
        Public ReadOnly Property ParameterProfile As ParameterProfileService Implements Interfaces.Factory.IBusinessObjectFactory.ParameterProfileParameterDefinitionSpecs, Interfaces.Factory.IBusinessObjectFactory.ParameterProfile, Interfaces.Factory.IBusinessObjectFactory.ParameterProfiles
            Get
                Return New ParameterProfileService(Me)
            End Get
        End Property
        Public ReadOnly Property ParameterProfileParameterDefinition As ParameterProfileParameterDefinitionService Implements Interfaces.Factory.IBusinessObjectFactory.ParameterProfileParameterDefinition
            Get
                Return New ParameterProfileParameterDefinitionService(Me)
            End Get
        End Property
        Public ReadOnly Property SampleTypeParameterProfiles As SampleTypeParameterProfileService Implements Interfaces.Factory.IBusinessObjectFactory.SampleTypeParameterProfiles, Interfaces.Factory.IBusinessObjectFactory.SampleTypeParameterProfile
            Get
                Return New SampleTypeParameterProfileService(Me)
            End Get
        End Property
    End Class

    Public Class ParameterDefinitionService
        Inherits VersionedTable(Of ParameterDefinitionFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Overloads Function GetFull() As IEnumerable(Of ParameterDefinitionFullDTO)
            Return All()
        End Function
        Public Function CreateParameterDefinition() As ParameterDefinitionFullDTO
            Return New ParameterDefinitionFullDTO With {.Version = 1D, .Active = True}
        End Function
        Public Sub UpdateParameterDefinition(aItem As ParameterDefinitionFullDTO, aOriginal As ParameterDefinitionFullDTO)
            Save(aItem)
        End Sub
        Public Function GetAssignedMethodDefinitions(aId As Decimal?, aVersion As Decimal?) As List(Of MethodDefinitionHeaderDTO)
            Dim lIds = GetFull(aId, aVersion).MethodDefinitions
            Return Uow.MethodDefinition.All().Where(Function(m) lIds.Contains(m.Id.GetValueOrDefault())).GroupBy(Function(m) m.Id).Select(Function(g) MethodDefinitionService.Header(g.OrderBy(Function(m) m.Version).Last())).ToList()
        End Function
        Public Function GetParameterDefinitionAttributes(aId As Decimal, aVersion As Decimal) As IEnumerable(Of AttributeValueListDTO)
            Return GetFull(aId, aVersion).Attributes
        End Function
    End Class

    Partial Public Class SampleTypeParameterDefinitions
        Private ReadOnly Property Definitions As List(Of ParameterDefinitionFullDTO)
            Get
                Return Uow.Table(Of ParameterDefinitionFullDTO)().All()
            End Get
        End Property
        Private Shared Function Header(aItem As ParameterDefinitionFullDTO) As ParameterDefinitionHeaderDTO
            Return New ParameterDefinitionHeaderDTO With {.Id = aItem.Id, .Version = aItem.Version, .ShortDescription = aItem.ShortDescription, .Active = aItem.Active}
        End Function
        Public Function GetHeader(aId As Decimal, aVersion As Decimal) As ParameterDefinitionHeaderDTO
            Return Header(Uow.ParameterDefinition.GetFull(aId, aVersion))
        End Function
        ' Headers of the parameter definitions in the profiles with that id; all of them without one.
        Public Overloads Function GetHeaders(aParameterProfileId As Decimal?) As IEnumerable(Of ParameterDefinitionHeaderDTO)
            If aParameterProfileId Is Nothing Then Return Uow.ParameterDefinition.Latest().Select(AddressOf Header)
            Dim lIds = Uow.Table(Of ParameterProfileFullDTO)().All().Where(Function(p) Equals(p.Id, aParameterProfileId)).SelectMany(Function(p) p.ParameterDefinitions).Select(Function(d) d.ParameterDefinition).ToList()
            Return Uow.ParameterDefinition.Latest().Where(Function(d) lIds.Contains(d.Id)).Select(AddressOf Header)
        End Function
        Public Overloads Function GetHeaders(aOqo As ODataQueryOptions(Of ParameterDefinitionFullDTO)) As IEnumerable(Of ParameterDefinitionFullDTO)
            Return CType(aOqo.ApplyTo(Definitions.Select(Function(d) Samples.Copy(Of ParameterDefinitionFullDTO)(d)).Select(Function(d) Strip(d)).AsQueryable()), IQueryable(Of ParameterDefinitionFullDTO))
        End Function
        Public Overloads Function GetHeaders(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aSkip As Integer, aTake As Integer, aScanned As Decimal()) As ODataWrapper(Of ParameterDefinitionFullDTO)
            Return Uow.ParameterDefinition.GetHeaders(aFilters, aOrderBy, aSkip, aTake)
        End Function
        Private Shared Function Strip(aItem As ParameterDefinitionFullDTO) As ParameterDefinitionFullDTO
            aItem.Attributes = Nothing
            Return aItem
        End Function
        Public Function GetParameterDefinitionHeaderAttribute() As IQueryable(Of ParameterDefinitionFullDTO)
            Return Definitions.AsQueryable()
        End Function
        Public Function GetActiveParameterDefinitionHeaderAttribute() As IQueryable(Of ParameterDefinitionFullDTO)
            Return Definitions.Where(Function(d) d.Active).AsQueryable()
        End Function
        Private Function Profile(aId As Decimal, aVersion As Decimal, aContext As Decimal, aKey1 As String, aKey2 As String, aKey3 As String, aKey4 As String, aKey5 As String) As ParameterProfileFullDTO
            Return Uow.ParameterProfile.GetFull(aId, aVersion, aContext, aKey1, aKey2, aKey3, aKey4, aKey5, False)
        End Function
        Public Function GetAssignableParameterDefinitions(aId As Decimal, aVersion As Decimal, aContext As Decimal, aKey1 As String, aKey2 As String, aKey3 As String, aKey4 As String, aKey5 As String) As IEnumerable(Of MixedParameterDTO)
            Dim lAssigned = Profile(aId, aVersion, aContext, aKey1, aKey2, aKey3, aKey4, aKey5).ParameterDefinitions.Select(Function(d) d.ParameterDefinition).ToList()
            Return Definitions.Where(Function(d) d.Active AndAlso Not lAssigned.Contains(d.Id)).GroupBy(Function(d) d.Id).Select(Function(g) New MixedParameterDTO With {.Id = g.Key, .Parameter = g.Key})
        End Function
        Public Function GetAll(aId As Decimal, aVersion As Decimal, aContext As Decimal, aKey1 As String, aKey2 As String, aKey3 As String, aKey4 As String, aKey5 As String) As IEnumerable(Of ParameterDefinitionFullDTO)
            Dim lAssigned = Profile(aId, aVersion, aContext, aKey1, aKey2, aKey3, aKey4, aKey5).ParameterDefinitions.Select(Function(d) d.ParameterDefinition).ToList()
            Return Uow.ParameterDefinition.Latest().Where(Function(d) lAssigned.Contains(d.Id))
        End Function
    End Class

    Public Class ParameterProfileService
        Inherits VersionedTable(Of ParameterProfileFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Private Shared Function Key(aValue As String) As String
            Return If(String.IsNullOrWhiteSpace(aValue), " ", aValue)
        End Function
        Protected Function Matching(aContext As Decimal, aKey1 As String, aKey2 As String, aKey3 As String, aKey4 As String, aKey5 As String) As Func(Of ParameterProfileFullDTO, Boolean)
            Return Function(p) Equals(p.Context, CType(aContext, Decimal?)) AndAlso {p.Key1, p.Key2, p.Key3, p.Key4, p.Key5}.Select(AddressOf Key).SequenceEqual({aKey1, aKey2, aKey3, aKey4, aKey5}.Select(AddressOf Key))
        End Function
        Public Overloads Function GetFull(aId As Decimal?, aVersion As Decimal?, aContext As Decimal, aKey1 As String, aKey2 As String, aKey3 As String, aKey4 As String, aKey5 As String, aWithAttributes As Boolean) As ParameterProfileFullDTO
            Dim lItem = Samples.Copy(Of ParameterProfileFullDTO)(All().Where(Matching(aContext, aKey1, aKey2, aKey3, aKey4, aKey5)).Where(Function(p) Equals(p.Id, aId) AndAlso (aVersion Is Nothing OrElse Equals(p.Version, aVersion))).OrderBy(Function(p) p.Version).LastOrDefault())
            If lItem Is Nothing Then Throw New BusinessException($"Parameter profile {aId} version {aVersion} does not exist in context {aContext}.")
            Return lItem
        End Function
        Private Shared Function Header(aItem As ParameterProfileFullDTO) As ParameterProfileHeaderDTO
            Return New ParameterProfileHeaderDTO With {.Id = aItem.Id, .Version = aItem.Version, .Context = aItem.Context, .Key1 = aItem.Key1, .Key2 = aItem.Key2, .Key3 = aItem.Key3, .Key4 = aItem.Key4, .Key5 = aItem.Key5, .ShortDescription = aItem.ShortDescription, .IsActive = aItem.IsActive}
        End Function
        ' Headers carry neither attributes nor parameter definitions.
        Private Function Headers() As IQueryable(Of ParameterProfileFullDTO)
            Dim lHeaders = All().Select(Function(p) Samples.Copy(Of ParameterProfileFullDTO)(p)).ToList()
            lHeaders.ForEach(Sub(p)
                                 p.Attributes = Nothing
                                 p.ParameterDefinitions = Nothing
                             End Sub)
            Return lHeaders.AsQueryable()
        End Function
        Public Function GetHeadersAttributes() As IQueryable(Of ParameterProfileFullDTO)
            Dim lRows = Headers().ToList()
            lRows.ForEach(Sub(p) p.Attributes = Find(p.Id, p.Version).Attributes)
            Return lRows.AsQueryable()
        End Function
        Public Overloads Function GetHeaders(aOqo As ODataQueryOptions(Of ParameterProfileFullDTO)) As IEnumerable(Of ParameterProfileFullDTO)
            Return CType(aOqo.ApplyTo(Headers()), IQueryable(Of ParameterProfileFullDTO))
        End Function
        Public Overloads Function GetHeaders() As IQueryable(Of ParameterProfileHeaderDTO)
            Return All().Select(AddressOf Header).AsQueryable()
        End Function
        Public Function GetHeader() As IEnumerable(Of ParameterProfileHeaderDTO)
            Return GetHeaders()
        End Function
        Public Overloads Function GetFull() As IEnumerable(Of ParameterProfileFullDTO)
            Return Headers()
        End Function
        Public Function GetParameterProfilesParameterDefinitions() As IEnumerable(Of ParameterProfileFullDTO)
            Return All()
        End Function
        Public Function CreateParameterProfile() As ParameterProfileFullDTO
            Return New ParameterProfileFullDTO With {.Version = 1D, .Context = 0D, .IsActive = True}
        End Function
        Public Overloads Function GetEditableVersion(aId As Decimal?, aContext As Decimal, aKey1 As String, aKey2 As String, aKey3 As String, aKey4 As String, aKey5 As String) As ParameterProfileFullDTO
            Return GetFull(aId, Nothing, aContext, aKey1, aKey2, aKey3, aKey4, aKey5, False)
        End Function
        Public Overloads Function CreateNewVersion(aId As Decimal?, aContext As Decimal, aKey1 As String, aKey2 As String, aKey3 As String, aKey4 As String, aKey5 As String, aVersion As Decimal?) As ParameterProfileFullDTO
            Dim lItem = GetFull(aId, aVersion, aContext, aKey1, aKey2, aKey3, aKey4, aKey5, False)
            lItem.Version = GetEditableVersion(aId, aContext, aKey1, aKey2, aKey3, aKey4, aKey5).Version + 1D
            Return Save(lItem)
        End Function
        Public Sub UpdateParameterProfile(aItem As ParameterProfileFullDTO, aOriginal As ParameterProfileFullDTO)
            Save(aItem)
        End Sub
        ' The parameter definition's own row, then the specifications the profile gives it at that sequence.
        Public Overloads Function GetHeaders(aId As Decimal, aVersion As Decimal, aContext As Decimal, aKey1 As String, aKey2 As String, aKey3 As String, aKey4 As String, aKey5 As String, aParameterDefinition As Decimal, aSequence As Decimal) As List(Of SpecSetDTO)
            Dim lRow = GetFull(aId, aVersion, aContext, aKey1, aKey2, aKey3, aKey4, aKey5, False).ParameterDefinitions.FirstOrDefault(Function(d) Equals(d.ParameterDefinition, CType(aParameterDefinition, Decimal?)) AndAlso Equals(d.Sequence, CType(aSequence, Decimal?)))
            If lRow Is Nothing Then Throw New BusinessException($"Parameter definition {aParameterDefinition} is not in parameter profile {aId} at sequence {aSequence}.")
            Return {New SpecSetDTO With {.Description = Uow.ParameterDefinition.GetFull(aParameterDefinition, Nothing).ShortDescription}}.Concat(lRow.Specs).ToList()
        End Function
    End Class

    Public Class ParameterProfileParameterDefinitionService
        Inherits ParameterProfileService
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Overloads Function GetFull(aId As Decimal, aVersion As Decimal, aContext As Decimal, aKey1 As String, aKey2 As String, aKey3 As String, aKey4 As String, aKey5 As String, aSequence As Decimal) As ParameterProfileParameterDefinitionFullDTO
            Dim lRow = GetFull(aId, aVersion, aContext, aKey1, aKey2, aKey3, aKey4, aKey5, False).ParameterDefinitions.FirstOrDefault(Function(d) Equals(d.Sequence, CType(aSequence, Decimal?)))
            If lRow Is Nothing Then Throw New BusinessException($"Parameter profile {aId} has no parameter definition at sequence {aSequence}.")
            Return lRow
        End Function
    End Class

    Public Class SampleTypeParameterProfileService
        Inherits Table(Of SampleTypeParameterProfileFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetAssignableParameterProfiles(aSample As Decimal, aFilters As List(Of TaskFilterDTO)) As IEnumerable(Of MixedParameterGroupDTO)
            Return Uow.ParameterProfile.GetHeaders(aFilters, Nothing, 0, 0).Value.Where(Function(p) p.IsActive).GroupBy(Function(p) p.Id).Select(Function(g) g.OrderBy(Function(p) p.Version).Last()).Select(Function(p) New MixedParameterGroupDTO With {.SampleId = aSample, .ParameterGroup = p.Id, .Description = p.ShortDescription})
        End Function
        Public Function GetAll(aSampleType As Decimal, aVersion As Decimal) As IEnumerable(Of ParameterProfileHeaderDTO)
            Dim lLinks = Uow.SampleType.GetFull(aSampleType, aVersion).ParameterProfiles
            Return Uow.ParameterProfile.GetHeaders().Where(Function(p) lLinks.Any(Function(l) Equals(l.ParameterProfile, p.Id) AndAlso Equals(l.ParameterProfileVersion, p.Version))).ToList()
        End Function
        ' Numeric context keys, as the profile stores them in text.
        Public Function GetHeader(aId As Decimal, aVersion As Decimal, aContext As Decimal, aKey1 As Decimal, aKey2 As Decimal, aKey3 As Decimal, aKey4 As Decimal, aKey5 As Decimal) As ParameterProfileHeaderDTO
            Dim lKeys = {aKey1, aKey2, aKey3, aKey4, aKey5}.Select(Function(k) DataStore.KeyText(k)).ToArray()
            Dim lItem = Uow.ParameterProfile.GetFull(aId, aVersion, aContext, lKeys(0), lKeys(1), lKeys(2), lKeys(3), lKeys(4), False)
            Return Uow.ParameterProfile.GetHeaders().First(Function(p) Equals(p.Id, lItem.Id) AndAlso Equals(p.Version, lItem.Version) AndAlso Equals(p.Context, lItem.Context) AndAlso p.Key1 = lItem.Key1)
        End Function
    End Class
End Namespace
