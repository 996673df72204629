' Serves event templates over Web API: an OData-filtered header list, fetching a template by id
' and version, creating a new version, getting the editable version, getting a new empty template,
' and submitting change sets. Each action gets a unit of work from CreateUnitOfWork with the
' System event manager type. The header list goes through the EventTemplates member; every other
' action goes through EventTemplate. Only CreateNewVersion and Submit call SaveChanges. Submit
' follows the same per-entry deserialize, update, save and echo steps as the workspace controller.
Imports DralaRiaSuiteBackend
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.OData.Query
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common
Imports RnD.Common.Enums
Imports RnDSuiteBackend.Filters
Imports RnDSuiteBackend.Controllers

Namespace Global.RnDSuiteBackend
Public Class EventTemplateController
    Inherits BaseController
    <ActionExceptionMessage("GetHeadersEventTemplates")>
    Public Function GetHeaders(aOqo As ODataQueryOptions(Of EventTemplateFullDTO)) As List(Of EventTemplateFullDTO)
        ' The OData query options go to the business layer unchanged, and ToList returns the
        ' result as a materialized list.
        Return CreateUnitOfWork(EventManagerType.System).EventTemplates.GetHeaders(aOqo).ToList()
    End Function

    <ActionExceptionMessage("GetFullEventTemplate")>
    Public Function GetFull(id As Decimal, version As Decimal) As EventTemplateFullDTO
        ' A template is looked up by its id together with its version.
        Return CreateUnitOfWork(EventManagerType.System).EventTemplate.GetFull(id, version)
    End Function


    <HttpGet()>
    <ActionExceptionMessage("CreateNewVersion")>
    Public Function CreateNewVersion(id As Decimal?, version As Decimal?) As EventTemplateFullDTO
        Dim uow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.System)
        Dim template = uow.EventTemplate.CreateNewVersion(id, version)
        ' SaveChanges runs before the template is returned, so the caller gets the DTO only after
        ' the new version is saved.
        uow.SaveChanges(Nothing, True)
        Return template
    End Function

    <ActionExceptionMessage("GetEditableVersion")>
    Public Function GetEditableVersion(id As Decimal?) As EventTemplateFullDTO
        Return CreateUnitOfWork(EventManagerType.System).EventTemplate.GetEditableVersion(id)
    End Function

    <ActionExceptionMessage("CreateEventTemplate")>
    Public Function GetEmpty() As EventTemplateFullDTO
        ' Builds a new template without calling SaveChanges, so this action persists nothing.
        Return CreateUnitOfWork(EventManagerType.System).EventTemplate.CreateEventTemplate()
    End Function

    <HttpPost()>
    <ActionExceptionMessage("SubmitEventTemplate")>
    Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        Dim nChangeSet = aChangeSet.ToList()
        For Each changeSetEntry As ChangeSetEntry In nChangeSet
            Dim current = JsonConvert.DeserializeObject(Of EventTemplateFullDTO)(changeSetEntry.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
            ' The original snapshot is parsed with SettingsWithoutValidation, while the current
            ' state uses Settings.
            Dim original = JsonConvert.DeserializeObject(Of EventTemplateFullDTO)(changeSetEntry.OriginalEntity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)
            ' Each entry is saved in its own unit of work, so entries processed before a failing
            ' one remain saved.
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.System)
                uow.EventTemplate.UpdateEventTemplate(current, original)
                uow.SaveChanges(Nothing, True)
                changeSetEntry.Entity = current
                ' Clearing OriginalEntity leaves only the updated current state in the response
                ' entry.
                changeSetEntry.OriginalEntity = Nothing
            End Using
        Next
        Return ControllerContext.Request.CreateResponse(Of ChangeSetEntry())(Net.HttpStatusCode.OK, nChangeSet.ToArray())
    End Function
End Class
End Namespace
