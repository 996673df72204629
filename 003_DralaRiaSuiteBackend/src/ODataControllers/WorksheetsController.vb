' Serves worksheet rows to a grid client. Get returns one page of headers shaped by the layout
' fields. Submit applies attribute and info-field edits for the flagged rows inside a single unit
' of work, commits once, and echoes the change set back. Failures in Get become an HTTP 500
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
Public Class WorksheetsController
    Inherits BaseController

    Public Function [Get](<FromUriAttribute()> filter As TaskFilterDTO(), <FromUriAttribute()> scannedElements As Decimal(), <FromUriAttribute()> layoutFields As List(Of String), <FromUriAttribute()> expression As String) As ODataWrapper(Of WorksheetFullDTO)
        Try
            Return CreateUnitOfWork.Worksheets.GetHeaders(filter.ToList, layoutFields, OrderBy, Skip, Take, scannedElements, expression)
        Catch ex As Exception
            Log.Error($"Cannot retrieve the list of Worksheets!", ex)
            Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
        End Try
    End Function

    <HttpPost>
    <ValidationResponseFilter>
    <ActionExceptionMessage("Worksheets save changes failed!")>
    Public Function Submit(<FromBody> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        If aChangeSet Is Nothing Then
            Return ControllerContext.Request.CreateResponse(Net.HttpStatusCode.OK, New List(Of ChangeSetEntry)().ToArray)
        End If

        Dim changeSets = aChangeSet.ToList
        
        Using uow = CreateUnitOfWork()
            Dim originalWorksheet As WorksheetGridRowDTO, modifiedWorksheet As WorksheetGridRowDTO
            Dim transactionId = uow.FactorySession.TransactionId

            For Each cs In changeSets
                ' Both copies are deserialized before the flag check, so every entry needs an
                ' entity and its original values, even the ones that end up skipped.
                modifiedWorksheet = JsonConvert.DeserializeObject(Of WorksheetGridRowDTO)(cs.Entity.ToString, JsonSerializerSettings.Settings)
                originalWorksheet = JsonConvert.DeserializeObject(Of WorksheetGridRowDTO)(cs.OriginalEntity.ToString, JsonSerializerSettings.Settings)

                ' Entries that are not flagged are left exactly as sent, with their raw entity and
                ' original values, yet they are still included in the reply.
                If Not modifiedWorksheet.ShouldSaveChanges Then Continue For

                uow.WorksheetAttributes.UpdateAttributes(modifiedWorksheet, originalWorksheet)
                uow.WorksheetInfoFields.UpdateInfoFields(modifiedWorksheet.InfoFields, originalWorksheet.InfoFields)
                modifiedWorksheet.TransactionId = transactionId

                ' Flagged entries return the typed DTO carrying the transaction id, and their
                ' original values are dropped from the response.
                cs.Entity = modifiedWorksheet
                cs.OriginalEntity = Nothing
            Next

            ' One commit saves every flagged row's attribute and info-field changes together.
            uow.SaveChanges()
        End Using

        Return ControllerContext.Request.CreateResponse(Net.HttpStatusCode.OK, changeSets.ToArray)
    End Function

End Class
End Namespace
