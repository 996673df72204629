' Exposes plates to a client grid through three actions. Get runs the paged plate header query
' with filters, layout fields, scanned element ids and an expression. GetPlateLists answers a
' batch of child plate requests with one result per request Id. Submit applies a change set of
' edited grid rows inside a single unit of work and saves once at the end. It sends each saved
' entry back carrying the result of comparing the row as received with the row after the
' server-side updates.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Collections.Concurrent
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnD.BusinessLayer.EF
Imports RnDSuiteBackend.Controllers
Imports RnDSuiteBackend.Filters
Imports RnDSuiteBackend.Models
Namespace Global.RnDSuiteBackend.ODataControllers
    Public Class PlatesController
        Inherits BaseController

        Public Function [Get](<FromUri> ByVal filter As TaskFilterDTO(), <FromUri> ByVal scannedElements As Decimal(), <FromUri> ByVal layoutFields As List(Of String), <FromUri> expression As String) As ODataWrapper(Of PlateFullDTO)
            Try
                Using factory = CreateUnitOfWork(EventManagerType.None)
                    Return factory.Plates.GetHeaders(filter.ToList, layoutFields, OrderBy, Skip, Take, scannedElements, expression)
                End Using
            Catch ex As Exception
                Log.[Error](String.Format("Cannot retrieve the list of Plates!"), ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Each request is handled separately, so a failure is recorded under the request's Id with
        ''' Success False and the exception while the remaining requests still run. ConcurrentBag
        ''' does not keep insertion order, so callers must pair results with requests by Id, not by
        ''' position.
        ''' </summary>
        <System.Web.Http.HttpPost>
        <ActionExceptionMessage("GetPlateLists failed! ")>
        Public Function GetPlateLists(<FromBody()> ByVal aListGets As ChildObjectListGets) As IQueryable(Of ChildObjectResponseDTO(Of PlateFullDTO))
            Dim response As New ConcurrentBag(Of ChildObjectResponseDTO(Of PlateFullDTO))
            For Each listRequest In aListGets.Requests
                Try
                    ' A new unit of work is created for every request in the batch.
                    Dim result As IQueryable(Of PlateFullDTO) = CreateUnitOfWork(EventManagerType.None).Plates.GetChildPlates(listRequest.RequestId, listRequest.LayoutFields)
                    response.Add(New ChildObjectResponseDTO(Of PlateFullDTO) With {.Id = listRequest.Id, .Result = result, .Success = True})
                Catch ex As Exception
                    response.Add(New ChildObjectResponseDTO(Of PlateFullDTO) With {.Id = listRequest.Id, .Success = False, .Exception = ex})
                End Try
            Next
            Return response.AsQueryable
        End Function

        <System.Web.Http.HttpPost>
        <ValidationResponseFilter()>
        <ActionExceptionMessage("Plates save changes failed!")>
        Public Function Submit(<FromBody()> ByVal aChangeSet As IEnumerable(Of Microsoft.Web.Http.Data.ChangeSetEntry)) As HttpResponseMessage
            ' A missing body yields 200 with an empty array rather than an error.
            If aChangeSet Is Nothing Then Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, New List(Of Microsoft.Web.Http.Data.ChangeSetEntry)().ToArray)
            Dim changeSet = aChangeSet.ToList
            Using factory = CreateUnitOfWork()
                Dim transactionId = factory.FactorySession.TransactionId
                For Each changeSetEntry In changeSet
                    ' The row is deserialized twice so that initialEntity stays as received while
                    ' Plate is changed by the update calls and by TransactionId;
                    ' GetUpdatedProperties then compares the two to build the entity sent back.
                    Dim initialEntity = JsonConvert.DeserializeObject(Of PlateGridRowDTO)(changeSetEntry.Entity.ToString, RnD.Common.Serialization.JsonSerializerSettings.Settings)
                    Dim Plate = JsonConvert.DeserializeObject(Of PlateGridRowDTO)(changeSetEntry.Entity.ToString, RnD.Common.Serialization.JsonSerializerSettings.Settings)
                    Dim originalEntity = JsonConvert.DeserializeObject(Of PlateGridRowDTO)(changeSetEntry.OriginalEntity.ToString, RnD.Common.Serialization.JsonSerializerSettings.Settings)
                    ' Rows whose ShouldSaveChanges is False go back to the client as sent,
                    ' OriginalEntity included.
                    If Plate.ShouldSaveChanges Then
                        factory.Plate.UpdatePlate(Plate, originalEntity)
                        factory.PlateAttributes.UpdateAttributes(Plate, originalEntity)
                        factory.PlateInfoFields.UpdateInfoFields(Plate.InfoFields, originalEntity.InfoFields)
                        Plate.TransactionId = transactionId
                        changeSetEntry.Entity = RnD.BusinessLayer.EF.Helpers.ResponseHelper.GetUpdatedProperties(initialEntity, Plate)
                        changeSetEntry.OriginalEntity = Nothing
                    End If
                Next
                ' One SaveChanges covers every entry, so an exception in any entry leaves the loop
                ' before this call is reached.
                factory.SaveChanges(saveUnregistered:=True)
            End Using
            Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, changeSet.ToArray)
        End Function
    End Class

End Namespace
