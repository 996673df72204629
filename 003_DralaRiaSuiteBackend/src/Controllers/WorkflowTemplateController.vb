' Serves workflow templates over Web API. Read actions create a default-event-manager unit of work
' and return what the WorkflowTemplate or WorkflowTemplates component produces. Actions that
' create or change data call SaveChanges on it before returning. Submit walks the change set and
' deserializes each entry's current and original template. It then updates and saves them in a
' separate unit of work per entry and echoes the entries back.
Imports DralaRiaSuiteBackend
Imports RnD.Common
Imports RnD.Common.Enums

Imports RnD.BusinessLayer.Interfaces.Model
Imports System.Web.Http.OData.Query
Imports System.Web.Http

Imports System.Net
Imports System.Net.Http
Imports Microsoft.Web.Http.Data
Imports RnD.BusinessLayer.Interfaces
Imports RnD.Common.Serialization

Namespace Global.RnDSuiteBackend.Controllers
  Public Class WorkflowTemplateController
    Inherits BaseController

    <Filters.ActionExceptionMessage("GetFullWorkflowTemplate")>
    Function GetFull(id As Decimal, version As Decimal) As WorkflowTemplateFullDTO
      Return CreateUnitOfWork(EventManagerType.Default).WorkflowTemplate.GetFull(id, version)
    End Function

#Region "ODATA calls"

    <Filters.ActionExceptionMessage("GetWorkflowTemplates")>
    Function GetWorkflowTemplates(<FromUri> filter As TaskFilterDTO()) As IQueryable(Of WorkflowTemplateHeaderDTO)
      ' Ordering and paging come from the inherited OrderBy, Skip and Take members; only the value
      ' part of the result is exposed, as a queryable.
      Return CreateUnitOfWork(EventManagerType.Default).WorkflowTemplates.GetActiveHeaders(filter.ToList, OrderBy, Skip, Take, Nothing).value.AsQueryable()
    End Function

    <HttpGet>
    <Filters.ActionExceptionMessage("CreateNewVersion")>
    Function CreateNewVersion(id As Decimal?, version As Decimal?) As WorkflowTemplateFullDTO
      ' The new version is persisted only by the SaveChanges below; the DTO returned is the one
      ' CreateNewVersion produced.
      Dim factory = CreateUnitOfWork(EventManagerType.Default)
      Dim newDto As WorkflowTemplateFullDTO = factory.WorkflowTemplate.CreateNewVersion(id, version)
      factory.SaveChanges(Nothing, True)
      Return newDto
    End Function

    <Filters.ActionExceptionMessage("GetEditableVersion")>
    Function GetEditableVersion(id As Decimal?) As WorkflowTemplateFullDTO
      Return CreateUnitOfWork(EventManagerType.Default).WorkflowTemplate.GetEditableVersion(id)
    End Function

#Region "ODATA calls"
    <Filters.ActionExceptionMessage("GetWorkflowTemplatesHeader")>
    Function GetHeaders(aOqo As ODataQueryOptions(Of WorkflowTemplateFullDTO)) As List(Of WorkflowTemplateFullDTO)
      ' When attributes are needed, the OData options are applied here to the
      ' header-with-attributes query; otherwise GetHeaders receives the options and applies them
      ' itself.
      If (AreAttributesNeeded()) Then
        Return (CType(aOqo.ApplyTo(CreateUnitOfWork(EventManagerType.Default).WorkflowTemplates.GetHeadersWithAttributes()), IQueryable(Of WorkflowTemplateFullDTO))).ToList
      End If
      Return CreateUnitOfWork(EventManagerType.Default).WorkflowTemplates.GetHeaders(aOqo).ToList
    End Function

    <Filters.ActionExceptionMessage("CreateWorkflowTemplate")>
    Function GetEmpty() As WorkflowTemplateFullDTO
      ' Returns a new template DTO from the business layer; no SaveChanges runs here.
      Return CreateUnitOfWork(EventManagerType.Default).WorkflowTemplate.CreateWorkflowTemplate()
    End Function
#End Region
#End Region


    <HttpPost>
    <Filters.ActionExceptionMessage("SubmitWorkflowTemplate")>
    Function Submit(<FromBody> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
      Dim entries = aChangeSet.ToList()

      For Each lChangeSet In entries
        ' The edited template is deserialized with validating settings and the original with
        ' settings that skip validation.
        Dim lEntity As WorkflowTemplateFullDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WorkflowTemplateFullDTO)(lChangeSet.Entity.ToString(), JsonSerializerSettings.Settings)
        Dim lOriginal As WorkflowTemplateFullDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WorkflowTemplateFullDTO)(lChangeSet.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)
        Using factory = CreateUnitOfWork(EventManagerType.Default)
          factory.WorkflowTemplate.UpdateWorkflowTemplate(lEntity, lOriginal)
          factory.SaveChanges(Nothing, True)
          ' Each entry is returned holding the updated template and a cleared original; unlike the
          ' workflow submit, no transaction id is set.
          lChangeSet.Entity = lEntity
          lChangeSet.OriginalEntity = Nothing
        End Using
      Next
      Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, entries.ToArray())
    End Function

  End Class
End Namespace
