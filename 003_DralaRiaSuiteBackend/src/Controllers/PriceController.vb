' Serves price data over Web API: an empty new price, a full price by ID, dropdown lists of
' priceable items and price types, and a change-set submit that writes edited prices. Every action
' opens its own unit of work from CreateUnitOfWork and disposes it with Using. The two list
' actions also turn any failure into a logged 500 response carrying the exception message. Submit
' works entry by entry, each entry with a separate unit of work and save.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnD.Common.Enums
Imports Microsoft.Web.Http.Data
Imports RnDSuiteBackend.Controllers
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers
Public Class PriceController
    Inherits BaseController

#Region "Initialize Data"

    <ActionExceptionMessage("CreatePrice")>
    Public Function GetEmpty() As PriceFullDTO
        Using lUnitOfWork = CreateUnitOfWork()
            Return lUnitOfWork.Price.CreatePrice()
        End Using
    End Function

#End Region

    <ActionExceptionMessage("GetFullPrice")>
    Public Function GetFull(ByVal id As Decimal, Optional forCreatingNewVersion As Boolean = False) As PriceFullDTO
        Using lObjectFactory As IBusinessObjectFactory = CreateUnitOfWork()
            Return lObjectFactory.Price.GetFull(id, forCreatingNewVersion)
        End Using
    End Function

    Public Function GetPriceableItem(<FromUri> ByVal type As String) As ODataWrapper(Of PriceDropdownInfoDTO)
        Try
            Dim lQueryNameValuePairs = Request.GetQueryNameValuePairs()
            ' ToDictionary throws on a repeated query key, which the Catch below turns into a 500
            ' response.
            Dim lQueryDictionary = lQueryNameValuePairs.ToDictionary(Function(x) x.Key, Function(x) x.Value)
            Dim filterText As String = ""
            ' Only the first filter value is used, and only when filter.logic is also present: for
            ' ?type=X&filter.logic=and&filter.filters[0].value=ab the text is "ab", while a value
            ' sent without logic leaves it empty.
            If lQueryDictionary.ContainsKey("filter.logic") AndAlso lQueryDictionary.ContainsKey("filter.filters[0].value") Then
                filterText = lQueryDictionary.Item("filter.filters[0].value")
            End If
            Using lObjectFactory = CreateUnitOfWork()
                ' Skip and Take are passed along as paging values together with the type and the
                ' filter text.
                Return lObjectFactory.Prices.GetPriceDropdownInfo(type, filterText, Skip, Take)
            End Using
        Catch lEx As Exception
            Log.Error(String.Format("Cannot retrieve the list of Priceable Object Types!"), lEx)
            Throw New HttpResponseException(Request.CreateResponse(Of String)(HttpStatusCode.InternalServerError, lEx.Message))
        End Try
    End Function

    Public Function GetPriceTypes(<FromUri> ByVal standardOnly As Boolean) As ODataWrapper(Of PriceTypeDTO)
        Try
            Using lObjectFactory = CreateUnitOfWork()
                Return lObjectFactory.Prices.GetPriceTypes(standardOnly)
            End Using
        Catch lEx As Exception
            Log.Error(String.Format("Cannot retrieve the list of Price Types!"), lEx)
            Throw New HttpResponseException(Request.CreateResponse(Of String)(HttpStatusCode.InternalServerError, lEx.Message))
        End Try
    End Function



#Region "Change Set"

    <HttpPost>
    <ActionExceptionMessage("SubmitPrice")>
    Public Function Submit(<FromBody> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        Dim lChangeSetList As New List(Of ChangeSetEntry)(aChangeSet)
        Dim lPriceFullInstance As PriceFullDTO
        Dim lPriceFullOriginalInstance As PriceFullDTO

        ' Each entry gets its own unit of work and SaveChanges, so if a later entry fails, the
        ' earlier ones stay saved.
        For Each lChangeSetCandidate In lChangeSetList
            ' The edited entity is read with JsonSerializerSettings.Settings and the original with
            ' SettingsWithoutValidation.
            lPriceFullInstance = JsonConvert.DeserializeObject(Of PriceFullDTO)(lChangeSetCandidate.Entity.ToString(), JsonSerializerSettings.Settings)
            lPriceFullOriginalInstance = JsonConvert.DeserializeObject(Of PriceFullDTO)(lChangeSetCandidate.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

            Using lObjectFactory = CreateUnitOfWork()
                lObjectFactory.Price.UpdatePrice(lPriceFullInstance, lPriceFullOriginalInstance)
                lObjectFactory.SaveChanges()

                ' The entry is rewritten to hold the price as it stands after UpdatePrice, with
                ' the original cleared, and the whole list is echoed back in the response.
                lChangeSetCandidate.Entity = lPriceFullInstance
                lChangeSetCandidate.OriginalEntity = Nothing
            End Using
        Next lChangeSetCandidate

        Return Request.CreateResponse(HttpStatusCode.OK, lChangeSetList.ToArray())
    End Function

#End Region

End Class
End Namespace
