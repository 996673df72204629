' Exposes request records over ASP.NET Web API for reading details, info cards, fields,
' specifications and pivot tables, and for creating, copying, planning, updating, cancelling and
' assigning objects to requests. Every action gets a unit of work from CreateUnitOfWork, calls one
' business-layer service on it, and then disposes it, most often through a Using block. Writing
' actions commit with SaveChanges before returning. Many of them also stamp the session's
' TransactionId on the result or response so the client can relate the reply to the committed
' transaction.
Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports System.Web.Http.Cors
Imports System.Web.Http.OData
Imports System.Web.Http.OData.Query
Imports RDnL.Logger
Imports RnD.Common.Enums
Imports Microsoft.Web.Http.Data
Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Interfaces
Imports RnD.Common.Serialization
Imports RnD.Customizations.Interfaces.UIConfiguration
Imports RnD.BusinessLayer.EF.Helpers
Imports RnD.BusinessLayer.Interfaces.Extension.Presentation
Imports RnDSuiteBackend.Models
Imports RnD.BusinessLayer.Interfaces.Model.RnDSuiteGrid
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports System.Web.Http.ModelBinding
Imports RnD.Common


Namespace Global.RnDSuiteBackend.Controllers
    Public Class RequestController
        Inherits BaseController


#Region "Constructor"
        Public Sub New()
        End Sub
#End Region

