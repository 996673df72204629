' Serves units over HTTP in the same pattern as the component group endpoints: an OData-queryable
' header list, one full unit by a nullable id, a new blank unit, and a change-set submit. All data
' access goes through the Interspec.Unit object of a unit of work.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.OData
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.Common.Enums
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers
Public Class UnitController
    Inherits BaseController

    <EnableQuery(MaxNodeCount:=450)>
    <ActionExceptionMessage("GetUnitHeaders")>
    Public Function GetHeaders() As IQueryable(Of UnitDTO)
        ' Headers are materialised with ToList inside the Using block, so the EnableQuery options
        ' apply to the in-memory list after the unit of work is disposed.
        Using lBOFactory = CreateUnitOfWork
            Return lBOFactory.Interspec.Unit.GetHeaders().ToList().AsQueryable()
        End Using
    End Function

    <ActionExceptionMessage("GetFullUnit")>
    Public Function GetFull(id As Decimal?) As UnitDTO
        Dim lBOFactory = CreateUnitOfWork(EventManagerType.None)
        Return lBOFactory.Interspec.Unit.GetFull(id)
    End Function

    <HttpPost>
    <ActionExceptionMessage("UnitUpdate")>
    Public Function Submit(<FromBody()> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        Dim ChangeSet = aChangeSet.ToList()
        For Each changeSetEntry In ChangeSet
            ' The edited unit is read with JsonSerializerSettings.Settings and the original with
            ' SettingsWithoutValidation; both go to UpdateUnit, and each entry is saved in its own
            ' unit of work.
            Dim unit = JsonConvert.DeserializeObject(Of UnitDTO)(changeSetEntry.Entity.ToString(), JsonSerializerSettings.Settings)
            Dim originalState = JsonConvert.DeserializeObject(Of UnitDTO)(changeSetEntry.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)
            Using lBoFactory = CreateUnitOfWork()
                lBoFactory.Interspec.Unit.UpdateUnit(unit, originalState)
                lBoFactory.SaveChanges()
                changeSetEntry.Entity = unit
                ' Clearing OriginalEntity means the returned entries carry only the unit as left
                ' by UpdateUnit.
                changeSetEntry.OriginalEntity = Nothing
            End Using
        Next changeSetEntry
        Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, ChangeSet.ToArray())
    End Function

    <ActionExceptionMessage("CreateUnit")>
    Public Function GetEmpty() As UnitDTO
        Dim lBoFactory = CreateUnitOfWork(EventManagerType.None)
        Return lBoFactory.Interspec.Unit.CreateUnit()
    End Function

End Class

End Namespace
