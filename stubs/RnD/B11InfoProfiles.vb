' Stand-in for the LIMS business layer's info field definitions and info profiles (versioned), and the info cards that info profiles put on objects.
Imports System.Web.Http.OData.Query
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.Common.Enums
    Public Enum DisplayType
        Header
        Full
    End Enum

    Public Enum LookUpPtrIE
        None
        rdtIElist
        rdtIEsql
    End Enum
End Namespace

Namespace RnD.BusinessLayer.Interfaces
    Public Class InfoProfileHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property ShortDescription As String
        Public Property Description As String
        Public Property Active As Boolean
    End Class

    Public Class InfoProfileFullDTO : Inherits InfoProfileHeaderDTO
        Public Property InfoFields As New List(Of InfoFieldDTO)
        Public Property Attributes As New List(Of AttributeDTO)
    End Class

    Partial Public Class WorksheetTypeInfoProfileFullDTO
        Public Property InfoProfile As Decimal?
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class SampleTypeInfoProfileFullDTO
        Public Property InfoProfile As Decimal?
    End Class

    Public Class InfoFieldDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property ShortDescription As String
        Public Property InfoFieldType As Decimal?
        Public Property InfoFieldValue As String
    End Class

    Partial Public Class InfoFieldFullDTO
        Public Property Version As Decimal?
        Public Property ShortDescription As String
        Public Property Description As String
        Public Property InfoFieldType As Decimal?
        Public Property Active As Boolean
        Public Property DisplayType As DisplayType
        Public Property ValueList As New List(Of ValueListBaseDTO)
        Public Property SqlValueList As New List(Of ValueListBaseDTO)
        Public Property LayoutId As Decimal?
        Public Property Attributes As New List(Of AttributeDTO)
    End Class

    Public Class InfoCardHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property InfoCardNodeNumber As Decimal?
        Public Property ObjectType As String
        Public Property ParentID As Decimal?
        Public Property ParentVersion As Decimal?
    End Class

    Public Class AssignInfoCardResponseDTO : Inherits BaseDTO
        Public Property InfoCards As New List(Of InfoCardFullDTO)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property InfoProfile As InfoProfileService
        ReadOnly Property InfoFields As InfoFieldDefinitions
        ReadOnly Property InfoFieldDefinition As InfoFieldDefinitions
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property InfoProfile As InfoProfileService Implements Interfaces.Factory.IBusinessObjectFactory.InfoProfile
            Get
                Return New InfoProfileService(Me)
            End Get
        End Property
        Public ReadOnly Property InfoFieldDefinitions As InfoFieldDefinitions Implements Interfaces.Factory.IBusinessObjectFactory.InfoFields, Interfaces.Factory.IBusinessObjectFactory.InfoFieldDefinition
            Get
                Return New InfoFieldDefinitions(Me)
            End Get
        End Property
    End Class

    Partial Public Class Table(Of T As Class)
        ' The highest version of each id.
        Public Function Latest() As List(Of T)
            Return All().GroupBy(Function(x) DataStore.KeyText(DataStore.KeyOf(x)(0))).Select(Function(g) g.OrderBy(Function(x) CDec(If(DataStore.KeyOf(x)(1), 0D))).Last()).ToList()
        End Function
    End Class

    Public Class InfoProfileService
        Inherits VersionedTable(Of InfoProfileFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Private Function OfType(aInfoFieldType As Decimal) As IEnumerable(Of InfoProfileFullDTO)
            Return All().Where(Function(p) aInfoFieldType = 0 OrElse p.InfoFields.Any(Function(f) Equals(f.InfoFieldType, aInfoFieldType)))
        End Function

        Public Overloads Function GetHeaders(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aSkip As Integer, aTake As Integer, aInfoFieldType As Decimal, aIncludeCount As Boolean) As ODataWrapper(Of InfoProfileHeaderDTO)
            Dim lPage = GetHeaders(aFilters, aOrderBy, aSkip, aTake, Nothing, Nothing, Function(p) OfType(aInfoFieldType).Contains(p))
            Return New ODataWrapper(Of InfoProfileHeaderDTO) With {.Count = lPage.Count, .Value = lPage.Value.Select(Function(p) Samples.Copy(Of InfoProfileHeaderDTO)(p)).ToList()}
        End Function
        Public Function GetAllHeadersAttributes(aInfoFieldType As Decimal) As IQueryable(Of InfoProfileFullDTO)
            Return OfType(aInfoFieldType).Select(Function(p) Samples.Copy(Of InfoProfileFullDTO)(p)).AsQueryable()
        End Function
        Public Function GetAllHeaders(aOqo As ODataQueryOptions(Of InfoProfileFullDTO), aInfoFieldType As Decimal) As IEnumerable(Of InfoProfileFullDTO)
            Return aOqo.ApplyTo(OfType(aInfoFieldType).Select(Function(p) New InfoProfileFullDTO With {.Id = p.Id, .Version = p.Version, .ShortDescription = p.ShortDescription, .Description = p.Description, .Active = p.Active}).AsQueryable()).Cast(Of InfoProfileFullDTO)()
        End Function
        ' The active versions, which object types can take.
        Public Function GetEtIpHeaders(aOqo As ODataQueryOptions(Of InfoProfileFullDTO)) As IEnumerable(Of InfoProfileFullDTO)
            Return aOqo.ApplyTo(All().Where(Function(p) p.Active).Select(Function(p) New InfoProfileFullDTO With {.Id = p.Id, .Version = p.Version, .ShortDescription = p.ShortDescription, .Description = p.Description, .Active = p.Active}).AsQueryable()).Cast(Of InfoProfileFullDTO)()
        End Function
        Public Function CreateInfoProfile() As InfoProfileFullDTO
            Return New InfoProfileFullDTO With {.Version = 1D}
        End Function
        Public Sub UpdateInfoProfile(aProfile As InfoProfileFullDTO, aOriginal As InfoProfileFullDTO)
            If String.IsNullOrWhiteSpace(aProfile.ShortDescription) Then Throw New BusinessException("An info profile needs a short description.")
            If aProfile.Version Is Nothing Then aProfile.Version = 1D
            Save(aProfile)
        End Sub
    End Class

    Public Class InfoFieldDefinitions
        Inherits VersionedTable(Of InfoFieldFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Private Function OfType(aInfoFieldType As Decimal) As IEnumerable(Of InfoFieldFullDTO)
            Return All().Where(Function(f) aInfoFieldType = 0 OrElse Equals(f.InfoFieldType, aInfoFieldType))
        End Function

        Public Function GetAllActiveHeaders(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aSkip As Integer, aTake As Integer, aInfoFieldType As Decimal) As ODataWrapper(Of InfoFieldFullDTO)
            Return GetHeaders(aFilters, aOrderBy, aSkip, aTake, Nothing, Nothing, Function(f) f.Active AndAlso OfType(aInfoFieldType).Contains(f))
        End Function
        Public Function GetAllHeadersAttributes(aInfoFieldType As Decimal) As IQueryable(Of InfoFieldFullDTO)
            Return OfType(aInfoFieldType).Select(Function(f) Samples.Copy(Of InfoFieldFullDTO)(f)).AsQueryable()
        End Function
        Public Function GetAllHeaders(aOqo As ODataQueryOptions(Of InfoFieldFullDTO), aInfoFieldType As Decimal) As IEnumerable(Of InfoFieldFullDTO)
            Return aOqo.ApplyTo(OfType(aInfoFieldType).Select(Function(f) New InfoFieldFullDTO With {.Id = f.Id, .Version = f.Version, .ShortDescription = f.ShortDescription, .Description = f.Description, .InfoFieldType = f.InfoFieldType, .Active = f.Active}).AsQueryable()).Cast(Of InfoFieldFullDTO)()
        End Function
        Public Function GetHeader(aId As Decimal?, aVersion As Decimal?) As InfoFieldDTO
            Return Samples.Copy(Of InfoFieldDTO)(GetFull(aId, aVersion))
        End Function
        Public Function GetInfoFieldValueList(aId As Decimal?, aVersion As Decimal?, aType As LookUpPtrIE) As IEnumerable(Of ValueListBaseDTO)
            Dim lField = GetFull(aId, aVersion)
            If aType = LookUpPtrIE.None Then Throw New BusinessException($"Info field {aId} version {aVersion}: unknown value list kind.")
            Return If(aType = LookUpPtrIE.rdtIElist, lField.ValueList, lField.SqlValueList)
        End Function
        Public Function CreateInfoField(aType As DisplayType) As InfoFieldFullDTO
            Return New InfoFieldFullDTO With {.Version = 1D, .DisplayType = aType, .Active = True}
        End Function
        Public Function GetLayoutId(aId As Decimal?, aVersion As Decimal?) As Decimal
            Return If(GetFull(aId, aVersion).LayoutId, 0D)
        End Function
        Public Sub UpdateInfoField(aField As InfoFieldFullDTO, aOriginal As InfoFieldFullDTO)
            If String.IsNullOrWhiteSpace(aField.ShortDescription) Then Throw New BusinessException("An info field needs a short description.")
            If aField.Version Is Nothing Then aField.Version = 1D
            Save(aField)
        End Sub
    End Class

    Partial Public Class SampleTypeService
        Public Function HasInfoProfileAssigned(aInfoProfile As Decimal?) As Boolean
            Return Uow.Table(Of Interfaces.Model.SampleTypeInfoProfileFullDTO)().All().Any(Function(r) Equals(r.InfoProfile, aInfoProfile))
        End Function
    End Class

    Partial Public Class WorksheetTypeService
        Public Function HasInfoProfileAssigned(aInfoProfile As Decimal?) As Boolean
            Return Uow.Table(Of WorksheetTypeInfoProfileFullDTO)().All().Any(Function(r) Equals(r.InfoProfile, aInfoProfile))
        End Function
    End Class

    ' The info cards of an object: each card an info profile with its fields; node numbers run on over the object's cards.
    Partial Public Class InfoCardList
        Public Shared Function Configured(aUow As ObjectFactory, aCards As List(Of InfoCardFullDTO)) As List(Of InfoProfileHeaderDTO)
            Return aUow.InfoProfile.Latest().Where(Function(p) p.Active AndAlso Not aCards.Any(Function(c) Equals(c.Id, p.Id))).Select(Function(p) Samples.Copy(Of InfoProfileHeaderDTO)(p)).ToList()
        End Function

        Public Shared Function Add(aUow As ObjectFactory, aCards As List(Of InfoCardFullDTO), aProfiles As List(Of GenericDTOKeys)) As AssignInfoCardResponseDTO
            Dim lResult As New AssignInfoCardResponseDTO
            For Each lKey In If(aProfiles, New List(Of GenericDTOKeys))
                Dim lProfile = aUow.InfoProfile.GetFull(lKey.Id, lKey.Version)
                Dim lNode = aCards.Select(Function(c) CDec(If(c.InfoCardNodeNumber, 0D))).DefaultIfEmpty(0D).Max() + 1D
                Dim lCard As New InfoCardFullDTO With {.Id = lProfile.Id, .InfoCardNodeNumber = lNode,
                    .InfoFields = lProfile.InfoFields.Select(Function(f) New InfoFieldFullDTO With {.Id = f.Id, .ShortDescription = f.ShortDescription, .InfoCard = lProfile.Id, .InfoCardNodeNumber = lNode}).ToList()}
                aCards.Add(lCard)
                lResult.InfoCards.Add(lCard)
            Next
            Return lResult
        End Function

        Public Shared Sub Delete(aCards As List(Of InfoCardFullDTO), aCard As InfoCardHeaderDTO)
            If aCards.RemoveAll(Function(c) Equals(c.Id, aCard.Id) AndAlso Equals(c.InfoCardNodeNumber, aCard.InfoCardNodeNumber)) = 0 Then Throw New BusinessException($"Info card {aCard.Id} ({aCard.InfoCardNodeNumber}) is not on {aCard.ObjectType} {aCard.ParentID}.")
        End Sub

        Private Shared Function Card(aCards As List(Of InfoCardFullDTO), aCard As Decimal?, aNode As Decimal?) As InfoCardFullDTO
            Dim lCard = aCards.FirstOrDefault(Function(c) Equals(c.Id, aCard) AndAlso Equals(c.InfoCardNodeNumber, aNode))
            If lCard Is Nothing Then Throw New BusinessException($"Info card {aCard} ({aNode}) does not exist.")
            Return lCard
        End Function

        Public Shared Function Fields(aCards As List(Of InfoCardFullDTO), aCard As Decimal?, aNode As Decimal?) As List(Of InfoFieldDTO)
            Return Card(aCards, aCard, aNode).InfoFields.Select(Function(f) Samples.Copy(Of InfoFieldDTO)(f)).ToList()
        End Function

        Public Shared Function Update(aCards As List(Of InfoCardFullDTO), aFields As List(Of InfoFieldDTO), aCard As Decimal?, aNode As Decimal?) As List(Of InfoFieldDTO)
            Dim lCard = Card(aCards, aCard, aNode)
            For Each lField In aFields
                Dim lStored = lCard.InfoFields.FirstOrDefault(Function(f) Equals(f.Id, lField.Id))
                If lStored Is Nothing Then Throw New BusinessException($"Info field {lField.Id} is not on info card {aCard} ({aNode}).")
                lStored.InfoFieldValue = lField.InfoFieldValue
            Next
            Return Fields(aCards, aCard, aNode)
        End Function
    End Class
End Namespace
