' Web API endpoints for samples: a paged header query, batch fetches of child samples and
' sub-samples, and a save endpoint for grid edits. Each read creates its own unit of work with the
' sample event manager and passes the query-string or body values on to it. The batch endpoints
' catch failures per entry, so one bad request yields a result with Success False while the others
' still load. Submit applies every flagged change in one unit of work, saves once, and returns the
' change set.
Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.EF.Helpers
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common
Imports RnD.Common.Enums
Imports RnDSuiteBackend.Filters
Imports RnDSuiteBackend.Models
Imports System.Collections.Concurrent
Imports System.Net.Http
Imports System.Web.Http
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json

Namespace Global.RnDSuiteBackend.ODataControllers
Public Class SamplesController
    Inherits Controllers.BaseController

    Public Function [Get](<FromUri()> filter As List(Of TaskFilterDTO), _
                          <FromUri()> scannedElements As Decimal(), <FromUri()> layoutFields As List(Of String), <FromUri()> workspaceIds As List(Of Decimal), <FromUri()> expression As String, <FromUri()> Optional workspaceId As Decimal? = Nothing) _
                        As ODataWrapper(Of SampleFullDTO)

        ' Same logging and 500 handling as the other header queries; workspaceId is passed on as
        ' Nothing when the query string leaves it out.
        Try
            Return CreateUnitOfWork(EventManagerType.SampleEventManager).Samples.GetHeaders(filter.ToList, layoutFields, MyBase.OrderBy, MyBase.Skip, MyBase.Take, scannedElements, workspaceIds, expression, workspaceId)
        Catch ex As Exception
            Log.Error(String.Format("Get failed in SampleController!"), ex) ' this is not odata method removing it will cause errors
            Throw New HttpResponseException(Request.CreateResponse(Of String)(Net.HttpStatusCode.InternalServerError, ex.Message))
        End Try
    End Function

    <ActionExceptionMessage("GetSampleLists failed! ")>
    <HttpPost()>
    Public Function GetSampleLists(<FromBody> aListGets As ChildObjectListGets) As IQueryable(Of ChildObjectResponseDTO(Of SampleFullDTO))
        ' ConcurrentBag gives no ordering guarantee, so results need not follow request order;
        ' each one carries its request's Id for matching.
        Dim result As New ConcurrentBag(Of ChildObjectResponseDTO(Of SampleFullDTO))

        For Each listGet In aListGets.Requests
            Try
                ' A new unit of work is created for every entry in the batch.
                Dim samples = CreateUnitOfWork(EventManagerType.SampleEventManager).Samples.GetChildSamples(listGet.RequestId, listGet.LayoutFields) ' these are not children by ID but by tasklayout ID

                result.Add(New ChildObjectResponseDTO(Of SampleFullDTO) With {.Id = listGet.Id, .Result = samples, .Success = True})
            Catch e As Exception
                ' A failed entry is recorded with its exception instead of ending the loop, so
                ' later entries are still fetched.
                result.Add(New ChildObjectResponseDTO(Of SampleFullDTO) With {.Id = listGet.Id, .Success = False, .Exception = e})
            End Try
        Next

        Return result.AsQueryable()
    End Function

    <ActionExceptionMessage("GetSubSampleLists failed! ")>
    <HttpPost()>
    Public Function GetSubSampleLists(<FromBody> aListGets As ChildObjectListGets) As IQueryable(Of ChildObjectResponseDTO(Of SampleFullDTO))
        Dim result As New ConcurrentBag(Of ChildObjectResponseDTO(Of SampleFullDTO))

        ' Same pattern as GetSampleLists, but driven by aListGets.Samples and keyed by each
        ' entry's SampleId.
        For Each listGets In aListGets.Samples
            Try
                Dim listofChildren = CreateUnitOfWork(EventManagerType.SampleEventManager).Samples.GetSubSamples(listGets.SampleId, listGets.LayoutFields)

                result.Add(New ChildObjectResponseDTO(Of SampleFullDTO) With {.Id = listGets.Id, .Result = listofChildren, .Success = True})
            Catch e As Exception
                result.Add(New ChildObjectResponseDTO(Of SampleFullDTO) With {.Id = listGets.Id, .Success = False, .Exception = e})
            End Try
        Next

        Return result.AsQueryable()
    End Function

    <HttpPost()>
    <ValidationResponseFilter()>
    <ActionExceptionMessage("Samples save changes failed!")>
    Public Function Submit(<FromBody()> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        ' A missing body gives an OK response with an empty array rather than an error.
        If aChangeSet Is Nothing Then
            Return ControllerContext.Request.CreateResponse(Net.HttpStatusCode.OK, New List(Of ChangeSetEntry)().ToArray)
        End If

        ' Materialized once so the entries changed in the loop are the same objects returned at
        ' the end.
        Dim requestToUpdate = aChangeSet.ToList

        'Get colection of modified samples. This collection only holds modified Fields (only fields changed will be filled)
        Using aNewSampleUoW As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.SampleEventManager) 'EM type whatever, this will go through sampleFactory so type will be correct    

            ' Read once and stamped on every saved sample below.
            Dim tranId = aNewSampleUoW.FactorySession.TransactionId

            For Each item In requestToUpdate
                ' modifiedSample and DeSerializedSample are separate copies of the same JSON;
                ' DeSerializedSample goes through the updates and gets TransactionId, while
                ' modifiedSample keeps the submitted state for GetUpdatedProperties to compare
                ' against.
                Dim modifiedSample = JsonConvert.DeserializeObject(Of SampleGridRowDTO)(item.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
                Dim DeSerializedSample = JsonConvert.DeserializeObject(Of SampleGridRowDTO)(item.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
                ' The pre-edit state that each update method compares the new values with.
                Dim OriginalSample = JsonConvert.DeserializeObject(Of SampleGridRowDTO)(item.OriginalEntity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)

                ' Entries not flagged ShouldSaveChanges are left as sent and returned unchanged.
                If DeSerializedSample.ShouldSaveChanges = True Then
                    aNewSampleUoW.Sample().UpdateSampleStandardProperties(DeSerializedSample, OriginalSample)
                    aNewSampleUoW.SampleAttributes.UpdateAttributes(DeSerializedSample, OriginalSample)
                    aNewSampleUoW.SampleInfoField.UpdateInfoFields(DeSerializedSample.InfoFields, OriginalSample.InfoFields)
                    aNewSampleUoW.LocationLink.UpdateSamplesLocations(DeSerializedSample.LocationTypes.ToList(), OriginalSample.LocationTypes.ToList(), DeSerializedSample.ID)

                    DeSerializedSample.TransactionId = tranId

                    ' This is the only way to make dictionary with changes which is easily processed with low memory consumption.
                    Dim updatedProperties As Dictionary(Of String, Object) = ResponseHelper.GetUpdatedProperties(modifiedSample, DeSerializedSample)
                    ' The entry now carries only the changed properties, and the original is
                    ' dropped, which keeps the response small.
                    item.Entity = updatedProperties
                    item.OriginalEntity = Nothing
                End If
            Next

            ' All updates in the batch are saved in a single call after the loop; if it throws,
            ' the Using block still disposes the unit of work.
            aNewSampleUoW.SaveChanges(Nothing, True)
        End Using

        ' Returns the whole change set, saved and skipped entries alike.
        Return ControllerContext.Request.CreateResponse(Net.HttpStatusCode.OK, requestToUpdate.ToArray)
    End Function

End Class

End Namespace
