' Exposes chart type reads and writes over Web API, where each action takes a new unit of work
' from the base controller and hands the work to its ChartType, ChartTypes or Styles repository.
' Most actions only read and return DTOs or lists. CreateNewVersion and Submit also write, and
' they call SaveChanges on the same unit of work right after the repository call. Submit follows
' the change-set protocol: each entry holds the current and original entity as JSON, is applied
' and saved on its own, and goes back to the client with only the updated entity.
Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.Interfaces
Imports System.Web.Http
Imports Microsoft.Web.Http.Data
Imports RnD.Common.Enums
Imports Newtonsoft.Json
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnDSuiteBackend.Filters
Imports System.Net.Http
Imports RnD.BusinessLayer.Interfaces.Model

Namespace Global.RnDSuiteBackend.Controllers
Public Class ChartTypeController
    Inherits BaseController

    <ActionExceptionMessage("GetFullChartType")>
    Public Function GetFull(ByVal id As Decimal, ByVal version As Decimal) As ChartTypeFullDTO
        Return CreateUnitOfWork.ChartType.GetFull(id, version)
    End Function

    ''' <summary>
    ''' Marked HttpGet even though it saves a new version. The nullable id and version are passed on
    ''' unchanged, so the repository decides what a missing value means.
    ''' </summary>
    <HttpGet()>
    <ActionExceptionMessage("CreateNewVersion")>
    Public Function CreateNewVersion(ByVal id As Decimal?, ByVal version As Decimal?) As ChartTypeFullDTO
        Dim factory = CreateUnitOfWork()
        Dim result = factory.ChartType.CreateNewVersion(id, version)

        ' The result is taken before saving, so the client gets the DTO the repository built, not
        ' one read again after SaveChanges.
        factory.SaveChanges()
        Return result
    End Function


    <ActionExceptionMessage("GetEditableVersion")>
    Public Function GetEditableVersion(ByVal id As Decimal?) As ChartTypeFullDTO
        Return CreateUnitOfWork.ChartType.GetEditableVersion(id)
    End Function

    <ActionExceptionMessage("GetChartTypes")>
    Public Function GetChartTypes(ByVal filter As String) As IQueryable(Of ChartTypeHeaderDTO)
        ' Paging comes from the base controller's Skip and Take, and the filter text goes to the
        ' plural ChartTypes repository.
        Return CreateUnitOfWork.ChartTypes.GetFilteredHeaders(filter, MyBase.Skip, MyBase.Take)
    End Function

    <ActionExceptionMessage("CreateChartType")>
    Public Function GetEmpty() As ChartTypeFullDTO
        Return CreateUnitOfWork.ChartType.CreateChartType
    End Function

    <ActionExceptionMessage("GetFullChartTypes")>
    Public Function GetChartTypesFull() As IEnumerable(Of ChartTypeFullDTO)
        ' ToList runs the query here, and the result is wrapped as a queryable for the declared
        ' IEnumerable return type.
        Return CreateUnitOfWork.ChartTypes.GetChartTypesFull().ToList.AsQueryable()
    End Function

    <ActionExceptionMessage("GetFullChartTypes")>
    Public Function GetHeaders(aOqo As System.Web.Http.OData.Query.ODataQueryOptions(Of ChartTypeFullDTO)) As List(Of ChartTypeFullDTO)
        ' When attributes are needed, the OData options are applied in this action to the
        ' attributes query, and the untyped result is cast back. That cast holds only if the
        ' options keep the element type. Otherwise the options go to the repository.
        If AreAttributesNeeded() Then
            Return CType(aOqo.ApplyTo(CreateUnitOfWork.ChartTypes.GetHeadersAttributes), IQueryable(Of ChartTypeFullDTO)).ToList()
        Else
            Return CreateUnitOfWork.ChartTypes.GetHeaders(aOqo).ToList()
        End If

    End Function


    <ActionExceptionMessage("GetChartTypeDataPointUnits")>
    Public Function GetDataPointUnits() As List(Of String)
        Return CreateUnitOfWork.ChartType.GetDataPointUnits
    End Function

    <ActionExceptionMessage("GetChartTypes")>
    Public Function GetChartTypeStyles(ByVal visualStyle As String, ByVal id As Decimal, ByVal version As Decimal) As IEnumerable(Of StyleDto)
        Return CreateUnitOfWork.Styles.GetChartTypeStyles(visualStyle, id, version)
    End Function

    <HttpPost()>
    <ActionExceptionMessage("SubmitChartType")>
    Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        Dim lChangeSetList As List(Of ChangeSetEntry) = aChangeSet.ToList()
        Dim lDeserializedItem As ChartTypeFullDTO
        Dim lDeserializedOriginal As ChartTypeFullDTO

        For Each lChangeSetItem As ChangeSetEntry In lChangeSetList
            lDeserializedItem = JsonConvert.DeserializeObject(Of ChartTypeFullDTO)(lChangeSetItem.Entity.ToString(), JsonSerializerSettings.Settings)
            ' The original uses the settings without validation, while the edited entity above
            ' uses the validating settings. Both go to UpdateChartType.
            lDeserializedOriginal = JsonConvert.DeserializeObject(Of ChartTypeFullDTO)(lChangeSetItem.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

            ' Each entry gets its own unit of work and save, so earlier entries stay saved if a
            ' later one throws.
            Using factory = CreateUnitOfWork()

                ' The same instance is later written back to the entry, so changes made to it here
                ' reach the client.
                factory.ChartType.UpdateChartType(lDeserializedItem, lDeserializedOriginal)
                factory.SaveChanges()


                ' Return entity for refresh from the backend
                lChangeSetItem.Entity = lDeserializedItem
                lChangeSetItem.OriginalEntity = Nothing

            End Using
        Next

        ' Every entry is sent back with status 200, each holding its saved entity and no original.
        Return Request.CreateResponse(System.Net.HttpStatusCode.OK, lChangeSetList.ToArray())
    End Function

End Class
End Namespace