#Region "Get"


        <Filters.ActionExceptionMessage("GetRequest")>
        Public Function GetRequest(ByVal id As Decimal) As RequestFullDTO
            ' The factory is disposed when the Using block exits, so the business-layer call has
            ' to produce its full DTO before that happens.
            Using lObjectFactory = CreateUnitOfWork()
                Return lObjectFactory.Request.GetFull(id)
            End Using
        End Function

        <Filters.ActionExceptionMessage("GetRequest")>
        Public Function GetRequestInfoDetailsLazy(ByVal id As Decimal) As RequestFullDTO
            Using lObjectFactory = CreateUnitOfWork()
                Return lObjectFactory.Request.GetInfoDetailsLazy(id)
            End Using
        End Function

        ''' <summary>
        ''' The failure label is shared with GetRequest, so errors from this action report under
        ''' that name.
        ''' </summary>
        <Filters.ActionExceptionMessage("GetRequest")>
        Public Function GetRequestInfoCards(ByVal id As Decimal) As IQueryable(Of InfoCardFullDTO)
            Using lObjectFactory = CreateUnitOfWork()
                ' ToList enumerates the info cards while the factory is still open. The Using
                ' block disposes the factory on return, so the caller receives an in-memory
                ' queryable rather than a query bound to a disposed unit of work.
                Return lObjectFactory.RequestInfoCards.GetLazy(id).ToList().AsQueryable()
            End Using
        End Function

        <Filters.ActionExceptionMessage("GetRequest")>
        Public Function GetRequestSpecifications(ByVal id As Decimal) As IQueryable(Of AssignedSpecificationDTO)
            Using lObjectFactory = CreateUnitOfWork()
                Dim specs = lObjectFactory.Request.GetAssignedSpecifications(id)
                Return specs.AsQueryable()
            End Using
        End Function

        <Filters.ActionExceptionMessage("GetRequestInfoFieldsLazy")>
        Public Function GetRequestInfoFieldsLazy(ByVal id As Decimal, ByVal infoCard As Decimal, ByVal infoCardNodeNumber As Decimal) As IQueryable(Of InfoFieldFullDTO)
            ' No Using block wraps this factory, so the returned queryable is not tied to a
            ' disposal that happens when the action returns. The trailing True is passed as it
            ' stands.
            Return CreateUnitOfWork().RequestInfoField.GetLazy(id, infoCard, infoCardNodeNumber, True)
        End Function

        <Filters.ActionExceptionMessage("GetRequestInfoDetails")>
        Public Function GetRequestInfoDetails(ByVal id As Decimal) As RequestFullDTO
            Using lObjectFactory = CreateUnitOfWork()
                Return lObjectFactory.Request.GetInfoDetails(id)
            End Using
        End Function

        <Filters.ActionExceptionMessage("GetRequestHeader")>
        Public Function GetRequestHeader(ByVal id As Nullable(Of Decimal)) As RequestHeaderDTO
            Using lObjectFactory = CreateUnitOfWork()
                ' The id is nullable, and it is passed on unchanged, null included.
                Return lObjectFactory.Request.GetHeader(id)
            End Using
        End Function

        <Filters.ActionExceptionMessage("CreateRequest")>
        Public Function PlanRequest(ByVal id As Decimal, ByVal version As Decimal, ByVal refdate As DateTime, ByVal number As Decimal) As List(Of RequestFullDTO)
            ' ReadWrite mode is requested here because planning writes data, and the SaveChanges
            ' call below commits it before the planned requests are returned.
            Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(DatabaseAccessMode.ReadWrite)
                Dim result = lObjectFactory.Request.PlanRequest(id, version, refdate, number)
                lObjectFactory.SaveChanges()
                Return result
            End Using
        End Function


        <HttpGet>
        <Filters.ActionExceptionMessage("CreateRequest")>
        Public Function CreateRequest(ByVal id As Decimal, ByVal version As Decimal, ByVal taskType As String, ByVal task As String, <FromUri> ByVal filter() As TaskFilterDTO, <FromUri> ByVal counter() As CreationCounterDTO) As List(Of RequestFullDTO)
            Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(DatabaseAccessMode.ReadWrite)
                Dim lCreationResult = New List(Of RequestFullDTO)
                Dim result As RequestFullDTO
                Dim bFirstCreated As Boolean = False
                ' Each counter entry asks for Counter copies of template ID and Version. For
                ' example, [{ID 5, Version 1, Counter 2}, {ID 7, Version 1, Counter 1}] creates
                ' three requests: two from 5 and one from 7, in that order. A Counter of 0 creates
                ' none for that entry.
                If counter IsNot Nothing AndAlso counter.Length > 0 Then
                    For Each creationcounter In counter
                        ' The loop variable is Decimal to match Counter. The bound is Counter - 1,
                        ' so exactly Counter iterations run.
                        For i As Decimal = 0 To creationcounter.Counter - 1
                            result = lObjectFactory.Request.CreateRequest(creationcounter.ID, creationcounter.Version, filter.ToList())
                            ' Every created request carries the transaction id of this one
                            ' session, because all of them are committed by the single SaveChanges
                            ' below.
                            result.TransactionId = lObjectFactory.FactorySession.TransactionId
                            lCreationResult.Add(result)
                        Next
                        ' This records whether any counter entry used the route id. It can only
                        ' become True when the counter array has entries.
                        If creationcounter.ID = id Then
                            bFirstCreated = True
                        End If
                    Next
                End If
                ' The single request from id and version is created only when counter is an empty
                ' array. In that case bFirstCreated is always False, so a non-empty counter never
                ' triggers this fallback.
                If Not bFirstCreated AndAlso counter.Length = 0 Then
                    result = lObjectFactory.Request.CreateRequest(id, version, filter.ToList())
                    result.TransactionId = lObjectFactory.FactorySession.TransactionId
                    lCreationResult.Add(result)
                End If
                ' All creations are committed together at the end. If an exception is thrown
                ' partway through, nothing from this call is saved.
                lObjectFactory.SaveChanges()
                Return lCreationResult
            End Using
        End Function


        <HttpGet>
        <Filters.ActionExceptionMessage("CopyRequest")>
        Public Function CopyRequest(ByVal id As Decimal) As RequestFullDTO
            Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(DatabaseAccessMode.ReadWrite)
                Dim result = lObjectFactory.Request.Copy(id)
                ' The transaction id is read before SaveChanges, so it names the session that
                ' commits the copy.
                result.TransactionId = lObjectFactory.FactorySession.TransactionId
                lObjectFactory.SaveChanges()
                Return result
            End Using
        End Function

        ''' <summary>
        ''' Access is gated by the AuthorizeByUserLicense attribute with the READ right before the
        ''' query runs.
        ''' </summary>
        <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.READ)>
        <Filters.ActionExceptionMessage("GetAssignableSamples")>
        Public Function GetAssignableSamples(ByVal id As Decimal) As IQueryable(Of AssignableSampleTypeDTO)
            Return CreateUnitOfWork().Request.GetAssignableSamples(id)
        End Function

        <Filters.ActionExceptionMessage("GetAssignableRequests")>
        Public Function GetAssignableRequests(ByVal id As Decimal, ByVal requestType As String) As IQueryable(Of AssignableRequestTemplateDTO)
            Return CreateUnitOfWork().Request.GetAssignableRequests(id, requestType)
        End Function

        <Filters.ActionExceptionMessage("GetRequestPivotTableHeader")>
        Public Function GetRequestPivotTableHeader(ByVal id As Decimal, ByVal aSkip As Integer, ByVal aTake As Integer) As RnDSuitePivotTableHeaderDTO
            ' aSkip and aTake are forwarded unchanged to page the pivot header columns.
            ' GetRequestPivotTableData below uses the same pair to page the data.
            Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork()
                Return lObjectFactory.PivotTable.GetHeaderDataSource(id, aSkip, aTake)
            End Using
        End Function

        <Filters.ActionExceptionMessage("GetRequestPivotTableData")>
        Public Function GetRequestPivotTableData(ByVal id As Decimal, ByVal aSkip As Integer, ByVal aTake As Integer) As PivotTableDataDTO
            Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork()
                Return lObjectFactory.PivotTable.GetDataSource(id, aSkip, aTake)
            End Using
        End Function

        <Filters.ActionExceptionMessage("GetRequestCustom")>
        Public Function GetRequestCustomHeader(ByVal id As Decimal) As List(Of RnDSuitePivotTableHeaderCellRowsDTO)
            ' Delegates to the private helper, which opens its own unit of work.
            Return GetHeaderItem(id)
        End Function

        <HttpPost>
        <Filters.ActionExceptionMessage("GetChildRequests failed! ")>
        Public Function GetChildRequestLists(<FromBody> ByVal aListGets As ChildObjectListGets) As IQueryable(Of ChildObjectResponseDTO(Of RequestFullDTO))
            Dim lResult As New List(Of ChildObjectResponseDTO(Of RequestFullDTO))
            ' Each lookup is wrapped in its own Try. A failing lookup adds an entry with Success
            ' False and the caught exception, and the remaining lookups still run.
            For Each oListGet In aListGets.Requests
                Try
                    Dim requests = New List(Of RequestFullDTO)
                    ' A lookup without RequestId skips the database and reports Success True with
                    ' an empty list.
                    If oListGet.RequestId.HasValue Then
                        ' A fresh unit of work is opened and disposed for each lookup, so no
                        ' factory state is shared between entries of the batch.
                        Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork()
                            requests = lObjectFactory.Requests.GetChildRequestHeaders(oListGet.RequestId, oListGet.LayoutFields)
                        End Using
                    End If


                    ' The caller's Id is echoed so the client can match each answer to its lookup.
                    ' ToList.AsQueryable yields an in-memory result after the factory is gone.
                    lResult.Add(New ChildObjectResponseDTO(Of RequestFullDTO) With {.Id = oListGet.Id, .Result = requests.ToList.AsQueryable, .Success = True})

                Catch eEx As Exception
                    lResult.Add(New ChildObjectResponseDTO(Of RequestFullDTO) With {.Id = oListGet.Id, .Success = False, .Exception = eEx})
                End Try
            Next

            Return lResult.AsQueryable
        End Function

        <HttpPost>
        <Filters.ActionExceptionMessage("AssignSamples")>
        Public Function AssignSamples(<FromUri> ByVal id As Decimal, <FromUri> ByVal taskType As String,
                                      <FromUri> ByVal task As String, <FromBody> ByVal aSampleTypes As AssignedSampleTypeDTO()) As HttpResponseMessage

            Dim lTransactionId As Decimal
            Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(DatabaseAccessMode.ReadWrite)
                ' The False argument is passed as it stands to the business layer.
                lObjectFactory.Request.AssignSamples(id, aSampleTypes, False)
                ' The transaction id is captured inside the Using block, because the factory and
                ' its session are unavailable once it ends.
                lTransactionId = lObjectFactory.FactorySession.TransactionId
                ' The string argument labels this save.
                lObjectFactory.SaveChanges("Assign Samples")
            End Using

            ' The response echoes the posted sample types along with the transaction id.
            Return Request.CreateResponse(HttpStatusCode.OK, New With {.Model = aSampleTypes, .TransactionId = lTransactionId})
        End Function

        <HttpPost>
        <Filters.ActionExceptionMessage("AssignRequests")>
        Public Function AssignRequests(<FromUri> ByVal id As Decimal, <FromUri> ByVal taskType As String,
                                      <FromUri> ByVal task As String, <FromBody> ByVal aRequestTemplates As AssignedRequestTemplateDTO()) As HttpResponseMessage

            Dim lTransactionId As Decimal
            Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(DatabaseAccessMode.ReadWrite)
                ' Same sequence as AssignSamples: assign, capture the transaction id, then commit
                ' with a labelled save.
                lObjectFactory.Request.AssignRequests(id, aRequestTemplates)
                lTransactionId = lObjectFactory.FactorySession.TransactionId
                lObjectFactory.SaveChanges("Assign Requests")
            End Using

            Return Request.CreateResponse(HttpStatusCode.OK, New With {.Model = aRequestTemplates, .TransactionId = lTransactionId})
        End Function


        <HttpPost>
        <Filters.ActionExceptionMessage("UpdatePivotTable")>
        Public Function UpdatePivotTable(<FromUri> ByVal id As Decimal, <FromBody> ByVal aModel As PivotTableSavableDataDTO) As HttpResponseMessage
            ' A missing model, missing rows, or an empty row list returns Nothing without opening
            ' a unit of work or saving anything.
            If aModel Is Nothing OrElse aModel.Rows Is Nothing OrElse aModel.Rows.Count = 0 Then Return Nothing
            Dim lTransactionId As Decimal
            Using lObjectFactory = CreateUnitOfWork()
                lObjectFactory.PivotTable.Update(aModel)
                lObjectFactory.SaveChanges("SavePivotTable")
                ' Unlike the assign actions, this one reads the transaction id after SaveChanges.
                lTransactionId = lObjectFactory.FactorySession.TransactionId
            End Using

            Return Request.CreateResponse(HttpStatusCode.OK, New With {.TransactionId = lTransactionId})
        End Function
