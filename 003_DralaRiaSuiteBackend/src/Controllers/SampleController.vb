' Exposes sample operations as Web API actions. Each action gets a business-object factory from
' CreateUnitOfWork, inherited from BaseController, calls one of its sample-related members and
' returns DTOs or an HttpResponseMessage. Read actions return the result from inside a Using
' block. Write actions open the factory, call the business method and then SaveChanges, often with
' a comment text. Most copy FactorySession.TransactionId onto the result so the response carries
' the id of that transaction. Submit handles a change set of serialized samples, using one factory
' per entry, and sends back only the properties the server changed.
Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports System.Web.Http.Results
Imports RnDSuiteBackend.RnDSuiteBackend

Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnDSuiteBackend.Filters
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnD.BusinessLayer.EF.Helpers
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces
Imports RnD.Common.Enums

Namespace Global.RnDSuiteBackend.Controllers

    Public Class SampleController
        Inherits BaseController

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Loads the full sample DTO by id through Sample.GetFull; the factory is disposed when the
        ''' Using block ends, after the DTO has been produced.
        ''' </summary>
        <ActionExceptionMessage("GetSample")>
        Function GetSample(ByVal id As Decimal) As SampleFullDTO
            Using factory As IBusinessObjectFactory = CreateUnitOfWork()
                Return factory.Sample.GetFull(id)
            End Using

        End Function

        ''' <summary>
        ''' Same lookup by id as GetSample, but through the GetLazy variant of the business layer,
        ''' returning the same DTO type.
        ''' </summary>
        <ActionExceptionMessage("GetFullSample")>
        Function GetSampleLazy(ByVal id As Decimal) As SampleFullDTO
            Using factory As IBusinessObjectFactory = CreateUnitOfWork()
                Return factory.Sample.GetLazy(id)
            End Using

        End Function
        <ActionExceptionMessage("GetSampleAndAttributes")>
        Function GetSampleAndAttributes(ByVal id As Decimal) As SampleFullDTO
            Using factory As IBusinessObjectFactory = CreateUnitOfWork()
                Return factory.Sample.GetSampleAndAttributes(id)
            End Using

        End Function

        <ActionExceptionMessage("GetSampleHeader")>
        Function GetSampleHeader(ByVal id As Decimal) As SampleFullDTO
            Using factory As IBusinessObjectFactory = CreateUnitOfWork()
                Return factory.Sample.GetHeader(id)
            End Using

        End Function

        ''' <summary>
        ''' The filter array is bound from the query string and converted to a list for
        ''' Samples.GetHeaders; GetRequestSamples below calls an overload of the same method with a
        ''' single id instead.
        ''' </summary>
        <ActionExceptionMessage("GetSamples")>
        Function GetSamples(<FromUriAttribute()> ByVal filter() As TaskFilterDTO) As IQueryable(Of SampleHeaderDTO)
            Using factory As IBusinessObjectFactory = CreateUnitOfWork()
                Return factory.Samples.GetHeaders(filter.ToList)
            End Using
        End Function

        <ActionExceptionMessage("GetSamples")>
        Function GetSampleInfoCards(ByVal id As Decimal) As SampleFullDTO
            Using factory As IBusinessObjectFactory = CreateUnitOfWork()
                Return factory.Sample.GetSampleInfoCards(id)
            End Using
        End Function

        ''' <summary>
        ''' Returns the info cards of a sample as a query, whereas GetSampleInfoCards returns them
        ''' inside a sample DTO.
        ''' </summary>
        <ActionExceptionMessage("GetSampleInfoCards")>
        Function GetSampleInfoCardsLazy(ByVal id As Decimal) As IQueryable(Of InfoCardFullDTO)
            Using factory As IBusinessObjectFactory = CreateUnitOfWork()
                Return factory.SampleInfoCards.GetLazy(id)
            End Using
        End Function

        ''' <summary>
        ''' Info fields are located by three keys passed through unchanged: the sample id, the info
        ''' card and the info card's node number.
        ''' </summary>
        <ActionExceptionMessage("GetSampleInfoFields")>
        Function GetSampleInfoFieldsLazy(ByVal id As Decimal, ByVal infoCard As Decimal, ByVal infoCardNodeNumber As Decimal) As IQueryable(Of InfoFieldFullDTO)
            Using factory As IBusinessObjectFactory = CreateUnitOfWork()
                Return factory.SampleInfoField.GetLazy(id, infoCard, infoCardNodeNumber)
            End Using
        End Function

        <ActionExceptionMessage("GetRequestSamples")>
        Function GetRequestSamples(ByVal id As Decimal) As IQueryable(Of SampleHeaderDTO)
            Using factory As IBusinessObjectFactory = CreateUnitOfWork()
                Return factory.Samples.GetHeaders(id)
            End Using

        End Function

        ''' <summary>
        ''' Creates samples inside one read-write unit of work and persists them with a single
        ''' SaveChanges, so every created sample carries the same TransactionId. With counter
        ''' entries, each entry creates its own samples from its ID and Version; id and version are
        ''' used only when counter is missing or empty.
        ''' </summary>
        <ActionExceptionMessage("CreateSample")>
        <HttpGet()>
        Function CreateSample(ByVal id As Decimal, version As Decimal, taskType As String, task As String, <FromUriAttribute()> ByVal filter() As TaskFilterDTO, <FromUriAttribute()> ByVal counter() As CreationCounterDTO) As List(Of SampleFullDTO)
            Using factory As IEventAwareObjectFactory = CreateUnitOfWork(DatabaseAccessMode.ReadWrite)
                Dim result As List(Of SampleFullDTO) = New List(Of SampleFullDTO)
                ' The filter list is built once and passed to every Create call, so all samples in
                ' one request get the same filter.
                Dim paramFilter = filter.ToList

                Dim sample As SampleFullDTO
                Dim isBaseIdExistsInCounter As Boolean = False
                If Not counter Is Nothing AndAlso counter.Length() > 0 Then

                    For Each countItem In counter
                        ' A Counter of 3 gives iterCount 2 and passes 0, 1 and 2, which creates
                        ' three samples; a Counter of 0 gives -1, and the inner loop never runs.
                        Dim iterCount = countItem.Counter - 1
                        For iter = 0 To iterCount
                            sample = factory.Sample.Create(countItem.ID, countItem.Version, paramFilter)
                            sample.TransactionId = factory.FactorySession.TransactionId
                            result.Add(sample)
                        Next
                        ' The flag can only become True when counter has entries, and the
                        ' condition below also requires counter to be Nothing or empty, so the
                        ' fallback runs exactly when no counter entries were sent.
                        If countItem.ID = id Then isBaseIdExistsInCounter = True

                    Next
                End If
                ' Example: counters {ID 5, Version 1, Counter 2} and {ID 7, Version 3, Counter 1}
                ' yield three samples, the last created from ID 7, and id is ignored; with no
                ' counters, one sample is created from id and version.
                If isBaseIdExistsInCounter = False AndAlso (counter Is Nothing OrElse counter.Length() = 0) Then
                    sample = factory.Sample.Create(id, version, paramFilter)
                    sample.TransactionId = factory.FactorySession.TransactionId
                    result.Add(sample)
                End If

                factory.SaveChanges()

                ' Only the last sample created has its attribute, location type and info card
                ' lists emptied. The other entries in result keep theirs. Counters of zero create
                ' none, and the list comes back empty.
                If sample IsNot Nothing Then
                    sample.Attributes = New List(Of AttributeDTO)()
                    sample.LocationTypes = New List(Of LocationTypeDTO)()
                    sample.InfoCards = New List(Of InfoCardFullDTO)()
                End If
                Return result
            End Using
        End Function

        ''' <summary>
        ''' Plans samples for id and version from refdate and number, passing Nothing as the last
        ''' argument, then saves; the returned list comes straight from the business layer and gets
        ''' no TransactionId here.
        ''' </summary>
        <ActionExceptionMessage("PlanSample")>
        <HttpGet()>
        Function PlanSample(ByVal id As Decimal, version As Decimal, refdate As DateTime, number As Decimal) As List(Of SampleFullDTO)
            Using factory As IEventAwareObjectFactory = CreateUnitOfWork(DatabaseAccessMode.ReadWrite)

                Dim result As List(Of SampleFullDTO) = factory.Sample.PlanSample(id, version, refdate, number, Nothing)
                factory.SaveChanges()

                Return result
            End Using
        End Function

        ''' <summary>
        ''' Creates one sample with the same sample type as sample id, for the given task type and
        ''' task id; the transaction id is stamped before the save, as in CreateSample.
        ''' </summary>
        <ActionExceptionMessage("CreateSampleWithSameSampleType")>
        <HttpGet()>
        Function CreateSampleWithSameSampleType(ByVal id As Decimal, taskType As String, taskId As String) As SampleFullDTO
            Using factory As IEventAwareObjectFactory = CreateUnitOfWork(DatabaseAccessMode.ReadWrite)
                Dim sample As SampleFullDTO = factory.Sample.CreateSampleWithSameSampleType(id, taskType, taskId)
                sample.TransactionId = factory.FactorySession.TransactionId


                factory.SaveChanges()
                Return sample
            End Using
        End Function

        ''' <summary>
        ''' Copies sample id into a new sample in a read-write unit of work and returns the copy
        ''' stamped with the transaction id.
        ''' </summary>
        <ActionExceptionMessage("CopySample")>
        <HttpGet()>
        Function CopySample(ByVal id As Decimal) As SampleFullDTO
            Using factory As IEventAwareObjectFactory = CreateUnitOfWork(DatabaseAccessMode.ReadWrite)
                Dim sample As SampleFullDTO = factory.Sample.Copy(id)
                sample.TransactionId = factory.FactorySession.TransactionId

                factory.SaveChanges()
                Return sample
            End Using
        End Function

        <ActionExceptionMessage("GetSampleParameterGroups")>
        Function GetParameterGroups(ByVal id As Decimal) As IEnumerable(Of MixedParameterGroupDTO)
            Using factory As IEventAwareObjectFactory = CreateUnitOfWork()
                ' ToList materializes the mixed parameter groups before the factory is disposed at
                ' the end of the Using block.
                Return factory.SampleParameterGroups.GetMixedDtos(id).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Requires the APPLIC.READ functional right through AuthorizeByUserLicense and opens a
        ''' unit of work with EventManagerType.None before querying the assignable sample types of
        ''' id.
        ''' </summary>
        <ActionExceptionMessage("GetAssignableSamples")>
        <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.READ)>
        Function GetAssignableSamples(ByVal id As Decimal) As IQueryable(Of AssignableSampleTypeDTO)
            Return CreateUnitOfWork(EventManagerType.None).Sample.GetAssignableSamples(id)
        End Function

        <ActionExceptionMessage("AssignSamples")>
        <HttpPost()>
        Function AssignSamples(<FromUri()> ByVal id As Decimal, <FromBody()> ByVal aSampleTypes As AssignedSampleTypeDTO()) As Net.Http.HttpResponseMessage
            ' Declared outside the Using block so the transaction id is still available after the
            ' factory is disposed, when the response is built.
            Dim ltransactionId As Decimal

            Using factory As IEventAwareObjectFactory = CreateUnitOfWork(DatabaseAccessMode.ReadWrite)
                factory.Sample.AssignSamples(id, aSampleTypes)
                ltransactionId = factory.FactorySession.TransactionId
                factory.SaveChanges("Assign Samples")
            End Using
            ' The response echoes the posted sample types as Model, together with the transaction
            ' id captured before SaveChanges.
            Return Request.CreateResponse(Net.HttpStatusCode.OK, New With {.Model = aSampleTypes, .TransactionId = ltransactionId})
        End Function

        ''' <summary>
        ''' Assigns the posted object keys to sample aId in a factory opened with the default access
        ''' mode, saves, and returns the business layer's response DTO with status 200.
        ''' </summary>
        <ActionExceptionMessage("AssignObjectToSample")>
        <HttpPost()>
        Function AssignObjectToSample(<FromUri()> ByVal aId As Decimal, <FromBody()> ByVal aObjects As List(Of GenericDTOKeys)) As Net.Http.HttpResponseMessage
            Dim lResult As AssignObjectToSampleResponseDTO
            Using factory As IEventAwareObjectFactory = CreateUnitOfWork()
                lResult = factory.Sample.AssignObjectToSample(aId, aObjects)

                factory.SaveChanges()
            End Using

            Return Request.CreateResponse(Net.HttpStatusCode.OK, lResult)
        End Function

        ''' <summary>
        ''' Removes the assigned object identified by aObjectId and aDescription from sample aId;
        ''' all three values come from the query string, and the body of the 200 response is an
        ''' empty string.
        ''' </summary>
        <ActionExceptionMessage("RemoveAssignedObject")>
        <HttpPost()>
        Function RemoveAssignedObject(<FromUri()> ByVal aId As Decimal, <FromUri()> ByVal aObjectId As Decimal, <FromUri()> ByVal aDescription As String) As Net.Http.HttpResponseMessage
            Using factory As IEventAwareObjectFactory = CreateUnitOfWork()
                factory.Sample.RemoveAssignedSample(aId, aObjectId, aDescription)

                factory.SaveChanges()
            End Using

            Return Request.CreateResponse(Net.HttpStatusCode.OK, "")
        End Function

        ''' <summary>
        ''' Each inner collection of the posted nested collection is passed separately to
        ''' AssignParameterProfiles. All of them are committed by one SaveChanges call with a fixed
        ''' text, and the response carries only the transaction id.
        ''' </summary>
        <ActionExceptionMessage("AssignParameterGroups")>
        <HttpPost()>
        Function AssignParameterGroups(<FromBody()> aMixParameterGroups As IEnumerable(Of IEnumerable(Of MixedParameterGroupDTO))) As Net.Http.HttpResponseMessage
            Dim lTransactionId As Decimal
            Using factory As IEventAwareObjectFactory = CreateUnitOfWork(DatabaseAccessMode.ReadWrite)
                Dim lParameterGroupFactory = factory.Sample
                For Each iMixedParameterGroup In aMixParameterGroups
                    lParameterGroupFactory.AssignParameterProfiles(iMixedParameterGroup)
                Next
                lTransactionId = factory.FactorySession.TransactionId
                factory.SaveChanges("Assign ParameterGroups!")
            End Using
            Return Request.CreateResponse(Net.HttpStatusCode.OK, New With {.TransactionId = lTransactionId})
        End Function

        ''' <summary>
        ''' The three reanalysis actions follow the same order. Each rejects the request when a
        ''' comment is required for its Status and LifeCycle but is empty or whitespace, then
        ''' reanalyses. It saves with the given comment or a generated description and finally
        ''' attaches the transaction id.
        ''' </summary>
        <ActionExceptionMessage("ReanalyseMethod")>
        <HttpPost()>
        Function ReanalyseMethod(<FromBody()> aMethod As MethodFullDTO) As MethodHeaderDTO
            ' This check runs before CreateUnitOfWork is called, so a method without an execution
            ' start date is rejected before any factory exists.
            If aMethod.ExecutionStartDate Is Nothing Then
                Throw New BusinessException("Method has no execution start date, reanalysis will not happen.")
            End If

            Using factory As IEventAwareObjectFactory = CreateUnitOfWork()
                If String.IsNullOrWhiteSpace(aMethod.Comment) AndAlso factory.Comment.IsCommentRequiredForReanalysis(aMethod.Status, aMethod.LifeCycle) Then
                    Throw New BusinessException("This reanalysis operation requires a comment which was not provided.")
                End If

                Dim lResultMethod = factory.SampleParameterMethods.ReanalyseMethod(aMethod)

                ' Only a comment of Nothing triggers the generated text; an empty or whitespace
                ' comment, allowed when no comment is required, is passed to SaveChanges as it is.
                Dim lCommentText As String = If(aMethod.Comment IsNot Nothing, aMethod.Comment, String.Format("Reanalysis of Method ""{0}"" with Parameter id '{1}' and Parameter Group id ""{2}"".",
                                                                                         aMethod.ShortDescription, aMethod.Parameter, aMethod.ParameterGroup))
                factory.SaveChanges(lCommentText)

                ' Here TransactionId is read after SaveChanges, whereas the create and assign
                ' actions read it before saving.
                lResultMethod.TransactionId = factory.FactorySession.TransactionId

                Return lResultMethod
            End Using
        End Function

        <ActionExceptionMessage("ReanalyseParameter")>
        <HttpPost()>
        Function ReanalyseParameter(<FromBody()> aParameter As ParameterFullDTO) As ParameterHeaderDTO
            Using factory As IEventAwareObjectFactory = CreateUnitOfWork()
                If String.IsNullOrWhiteSpace(aParameter.Comment) AndAlso factory.Comment.IsCommentRequiredForReanalysis(aParameter.Status, aParameter.LifeCycle) _
                Then
                    Throw New BusinessException("This reanalysis operation requires a comment which was not provided.")
                End If
                factory.SampleParameters.ReanalyseParameter(aParameter)

                Dim lCommentText As String = If(aParameter.Comment IsNot Nothing, aParameter.Comment, String.Format("Reanalysis of Parameter ""{0}"" from Parameter Group ""{1}"".",
                                                                                         aParameter.Description, aParameter.ParameterGroupShortDescription))
                factory.SaveChanges(lCommentText)

                ' The value returned by ReanalyseParameter is not used; the parameter is reloaded
                ' after the save by sample, group, group node, parameter and parameter node, and
                ' that header is what is returned.
                Dim lResultParameter = factory.SampleParameters.GetAll(aParameter.Sample, aParameter.ParameterGroup, aParameter.ParameterGroupNode,
                                              aParameter.Parameter, aParameter.ParameterNode)

                lResultParameter.TransactionId = factory.FactorySession.TransactionId

                Return lResultParameter
            End Using
        End Function

        <ActionExceptionMessage("ReanalyseParameterGroup")>
        <ValidationResponseFilter>
        <HttpPost()>
        Function ReanalyseParameterGroup(<FromBody()> aParameterGroup As ParameterGroupFullDTO) As ParameterGroupFullDTO
            Using factory As IEventAwareObjectFactory = CreateUnitOfWork()
                If String.IsNullOrWhiteSpace(aParameterGroup.Comment) AndAlso factory.Comment.IsCommentRequiredForReanalysis(aParameterGroup.Status, aParameterGroup.LifeCycle) Then
                    Throw New BusinessException("This reanalysis operation requires a comment which was not provided.")
                End If
                Dim lResultParameterGroup = factory.SampleParameterGroups.ReanalyseParameterGroup(aParameterGroup)

                Dim lCommentText As String = If(aParameterGroup.Comment IsNot Nothing, aParameterGroup.Comment, String.Format("Reanalysis of Parameter Group ""{0}"".",
                                                                                         aParameterGroup.Description))
                factory.SaveChanges(lCommentText)

                ' The reanalysed group is reloaded after the save by listing all groups of its
                ' sample and taking the first with the same ParameterGroup and ParameterGroupNode.
                lResultParameterGroup = factory.SampleParameterGroups.GetAll(lResultParameterGroup.SampleId).Where(Function(paramGroup) paramGroup.ParameterGroup = lResultParameterGroup.ParameterGroup AndAlso paramGroup.ParameterGroupNode = lResultParameterGroup.ParameterGroupNode).FirstOrDefault()
                lResultParameterGroup.TransactionId = factory.FactorySession.TransactionId

                Return lResultParameterGroup
            End Using
        End Function

        <ActionExceptionMessage("SubmitSample")>
        <ValidationResponseFilter>
        <HttpPost()>
        Function Submit(<FromBody> aChangeSet As IEnumerable(Of ChangeSetEntry)) As Net.Http.HttpResponseMessage
            ' A missing change set yields an empty array with status 200 rather than an error.
            If aChangeSet Is Nothing Then Return Request.CreateResponse(Net.HttpStatusCode.OK, New List(Of ChangeSetEntry)().ToArray)
            Dim sampleChangeSet = aChangeSet.ToList
            For Each changeEntry As ChangeSetEntry In sampleChangeSet
                ' Entity is deserialized twice so the server copy can be changed by UpdateSample
                ' while the client copy keeps the values as sent; GetUpdatedProperties later
                ' compares the two. OriginalEntity is read with the settings that skip validation.
                Dim sampleClientDTO = JsonConvert.DeserializeObject(Of SampleFullDTO)(changeEntry.Entity.ToString, JsonSerializerSettings.Settings)
                Dim sampleServerDTO = JsonConvert.DeserializeObject(Of SampleFullDTO)(changeEntry.Entity.ToString, JsonSerializerSettings.Settings)
                Dim originalEntity = JsonConvert.DeserializeObject(Of SampleFullDTO)(changeEntry.OriginalEntity.ToString, JsonSerializerSettings.SettingsWithoutValidation)

                ' Each entry gets its own unit of work and its own SaveChanges, so entries are
                ' saved one at a time, in the order of the change set.
                Using factory As IEventAwareObjectFactory = CreateUnitOfWork()
                    ' Required comments are checked on the incoming sample before UpdateSample
                    ' applies it against the original entity.
                    factory.Sample.CheckRequiredComments(sampleServerDTO, sampleServerDTO.ID)
                    factory.Sample.UpdateSample(sampleServerDTO, originalEntity)

                    ' The event manager is switched off after the update and before the save.
                    factory.EventManagerType = EventManagerType.None

                    factory.SaveChanges()

                    sampleServerDTO.TransactionId = factory.FactorySession.TransactionId
                    ' The posted entity is replaced by the result of GetUpdatedProperties, so each
                    ' returned entry carries that result instead of the full sample.
                    changeEntry.Entity = ResponseHelper.GetUpdatedProperties(sampleClientDTO, sampleServerDTO)
                    'not to send back to client
                    changeEntry.OriginalEntity = Nothing
                End Using

            Next
            Return Request.CreateResponse(Net.HttpStatusCode.OK, sampleChangeSet.ToArray)
        End Function

        ''' <summary>
        ''' Requires APPLIC.READ; the header is fetched before Cancel and SaveChanges run, and that
        ''' header is what is returned, without a TransactionId.
        ''' </summary>
        <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.READ)>
        <HttpPost()>
        Function Cancel(<FromBody()> aSampleID As Decimal?) As SampleHeaderDTO
            Dim lSample As SampleHeaderDTO = Nothing
            Using factory As IEventAwareObjectFactory = CreateUnitOfWork()
                lSample = factory.Sample.GetHeader(aSampleID)
                factory.Sample.Cancel(aSampleID)
                factory.SaveChanges()
            End Using
            Return lSample
        End Function
    End Class
End Namespace
