' Exposes plate operations over Web API by delegating each action to a unit of work from
' CreateUnitOfWork: reads go to the Plate, PlateInfoCards and PlateInfoFields repositories, while
' writes go to Plate or PlateAssignProcedures. Each write follows the same order: change the data,
' call SaveChanges, then read FactorySession.TransactionId. The transaction id is returned to the
' client, either on the DTO or in an anonymous response object. The combined actions create a
' plate or request, save it so its ID exists, and then assign items to it in the same unit of
' work. Submit applies client change sets one entry at a time and replies with only the properties
' that the update changed.
Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Model.RnDSuiteGrid
Imports RnDSuiteBackend.Controllers
Imports RnDSuiteBackend.Filters
Imports System.Web.Http
Imports System.Net
Imports System.Web.Http.OData.Query
Imports System.Net.Http
Imports RnD.BusinessLayer.EF.Helpers
Imports RnD.Common.Api
Imports RnD.Common.Enums
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Namespace Global.RnDSuiteBackend.Controllers
Partial Public Class PlateController
    Inherits BaseController

    <ActionExceptionMessage("GetPlate")>
    Public Function GetPlateInfoDetailsLazy(ByVal id As Decimal) As PlateFullDTO
        ' Hands back the repository result directly, with no Using block, so this unit of work is
        ' never disposed in this method.
        Return CreateUnitOfWork(EventManagerType.Execution).Plate.GetInfoDetailsLazy(id)
    End Function

    <ActionExceptionMessage("GetPlate")>
    Public Function GetPlateInfoCards(ByVal id As Decimal) As IQueryable(Of InfoCardFullDTO)
        ' The result is an IQueryable from the PlateInfoCards repository, so the caller's query
        ' options apply before it runs.
        Return CreateUnitOfWork(EventManagerType.Execution).PlateInfoCards.GetLazy(id)
    End Function
    <ActionExceptionMessage("GetPlate")>
    Public Function GetPlate(ByVal id As Decimal) As PlateFullDTO
        ' Unlike GetPlateInfoDetailsLazy, this calls GetFull, while keeping the same exception
        ' message key "GetPlate".
        Return CreateUnitOfWork(EventManagerType.Execution).Plate.GetFull(id)
    End Function

    <HttpGet>
    <ActionExceptionMessage("CreatePlate")>
    Public Function CreatePlate( id As Decimal,  version As Decimal,  taskType As String,  task As String,  <FromUri> filter As TaskFilterDTO(), <FromUri> counter As CreationCounterDTO()) As List(of PlateFullDTO)
        Dim lActionResult As PlateFullDTO = Nothing
        ' Opened in ReadWrite mode, unlike the other write actions, which pass only the event
        ' manager type.
        Using lUnitOfWork As IEventAwareObjectFactory  = CreateUnitOfWork(DatabaseAccessMode.ReadWrite, Nothing, EventManagerType.Execution)
        
            Dim lResultList As List(of PlateFullDTO ) = new List(of PlateFullDTO)()
            ' Calls ToList on filter directly, so the request must bind a filter array. The same
            ' list goes to every CreatePlate call.
            Dim lFilterList As List(Of TaskFilterDTO) = filter.ToList()
            ' Becomes True once a counter entry has ID equal to id, which suppresses the extra
            ' creation below.
            Dim lIsIdCreated As Boolean = False

            'Вычленяем задания и создаем по все дочерние записи.
            If Not counter Is Nothing AndAlso counter.Length > 0 Then

            ' Each counter entry asks for Counter copies of its ID and Version. For example,
            ' {ID=5, Counter=2} and {ID=7, Counter=1} give three plates. A Counter of 0 runs the
            ' inner loop zero times.
            For Each lCounter As CreationCounterDTO In counter
                For lIndex As Decimal = 0 To lCounter.Counter - 1
		' Counter entries use their own Version, so the version parameter applies only to the
		' fallback creation below.
		lActionResult= lUnitOfWork.Plate.CreatePlate(lCounter.ID, lCounter.Version, taskType, task, lFilterList)
		' The transaction id is read before SaveChanges, unlike the assign actions, which read it
		' after saving.
		lActionResult.TransactionId = lUnitOfWork.FactorySession.TransactionId
	        lResultList.Add(lActionResult)
                Next
                ' The match counts even when Counter is 0, so an entry {ID=id, Counter=0} creates
                ' nothing for id and also blocks the fallback.
                If lCounter.ID = id Then
                    lIsIdCreated = True
                End If
            Next
            End If

            'Если записи для результата с кодом id не существует, то создаем ее
            If Not lIsIdCreated Then
	       lActionResult= lUnitOfWork.Plate.CreatePlate(id, version, taskType, task, lFilterList)
	       lActionResult.TransactionId = lUnitOfWork.FactorySession.TransactionId
	       lResultList.Add(lActionResult)
            End If

            ' Saves all plates created above in one call, after every creation has succeeded.
            lUnitOfWork.SaveChanges(Nothing, True)
            'Для  того, чтобы не повторять код проверки ограничений в репозитории через ApiControllerExtensions
            'Т.к. код проверки ограничений не поддерживает ссылки на сложные объекты (например коллекцию), а репозиторий в GetDetails возвращает сразу сложный объект
            'Убираем от сюда коллекцию
      If lActionResult IsNot Nothing Then
        lActionResult.Attributes = New List(Of AttributeDTO)
        lActionResult.InfoCards = New List(Of InfoCardFullDTO)
      End If
	 ' Assigns the function's return value inside the Using block, so the unit of work is disposed
	 ' when the block ends, after the value is set.
	 CreatePlate = lResultList
        End Using
    End Function

    <HttpGet>
    <ActionExceptionMessage("CreatePlateWithSamePlateType")>
    Public Function CreatePlateWithSamePlateType( id As Decimal,  taskType As String,  taskId As String) As PlateFullDTO
        Using lUnitOfWork As IEventAwareObjectFactory  = CreateUnitOfWork(DatabaseAccessMode.ReadWrite, Nothing, EventManagerType.Execution)
            ' The repository builds the new plate from the plate given by id. No version is
            ' passed, unlike CreatePlate.
            Dim lActionResult As PlateFullDTO = lUnitOfWork.Plate.CreatePlateWithSamePlateType(id, taskType, taskId)
            ' Unlike CreatePlate, this result is not cleared of its collections before returning.
            lActionResult.TransactionId = lUnitOfWork.FactorySession.TransactionId
            lUnitOfWork.SaveChanges(Nothing, True)
            CreatePlateWithSamePlateType = lActionResult
        End Using
    End Function

    <ActionExceptionMessage("GetPlateInfoFieldsLazy")>
    Public Function GetPlateInfoFieldsLazy(ByVal id As Decimal, ByVal infoCard As Decimal, ByVal infoCardNodeNumber As Decimal) As IQueryable(Of InfoFieldFullDTO)
        ' infoCard and infoCardNodeNumber select which card node's fields are returned for plate
        ' id.
        Return CreateUnitOfWork(EventManagerType.Execution).PlateInfoFields.GetLazy(id, infoCard, infoCardNodeNumber)
    End Function

    <ActionExceptionMessage("GetPlateDetailsHeader")>
    Public Function GetPlateDetailsHeader(ByVal id As Decimal) As RnDSuiteMatrixHeaderDTO
        Using lUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Execution)
            ' Assigning the function name inside Using keeps the value once the unit of work is
            ' disposed at End Using.
            GetPlateDetailsHeader = lUnitOfWork.Plate.GetPlateDetailsHeaders(id)
        End Using
    End Function

    <ActionExceptionMessage("GetPlateDetailsData")>
    Public Function GetPlateDetailsData(ByVal id As Decimal, ByVal wellLyId As Decimal) As PlateDetailsDataDTO
        Using lUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Execution)
            ' wellLyId is passed through unchanged together with the plate id.
            GetPlateDetailsData = lUnitOfWork.Plate.GetPlateDetailsData(id, wellLyId)
        End Using
    End Function

    <HttpPost>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    <ActionExceptionMessage("AssignSamplesToPlate")>
    Public Function AssignSamplesToPlate(<FromUri> aPlateId As Decimal, <FromUri> aObjectType As String, <FromBody> aSamples As List(Of SampleKeys)) As HttpResponseMessage
        ' Receives the transaction id after saving, so the response reports the transaction that
        ' holds the assignment.
        Dim lResult As Decimal
        Using lUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Execution)
            ' aObjectType is passed through as the repository's second argument and is not checked
            ' here.
            lUnitOfWork.PlateAssignProcedures.AssignSamples(aPlateId, aObjectType, aSamples)
            ' Unlike CreatePlate, this passes a name to SaveChanges, and so do the other assign
            ' actions.
            lUnitOfWork.SaveChanges("AssignSamplesToPlate", True)
            lResult = lUnitOfWork.FactorySession.TransactionId
        End Using
        Return Request.CreateResponse(HttpStatusCode.OK, New With {.TransactionId = lResult})
    End Function

    <HttpPost>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    <ActionExceptionMessage("AssignValidatedSamples")>
    Public Function AssignValidatedSamples(<FromUri> aPlateId As Decimal, <FromUri> aRowNumber As Decimal, <FromUri> aColumnNumber As Decimal, <FromBody> aSamples As List(Of SampleKeys)) As HttpResponseMessage
        Dim lTransactionId As Decimal
        Dim lAssignmentResult As SampleToPlateAssignmentValidation
        Using lUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Execution)
            ' The validation result is kept and returned next to the transaction id, so the client
            ' gets both in one response.
            lAssignmentResult = lUnitOfWork.PlateAssignProcedures.AssignValidatedSamples(aPlateId, aRowNumber, aColumnNumber, aSamples)
            lUnitOfWork.SaveChanges("AssignValidatedSamples", True)
            lTransactionId = lUnitOfWork.FactorySession.TransactionId
        End Using
        Return Request.CreateResponse(HttpStatusCode.OK, New With {.TransactionId = lTransactionId, .Validation = lAssignmentResult})
    End Function

    <HttpPost>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    <ActionExceptionMessage("AssignPlatesToRequest")>
    Public Function AssignPlatesToRequest(<FromUri> aRequestId As Decimal, <FromBody> Plates As List(Of PlateKeys)) As HttpResponseMessage
        Dim lResult As Decimal
        Using lUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Execution)
            ' Note that the argument order here is plates first, then request id, which is the
            ' reverse of this action's parameters.
            lUnitOfWork.PlateAssignProcedures.AssignPlatesToRequest(Plates, aRequestId)
            lUnitOfWork.SaveChanges("AssignPlatesToRequest", True)
            lResult = lUnitOfWork.FactorySession.TransactionId
        End Using
        Return Request.CreateResponse(HttpStatusCode.OK, New With {.TransactionId = lResult})
    End Function

    <HttpPost>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    <ActionExceptionMessage("CreateRequestAndAssignPlates")>
    Public Function CreateRequestAndAssignPlates(<FromUri> id As Decimal, <FromUri> version As Decimal, <FromBody> aPlates As List(Of PlateKeys)) As HttpResponseMessage
        Dim lTransactionId As Decimal
        Dim lShortDescription As String
        ' Uses the Finalization event manager, as the other create-and-assign actions do, rather
        ' than Execution.
        Using lUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Finalization)
            ' Creates the request with an empty filter list and Nothing for the last two
            ' arguments.
            Dim lRequest As RequestFullDTO = lUnitOfWork.Request.CreateRequest(id, version, New List(Of TaskFilterDTO), Nothing, Nothing)
            ' Saving here comes before assignment, so the new request is stored before plates are
            ' linked to lRequest.ID.Value.
            lUnitOfWork.SaveChanges(Nothing, True)
            lUnitOfWork.PlateAssignProcedures.AssignPlatesToRequest(aPlates, lRequest.ID.Value)
            ' A second save stores the assignments. The transaction id is read after both saves.
            lUnitOfWork.SaveChanges(Nothing, True)
            lTransactionId = lUnitOfWork.FactorySession.TransactionId
            ' ShortDescription is copied out before End Using disposes the unit of work, so the
            ' response can be built outside the block.
            lShortDescription = lRequest.ShortDescription
        End Using
        Return Request.CreateResponse(HttpStatusCode.OK, New With {.TransactionId = lTransactionId, .ShortDescription = lShortDescription})
    End Function

    <HttpPost>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    <ActionExceptionMessage("AssignRequestsToPlate")>
    Public Function AssignRequestsToPlate(<FromUri> aPlateId As Decimal, <FromBody> aRequests As List(Of RequestKeys)) As HttpResponseMessage
        Dim lTransactionId As Decimal
        Using lUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Execution)
            ' Request keys are assigned to the single plate aPlateId, which is the reverse
            ' direction of AssignPlatesToRequest.
            lUnitOfWork.PlateAssignProcedures.AssignRequests(aPlateId, aRequests)
            lUnitOfWork.SaveChanges("AssignRequestsToPlate", True)
            lTransactionId = lUnitOfWork.FactorySession.TransactionId
        End Using
        Return Request.CreateResponse(HttpStatusCode.OK, New With {.TransactionId = lTransactionId})
    End Function

    <HttpPost>
    <ActionExceptionMessage("RemoveSampleFromPlate")>
    Public Function RemoveSampleFromPlate(ByVal aPlateId As Decimal, ByVal aSampleId As Decimal) As HttpResponseMessage
        Dim lResult As Decimal
        Using lUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Execution)
            ' Goes through the Plate repository, not PlateAssignProcedures, unlike the other
            ' assign and remove actions.
            lUnitOfWork.Plate.RemoveSampleFromPlate(aPlateId, aSampleId)
            lUnitOfWork.SaveChanges("RemoveSampleFromPlate", True)
            lResult = lUnitOfWork.FactorySession.TransactionId
        End Using
        Return Request.CreateResponse(HttpStatusCode.OK, New With {.TransactionId = lResult})
    End Function

    <HttpPost>
    <ValidationResponseFilter>
    <ActionExceptionMessage("SubmitPlate")>
    Public Function Submit (<FromBody> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        ' A missing body gives an OK response with an empty array rather than an error.
        If aChangeSet Is Nothing Then
            Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, New List(Of ChangeSetEntry)().ToArray())
        End If
        ' Materialises the list once, so the entries changed in the loop are the same objects that
        ' are returned.
        Dim lChangeList As List(Of ChangeSetEntry) = aChangeSet.ToList()

        For Each lChangeSetEntry As ChangeSetEntry In lChangeList
            ' lResultPlate and lPlateToUpdate are two separate objects built from the same JSON.
            ' Only lPlateToUpdate goes through the update calls, so the untouched copy is the
            ' baseline for comparison.
            Dim lResultPlate As PlateFullDTO = JsonConvert.DeserializeObject(Of PlateFullDTO)(lChangeSetEntry.Entity.ToString(), JsonSerializerSettings.Settings)
            Dim lPlateToUpdate As PlateFullDTO = JsonConvert.DeserializeObject(Of PlateFullDTO)(lChangeSetEntry.Entity.ToString(), JsonSerializerSettings.Settings)
            ' The original entity uses SettingsWithoutValidation, while both current copies use
            ' Settings.
            Dim lPlateOriginal As PlateFullDTO = JsonConvert.DeserializeObject(Of PlateFullDTO)(lChangeSetEntry.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

            ' Each change-set entry gets its own unit of work and its own SaveChanges, so entries
            ' are saved one after another.
            Using lUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Execution)
                ' The required-comment check is done before UpdatePlate, and receives the plate's
                ' own ID.
                lUnitOfWork.Plate.CheckRequiredComments(lPlateToUpdate, lPlateToUpdate.ID)
                lUnitOfWork.Plate.UpdatePlate(lPlateToUpdate, lPlateOriginal)
                ' Sets the event manager type to Execution before saving, which is the same value
                ' the unit of work was created with.
                lUnitOfWork.EventManagerType = EventManagerType.Execution
                lUnitOfWork.SaveChanges(Nothing, True)
                ' Setting TransactionId on lPlateToUpdate makes it differ from lResultPlate, so it
                ' appears in the properties returned below.
                lPlateToUpdate.TransactionId = lUnitOfWork.FactorySession.TransactionId

                ' The entity is replaced with the properties that differ between the baseline copy
                ' and the updated plate. OriginalEntity is then cleared, so the response carries
                ' only that delta.
                lChangeSetEntry.Entity = ResponseHelper.GetUpdatedProperties(lResultPlate, lPlateToUpdate)
                lChangeSetEntry.OriginalEntity = Nothing
            End Using
        Next

        Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, lChangeList.ToArray())
    End Function

    <HttpPost>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    <ActionExceptionMessage("GetPlatesForSampleAssignment")>
    Public Function GetPlatesForSampleAssignment(<FromUri> aObjectType As String, <FromBody> sampleIdSets As List(Of SampleKeys)) As PlatesPlateTypes
        Using lUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Execution)
            ' Return inside Using gives back the repository result, and the unit of work is still
            ' disposed on exit.
            Return lUnitOfWork.PlateAssignProcedures.GetPlatesForSampleAssignment(aObjectType, sampleIdSets)
        End Using
    End Function

    <HttpPost>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    <ActionExceptionMessage("GetPlatesForMethodAssignment")>
    Public Function GetPlatesForMethodAssignment(<FromBody> methodIdSets As List(Of MethodKeys)) As PlatesPlateTypes
        Using lUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Execution)
            ' Method keys alone pick the plates. Unlike the sample variant, no object type is
            ' passed.
            Return lUnitOfWork.PlateAssignProcedures.GetPlatesForMethodAssignment(methodIdSets)
        End Using
    End Function

    <HttpPost>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    <ActionExceptionMessage("GetRequestsForPlateAssignment")>
    Public Function GetRequestsForPlateAssignment(<FromBody> plateIdSets As List(Of PlateKeys)) As RequestsAndRequestTypes
        Using lUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Execution)
            ' Looks the other way from GetPlatesForRequestAssignment: plate keys in, requests and
            ' request types out.
            Return lUnitOfWork.PlateAssignProcedures.GetRequestsForPlateAssignment(plateIdSets)
        End Using
    End Function

    <HttpPost>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    <ActionExceptionMessage("GetPlatesForRequestAssignment")>
    Public Function GetPlatesForRequestAssignment(<FromBody> requestIdSets As List(Of RequestKeys)) As PlatesPlateTypes
        Using lUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Execution)
            ' Request keys in, plates and plate types out, with the result returned as is.
            Return lUnitOfWork.PlateAssignProcedures.GetPlatesForRequestAssignment(requestIdSets)
        End Using
    End Function

    <HttpPost>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    <ActionExceptionMessage("GetSamplesForPlateAssignment")>
    Public Function GetSamplesForPlateAssignment(<FromUri> aPlateId As Decimal, <FromUri> aRowNumber As Decimal, <FromUri> aColumnNumber As Decimal) As SamplesToAssign
        Using lUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Execution)
            ' The row and column numbers go through unchanged to choose which samples can be
            ' assigned at that position.
            Return lUnitOfWork.PlateAssignProcedures.GetSamplesForPlateAssignment(aPlateId, aRowNumber, aColumnNumber)
        End Using
    End Function

    <HttpPost>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    <ActionExceptionMessage("CreatePlateAndAssignSamples")>
    Public Function CreatePlateAndAssignSamples(<FromUri> id As Decimal, <FromUri> version As Decimal, <FromUri> aObjectType As String, <FromBody> aSamples As List(Of SampleKeys)) As HttpResponseMessage
        Dim lTransactionId As Decimal
        Dim lShortDescription As String
        Using lUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Finalization)
            ' Creates the plate with Nothing for task type, task and filter, and saves it before
            ' assignment so that lPlate.ID.Value identifies a stored plate.
            Dim lPlate As PlateFullDTO = lUnitOfWork.Plate.CreatePlate(id, version, Nothing, Nothing, Nothing)
            lUnitOfWork.SaveChanges(Nothing, True)
            ' Samples are assigned in the same unit of work as the creation. The second save
            ' stores them.
            lUnitOfWork.PlateAssignProcedures.AssignSamples(lPlate.ID.Value, aObjectType, aSamples)
            lUnitOfWork.SaveChanges(Nothing, True)
            lTransactionId = lUnitOfWork.FactorySession.TransactionId
            lShortDescription = lPlate.ShortDescription
        End Using
        ' Reports the plate's ShortDescription so the client can refer to the plate it just
        ' created.
        Return Request.CreateResponse(HttpStatusCode.OK, New With {.TransactionId = lTransactionId, .ShortDescription = lShortDescription})
    End Function

    <HttpPost>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    <ActionExceptionMessage("CreatePlateAndAssignRequests")>
    Public Function CreatePlateAndAssignRequests(<FromUri> id As Decimal, <FromUri> version As Decimal, <FromBody> aRequests As List(Of RequestKeys)) As HttpResponseMessage
        Dim lTransactionId As Decimal
        Dim lShortDescription As String
        Using lUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Finalization)
            ' Same create, save, assign, save order as CreatePlateAndAssignSamples, but it assigns
            ' requests to the new plate.
            Dim lPlate As PlateFullDTO = lUnitOfWork.Plate.CreatePlate(id, version, Nothing, Nothing, Nothing)
            lUnitOfWork.SaveChanges(Nothing, True)
            lUnitOfWork.PlateAssignProcedures.AssignRequests(lPlate.ID.Value, aRequests)
            lUnitOfWork.SaveChanges(Nothing, True)
            lTransactionId = lUnitOfWork.FactorySession.TransactionId
            lShortDescription = lPlate.ShortDescription
        End Using
        ' Both values were copied before the unit of work was disposed, so the response is built
        ' after End Using.
        Return Request.CreateResponse(HttpStatusCode.OK, New With {.TransactionId = lTransactionId, .ShortDescription = lShortDescription})
    End Function

End Class
End Namespace
