' Stand-in for the LIMS business layer's samples, their parameter groups, parameters and methods, and comments and history notes on records.
Imports System.Reflection
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Model.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model.RnDSuiteGrid
Imports RnD.Common.Enums
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.Common.Enums
    Public Enum ObjectType
        Sample
        Request
        ParameterGroup
        Parameter
        Method
        Specification
        Plate
    End Enum
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model.Interfaces
    Public Interface IDTOWithLifecycle
        Inherits IBaseDTO
        Property Id As Decimal?
    End Interface
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model.RnDSuiteGrid
    Public Class ResultValidationGridDTO : Inherits BaseDTO
        Public Property Total As Integer
        Public Property Rows As List(Of ParameterHeaderDTO)
    End Class

    Public Class RnDSuitePivotTableHeaderDTO : Inherits BaseDTO
        Public Property Columns As List(Of String)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class SampleHeaderDTO
        Public Property Description As String
        Public Property SampleType As Decimal?
        Public Property SampleTypeVersion As Decimal?
        Public Property Request As Decimal?
        Public Property ParentSample As Decimal?
        Public Property Workspace As Decimal?
        Public Property PlannedDate As Date?
        Public Property Status As Decimal?
        Public Property LifeCycle As Decimal?
        Public Property Comment As String
        Public Property TransactionId As Decimal?
    End Class

    Partial Public Class SampleFullDTO
        Public Property Attributes As New List(Of AttributeDTO)
        Public Property LocationTypes As New List(Of LocationTypeDTO)
        Public Property AssignedObjects As New List(Of GenericDTOKeys)
    End Class

    Public Class SampleGridRowDTO : Inherits SampleFullDTO
        Public Property ShouldSaveChanges As Boolean
        Public Property InfoFields As New List(Of InfoFieldFullDTO)
    End Class

    Partial Public Class InfoCardFullDTO
        Public Property InfoCardNodeNumber As Decimal?
    End Class

    Partial Public Class InfoFieldFullDTO
        Public Property Sample As Decimal?
        Public Property InfoCard As Decimal?
        Public Property InfoCardNodeNumber As Decimal?
    End Class

    Partial Public Class AttributeDTO
        Public Property Value As String
    End Class

    Public Class LocationTypeDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Location As Decimal?
    End Class

    Public Class GenericDTOKeys : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class

    Public Class AssignObjectToSampleResponseDTO : Inherits BaseDTO
        Public Property Sample As Decimal?
        Public Property AssignedObjects As List(Of GenericDTOKeys)
    End Class

    Public Class CreationCounterDTO : Inherits BaseDTO
        Public Property ID As Decimal
        Public Property Version As Decimal
        Public Property Counter As Integer
    End Class

    Public Class AssignableSampleTypeDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property ParentSampleType As Decimal?
        Public Property SampleType As Decimal?
        Public Property Version As Decimal?
    End Class

    Public Class AssignedSampleTypeDTO : Inherits BaseDTO
        Public Property SampleType As Decimal?
        Public Property Version As Decimal?
        Public Property Counter As Integer
    End Class

    Partial Public Class ParameterGroupFullDTO
        Public Property SampleId As Decimal?
        Public Property ParameterGroup As Decimal?
        Public Property ParameterGroupNode As Decimal?
        Public Property Description As String
        Public Property Status As Decimal?
        Public Property LifeCycle As Decimal?
        Public Property Comment As String
        Public Property TransactionId As Decimal?
    End Class

    Public Class MixedParameterGroupDTO : Inherits BaseDTO
        Public Property SampleId As Decimal?
        Public Property ParameterGroup As Decimal?
        Public Property ParameterGroupNode As Decimal?
        Public Property Description As String
    End Class

    Partial Public Class ParameterFullDTO
        Public Property Sample As Decimal?
        Public Property ParameterGroup As Decimal?
        Public Property ParameterGroupNode As Decimal?
        Public Property Parameter As Decimal?
        Public Property ParameterNode As Decimal?
        Public Property Description As String
        Public Property ParameterGroupShortDescription As String
        Public Property Status As Decimal?
        Public Property LifeCycle As Decimal?
        Public Property Comment As String
        Public Property Attributes As New List(Of AttributeDTO)
        Public Property Specs As New List(Of SpecSetDTO)
    End Class

    Public Class ParameterHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Parameter As Decimal?
        Public Property ParameterNode As Decimal?
        Public Property Description As String
        Public Property TransactionId As Decimal?
    End Class

    Public Class MixedParameterDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property ParameterGroup As Decimal?
        Public Property Parameter As Decimal?
        Public Property ParameterNode As Decimal?
    End Class

    Public Class SpecSetDTO : Inherits BaseDTO
        Public Property Id As Decimal?
    End Class

    Public Class ParameterValidationResultDTO : Inherits BaseDTO
        Public Property IsValid As Boolean
        Public Property Message As String
    End Class

    Partial Public Class ParameterDocumentDTO
        Public Property Sample As Decimal?
        Public Property ParameterGroup As Decimal?
        Public Property ParameterGroupNode As Decimal?
        Public Property Parameter As Decimal?
        Public Property ParameterNode As Decimal?
        Public Property Document As Decimal?
        Public Property LastComment As String
    End Class

    Partial Public Class MethodFullDTO
        Public Property Sample As Decimal?
        Public Property ParameterGroup As Decimal?
        Public Property ParameterGroupNode As Decimal?
        Public Property Parameter As Decimal?
        Public Property ParameterNode As Decimal?
        Public Property MethodId As Decimal?
        Public Property MethodNode As Decimal?
        Public Property ShortDescription As String
        Public Property ExecutionStartDate As Date?
        Public Property Status As Decimal?
        Public Property LifeCycle As Decimal?
        Public Property Comment As String
    End Class

    Public Class MethodHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property MethodId As Decimal?
        Public Property MethodNode As Decimal?
        Public Property TransactionId As Decimal?
    End Class

    Public Class MixedMethodDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Parameter As Decimal?
        Public Property MethodId As Decimal?
        Public Property MethodNode As Decimal?
    End Class

    Public Class ResultValidationUserAttribute
        Public Property Id As Decimal?
        Public Property UserId As Decimal?
        Public Property Attribute As String
    End Class

    Public Class CommentDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property ObjectType As ObjectType
        Public Property Comment As String
    End Class

    Public Class CommentRule
        Public Property Id As Decimal?
        Public Property Status As Decimal?
        Public Property LifeCycle As Decimal?
    End Class

    Public Class HistoryDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property ObjectType As String
        Public Property ObjectId As Decimal?
        Public Property Comment As String
        Public Property User As String
        Public Property [Date] As Date
    End Class

    Public Class DTOWithLifecycle : Inherits BaseDTO : Implements IDTOWithLifecycle
        Public Property Id As Decimal? Implements IDTOWithLifecycle.Id
    End Class

    Public Class SingleCommentDTO : Inherits BaseDTO
        Public Property DTO As DTOWithLifecycle
        Public Property Comment As String
    End Class

    Public Class MultipleCommentDTO : Inherits BaseDTO
        Public Property DTO As List(Of DTOWithLifecycle)
        Public Property Comment As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.EF.Helpers
    Public Class ResponseHelper
        Public Shared Function GetUpdatedProperties(aClient As Object, aServer As Object) As Dictionary(Of String, Object)
            Return aServer.GetType().GetProperties().Where(Function(p) p.Name = "Id" OrElse Not Samples.Same(p.GetValue(aClient), p.GetValue(aServer))).ToDictionary(Function(p) p.Name, Function(p) p.GetValue(aServer))
        End Function
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Sample As SampleService
        ReadOnly Property Samples As Samples
        ReadOnly Property SampleInfoCards As SampleInfoCards
        ReadOnly Property SampleInfoField As SampleInfoFields
        ReadOnly Property SampleAttributes As SampleAttributes
        ReadOnly Property LocationLink As LocationLinks
        ReadOnly Property SampleParameterGroups As SampleParameterGroups
        ReadOnly Property SampleParameters As SampleParameters
        ReadOnly Property SampleParameterMethods As SampleParameterMethods
        ReadOnly Property SampleTypeParameterDefinitions As SampleTypeParameterDefinitions
        ReadOnly Property SampleTypeMethodDefinitions As SampleTypeMethodDefinitions
        ReadOnly Property SampleParameterAttributes As SampleParameters
        ReadOnly Property SampleParametersSpecs As SampleParameters
        ReadOnly Property SampleResultValidation As SampleResultValidation
        ReadOnly Property Comment As CommentService
    End Interface

    Partial Public Interface IEventAwareObjectFactory
        Property EventManagerType As EventManagerType
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly AddedParameterGroups As New List(Of ParameterGroupFullDTO)

        Public Property EventManagerType As EventManagerType Implements Interfaces.Factory.IEventAwareObjectFactory.EventManagerType

        Public Function EditSample(aId As Decimal?) As SampleFullDTO
            Return Edited(CDec(If(aId, 0D)), Function()
                                                  Dim lSample = BusinessLayer.Samples.Copy(Of SampleFullDTO)(Table(Of SampleFullDTO)().Find(aId))
                                                  If lSample Is Nothing Then Throw New BusinessException($"Sample {aId} does not exist.")
                                                  Return lSample
                                              End Function)
        End Function

        Public ReadOnly Property Sample As SampleService Implements Interfaces.Factory.IBusinessObjectFactory.Sample
            Get
                Return New SampleService(Me)
            End Get
        End Property
        Public ReadOnly Property Samples As Samples Implements Interfaces.Factory.IBusinessObjectFactory.Samples
            Get
                Return New Samples(Me)
            End Get
        End Property
        Public ReadOnly Property SampleInfoCards As SampleInfoCards Implements Interfaces.Factory.IBusinessObjectFactory.SampleInfoCards
            Get
                Return New SampleInfoCards(Me)
            End Get
        End Property
        Public ReadOnly Property SampleInfoField As SampleInfoFields Implements Interfaces.Factory.IBusinessObjectFactory.SampleInfoField
            Get
                Return New SampleInfoFields(Me)
            End Get
        End Property
        Public ReadOnly Property SampleAttributes As SampleAttributes Implements Interfaces.Factory.IBusinessObjectFactory.SampleAttributes
            Get
                Return New SampleAttributes(Me)
            End Get
        End Property
        Public ReadOnly Property LocationLink As LocationLinks Implements Interfaces.Factory.IBusinessObjectFactory.LocationLink
            Get
                Return New LocationLinks(Me)
            End Get
        End Property
        Public ReadOnly Property SampleParameterGroups As SampleParameterGroups Implements Interfaces.Factory.IBusinessObjectFactory.SampleParameterGroups
            Get
                Return New SampleParameterGroups(Me)
            End Get
        End Property
        Public ReadOnly Property SampleParameters As SampleParameters Implements Interfaces.Factory.IBusinessObjectFactory.SampleParameters, Interfaces.Factory.IBusinessObjectFactory.SampleParameterAttributes, Interfaces.Factory.IBusinessObjectFactory.SampleParametersSpecs
            Get
                Return New SampleParameters(Me)
            End Get
        End Property
        Public ReadOnly Property SampleParameterMethods As SampleParameterMethods Implements Interfaces.Factory.IBusinessObjectFactory.SampleParameterMethods
            Get
                Return New SampleParameterMethods(Me)
            End Get
        End Property
        Public ReadOnly Property SampleTypeParameterDefinitions As SampleTypeParameterDefinitions Implements Interfaces.Factory.IBusinessObjectFactory.SampleTypeParameterDefinitions
            Get
                Return New SampleTypeParameterDefinitions(Me)
            End Get
        End Property
        Public ReadOnly Property SampleTypeMethodDefinitions As SampleTypeMethodDefinitions Implements Interfaces.Factory.IBusinessObjectFactory.SampleTypeMethodDefinitions
            Get
                Return New SampleTypeMethodDefinitions(Me)
            End Get
        End Property
        Public ReadOnly Property SampleResultValidation As SampleResultValidation Implements Interfaces.Factory.IBusinessObjectFactory.SampleResultValidation
            Get
                Return New SampleResultValidation(Me)
            End Get
        End Property
        Public ReadOnly Property Comment As CommentService Implements Interfaces.Factory.IBusinessObjectFactory.Comment
            Get
                Return New CommentService(Me)
            End Get
        End Property
    End Class

    Partial Public Class SessionUser
        Public ReadOnly Property UserId As Decimal
            Get
                Return CDec(If(mUow.Table(Of UserSetting)().Find("UserId")?.Value, "0"))
            End Get
        End Property
    End Class

    Public Class Samples
        Inherits Table(Of SampleFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Public Shared Function Copy(Of T)(aItem As Object) As T
            If aItem Is Nothing Then Return Nothing
            Dim lCopy = JsonConvert.DeserializeObject(Of T)(JsonConvert.SerializeObject(aItem))
            If TypeOf lCopy Is IBaseDTO Then DirectCast(lCopy, IBaseDTO).TypeName = GetType(T).Name
            Return lCopy
        End Function

        Public Shared Function Same(a As Object, b As Object) As Boolean
            Return JsonConvert.SerializeObject(a) = JsonConvert.SerializeObject(b)
        End Function

        ' A grid row holds only the fields the user changed: a value counts as changed when it is filled and differs.
        Public Shared Function Changed(aValue As Object, aOriginal As Object) As Boolean
            Return aValue IsNot Nothing AndAlso Not (TypeOf aValue Is ICollection AndAlso DirectCast(aValue, ICollection).Count = 0) AndAlso Not Same(aValue, aOriginal)
        End Function

        ' Sets on aTarget each writable property of T (but the keys and aSkip) whose value in aItem differs from aOriginal's as aDiffers tells.
        Public Shared Sub SetDiffering(Of T)(aTarget As Object, aItem As T, aOriginal As T, aDiffers As Func(Of Object, Object, Boolean), ParamArray aSkip As String())
            For Each lProperty In GetType(T).GetProperties().Where(Function(p) p.CanWrite AndAlso Not {"Id", "TypeName", "TransactionId"}.Concat(aSkip).Contains(p.Name))
                If aDiffers(lProperty.GetValue(aItem), lProperty.GetValue(aOriginal)) Then lProperty.SetValue(aTarget, lProperty.GetValue(aItem))
            Next
        End Sub

        Private Function Matching(aCondition As Func(Of SampleFullDTO, Boolean)) As IQueryable(Of SampleFullDTO)
            Return All().Where(aCondition).Select(Function(s) Copy(Of SampleFullDTO)(s)).ToList().AsQueryable()
        End Function

        Public Overloads Function GetHeaders(aFilters As List(Of TaskFilterDTO)) As IQueryable(Of SampleHeaderDTO)
            Return GetHeaders(aFilters, Nothing, 0, 0).Value.AsQueryable()
        End Function

        Public Overloads Function GetHeaders(aRequest As Decimal) As IQueryable(Of SampleHeaderDTO)
            Return Matching(Function(s) Equals(s.Request, aRequest))
        End Function

        Public Overloads Function GetHeaders(aFilters As List(Of TaskFilterDTO), aLayoutFields As List(Of String), aOrderBy As String, aSkip As Integer, aTake As Integer, aScanned As Decimal(), aWorkspaceIds As List(Of Decimal), aExpression As String, aWorkspaceId As Decimal?) As ODataWrapper(Of SampleFullDTO)
            Dim lRows = GetHeaders(aFilters, aOrderBy, 0, 0).Value.Where(Function(s) (If(aScanned, {}).Length = 0 OrElse aScanned.Contains(CDec(s.Id))) AndAlso
                (If(aWorkspaceIds, New List(Of Decimal)).Count = 0 OrElse aWorkspaceIds.Contains(CDec(If(s.Workspace, 0D)))) AndAlso (aWorkspaceId Is Nothing OrElse Equals(s.Workspace, aWorkspaceId)) AndAlso
                (String.IsNullOrEmpty(aExpression) OrElse If(s.Description, "").IndexOf(aExpression, StringComparison.OrdinalIgnoreCase) >= 0)).ToList()
            Return New ODataWrapper(Of SampleFullDTO) With {.Count = lRows.Count, .Value = lRows.Skip(aSkip).Take(If(aTake > 0, aTake, Integer.MaxValue)).ToList()}
        End Function

        Public Function GetChildSamples(aRequest As Decimal?, aLayoutFields As List(Of String)) As IQueryable(Of SampleFullDTO)
            Return Matching(Function(s) Equals(s.Request, aRequest) AndAlso s.ParentSample Is Nothing)
        End Function

        Public Function GetSubSamples(aSample As Decimal?, aLayoutFields As List(Of String)) As IQueryable(Of SampleFullDTO)
            Return Matching(Function(s) Equals(s.ParentSample, aSample))
        End Function
    End Class

    Public Class SampleService
        Inherits Table(Of SampleFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Private Function Read(aId As Decimal?, aGroups As Boolean, aCards As Boolean, aAttributes As Boolean) As SampleFullDTO
            Dim lSample = Samples.Copy(Of SampleFullDTO)(Find(aId))
            If lSample Is Nothing Then Throw New BusinessException($"Sample {aId} does not exist.")
            lSample.ParameterGroups = If(aGroups, Uow.SampleParameterGroups.GetAll(aId).ToList(), New List(Of ParameterGroupFullDTO))
            If Not aCards Then lSample.InfoCards = New List(Of InfoCardFullDTO)
            If Not aAttributes Then lSample.Attributes = New List(Of AttributeDTO)
            Return lSample
        End Function

        Public Function GetFull(aId As Decimal?) As SampleFullDTO
            Return Read(aId, True, True, True)
        End Function
        Public Function GetLazy(aId As Decimal?) As SampleFullDTO
            Return Read(aId, False, False, True)
        End Function
        Public Function GetSampleAndAttributes(aId As Decimal?) As SampleFullDTO
            Return Read(aId, False, False, True)
        End Function
        Public Function GetHeader(aId As Decimal?) As SampleFullDTO
            Return Read(aId, False, False, False)
        End Function
        Public Function GetSampleInfoCards(aId As Decimal?) As SampleFullDTO
            Return Read(aId, False, True, False)
        End Function

        Private Function Store(aSample As SampleFullDTO) As SampleFullDTO
            Save(aSample)
            Return Samples.Copy(Of SampleFullDTO)(aSample)
        End Function

        Public Function Create(aSampleType As Decimal?, aVersion As Decimal?, aFilter As List(Of TaskFilterDTO)) As SampleFullDTO
            Uow.SampleType.GetFull(aSampleType, aVersion)
            Return Store(Fill(New SampleFullDTO With {.SampleType = aSampleType, .SampleTypeVersion = aVersion}, aFilter))
        End Function

        Public Function PlanSample(aSampleType As Decimal?, aVersion As Decimal?, aReferenceDate As Date, aNumber As Decimal, aTask As Object) As List(Of SampleFullDTO)
            Uow.SampleType.GetFull(aSampleType, aVersion)
            Return Enumerable.Range(0, CInt(aNumber)).Select(Function(i) Store(New SampleFullDTO With {.SampleType = aSampleType, .SampleTypeVersion = aVersion, .PlannedDate = aReferenceDate})).ToList()
        End Function

        Public Function CreateSampleWithSameSampleType(aSample As Decimal?, aTaskType As String, aTask As String) As SampleFullDTO
            Dim lSample = GetHeader(aSample)
            Return Store(New SampleFullDTO With {.SampleType = lSample.SampleType, .SampleTypeVersion = lSample.SampleTypeVersion, .Request = lSample.Request, .Workspace = lSample.Workspace})
        End Function

        Public Function Copy(aSample As Decimal?) As SampleFullDTO
            Dim lCopy = Read(aSample, False, True, True)
            lCopy.Id = Nothing
            Return Store(lCopy)
        End Function

        Public Function GetAssignableSamples(aSample As Decimal?) As IQueryable(Of AssignableSampleTypeDTO)
            Dim lType = GetHeader(aSample).SampleType
            Return Uow.Table(Of AssignableSampleTypeDTO)().All().Where(Function(t) Equals(t.ParentSampleType, lType)).AsQueryable()
        End Function

        Public Sub AssignSamples(aSample As Decimal?, aSampleTypes As AssignedSampleTypeDTO())
            Dim lParent = GetHeader(aSample)
            For Each lType In aSampleTypes
                For i = 1 To lType.Counter
                    Store(New SampleFullDTO With {.SampleType = lType.SampleType, .SampleTypeVersion = lType.Version, .ParentSample = lParent.Id, .Request = lParent.Request, .Workspace = lParent.Workspace})
                Next
            Next
        End Sub

        Public Function AssignObjectToSample(aSample As Decimal?, aObjects As List(Of GenericDTOKeys)) As AssignObjectToSampleResponseDTO
            Dim lSample = Uow.EditSample(aSample)
            lSample.AssignedObjects.AddRange(aObjects.Where(Function(o) Not lSample.AssignedObjects.Any(Function(a) a.TypeName = o.TypeName AndAlso Equals(a.Id, o.Id))))
            Return New AssignObjectToSampleResponseDTO With {.Sample = lSample.Id, .AssignedObjects = lSample.AssignedObjects}
        End Function

        Public Sub RemoveAssignedSample(aSample As Decimal?, aObjectId As Decimal?, aDescription As String)
            Uow.EditSample(aSample).AssignedObjects.RemoveAll(Function(o) Equals(o.Id, aObjectId) AndAlso (aDescription Is Nothing OrElse o.Description = aDescription))
        End Sub

        Public Sub AssignParameterProfiles(aGroups As IEnumerable(Of MixedParameterGroupDTO))
            For Each lGroup In aGroups
                Dim lSample = GetHeader(lGroup.SampleId)
                Dim lNode = Uow.SampleParameterGroups.GetAll(lSample.Id).Concat(Uow.AddedParameterGroups.Where(Function(g) Equals(g.SampleId, lSample.Id))).Where(Function(g) Equals(g.ParameterGroup, lGroup.ParameterGroup)).Select(Function(g) CDec(If(g.ParameterGroupNode, 0D))).DefaultIfEmpty(0D).Max() + 1
                Uow.AddedParameterGroups.Add(Uow.Table(Of ParameterGroupFullDTO)().Save(New ParameterGroupFullDTO With {.SampleId = lSample.Id, .ParameterGroup = lGroup.ParameterGroup, .ParameterGroupNode = lNode, .Description = lGroup.Description}))
            Next
        End Sub

        Public Sub CheckRequiredComments(aSample As SampleFullDTO, aId As Decimal?)
            Dim lStored = GetHeader(aId)
            Uow.Comment.CheckRequired("Sample", aId, aSample.Status, aSample.Comment, lStored.Status, lStored.LifeCycle)
        End Sub

        Public Sub UpdateSample(aSample As SampleFullDTO, aOriginal As SampleFullDTO)
            Dim lSample = Uow.EditSample(aSample.Id)
            Samples.SetDiffering(Of SampleFullDTO)(lSample, aSample, aOriginal, Function(a, b) Not Samples.Same(a, b), "ParameterGroups")
        End Sub

        Public Sub UpdateSampleStandardProperties(aSample As SampleGridRowDTO, aOriginal As SampleGridRowDTO)
            Dim lSample = Uow.EditSample(aSample.Id)
            Samples.SetDiffering(Of SampleHeaderDTO)(lSample, aSample, aOriginal, AddressOf Samples.Changed)
        End Sub

        Public Sub Cancel(aSample As Decimal?)
            Uow.EditSample(aSample).Status = SampleParameterGroups.CancelledStatus
        End Sub
    End Class

    Public Class SampleInfoCards
        Inherits Table(Of SampleFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetLazy(aSample As Decimal?) As IQueryable(Of InfoCardFullDTO)
            Return Uow.Sample.GetSampleInfoCards(aSample).InfoCards.Select(Function(c) New InfoCardFullDTO With {.Id = c.Id, .InfoCardNodeNumber = c.InfoCardNodeNumber}).AsQueryable()
        End Function
    End Class

    Public Class SampleInfoFields
        Inherits Table(Of SampleFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetLazy(aSample As Decimal?, aInfoCard As Decimal?, aNodeNumber As Decimal?) As IQueryable(Of InfoFieldFullDTO)
            Return InfoCardList.CardFields(Uow.Sample.GetSampleInfoCards(aSample).InfoCards, aInfoCard, aNodeNumber)
        End Function
        Public Sub UpdateInfoFields(aFields As List(Of InfoFieldFullDTO), aOriginal As List(Of InfoFieldFullDTO))
            InfoCardList.UpdateChanged(aFields, aOriginal, Function(f) Uow.EditSample(f.Sample).InfoCards, Function(f) $"sample {f.Sample}")
        End Sub
    End Class

    Public Class SampleAttributes
        Inherits Table(Of SampleFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Sub UpdateAttributes(aSample As SampleFullDTO, aOriginal As SampleFullDTO)
            If Samples.Changed(aSample.Attributes, aOriginal.Attributes) Then Uow.EditSample(aSample.Id).Attributes = aSample.Attributes
        End Sub
    End Class

    Public Class LocationLinks
        Inherits Table(Of SampleFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Sub UpdateSamplesLocations(aLocations As List(Of LocationTypeDTO), aOriginal As List(Of LocationTypeDTO), aSample As Decimal?)
            If Samples.Changed(aLocations, aOriginal) Then Uow.EditSample(aSample).LocationTypes = aLocations
        End Sub
    End Class

    Public Class SampleParameterGroups
        Inherits Table(Of ParameterGroupFullDTO)
        Public Const CancelledStatus As Decimal = 9D
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Public Function GetAll(aSample As Decimal?) As IEnumerable(Of ParameterGroupFullDTO)
            Return All().Where(Function(g) Equals(g.SampleId, aSample)).OrderBy(Function(g) g.ParameterGroupNode).ToList()
        End Function

        Public Function GetMixedDtos(aSample As Decimal?) As IEnumerable(Of MixedParameterGroupDTO)
            Return GetAll(aSample).Select(Function(g) Samples.Copy(Of MixedParameterGroupDTO)(g))
        End Function

        Public Sub Cancel(aGroup As ParameterGroupFullDTO)
            Dim lGroup = Samples.Copy(Of ParameterGroupFullDTO)(Find(aGroup.Id))
            If lGroup Is Nothing Then Throw New BusinessException($"Parameter group {aGroup.Id} does not exist.")
            lGroup.Status = CancelledStatus
            Save(lGroup)
        End Sub

        Public Function ReanalyseParameterGroup(aGroup As ParameterGroupFullDTO) As ParameterGroupFullDTO
            Dim lNode = GetAll(aGroup.SampleId).Where(Function(g) Equals(g.ParameterGroup, aGroup.ParameterGroup)).Max(Function(g) g.ParameterGroupNode) + 1
            Dim lNew = Samples.Copy(Of ParameterGroupFullDTO)(aGroup)
            lNew.Id = Nothing : lNew.ParameterGroupNode = lNode : lNew.Comment = Nothing
            For Each lParameter In Uow.SampleParameters.GetAll(aGroup.SampleId, aGroup.ParameterGroup, aGroup.ParameterGroupNode, False, Nothing)
                lParameter.Id = Nothing : lParameter.ParameterGroupNode = lNode
                Uow.Table(Of ParameterFullDTO)().Save(lParameter)
            Next
            Return Save(lNew)
        End Function
    End Class

    Public Class SampleParameters
        Inherits Table(Of ParameterFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Private Function FindParameter(aSample As Decimal?, aGroup As Decimal?, aGroupNode As Decimal?, aParameter As Decimal?, aNode As Decimal?) As ParameterFullDTO
            Dim lParameter = GetAll(aSample, aGroup, aGroupNode, False, Nothing).FirstOrDefault(Function(p) Equals(p.Parameter, aParameter) AndAlso Equals(p.ParameterNode, aNode))
            If lParameter Is Nothing Then Throw New BusinessException($"Parameter {aParameter} ({aNode}) is not on sample {aSample}.")
            Return lParameter
        End Function

        Public Function GetAll(aSample As Decimal?, aGroup As Decimal?, aGroupNode As Decimal?, aWithMethods As Boolean, aMethodLayoutFields As List(Of String)) As IEnumerable(Of ParameterFullDTO)
            Return All().Where(Function(p) Equals(p.Sample, aSample) AndAlso Equals(p.ParameterGroup, aGroup) AndAlso Equals(p.ParameterGroupNode, aGroupNode)).Select(Function(p) Samples.Copy(Of ParameterFullDTO)(p)).ToList()
        End Function

        Public Function GetAll(aSample As Decimal?, aGroup As Decimal?, aGroupNode As Decimal?, aParameter As Decimal?, aNode As Decimal?) As ParameterHeaderDTO
            Return Samples.Copy(Of ParameterHeaderDTO)(FindParameter(aSample, aGroup, aGroupNode, aParameter, aNode))
        End Function

        Public Function GetMixedParameters(aSample As Decimal?, aGroup As Decimal?, aGroupNode As Decimal?) As IEnumerable(Of MixedParameterDTO)
            Return GetAll(aSample, aGroup, aGroupNode, False, Nothing).Select(Function(p) Samples.Copy(Of MixedParameterDTO)(p))
        End Function

        Public Function GetParameterReAnalysis(aSample As Decimal?, aGroup As Decimal?, aGroupNode As Decimal?, aParameter As Decimal?, aNode As Decimal?) As List(Of ParameterHeaderDTO)
            Return GetAll(aSample, aGroup, aGroupNode, False, Nothing).Where(Function(p) Equals(p.Parameter, aParameter)).OrderBy(Function(p) p.ParameterNode).Select(Function(p) Samples.Copy(Of ParameterHeaderDTO)(p)).ToList()
        End Function

        Public Function GetLayoutBasedAttributes(aSample As Decimal?, aGroup As Decimal?, aGroupNode As Decimal?, aParameter As Decimal?, aNode As Decimal?) As List(Of AttributeDTO)
            Return FindParameter(aSample, aGroup, aGroupNode, aParameter, aNode).Attributes
        End Function

        Public Function GetSpecHeaders(aSample As Decimal?, aGroup As Decimal?, aGroupNode As Decimal?, aParameter As Decimal?, aNode As Decimal?) As List(Of SpecSetDTO)
            Return FindParameter(aSample, aGroup, aGroupNode, aParameter, aNode).Specs
        End Function

        Public Function AssignDocument(aDocument As ParameterDocumentDTO) As ParameterDocumentDTO
            FindParameter(aDocument.Sample, aDocument.ParameterGroup, aDocument.ParameterGroupNode, aDocument.Parameter, aDocument.ParameterNode)
            Return Uow.Table(Of ParameterDocumentDTO)().Save(aDocument)
        End Function

        Public Sub RemoveDocument(aDocument As ParameterDocumentDTO)
            Uow.Table(Of ParameterDocumentDTO)().Delete(aDocument)
        End Sub

        Public Function CustomValidate(aParameter As ParameterFullDTO) As ParameterValidationResultDTO
            Dim lStored = FindParameter(aParameter.Sample, aParameter.ParameterGroup, aParameter.ParameterGroupNode, aParameter.Parameter, aParameter.ParameterNode)
            Return New ParameterValidationResultDTO With {.IsValid = Not Equals(lStored.Status, SampleParameterGroups.CancelledStatus), .Message = If(Equals(lStored.Status, SampleParameterGroups.CancelledStatus), "The parameter is cancelled.", Nothing)}
        End Function

        Public Function Cancel(aParameter As ParameterFullDTO) As ParameterFullDTO
            Dim lStored = FindParameter(aParameter.Sample, aParameter.ParameterGroup, aParameter.ParameterGroupNode, aParameter.Parameter, aParameter.ParameterNode)
            lStored.Status = SampleParameterGroups.CancelledStatus
            Save(lStored)
            Return lStored
        End Function

        Public Sub ReanalyseParameter(aParameter As ParameterFullDTO)
            Dim lNew = FindParameter(aParameter.Sample, aParameter.ParameterGroup, aParameter.ParameterGroupNode, aParameter.Parameter, aParameter.ParameterNode)
            lNew.Id = Nothing : lNew.Comment = Nothing
            lNew.ParameterNode = GetParameterReAnalysis(aParameter.Sample, aParameter.ParameterGroup, aParameter.ParameterGroupNode, aParameter.Parameter, Nothing).Max(Function(p) p.ParameterNode) + 1
            Save(lNew)
        End Sub
    End Class

    Public Class SampleParameterMethods
        Inherits Table(Of MethodFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Private Function GetAll(aSample As Decimal?, aGroup As Decimal?, aGroupNode As Decimal?, aParameter As Decimal?, aNode As Decimal?) As IEnumerable(Of MethodFullDTO)
            Return All().Where(Function(m) Equals(m.Sample, aSample) AndAlso Equals(m.ParameterGroup, aGroup) AndAlso Equals(m.ParameterGroupNode, aGroupNode) AndAlso Equals(m.Parameter, aParameter) AndAlso Equals(m.ParameterNode, aNode)).Select(Function(m) Samples.Copy(Of MethodFullDTO)(m)).ToList()
        End Function

        Public Function GetMethods(aSample As Decimal?, aGroup As Decimal?, aGroupNode As Decimal?, aParameter As Decimal?, aNode As Decimal?) As IEnumerable(Of MixedMethodDTO)
            Return GetAll(aSample, aGroup, aGroupNode, aParameter, aNode).Select(Function(m) Samples.Copy(Of MixedMethodDTO)(m)).ToList()
        End Function

        Public Function GetMethod(aSample As Decimal?, aGroup As Decimal?, aGroupNode As Decimal?, aParameter As Decimal?, aNode As Decimal?, aMethod As Decimal?, aMethodNode As Decimal?) As MethodFullDTO
            Return GetAll(aSample, aGroup, aGroupNode, aParameter, aNode).FirstOrDefault(Function(m) Equals(m.MethodId, aMethod) AndAlso Equals(m.MethodNode, aMethodNode))
        End Function

        Public Function ReanalyseMethod(aMethod As MethodFullDTO) As MethodHeaderDTO
            Dim lSiblings = GetAll(aMethod.Sample, aMethod.ParameterGroup, aMethod.ParameterGroupNode, aMethod.Parameter, aMethod.ParameterNode).Where(Function(m) Equals(m.MethodId, aMethod.MethodId)).ToList()
            If lSiblings.Count = 0 Then Throw New BusinessException($"Method {aMethod.MethodId} is not on sample {aMethod.Sample}.")
            Dim lNew = Samples.Copy(Of MethodFullDTO)(lSiblings.First())
            lNew.Id = Nothing : lNew.Comment = Nothing : lNew.ExecutionStartDate = Nothing
            lNew.MethodNode = lSiblings.Max(Function(m) m.MethodNode) + 1
            Return Samples.Copy(Of MethodHeaderDTO)(Save(lNew))
        End Function
    End Class

    Public Class SampleTypeParameterDefinitions
        Inherits Table(Of MixedParameterDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetAssignableParameterDefinitions(aSample As Decimal?, aGroup As Decimal?, aGroupNode As Decimal?) As IEnumerable(Of MixedParameterDTO)
            Dim lAssigned = Uow.SampleParameters.GetAll(aSample, aGroup, aGroupNode, False, Nothing).Select(Function(p) p.Parameter).ToList()
            Return All().Where(Function(d) Equals(d.ParameterGroup, aGroup) AndAlso Not lAssigned.Contains(d.Parameter))
        End Function
    End Class

    Public Class SampleTypeMethodDefinitions
        Inherits Table(Of MixedMethodDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetAssignableMethodDefinitions(aSample As Decimal?, aGroup As Decimal?, aGroupNode As Decimal?, aParameter As Decimal?, aNode As Decimal?) As IEnumerable(Of MixedMethodDTO)
            Dim lAssigned = Uow.SampleParameterMethods.GetMethods(aSample, aGroup, aGroupNode, aParameter, aNode).Select(Function(m) m.MethodId).ToList()
            Return All().Where(Function(d) Equals(d.Parameter, aParameter) AndAlso Not lAssigned.Contains(d.MethodId))
        End Function
    End Class

    Public Class SampleResultValidation
        Inherits Table(Of ParameterFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Private Function Rows(aSample As Decimal?, aAttributeValue As String) As List(Of ParameterFullDTO)
            Return All().Where(Function(p) Equals(p.Sample, aSample) AndAlso (String.IsNullOrEmpty(aAttributeValue) OrElse p.Attributes.Any(Function(a) a.Value = aAttributeValue))).ToList()
        End Function
        Public Function CheckSampleHasResultValidationContext(aSample As Decimal?) As Boolean
            Return Rows(aSample, Nothing).Any()
        End Function
        Public Function GetResultValidationData(aSample As Decimal?, aAttributeValue As String, aSkip As Integer, aTake As Integer) As ResultValidationGridDTO
            Dim lRows = Rows(aSample, aAttributeValue)
            Return New ResultValidationGridDTO With {.Total = lRows.Count, .Rows = lRows.Skip(aSkip).Take(aTake).Select(Function(p) Samples.Copy(Of ParameterHeaderDTO)(p)).ToList()}
        End Function
        Public Function GetResultValidationHeader(aSample As Decimal?, aAttributeValue As String, aSkip As Integer, aTake As Integer) As RnDSuitePivotTableHeaderDTO
            Return New RnDSuitePivotTableHeaderDTO With {.Columns = Rows(aSample, aAttributeValue).Select(Function(p) p.Description).Distinct().Skip(aSkip).Take(aTake).ToList()}
        End Function
        Public Function GetUserAttributesForResultValidation(aUserId As Decimal) As IEnumerable(Of String)
            Return Uow.Table(Of ResultValidationUserAttribute)().All().Where(Function(a) Equals(a.UserId, aUserId)).Select(Function(a) a.Attribute).ToList()
        End Function
    End Class

    Public Class CommentService
        Inherits Table(Of HistoryDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Public Function GetHeader(aGroup As ObjectType) As IEnumerable(Of CommentDTO)
            Return Uow.Table(Of CommentDTO)().All().Where(Function(c) c.ObjectType = aGroup)
        End Function

        Public Function GetHeaders(aDto As String) As IEnumerable(Of HistoryDTO)
            Dim lRecord = JsonConvert.DeserializeObject(Of DTOWithLifecycle)(aDto)
            Return All().Where(Function(h) h.ObjectType = lRecord.TypeName AndAlso Equals(h.ObjectId, lRecord.Id)).OrderByDescending(Function(h) h.Date).ThenByDescending(Function(h) h.Id)
        End Function

        Public Function IsCommentRequiredForReanalysis(aStatus As Decimal?, aLifeCycle As Decimal?) As Boolean
            Return Uow.Table(Of CommentRule)().All().Any(Function(r) Equals(r.Status, aStatus) AndAlso Equals(r.LifeCycle, aLifeCycle))
        End Function

        ' Leaving a stored status whose rule asks for a comment needs one.
        Public Sub CheckRequired(aKind As String, aId As Decimal?, aStatus As Decimal?, aComment As String, aStoredStatus As Decimal?, aStoredLifeCycle As Decimal?)
            If Not Equals(aStatus, aStoredStatus) AndAlso String.IsNullOrWhiteSpace(aComment) AndAlso IsCommentRequiredForReanalysis(aStoredStatus, aStoredLifeCycle) Then
                Throw New BusinessException($"{aKind} {aId}: this status change requires a comment.")
            End If
        End Sub

        Public Sub Add(aDto As IDTOWithLifecycle, aComment As String)
            If aDto Is Nothing Then Throw New BusinessException("No record to comment on.")
            Save(New HistoryDTO With {.ObjectType = aDto.TypeName, .ObjectId = aDto.Id, .Comment = aComment, .User = Uow.User.DatabaseUser, .Date = Date.Now})
        End Sub

        Public Sub AddHistoryComment(aDtos As List(Of DTOWithLifecycle), aComment As String)
            For Each lDto In If(aDtos, New List(Of DTOWithLifecycle))
                Add(lDto, aComment)
            Next
        End Sub
    End Class
End Namespace
