' Stand-in for the LIMS business layer's requests, request templates, request classes, studies and sample types.
Imports System.Reflection
Imports System.Web.Http.OData.Query
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Model.RnDSuiteGrid
Imports RnD.Common.Enums
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class StudyFullDTO
        Public Property StudyTemplate As Decimal?
        Public Property StudyTemplateVersion As Decimal?
        Public Property TransactionId As Decimal?
    End Class

    Partial Public Class TaskFilterDTO
        Public Property ColumnType As String
        Public Property ColumnID As String
    End Class

    Partial Public Class InfoFieldFullDTO
        Public Property Request As Decimal?
    End Class

    Partial Public Class GenericDTOKeys
        Public Property ObjectType As ObjectType?
        Public Property Phantom As Boolean
    End Class

    Partial Public Class RequestHeaderDTO
        Public Property Description As String
        Public Property RequestTemplate As Decimal?
        Public Property RequestTemplateVersion As Decimal?
        Public Property ParentRequest As Decimal?
        Public Property Workspace As Decimal?
        Public Property PlannedDate As Date?
        Public Property Status As Decimal?
        Public Property LifeCycle As Decimal?
        Public Property Comment As String
        Public Property TransactionId As Decimal?
    End Class

    Public Class RequestFullDTO : Inherits RequestHeaderDTO
        Public Property InfoCards As New List(Of InfoCardFullDTO)
        Public Property Attributes As New List(Of AttributeDTO)
        Public Property Specifications As New List(Of AssignedSpecificationDTO)
        Public Property AssignedObjects As New List(Of GenericDTOKeys)
    End Class

    Public Class RequestGridRowDTO : Inherits RequestFullDTO
        Public Property ShouldSaveChanges As Boolean
        Public Property InfoFields As New List(Of InfoFieldFullDTO)
    End Class

    Public Class AssignedSpecificationDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property Description As String
    End Class

    Public Class AssignableRequestTemplateDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property ParentRequestTemplate As Decimal?
        Public Property RequestTemplate As Decimal?
        Public Property Version As Decimal?
        Public Property RequestType As String
    End Class

    Public Class AssignedRequestTemplateDTO : Inherits BaseDTO
        Public Property RequestTemplate As Decimal?
        Public Property Version As Decimal?
        Public Property Counter As Integer
    End Class

    Public Class AssignObjectToRequestResponseDTO : Inherits BaseDTO
        Public Property Request As Decimal?
        Public Property AssignedObjects As List(Of GenericDTOKeys)
    End Class

    Public Class PivotTableCellDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Request As Decimal?
        Public Property Sample As Decimal?
        Public Property Column As String
        Public Property Value As String
    End Class

    Public Class PivotTableRowDTO : Inherits BaseDTO
        Public Property Sample As Decimal?
        Public Property Cells As List(Of PivotTableCellDTO)
    End Class

    Public Class PivotTableDataDTO : Inherits BaseDTO
        Public Property Total As Integer
        Public Property Rows As List(Of PivotTableRowDTO)
    End Class

    Public Class PivotTableSavableDataDTO : Inherits BaseDTO
        Public Property Rows As List(Of PivotTableCellDTO)
    End Class

    Partial Public Class RequestTemplateHeaderDTO
        Public Property Version As Decimal?
        Public Property ShortDescription As String
        Public Property Description As String
        Public Property RequestType As String
        Public Property Active As Boolean
        Public Property Training As Boolean
        Public Property LastScheduled As Date?
    End Class

    Public Class RequestTemplateFullDTO : Inherits RequestTemplateHeaderDTO
        Public Property Attributes As New List(Of AttributeDTO)
    End Class

    Partial Public Class RequestTemplateSampleTypeFullDTO
        Public Property RequestTemplate As Decimal?
        Public Property RequestTemplateVersion As Decimal?
        Public Property SampleType As Decimal?
        Public Property SampleTypeVersion As Decimal?
        Public Property Sequence As Decimal?
        Public Property Counter As Integer
    End Class

    Public Class RequestTemplateSampleTypeHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property SampleType As Decimal?
        Public Property Sequence As Decimal?
    End Class

    Public Class RequestClassDTO : Inherits BaseDTO
        Public Property Id As String
        Public Property Description As String
        Public Property DefaultDescription As String
        Public Property ParentClass As String
    End Class

    Public Class RequestClassHierarchyDTO : Inherits BaseDTO
        Public Property RequestClasses As New List(Of RequestClassDTO)
    End Class

    Public Class RequestClassFollower
        Public Property Id As Decimal?
        Public Property Kind As String
        Public Property RequestClass As String
    End Class

    Partial Public Class SampleTypeHeaderDTO
        Public Property Version As Decimal?
        Public Property ShortDescription As String
        Public Property Description As String
        Public Property Active As Boolean
        Public Property LastScheduled As Date?
    End Class

    Public Class SampleTypeFullDTO : Inherits SampleTypeHeaderDTO
        Public Property Attributes As New List(Of AttributeDTO)
        Public Property SubSamples As New List(Of SampleTypeSampleTypeFullDTO)
    End Class

    Public Class SampleTypeSampleTypeFullDTO : Inherits BaseDTO
        Public Property SubSampleType As Decimal?
        Public Property SubSampleTypeVersion As Decimal?
        Public Property Counter As Integer
    End Class

    Public Class SampleTypeKeysDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property ShortDescription As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces
    Partial Public Class RequestTemplateInfoProfileFullDTO
        Public Property RequestTemplate As Decimal?
        Public Property RequestTemplateVersion As Decimal?
        Public Property InfoProfile As Decimal?
        Public Property Sequence As Decimal?
        Public Property Description As String
    End Class

    Public Class RequestTemplateInfoProfileHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property InfoProfile As Decimal?
        Public Property Description As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model.RnDSuiteGrid
    Public Class RnDSuitePivotTableHeaderCellRowsDTO : Inherits BaseDTO
        Public Property Cells As List(Of String)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Study As StudyService
        ReadOnly Property Request As RequestService
        ReadOnly Property Requests As Requests
        ReadOnly Property RequestInfoCards As RequestInfo
        ReadOnly Property RequestInfoField As RequestInfo
        ReadOnly Property RequestAttributes As RequestInfo
        ReadOnly Property PivotTable As PivotTableService
        ReadOnly Property RequestTemplate As RequestTemplateService
        ReadOnly Property RequestTemplates As RequestTemplates
        ReadOnly Property RequestTemplateAttributes As RequestTemplates
        ReadOnly Property RequestTemplateSampleType As RequestTemplateSampleTypes
        ReadOnly Property RequestTemplateSampleTypes As RequestTemplateSampleTypes
        ReadOnly Property RequestTemplateInfoProfile As RequestTemplateInfoProfiles
        ReadOnly Property RequestTemplateInfoProfiles As RequestTemplateInfoProfiles
        ReadOnly Property TaskTypes As RequestClassFollowers
        ReadOnly Property Launchpad As RequestClassFollowers
        ReadOnly Property SampleType As SampleTypeService
        ReadOnly Property SampleTypes As SampleTypes
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public Function EditRequest(aId As Decimal?) As RequestFullDTO
            Return Edited(CDec(If(aId, 0D)), Function() Request.GetFull(aId))
        End Function

        Public ReadOnly Property Study As StudyService Implements Interfaces.Factory.IBusinessObjectFactory.Study
            Get
                Return New StudyService(Me)
            End Get
        End Property
        Public ReadOnly Property Request As RequestService Implements Interfaces.Factory.IBusinessObjectFactory.Request
            Get
                Return New RequestService(Me)
            End Get
        End Property
        Public ReadOnly Property Requests As Requests Implements Interfaces.Factory.IBusinessObjectFactory.Requests
            Get
                Return New Requests(Me)
            End Get
        End Property
        Public ReadOnly Property RequestInfo As RequestInfo Implements Interfaces.Factory.IBusinessObjectFactory.RequestInfoCards, Interfaces.Factory.IBusinessObjectFactory.RequestInfoField, Interfaces.Factory.IBusinessObjectFactory.RequestAttributes
            Get
                Return New RequestInfo(Me)
            End Get
        End Property
        Public ReadOnly Property PivotTable As PivotTableService Implements Interfaces.Factory.IBusinessObjectFactory.PivotTable
            Get
                Return New PivotTableService(Me)
            End Get
        End Property
        Public ReadOnly Property RequestTemplate As RequestTemplateService Implements Interfaces.Factory.IBusinessObjectFactory.RequestTemplate
            Get
                Return New RequestTemplateService(Me)
            End Get
        End Property
        Public ReadOnly Property RequestTemplates As RequestTemplates Implements Interfaces.Factory.IBusinessObjectFactory.RequestTemplates, Interfaces.Factory.IBusinessObjectFactory.RequestTemplateAttributes
            Get
                Return New RequestTemplates(Me)
            End Get
        End Property
        Public ReadOnly Property RequestTemplateSampleTypes As RequestTemplateSampleTypes Implements Interfaces.Factory.IBusinessObjectFactory.RequestTemplateSampleType, Interfaces.Factory.IBusinessObjectFactory.RequestTemplateSampleTypes
            Get
                Return New RequestTemplateSampleTypes(Me)
            End Get
        End Property
        Public ReadOnly Property RequestTemplateInfoProfiles As RequestTemplateInfoProfiles Implements Interfaces.Factory.IBusinessObjectFactory.RequestTemplateInfoProfile, Interfaces.Factory.IBusinessObjectFactory.RequestTemplateInfoProfiles
            Get
                Return New RequestTemplateInfoProfiles(Me)
            End Get
        End Property
        Public ReadOnly Property RequestClassFollowers As RequestClassFollowers Implements Interfaces.Factory.IBusinessObjectFactory.TaskTypes, Interfaces.Factory.IBusinessObjectFactory.Launchpad
            Get
                Return New RequestClassFollowers(Me)
            End Get
        End Property
        Public ReadOnly Property SampleType As SampleTypeService Implements Interfaces.Factory.IBusinessObjectFactory.SampleType
            Get
                Return New SampleTypeService(Me)
            End Get
        End Property
        Public ReadOnly Property SampleTypes As SampleTypes Implements Interfaces.Factory.IBusinessObjectFactory.SampleTypes
            Get
                Return New SampleTypes(Me)
            End Get
        End Property
    End Class

    Partial Public Class Table(Of T As Class)
        ' Sets the properties that the task filters name to the filters' values.
        Public Shared Function Fill(aItem As T, aFilters As List(Of TaskFilterDTO)) As T
            For Each lFilter In If(aFilters, New List(Of TaskFilterDTO)).Where(Function(f) f?.Field IsNot Nothing)
                Dim lProperty = aItem.GetType().GetProperty(lFilter.Field, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If lProperty IsNot Nothing AndAlso lProperty.CanWrite Then lProperty.SetValue(aItem, JsonConvert.DeserializeObject(JsonConvert.SerializeObject(lFilter.Value), lProperty.PropertyType))
            Next
            Return aItem
        End Function

        ' The task filter's rows, narrowed to the scanned ids, to a description holding the expression and to aWhere, then paged.
        Public Function GetHeaders(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aSkip As Integer, aTake As Integer, aScanned As Decimal(), aExpression As String, Optional aWhere As Func(Of T, Boolean) = Nothing) As ODataWrapper(Of T)
            Dim lText = GetType(T).GetProperty("Description")
            Dim lRows = GetHeaders(aFilters, aOrderBy, 0, 0).Value.Where(Function(r) (If(aScanned, {}).Length = 0 OrElse aScanned.Contains(CDec(If(DataStore.KeyOf(r)(0), 0D)))) AndAlso
                (String.IsNullOrEmpty(aExpression) OrElse If(CStr(lText?.GetValue(r)), "").IndexOf(aExpression, StringComparison.OrdinalIgnoreCase) >= 0) AndAlso (aWhere Is Nothing OrElse aWhere(r))).ToList()
            Return New ODataWrapper(Of T) With {.Count = lRows.Count, .Value = lRows.Skip(aSkip).Take(If(aTake > 0, aTake, Integer.MaxValue)).ToList()}
        End Function
    End Class

    ' A table of objects kept in versions (Id, Version): the newest version is the editable one.
    Public Class VersionedTable(Of T As Class)
        Inherits Table(Of T)
        Private Shared ReadOnly VersionOf As PropertyInfo = GetType(T).GetProperty("Version")
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Private Function Versions(aId As Decimal?) As List(Of T)
            Return All().Where(Function(x) DataStore.KeyText(DataStore.KeyOf(x)(0)) = DataStore.KeyText(aId)).OrderBy(Function(x) VersionOf.GetValue(x)).ToList()
        End Function

        Public Function GetFull(aId As Decimal?, aVersion As Decimal?) As T
            Dim lItem = Samples.Copy(Of T)(If(aVersion Is Nothing, Versions(aId).LastOrDefault(), Find(aId, aVersion)))
            If lItem Is Nothing Then Throw New BusinessException($"{GetType(T).Name.Replace("FullDTO", "")} {aId} version {aVersion} does not exist.")
            Return lItem
        End Function

        Public Function GetEditableVersion(aId As Decimal?) As T
            Return GetFull(aId, Nothing)
        End Function

        Public Function CreateNewVersion(aId As Decimal?, aVersion As Decimal?) As T
            Dim lItem = GetFull(aId, aVersion)
            VersionOf.SetValue(lItem, CDec(VersionOf.GetValue(Versions(aId).Last())) + 1D)
            Return Save(lItem)
        End Function
    End Class

    Public Class StudyService
        Inherits Table(Of StudyFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function Create(aTemplate As Decimal, aVersion As Decimal, aTaskType As String, aTask As String, aFilters As List(Of TaskFilterDTO)) As StudyFullDTO
            Return Save(Fill(New StudyFullDTO With {.StudyTemplate = aTemplate, .StudyTemplateVersion = aVersion}, aFilters))
        End Function
    End Class

    Public Class RequestService
        Inherits Table(Of RequestFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Public Function GetFull(aId As Decimal?) As RequestFullDTO
            Dim lRequest = Samples.Copy(Of RequestFullDTO)(Find(aId))
            If lRequest Is Nothing Then Throw New BusinessException($"Request {aId} does not exist.")
            Return lRequest
        End Function
        Public Function GetInfoDetails(aId As Decimal?) As RequestFullDTO
            Dim lRequest = GetFull(aId)
            lRequest.Attributes = New List(Of AttributeDTO) : lRequest.Specifications = New List(Of AssignedSpecificationDTO)
            Return lRequest
        End Function
        Public Function GetInfoDetailsLazy(aId As Decimal?) As RequestFullDTO
            Dim lRequest = GetInfoDetails(aId)
            lRequest.InfoCards.ForEach(Sub(c) c.InfoFields = New List(Of InfoFieldFullDTO))
            Return lRequest
        End Function
        Public Function GetHeader(aId As Decimal?) As RequestHeaderDTO
            Return Samples.Copy(Of RequestHeaderDTO)(GetFull(aId))
        End Function
        Public Function GetAssignedSpecifications(aId As Decimal?) As List(Of AssignedSpecificationDTO)
            Return GetFull(aId).Specifications
        End Function

        Public Function CreateRequest(aTemplate As Decimal?, aVersion As Decimal?, aFilters As List(Of TaskFilterDTO)) As RequestFullDTO
            Dim lTemplate = Uow.RequestTemplate.GetFull(aTemplate, aVersion)
            Dim lRequest = Save(Fill(New RequestFullDTO With {.RequestTemplate = lTemplate.Id, .RequestTemplateVersion = lTemplate.Version, .Description = lTemplate.Description}, aFilters))
            AssignSamples(lRequest, Uow.RequestTemplateSampleTypes.GetFullRelations(lTemplate.Id, lTemplate.Version).Select(Function(t) New AssignedSampleTypeDTO With {.SampleType = t.SampleType, .Version = t.SampleTypeVersion, .Counter = Math.Max(t.Counter, 1)}))
            Return Samples.Copy(Of RequestFullDTO)(lRequest)
        End Function

        Public Function PlanRequest(aTemplate As Decimal?, aVersion As Decimal?, aReferenceDate As Date, aNumber As Decimal) As List(Of RequestFullDTO)
            Return Enumerable.Range(0, CInt(aNumber)).Select(Function(i) CreateRequest(aTemplate, aVersion, New List(Of TaskFilterDTO) From {New TaskFilterDTO With {.Field = "PlannedDate", .Value = aReferenceDate.ToString("s")}})).ToList()
        End Function

        Public Function Copy(aId As Decimal?) As RequestFullDTO
            Dim lCopy = GetFull(aId)
            lCopy.Id = Nothing
            Return Samples.Copy(Of RequestFullDTO)(Save(lCopy))
        End Function

        Public Function GetAssignableSamples(aId As Decimal?) As IQueryable(Of AssignableSampleTypeDTO)
            Dim lRequest = GetFull(aId)
            Return Uow.RequestTemplateSampleTypes.GetFullRelations(lRequest.RequestTemplate, lRequest.RequestTemplateVersion).Select(Function(t) New AssignableSampleTypeDTO With {.Id = t.Id, .SampleType = t.SampleType, .Version = t.SampleTypeVersion}).AsQueryable()
        End Function

        Private Sub AssignSamples(aRequest As RequestFullDTO, aSampleTypes As IEnumerable(Of AssignedSampleTypeDTO))
            For Each lType In aSampleTypes
                For i = 1 To lType.Counter
                    Uow.Table(Of SampleFullDTO)().Save(New SampleFullDTO With {.SampleType = lType.SampleType, .SampleTypeVersion = lType.Version, .Request = aRequest.Id, .Workspace = aRequest.Workspace})
                Next
            Next
        End Sub

        Public Sub AssignSamples(aId As Decimal?, aSampleTypes As AssignedSampleTypeDTO(), aSkipCheck As Boolean)
            AssignSamples(GetFull(aId), aSampleTypes)
        End Sub

        Public Function GetAssignableRequests(aId As Decimal?, aRequestType As String) As IQueryable(Of AssignableRequestTemplateDTO)
            Dim lTemplate = GetFull(aId).RequestTemplate
            Return Uow.Table(Of AssignableRequestTemplateDTO)().All().Where(Function(t) Equals(t.ParentRequestTemplate, lTemplate) AndAlso (String.IsNullOrEmpty(aRequestType) OrElse t.RequestType = aRequestType)).AsQueryable()
        End Function

        Public Sub AssignRequests(aId As Decimal?, aTemplates As AssignedRequestTemplateDTO())
            Dim lParent = GetFull(aId)
            For Each lTemplate In aTemplates
                For i = 1 To lTemplate.Counter
                    Dim lChild = CreateRequest(lTemplate.RequestTemplate, lTemplate.Version, Nothing)
                    lChild.ParentRequest = lParent.Id : lChild.Workspace = lParent.Workspace
                    Save(lChild)
                Next
            Next
        End Sub

        Public Sub CheckRequiredComments(aRequest As RequestFullDTO, aId As Decimal?)
            Dim lStored = GetHeader(aId)
            Uow.Comment.CheckRequired("Request", aId, aRequest.Status, aRequest.Comment, lStored.Status, lStored.LifeCycle)
        End Sub

        Public Sub UpdateRequest(aRequest As RequestFullDTO, aOriginal As RequestFullDTO)
            Dim lRequest = Uow.EditRequest(aRequest.Id)
            Samples.SetDiffering(Of RequestFullDTO)(lRequest, aRequest, aOriginal, Function(a, b) Not Samples.Same(a, b))
        End Sub

        Public Sub Cancel(aId As Decimal?)
            Uow.EditRequest(aId).Status = SampleParameterGroups.CancelledStatus
        End Sub

        Private Function Assign(aId As Decimal?, aType As ObjectType, aObjects As List(Of GenericDTOKeys), aPhantom As Boolean) As AssignObjectToRequestResponseDTO
            Dim lRequest = Uow.EditRequest(aId)
            For Each lObject In aObjects.Where(Function(o) Not lRequest.AssignedObjects.Any(Function(a) Equals(a.ObjectType, aType) AndAlso Equals(a.Id, o.Id)))
                lObject.ObjectType = aType : lObject.Phantom = aPhantom
                lRequest.AssignedObjects.Add(lObject)
            Next
            Return New AssignObjectToRequestResponseDTO With {.Request = lRequest.Id, .AssignedObjects = lRequest.AssignedObjects}
        End Function
        Public Function AssignObjectToRequest(aId As Decimal?, aType As ObjectType, aObjects As List(Of GenericDTOKeys)) As AssignObjectToRequestResponseDTO
            Return Assign(aId, aType, aObjects, False)
        End Function
        Public Function AssignPhantomObjectToRequest(aId As Decimal?, aType As ObjectType, aObjects As List(Of GenericDTOKeys)) As AssignObjectToRequestResponseDTO
            Return Assign(aId, aType, aObjects, True)
        End Function

        Public Sub RemoveAssignedObject(aId As Decimal?, aType As ObjectType, aObjectId As Decimal?, aDescription As String)
            Uow.EditRequest(aId).AssignedObjects.RemoveAll(Function(o) Equals(o.ObjectType, aType) AndAlso Equals(o.Id, aObjectId) AndAlso (aDescription Is Nothing OrElse o.Description = aDescription))
        End Sub
        Public Sub RemoveAssignedSpecification(aId As Decimal?, aSpecId As Decimal?, aSpecVersion As Decimal?, aDescription As String)
            Uow.EditRequest(aId).Specifications.RemoveAll(Function(s) Equals(s.Id, aSpecId) AndAlso Equals(s.Version, aSpecVersion))
        End Sub

        Public Function GetRequestTemplateTypeDescription(aRequestType As String) As String
            Dim lClass = Uow.Table(Of RequestClassDTO)().Find(aRequestType)
            If lClass Is Nothing Then Throw New BusinessException($"Request class {aRequestType} does not exist.")
            Return lClass.Description
        End Function

        Public Function GetHeaderItem(aId As Decimal?) As List(Of RnDSuitePivotTableHeaderCellRowsDTO)
            Return {New RnDSuitePivotTableHeaderCellRowsDTO With {.Cells = {"Sample"}.Concat(Uow.PivotTable.GetHeaderDataSource(GetFull(aId).Id, 0, 0).Columns).ToList()}}.ToList()
        End Function
    End Class

    Public Class Requests
        Inherits Table(Of RequestFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetChildRequestHeaders(aRequest As Decimal?, aLayoutFields As List(Of String)) As List(Of RequestFullDTO)
            Return All().Where(Function(r) Equals(r.ParentRequest, aRequest)).Select(Function(r) Samples.Copy(Of RequestFullDTO)(r)).ToList()
        End Function
        Public Overloads Function GetHeaders(aFilters As List(Of TaskFilterDTO), aLayoutFields As List(Of String), aOrderBy As String, aSkip As Integer, aTake As Integer, aScanned As Decimal(), aWorkspaceIds As List(Of Decimal), aExpression As String, aWorkspaceId As Decimal?) As ODataWrapper(Of RequestFullDTO)
            Return GetHeaders(aFilters, aOrderBy, aSkip, aTake, aScanned, aExpression, Function(r) (If(aWorkspaceIds, New List(Of Decimal)).Count = 0 OrElse aWorkspaceIds.Contains(CDec(If(r.Workspace, 0D)))) AndAlso (aWorkspaceId Is Nothing OrElse Equals(r.Workspace, aWorkspaceId)))
        End Function
    End Class

    Public Class RequestInfo
        Inherits Table(Of RequestFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetLazy(aRequest As Decimal?) As IQueryable(Of InfoCardFullDTO)
            Return Uow.Request.GetInfoDetailsLazy(aRequest).InfoCards.AsQueryable()
        End Function
        Public Function GetLazy(aRequest As Decimal?, aInfoCard As Decimal?, aNodeNumber As Decimal?, aEvaluate As Boolean) As IQueryable(Of InfoFieldFullDTO)
            Return InfoCardList.CardFields(Uow.Request.GetInfoDetails(aRequest).InfoCards, aInfoCard, aNodeNumber)
        End Function
        Public Sub UpdateInfoFields(aFields As List(Of InfoFieldFullDTO), aOriginal As List(Of InfoFieldFullDTO))
            InfoCardList.UpdateChanged(aFields, aOriginal, Function(f) Uow.EditRequest(f.Request).InfoCards, Function(f) $"request {f.Request}")
        End Sub
        Public Sub UpdateAttributes(aRequest As RequestGridRowDTO, aOriginal As RequestGridRowDTO)
            If Samples.Changed(aRequest.Attributes, aOriginal.Attributes) Then Uow.EditRequest(aRequest.Id).Attributes = aRequest.Attributes
        End Sub
    End Class

    Public Class PivotTableService
        Inherits Table(Of PivotTableCellDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Private Function Cells(aRequest As Decimal?) As IEnumerable(Of PivotTableCellDTO)
            Return All().Where(Function(c) Equals(c.Request, aRequest)).OrderBy(Function(c) c.Sample)
        End Function
        Public Function GetHeaderDataSource(aRequest As Decimal?, aSkip As Integer, aTake As Integer) As RnDSuitePivotTableHeaderDTO
            Return New RnDSuitePivotTableHeaderDTO With {.Columns = Cells(aRequest).Select(Function(c) c.Column).Distinct().Skip(aSkip).Take(If(aTake > 0, aTake, Integer.MaxValue)).ToList()}
        End Function
        Public Function GetDataSource(aRequest As Decimal?, aSkip As Integer, aTake As Integer) As PivotTableDataDTO
            Dim lRows = Cells(aRequest).GroupBy(Function(c) c.Sample).Select(Function(g) New PivotTableRowDTO With {.Sample = g.Key, .Cells = g.ToList()}).ToList()
            Return New PivotTableDataDTO With {.Total = lRows.Count, .Rows = lRows.Skip(aSkip).Take(If(aTake > 0, aTake, Integer.MaxValue)).ToList()}
        End Function
        Public Sub Update(aModel As PivotTableSavableDataDTO)
            For Each lCell In aModel.Rows
                lCell.Id = All().FirstOrDefault(Function(c) Equals(c.Request, lCell.Request) AndAlso Equals(c.Sample, lCell.Sample) AndAlso c.Column = lCell.Column)?.Id
                Save(lCell)
            Next
        End Sub
    End Class

    Public Class RequestTemplateService
        Inherits VersionedTable(Of RequestTemplateFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function CreateRequestTemplate() As RequestTemplateFullDTO
            Return New RequestTemplateFullDTO With {.Version = 1D}
        End Function
        Public Function GetActiveTrainingRequestTemplates(aFilter As String) As IEnumerable(Of RequestTemplateHeaderDTO)
            Return All().Where(Function(t) t.Active AndAlso t.Training AndAlso (String.IsNullOrEmpty(aFilter) OrElse If(t.ShortDescription, "").IndexOf(aFilter, StringComparison.OrdinalIgnoreCase) >= 0)).Select(Function(t) Samples.Copy(Of RequestTemplateHeaderDTO)(t))
        End Function
        Public Sub UpdateLastScheduled(aId As Decimal, aVersion As Decimal, aLastScheduled As Date?)
            Dim lTemplate = GetFull(aId, aVersion)
            lTemplate.LastScheduled = aLastScheduled
            Save(lTemplate)
        End Sub
        Public Sub UpdateRequestTemplate(aTemplate As RequestTemplateFullDTO, aOriginal As RequestTemplateFullDTO)
            Save(aTemplate)
        End Sub

        Public Function GetRequestTypes() As RequestClassHierarchyDTO
            Return New RequestClassHierarchyDTO With {.RequestClasses = Uow.Table(Of RequestClassDTO)().All()}
        End Function
        Public Function GetRequestClasses(aDefaultLanguage As Boolean) As List(Of RequestClassDTO)
            Return Uow.Table(Of RequestClassDTO)().All().Select(Function(c) New RequestClassDTO With {.Id = c.Id, .ParentClass = c.ParentClass, .DefaultDescription = c.DefaultDescription, .Description = If(aDefaultLanguage, c.DefaultDescription, c.Description)}).ToList()
        End Function
        Public Function GetRequestClassHierarchy() As RequestClassHierarchyDTO
            Return New RequestClassHierarchyDTO
        End Function
        Public Function HasRequestTemplates(aRequestClass As String) As Boolean
            Return All().Any(Function(t) t.RequestType = aRequestClass)
        End Function
        Public Sub UpdateRequestClassHierarchy(aHierarchy As RequestClassHierarchyDTO, aOriginal As RequestClassHierarchyDTO)
            Dim lClasses = Uow.Table(Of RequestClassDTO)()
            aOriginal.RequestClasses.Where(Function(o) Not aHierarchy.RequestClasses.Any(Function(c) c.Id = o.Id)).ToList().ForEach(AddressOf lClasses.Delete)
            aHierarchy.RequestClasses.ForEach(Sub(c) lClasses.Save(c))
        End Sub
    End Class

    Public Class RequestTemplates
        Inherits Table(Of RequestTemplateFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetRequestTemplatesFull() As List(Of RequestTemplateFullDTO)
            Return All()
        End Function
        Public Function GetRequestTemplatesHeaderAttribute() As IQueryable(Of RequestTemplateFullDTO)
            Return All().AsQueryable()
        End Function
        Public Function GetRequestTemplatesHeader(aOptions As ODataQueryOptions(Of RequestTemplateFullDTO)) As IEnumerable(Of RequestTemplateFullDTO)
            Return aOptions.ApplyTo(All().Select(Function(t) New RequestTemplateFullDTO With {.Id = t.Id, .Version = t.Version, .ShortDescription = t.ShortDescription, .Description = t.Description, .RequestType = t.RequestType, .Active = t.Active, .Training = t.Training, .LastScheduled = t.LastScheduled}).AsQueryable()).Cast(Of RequestTemplateFullDTO)()
        End Function
        Public Overloads Function GetHeaders(aTemplate As Decimal, aVersion As Decimal) As List(Of AttributeDTO)
            Return Uow.RequestTemplate.GetFull(aTemplate, aVersion).Attributes
        End Function
    End Class

    Public Class RequestTemplateSampleTypes
        Inherits Table(Of RequestTemplateSampleTypeFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetFullRelations(aTemplate As Decimal?, aVersion As Decimal?) As List(Of RequestTemplateSampleTypeFullDTO)
            Return All().Where(Function(r) Equals(r.RequestTemplate, aTemplate) AndAlso Equals(r.RequestTemplateVersion, aVersion)).OrderBy(Function(r) r.Sequence).ToList()
        End Function
        Public Function GetHeaderRelations(aTemplate As Decimal, aVersion As Decimal) As IEnumerable(Of RequestTemplateSampleTypeHeaderDTO)
            Return GetFullRelations(aTemplate, aVersion).Select(Function(r) Samples.Copy(Of RequestTemplateSampleTypeHeaderDTO)(r))
        End Function
        Public Function GetFull(aTemplate As Decimal, aVersion As Decimal, aSampleType As Decimal, aSequence As Decimal) As RequestTemplateSampleTypeFullDTO
            Return GetFullRelations(aTemplate, aVersion).FirstOrDefault(Function(r) Equals(r.SampleType, aSampleType) AndAlso Equals(r.Sequence, aSequence))
        End Function
    End Class

    Public Class RequestTemplateInfoProfiles
        Inherits Table(Of RequestTemplateInfoProfileFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Private Function Relations(aTemplate As Decimal, aVersion As Decimal) As IEnumerable(Of RequestTemplateInfoProfileFullDTO)
            Return All().Where(Function(r) Equals(r.RequestTemplate, aTemplate) AndAlso Equals(r.RequestTemplateVersion, aVersion)).OrderBy(Function(r) r.Sequence)
        End Function
        Public Function GetHeaderRelations(aTemplate As Decimal, aVersion As Decimal) As IEnumerable(Of RequestTemplateInfoProfileHeaderDTO)
            Return Relations(aTemplate, aVersion).Select(Function(r) Samples.Copy(Of RequestTemplateInfoProfileHeaderDTO)(r))
        End Function
        Public Function GetFull(aTemplate As Decimal, aVersion As Decimal, aInfoProfile As Decimal, aSequence As Decimal) As RequestTemplateInfoProfileFullDTO
            Return Relations(aTemplate, aVersion).FirstOrDefault(Function(r) Equals(r.InfoProfile, aInfoProfile) AndAlso Equals(r.Sequence, aSequence))
        End Function
    End Class

    Public Class RequestClassFollowers
        Inherits Table(Of RequestClassFollower)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function HasLifeCycleOfLifeCycleType(aRequestClass As String) As Boolean
            Return All().Any(Function(f) f.Kind = "LifeCycle" AndAlso f.RequestClass = aRequestClass)
        End Function
        Private Sub Maintain(aKind As String, aOld As List(Of RequestClassDTO), aNew As List(Of RequestClassDTO))
            For Each lGone In aOld.Where(Function(o) Not aNew.Any(Function(c) c.Id = o.Id))
                All().Where(Function(f) f.Kind = aKind AndAlso f.RequestClass = lGone.Id).ToList().ForEach(AddressOf Delete)
            Next
            For Each lAdded In aNew.Where(Function(c) Not aOld.Any(Function(o) o.Id = c.Id))
                Save(New RequestClassFollower With {.Kind = aKind, .RequestClass = lAdded.Id})
            Next
        End Sub
        Public Sub MaintainRequestClassLifeCycles(aOld As List(Of RequestClassDTO), aNew As List(Of RequestClassDTO))
            Maintain("LifeCycle", aOld, aNew)
        End Sub
        Public Sub MaintainRequestClassTaskTypes(aOld As List(Of RequestClassDTO), aNew As List(Of RequestClassDTO))
            Maintain("TaskType", aOld, aNew)
        End Sub
        Public Sub MaintainRequestClassWidgets(aOld As List(Of RequestClassDTO), aNew As List(Of RequestClassDTO))
            Maintain("Widget", aOld, aNew)
        End Sub
    End Class

    Public Class SampleTypeService
        Inherits VersionedTable(Of SampleTypeFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function CreateSampleType() As SampleTypeFullDTO
            Return New SampleTypeFullDTO With {.Version = 1D}
        End Function
        Public Function GetSampleTypeSubSamples(aId As Decimal, aVersion As Decimal) As List(Of SampleTypeSampleTypeFullDTO)
            Return GetFull(aId, aVersion).SubSamples
        End Function
        Public Sub UpdateLastScheduled(aId As Decimal, aVersion As Decimal, aLastScheduled As Date?)
            Dim lType = GetFull(aId, aVersion)
            lType.LastScheduled = aLastScheduled
            Save(lType)
        End Sub
        Public Sub UpdateSampleType(aType As SampleTypeFullDTO, aOriginal As SampleTypeFullDTO)
            Save(aType)
        End Sub
    End Class

    Public Class SampleTypes
        Inherits Table(Of SampleTypeFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Private Function Headers() As IEnumerable(Of SampleTypeFullDTO)
            Return All().Select(Function(t) New SampleTypeFullDTO With {.Id = t.Id, .Version = t.Version, .ShortDescription = t.ShortDescription, .Description = t.Description, .Active = t.Active, .LastScheduled = t.LastScheduled})
        End Function
        Public Function GetActiveSampleTypeHeaders() As List(Of SampleTypeHeaderDTO)
            Return All().Where(Function(t) t.Active).Select(Function(t) Samples.Copy(Of SampleTypeHeaderDTO)(t)).ToList()
        End Function
        Public Function GetSampleTypesFull() As List(Of SampleTypeFullDTO)
            Return All()
        End Function
        Public Function GetSampleTypesHeaderAttribute() As IQueryable(Of SampleTypeFullDTO)
            Return All().AsQueryable()
        End Function
        Public Function GetSampleTypesHeader(aOptions As ODataQueryOptions(Of SampleTypeFullDTO)) As IEnumerable(Of SampleTypeFullDTO)
            Return aOptions.ApplyTo(Headers().AsQueryable()).Cast(Of SampleTypeFullDTO)()
        End Function
        Public Function GetSampleTypesHeaderFiltered(aOptions As ODataQueryOptions(Of SampleTypeKeysDTO)) As IQueryable(Of SampleTypeKeysDTO)
            Return aOptions.ApplyTo(All().Select(Function(t) Samples.Copy(Of SampleTypeKeysDTO)(t)).AsQueryable()).Cast(Of SampleTypeKeysDTO)()
        End Function
        ' The sample types of a request template.
        Public Overloads Function GetHeaders(aTemplate As Decimal, aVersion As Decimal) As List(Of SampleTypeHeaderDTO)
            Return Uow.RequestTemplateSampleTypes.GetFullRelations(aTemplate, aVersion).Select(Function(r) Samples.Copy(Of SampleTypeHeaderDTO)(Find(r.SampleType, r.SampleTypeVersion))).Where(Function(t) t IsNot Nothing).ToList()
        End Function
    End Class
End Namespace
