' Stand-in for the LIMS business layer's plates: wells laid out by the plate type, samples put into its sample wells, plates assigned to requests; info cards, attributes and grid.
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Model.RnDSuiteGrid
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class PlateFullDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property ShortDescription As String
        Public Property Description As String
        Public Property PlateType As Decimal?
        Public Property PlateTypeVersion As Decimal?
        Public Property Request As Decimal?
        Public Property Status As Decimal?
        Public Property LifeCycle As Decimal?
        Public Property Comment As String
        Public Property TransactionId As Decimal?
        Public Property Attributes As New List(Of AttributeDTO)
        Public Property InfoCards As New List(Of InfoCardFullDTO)
        Public Property Wells As New List(Of WellDTO)
    End Class

    Public Class PlateGridRowDTO : Inherits PlateFullDTO
        Public Property ShouldSaveChanges As Boolean
        Public Property InfoFields As New List(Of InfoFieldFullDTO)
    End Class

    Partial Public Class InfoFieldFullDTO
        Public Property Plate As Decimal?
    End Class

    Partial Public Class RequestHeaderDTO
        Public Property ShortDescription As String
    End Class

    Public Class PlateDetailsDataDTO : Inherits BaseDTO
        Public Property Rows As List(Of WellDTO)
    End Class

    Public Class SampleKeys : Inherits BaseDTO
        Public Property Id As Decimal?
    End Class

    Public Class PlateKeys : Inherits BaseDTO
        Public Property Id As Decimal?
    End Class

    Public Class RequestKeys : Inherits BaseDTO
        Public Property Id As Decimal?
    End Class

    Public Class SampleToPlateAssignmentValidation : Inherits BaseDTO
        Public Property Assigned As New List(Of Decimal?)
        Public Property NotAssigned As New List(Of Decimal?)
    End Class

    Public Class PlatesPlateTypes : Inherits BaseDTO
        Public Property Plates As List(Of PlateFullDTO)
        Public Property PlateTypes As List(Of PlateTypeHeaderDTO)
    End Class

    Public Class RequestsAndRequestTypes : Inherits BaseDTO
        Public Property Requests As List(Of RequestHeaderDTO)
        Public Property RequestTypes As List(Of RequestTemplateHeaderDTO)
    End Class

    Public Class SamplesToAssign : Inherits BaseDTO
        Public Property Samples As List(Of SampleHeaderDTO)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Plate As PlateService
        ReadOnly Property Plates As Plates
        ReadOnly Property PlateInfoCards As PlateInfo
        ReadOnly Property PlateInfoFields As PlateInfo
        ReadOnly Property PlateAttributes As PlateInfo
        ReadOnly Property PlateAssignProcedures As PlateAssignProcedures
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        ' The plate as this unit of work changes it; stored on SaveChanges.
        Public Function EditPlate(aId As Decimal?) As PlateFullDTO
            Return Edited(CDec(If(aId, 0D)), Function() Plate.GetFull(aId))
        End Function

        Public ReadOnly Property Plate As PlateService Implements Interfaces.Factory.IBusinessObjectFactory.Plate
            Get
                Return New PlateService(Me)
            End Get
        End Property
        Public ReadOnly Property Plates As Plates Implements Interfaces.Factory.IBusinessObjectFactory.Plates
            Get
                Return New Plates(Me)
            End Get
        End Property
        Public ReadOnly Property PlateInfo As PlateInfo Implements Interfaces.Factory.IBusinessObjectFactory.PlateInfoCards, Interfaces.Factory.IBusinessObjectFactory.PlateInfoFields, Interfaces.Factory.IBusinessObjectFactory.PlateAttributes
            Get
                Return New PlateInfo(Me)
            End Get
        End Property
        Public ReadOnly Property PlateAssignProcedures As PlateAssignProcedures Implements Interfaces.Factory.IBusinessObjectFactory.PlateAssignProcedures
            Get
                Return New PlateAssignProcedures(Me)
            End Get
        End Property
    End Class

    Partial Public Class RequestService
        Public Function CreateRequest(aTemplate As Decimal?, aVersion As Decimal?, aFilters As List(Of TaskFilterDTO), aTaskType As String, aTask As String) As RequestFullDTO
            Return CreateRequest(aTemplate, aVersion, aFilters)
        End Function
    End Class

    Public Class PlateService
        Inherits Table(Of PlateFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Public Function GetFull(aId As Decimal?) As PlateFullDTO
            Dim lPlate = Samples.Copy(Of PlateFullDTO)(Find(aId))
            If lPlate Is Nothing Then Throw New BusinessException($"Plate {aId} does not exist.")
            Return lPlate
        End Function
        Public Function GetInfoDetailsLazy(aId As Decimal?) As PlateFullDTO
            Dim lPlate = GetFull(aId)
            lPlate.InfoCards.ForEach(Sub(c) c.InfoFields = New List(Of InfoFieldFullDTO))
            Return lPlate
        End Function

        ' A new plate with the wells of its plate type.
        Public Function CreatePlate(aType As Decimal, aVersion As Decimal, aTaskType As String, aTask As String, aFilters As List(Of TaskFilterDTO)) As PlateFullDTO
            Dim lType = Uow.PlateType.GetFull(aType, aVersion)
            Dim lPlate = Save(Fill(New PlateFullDTO With {.PlateType = lType.Id, .PlateTypeVersion = lType.Version, .Description = lType.Description, .Wells = lType.Wells}, aFilters))
            If String.IsNullOrEmpty(lPlate.ShortDescription) Then lPlate.ShortDescription = $"{lType.ShortDescription}-{DataStore.KeyText(lPlate.Id)}"
            Return lPlate
        End Function
        Public Function CreatePlateWithSamePlateType(aId As Decimal, aTaskType As String, aTask As String) As PlateFullDTO
            Dim lPlate = GetFull(aId)
            Return CreatePlate(lPlate.PlateType, lPlate.PlateTypeVersion, aTaskType, aTask, Nothing)
        End Function

        Public Function GetPlateDetailsHeaders(aId As Decimal?) As RnDSuiteMatrixHeaderDTO
            Dim lPlate = GetFull(aId)
            Return Uow.PlateType.GetPlateTypeDetailsHeaders(lPlate.PlateType, lPlate.PlateTypeVersion)
        End Function
        ' The wells of the plate; the layout (aWellLayout) only chooses the columns the client shows.
        Public Function GetPlateDetailsData(aId As Decimal?, aWellLayout As Decimal) As PlateDetailsDataDTO
            Return New PlateDetailsDataDTO With {.Rows = GetFull(aId).Wells}
        End Function
        Public Sub RemoveSampleFromPlate(aId As Decimal?, aSample As Decimal?)
            Dim lWell = Uow.EditPlate(aId).Wells.FirstOrDefault(Function(w) Equals(w.Sample, aSample))
            If lWell Is Nothing Then Throw New BusinessException($"Sample {aSample} is not on plate {aId}.")
            lWell.Sample = Nothing
        End Sub

        Public Sub CheckRequiredComments(aPlate As PlateFullDTO, aId As Decimal?)
            Dim lStored = GetFull(aId)
            Uow.Comment.CheckRequired("Plate", aId, aPlate.Status, aPlate.Comment, lStored.Status, lStored.LifeCycle)
        End Sub
        Public Sub UpdatePlate(aPlate As PlateFullDTO, aOriginal As PlateFullDTO)
            Dim lPlate = Uow.EditPlate(aPlate.Id)
            If Samples.Changed(aPlate.ShortDescription, aOriginal.ShortDescription) Then lPlate.ShortDescription = aPlate.ShortDescription
            If Samples.Changed(aPlate.Description, aOriginal.Description) Then lPlate.Description = aPlate.Description
            If Samples.Changed(aPlate.Status, aOriginal.Status) Then lPlate.Status = aPlate.Status
            If Samples.Changed(aPlate.Comment, aOriginal.Comment) Then lPlate.Comment = aPlate.Comment
        End Sub
    End Class

    Public Class Plates
        Inherits Table(Of PlateFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Overloads Function GetHeaders(aFilters As List(Of TaskFilterDTO), aLayoutFields As List(Of String), aOrderBy As String, aSkip As Integer, aTake As Integer, aScanned As Decimal(), aExpression As String) As ODataWrapper(Of PlateFullDTO)
            Return GetHeaders(aFilters, aOrderBy, aSkip, aTake, aScanned, aExpression)
        End Function
        Public Function GetChildPlates(aRequest As Decimal?, aLayoutFields As List(Of String)) As IQueryable(Of PlateFullDTO)
            Return All().Where(Function(p) Equals(p.Request, aRequest)).Select(Function(p) Samples.Copy(Of PlateFullDTO)(p)).ToList().AsQueryable()
        End Function
    End Class

    Public Class PlateInfo
        Inherits Table(Of PlateFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetLazy(aPlate As Decimal?) As IQueryable(Of InfoCardFullDTO)
            Return Uow.Plate.GetInfoDetailsLazy(aPlate).InfoCards.AsQueryable()
        End Function
        Public Function GetLazy(aPlate As Decimal?, aInfoCard As Decimal?, aNodeNumber As Decimal?) As IQueryable(Of InfoFieldFullDTO)
            Return InfoCardList.CardFields(Uow.Plate.GetFull(aPlate).InfoCards, aInfoCard, aNodeNumber)
        End Function
        Public Sub UpdateInfoFields(aFields As List(Of InfoFieldFullDTO), aOriginal As List(Of InfoFieldFullDTO))
            InfoCardList.UpdateChanged(aFields, aOriginal, Function(f) Uow.EditPlate(f.Plate).InfoCards, Function(f) $"plate {f.Plate}")
        End Sub
        Public Sub UpdateAttributes(aPlate As PlateGridRowDTO, aOriginal As PlateGridRowDTO)
            If Samples.Changed(aPlate.Attributes, aOriginal.Attributes) Then Uow.EditPlate(aPlate.Id).Attributes = aPlate.Attributes
        End Sub
    End Class

    Public Class PlateAssignProcedures
        Private ReadOnly Uow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            Uow = aUow
        End Sub

        Private Function SampleWellTypes() As List(Of Decimal)
            Return Uow.WellTypes.GetSampleWellType()
        End Function
        Private Function FreeWells(aPlate As PlateFullDTO, Optional aRow As Decimal = 0, Optional aColumn As Decimal = 0) As IEnumerable(Of WellDTO)
            Dim lSampleWells = SampleWellTypes()
            Return aPlate.Wells.Where(Function(w) w.Sample Is Nothing AndAlso lSampleWells.Contains(CDec(If(w.WellType, 0D))) AndAlso (w.RowNumber > aRow OrElse (w.RowNumber = aRow AndAlso w.ColumnNumber >= aColumn)))
        End Function
        Private Function Open(aPlates As IEnumerable(Of PlateFullDTO)) As PlatesPlateTypes
            Return New PlatesPlateTypes With {.Plates = aPlates.Where(Function(p) FreeWells(p).Any()).ToList(), .PlateTypes = Uow.PlateTypes.GetActiveHeaders(Nothing, Nothing, 0, 0, Nothing).Value}
        End Function

        ' Puts the samples into the free sample wells of the plate from the given well on; gives the samples that found no well.
        Public Function AssignValidatedSamples(aPlate As Decimal, aRow As Decimal, aColumn As Decimal, aSamples As List(Of SampleKeys)) As SampleToPlateAssignmentValidation
            Dim lPlate = Uow.EditPlate(aPlate)
            Dim lResult As New SampleToPlateAssignmentValidation
            For Each lSample In aSamples
                Dim lWell = FreeWells(lPlate, aRow, aColumn).FirstOrDefault()
                If lWell Is Nothing Then lResult.NotAssigned.Add(lSample.Id) Else lWell.Sample = lSample.Id : lResult.Assigned.Add(lSample.Id)
            Next
            Return lResult
        End Function
        Public Sub AssignSamples(aPlate As Decimal, aObjectType As String, aSamples As List(Of SampleKeys))
            Dim lResult = AssignValidatedSamples(aPlate, 0, 0, aSamples)
            If lResult.NotAssigned.Any() Then Throw New BusinessException($"Plate {aPlate} has no free sample well left.")
        End Sub
        Public Sub AssignRequests(aPlate As Decimal, aRequests As List(Of RequestKeys))
            Dim lSamples = Uow.Table(Of SampleFullDTO)().All().Where(Function(s) aRequests.Any(Function(r) Equals(r.Id, s.Request))).Select(Function(s) New SampleKeys With {.Id = s.Id}).ToList()
            AssignSamples(aPlate, "Sample", lSamples)
        End Sub
        Public Sub AssignPlatesToRequest(aPlates As List(Of PlateKeys), aRequest As Decimal)
            Uow.Request.GetFull(aRequest)
            aPlates.ForEach(Sub(p) Uow.EditPlate(p.Id).Request = aRequest)
        End Sub

        Public Function GetPlatesForSampleAssignment(aObjectType As String, aSamples As List(Of SampleKeys)) As PlatesPlateTypes
            Return Open(Uow.Plates.All())
        End Function
        Public Function GetPlatesForMethodAssignment(aMethods As List(Of MethodKeys)) As PlatesPlateTypes
            Return Open(Uow.Plates.All())
        End Function
        Public Function GetPlatesForRequestAssignment(aRequests As List(Of RequestKeys)) As PlatesPlateTypes
            Return Open(Uow.Plates.All().Where(Function(p) p.Request Is Nothing))
        End Function
        Public Function GetRequestsForPlateAssignment(aPlates As List(Of PlateKeys)) As RequestsAndRequestTypes
            Return New RequestsAndRequestTypes With {.Requests = Uow.Table(Of RequestFullDTO)().All().Select(Function(r) Samples.Copy(Of RequestHeaderDTO)(r)).ToList(),
                .RequestTypes = Uow.Table(Of RequestTemplateFullDTO)().All().Where(Function(t) t.Active).Select(Function(t) Samples.Copy(Of RequestTemplateHeaderDTO)(t)).ToList()}
        End Function
        ' The samples not yet on a plate.
        Public Function GetSamplesForPlateAssignment(aPlate As Decimal, aRow As Decimal, aColumn As Decimal) As SamplesToAssign
            Dim lPlaced = Uow.Plates.All().SelectMany(Function(p) p.Wells).Where(Function(w) w.Sample IsNot Nothing).Select(Function(w) w.Sample).ToList()
            Return New SamplesToAssign With {.Samples = Uow.Table(Of SampleFullDTO)().All().Where(Function(s) Not lPlaced.Contains(s.Id)).Select(Function(s) Samples.Copy(Of SampleHeaderDTO)(s)).ToList()}
        End Function
    End Class
End Namespace
