' Reads and saves prices. Get forwards filters, layout fields, ordering, paging and an expression
' to the open-wizard price header query, and logs failures as HTTP 500. Submit handles each change
' set entry in its own unit of work and saves it at once, so entries are committed one by one
' rather than together.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnD.Common.Serialization
Imports RnDSuiteBackend.Controllers
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.ODataControllers
    Public Class PricesController
        Inherits BaseController


        <ActionExceptionMessage("GetPrices")>
        Public Function [Get](<FromUri> ByVal filter As TaskFilterDTO(), <FromUri> ByVal scannedElements As Decimal(), <FromUri> ByVal layoutFields As List(Of String), <FromUri> expression As String) As ODataWrapper(Of PriceHeaderDTO)
            Try
                Using factory = CreateUnitOfWork(EventManagerType.None)
                    Return factory.Prices.GetHeadersForOpenWizard(filter.ToList, layoutFields.ToList, OrderBy, Skip, Take, expression)
                End Using
            Catch ex As Exception
                Log.[Error](String.Format("Cannot retrieve the list of Prices!"), ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

        <System.Web.Http.HttpPost>
        <ActionExceptionMessage("SubmitPrice")>
        Public Function Submit(<FromBody()> ByVal aChangeSet As IEnumerable(Of Microsoft.Web.Http.Data.ChangeSetEntry)) As HttpResponseMessage
            Dim changeSet = aChangeSet.ToList
            For Each changeSetEntry In changeSet
                Dim aPrice = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PriceFullDTO)(changeSetEntry.Entity.ToString, JsonSerializerSettings.Settings)
                Dim originalEntity = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PriceFullDTO)(changeSetEntry.OriginalEntity.ToString, JsonSerializerSettings.SettingsWithoutValidation)
                ' Because each entry gets its own unit of work and SaveChanges, entries before a
                ' failing one have already been saved when it fails, and later entries are not
                ' processed.
                Using factory = CreateUnitOfWork()
                    factory.Price.UpdatePrice(aPrice, originalEntity)
                    factory.SaveChanges(saveUnregistered:=True)
                    ' The full PriceFullDTO, as left by UpdatePrice, is returned in place of the
                    ' submitted JSON, and the original is dropped from the response.
                    changeSetEntry.Entity = aPrice
                    changeSetEntry.OriginalEntity = Nothing
                End Using
            Next
            Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, changeSet.ToArray)
        End Function
    End Class

End Namespace