#End Region

#Region "Set"

        ''' <summary>
        ''' Applies client-side change-set entries to requests and replies with only the properties
        ''' the server changed.
        ''' </summary>
        <HttpPost>
        <Filters.ActionExceptionMessage("SubmitRequest")>
        Public Function Submit(<FromBody> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage

            Dim lChangeSet = aChangeSet.ToList
            ' An empty change set is answered with an empty array and OK, without opening a unit
            ' of work.
            If lChangeSet.Count = 0 Then
                'empty changeset no need to do something
                Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, New List(Of ChangeSetEntry)().ToArray)
            End If

            Using lObjectFactory = CreateUnitOfWork()
                For Each lChangeSetEntry In lChangeSet
                    ' Entity is deserialized twice into separate objects. This first copy stays
                    ' untouched as the baseline for the diff below, while the second copy is the
                    ' one the business layer validates and mutates.
                    Dim lDeserializedOriginalRequest = JsonConvert.DeserializeObject(Of RequestFullDTO)(lChangeSetEntry.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
                    Dim lDeserializedUpdatedRequest = JsonConvert.DeserializeObject(Of RequestFullDTO)(lChangeSetEntry.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
                    ' The client's original entity is parsed with the non-validating settings and
                    ' serves as the old state passed to UpdateRequest.
                    Dim lOldRequest = JsonConvert.DeserializeObject(Of RequestFullDTO)(lChangeSetEntry.OriginalEntity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)
                    ' Required comments are checked on the incoming state, using that object's own
                    ' ID, before UpdateRequest runs.
                    lObjectFactory.Request.CheckRequiredComments(lDeserializedUpdatedRequest, lDeserializedUpdatedRequest.ID)

                    lObjectFactory.Request.UpdateRequest(lDeserializedUpdatedRequest, lOldRequest)
                    lDeserializedUpdatedRequest.TransactionId = lObjectFactory.FactorySession.TransactionId

                    ' Entity is replaced with the difference between the untouched copy and the
                    ' updated one, so the client receives server-side changes such as the
                    ' transaction id. OriginalEntity is cleared on the next line so it is not sent
                    ' back.
                    lChangeSetEntry.Entity = ResponseHelper.GetUpdatedProperties(lDeserializedOriginalRequest, lDeserializedUpdatedRequest)
                    lChangeSetEntry.OriginalEntity = Nothing

                Next

                ' One SaveChanges after the loop commits every entry together. An exception on any
                ' entry skips the save for the whole change set.
                lObjectFactory.SaveChanges()
            End Using

            Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, lChangeSet.ToArray())
        End Function

        <HttpPost>
        Public Function Cancel(<FromBody> ByVal aRequestID As Nullable(Of Decimal)) As RequestHeaderDTO
            Dim result As RequestHeaderDTO = Nothing
            Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork()
                ' The header is fetched before Cancel runs, and that fetched header is what the
                ' action returns.
                result = lObjectFactory.Request.GetHeader(aRequestID)
                lObjectFactory.Request.Cancel(aRequestID)
                lObjectFactory.SaveChanges()
            End Using

            Return result
        End Function
        <HttpPost>
        Public Function AssignPhantomObjectToRequest(<FromUri> ByVal aId As Decimal, <FromUri> ByVal aObjectType As ObjectType, <FromBody> ByVal aObjects As List(Of GenericDTOKeys)) As HttpResponseMessage
            Dim result As AssignObjectToRequestResponseDTO = Nothing
            Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork()
                ' The service builds the response DTO from the posted keys. It is returned only
                ' after SaveChanges has committed the assignment.
                result = lObjectFactory.Request.AssignPhantomObjectToRequest(aId, aObjectType, aObjects)
                lObjectFactory.SaveChanges()
            End Using
            Return Request.CreateResponse(HttpStatusCode.OK, result)
        End Function

        <HttpPost>
        Public Function AssignObjectToRequest(<FromUri> ByVal aId As Decimal, <FromUri> ByVal aObjectType As ObjectType, <FromBody> ByVal aObjects As List(Of GenericDTOKeys)) As HttpResponseMessage
            Dim result As AssignObjectToRequestResponseDTO = Nothing
            Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork()
                ' Same shape as the phantom variant, but it calls AssignObjectToRequest.
                result = lObjectFactory.Request.AssignObjectToRequest(aId, aObjectType, aObjects)
                lObjectFactory.SaveChanges()
            End Using
            Return Request.CreateResponse(HttpStatusCode.OK, result)
        End Function

        <HttpPost>
        Public Function RemoveAssignedSpecFromRequest(<FromUri> ByVal aId As Decimal, <FromUri> ByVal aObjectId As Decimal, <FromUri> ByVal aObjectVersion As Decimal, <FromUri> ByVal aDescription As String) As HttpResponseMessage
            Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork()
                ' The specification is identified by object id plus version, and aDescription is
                ' passed along with them. Success is reported as OK with an empty string body.
                lObjectFactory.Request.RemoveAssignedSpecification(aId, aObjectId, aObjectVersion, aDescription)
                lObjectFactory.SaveChanges()
            End Using

            Return Request.CreateResponse(HttpStatusCode.OK, "")
        End Function

        <HttpPost>
        Public Function RemoveAssignedObject(<FromUri> ByVal aId As Decimal, <FromUri> ByVal aObjectType As ObjectType, <FromUri> ByVal aObjectId As Decimal, <FromUri> ByVal aDescription As String) As HttpResponseMessage
            Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork()
                ' The removal is identified by object type and id rather than by version. The
                ' response body is an empty string, as in RemoveAssignedSpecFromRequest.
                lObjectFactory.Request.RemoveAssignedObject(aId, aObjectType, aObjectId, aDescription)
                lObjectFactory.SaveChanges()
            End Using
            Return Request.CreateResponse(HttpStatusCode.OK, "")
        End Function

        <HttpPost>
        Public Function GetRequestTemplateTypeDescription(<FromBody> ByVal aRequestTemplateType As String) As String
            Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork()
                ' Any failure is logged, then turned into an HttpResponseException carrying a 500
                ' status and the exception message. Rethrowing it this way makes Web API send that
                ' response instead of treating the error as unhandled.
                Try
                    Return lObjectFactory.Request.GetRequestTemplateTypeDescription(aRequestTemplateType)
                Catch ex As Exception
                    Log.Error("Failed to retrieve the requested RequestTemplateTypeDescription", ex)
                    Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
                End Try
            End Using
        End Function
#End Region

#Region "Helper"

        ''' <summary>
        ''' Opens and disposes its own unit of work, so GetRequestCustomHeader needs no factory of
        ''' its own.
        ''' </summary>
        Private Function GetHeaderItem(ByVal aId As Decimal) As List(Of RnDSuitePivotTableHeaderCellRowsDTO)
            Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork()
                Return lObjectFactory.Request.GetHeaderItem(aId)
            End Using
        End Function

#End Region


    End Class
End Namespace
