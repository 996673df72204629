' Serves component groups over HTTP: OData-queryable header lists, one full group by id, a new
' blank group, and a change-set submit that saves edited groups. Every action works through the
' Interspec.Group object of a unit of work from the base controller.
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
Public Class ComponentGroupController
    Inherits BaseController

    ''' <summary>
    ''' MaxNodeCount caps the parsed OData query at 450 nodes, so larger filter expressions are
    ''' rejected before the result is queried.
    ''' </summary>
    <EnableQuery(MaxNodeCount:=450)>
    <ActionExceptionMessage("GetComponentGroupHeaders")>
    Public Function GetHeaders() As IQueryable(Of ComponentGroupDTO)
        Using lBOFactory = CreateUnitOfWork
            ' ToList pulls all headers while the unit of work is still open; EnableQuery then
            ' filters, sorts and pages that in-memory list.
            Return lBOFactory.Interspec.Group.GetHeaders().ToList().AsQueryable()
        End Using
    End Function

    <EnableQuery(MaxNodeCount:=450)>
    <ActionExceptionMessage("GetComponentGroupHeaders")>
    Public Function GetGroups() As IQueryable(Of ComponentGroupDTO)
        Dim lBOFactory = CreateUnitOfWork(EventManagerType.None)
        Return lBOFactory.Interspec.Group.GetHeaders().ToList().AsQueryable()
    End Function

    <ActionExceptionMessage("GetFullComponentGroup")>
    Public Function GetFull(id As Decimal) As ComponentGroupDTO
        Dim lBOFactory = CreateUnitOfWork(EventManagerType.None)
        Return lBOFactory.Interspec.Group.GetFull(id)
    End Function

    <HttpPost>
    <ActionExceptionMessage("ComponentGroupUpdate")>
    Public Function Submit(<FromBody()> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        ' Each entry gets its own unit of work and SaveChanges, so groups saved before a failing
        ' entry stay saved; an empty change set returns OK with an empty array.
        Dim ChangeSet = aChangeSet.ToList()
        For Each changeSetEntry In ChangeSet
            Dim componentGroup = JsonConvert.DeserializeObject(Of ComponentGroupDTO)(changeSetEntry.Entity.ToString(), JsonSerializerSettings.Settings)
            Dim originalState = JsonConvert.DeserializeObject(Of ComponentGroupDTO)(changeSetEntry.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)
            Using lBoFactory = CreateUnitOfWork()
                lBoFactory.Interspec.Group.UpdateGroup(componentGroup, originalState)
                lBoFactory.SaveChanges()
                ' The response echoes the group object as it stands after UpdateGroup, so the
                ' client receives the saved state.
                changeSetEntry.Entity = componentGroup
                changeSetEntry.OriginalEntity = Nothing
            End Using
        Next changeSetEntry
        Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, ChangeSet.ToArray())
    End Function

    <ActionExceptionMessage("CreateComponentGroup")>
    Public Function GetEmpty() As ComponentGroupDTO
        Using lBoFactory = CreateUnitOfWork
            Return lBoFactory.Interspec.Group.CreateGroup()
        End Using
    End Function

End Class

End Namespace
