' Serves request rows to a grid client. Get returns one page of headers, narrowed by filters,
' layout fields, workspaces, scanned elements and an expression. Submit applies attribute and
' info-field edits for the rows flagged for saving, commits once, and replaces each entry's entity
' with the result of ResponseHelper.GetUpdatedProperties. Failures in Get become an HTTP 500
' carrying the exception message.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Model
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnDSuiteBackend.Filters
Imports RnDSuiteBackend.Controllers

Namespace Global.RnDSuiteBackend.ODataControllers
Public Class RequestsController
    Inherits BaseController

    Public Function [Get](<FromUriAttribute()> filter As List(Of TaskFilterDTO), <FromUriAttribute()> scannedElements As Decimal(),
        <FromUriAttribute()> layoutFields As List(Of String), <FromUriAttribute()> workspaceIds As List(Of Decimal),
        <FromUriAttribute()> expression As String, <FromUriAttribute()> Optional workspaceId As Decimal? = Nothing) As ODataWrapper(Of RequestFullDTO)
        Try
            ' The optional workspaceId is passed on as Nothing when the query string does not
            ' supply it.
            Return CreateUnitOfWork.Requests.GetHeaders(filter.ToList, layoutFields, OrderBy, Skip, Take, scannedElements, workspaceIds, expression, workspaceId)
        Catch ex As Exception
            Log.Error($"GetRequests has failed!", ex)

            Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
        End Try
    End Function

    <HttpPost>
    <ValidationResponseFilter>
    <ActionExceptionMessage("Request save changes failed!")>
    Public Function Submit(<FromBody> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        ' A missing body gets a 200 with an empty array, and no unit of work is opened.
        If aChangeSet Is Nothing Then
            Return ControllerContext.Request.CreateResponse(Net.HttpStatusCode.OK, New List(Of ChangeSetEntry)().ToArray)
        End If

        Dim changeSets = aChangeSet.ToList
        Dim originalRequest As RequestGridRowDTO, modifiedRequest As RequestGridRowDTO, originalReqValuesRequest As RequestGridRowDTO
        Using uow = CreateUnitOfWork()
            Dim transactionId = uow.FactorySession.TransactionId

            For Each cs In changeSets
                ' The entity is deserialized twice, into two independent objects. This copy stays
                ' as received, while the modified copy may gain the transaction id, so the two can
                ' be compared afterwards.
                originalRequest = JsonConvert.DeserializeObject(Of RequestGridRowDTO)(cs.Entity.ToString, JsonSerializerSettings.Settings)
                modifiedRequest = JsonConvert.DeserializeObject(Of RequestGridRowDTO)(cs.Entity.ToString, JsonSerializerSettings.Settings)
                ' This is the client's pre-edit state, which the attribute and info-field updates
                ' use as the baseline for the change.
                originalReqValuesRequest = JsonConvert.DeserializeObject(Of RequestGridRowDTO)(cs.OriginalEntity.ToString, JsonSerializerSettings.Settings)

                ' Only flagged rows are written. Every row, flagged or not, still has its entity
                ' rebuilt below and its original values cleared.
                If modifiedRequest.ShouldSaveChanges Then
                    uow.RequestAttributes.UpdateAttributes(modifiedRequest, originalReqValuesRequest)
                    uow.RequestInfoField.UpdateInfoFields(modifiedRequest.InfoFields, originalReqValuesRequest.InfoFields)

                    modifiedRequest.TransactionId = transactionId
                End If

                cs.Entity = RnD.BusinessLayer.EF.Helpers.ResponseHelper.GetUpdatedProperties(originalRequest, modifiedRequest)
                cs.OriginalEntity = Nothing
            Next

            ' A single commit covers every flagged row, so the updates from the whole change set
            ' are saved together.
            uow.SaveChanges()
        End Using

        Return ControllerContext.Request.CreateResponse(Net.HttpStatusCode.OK, changeSets.ToArray)

    End Function

End Class
End Namespace
