' Serves worksheet types over Web API in the same way as the template endpoints. Reads go through
' a default-event-manager unit of work to the WorksheetType or WorksheetTypes component, and
' creating a version saves before returning. Submit processes each change-set entry on its own: it
' deserializes the current and original DTOs, updates and saves them, and puts the updated DTO
' back into the entry.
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
  Public Class WorksheetTypeController
    Inherits BaseController

    <Filters.ActionExceptionMessage("GetFullWorksheetType")>
    Function GetFull(id As Decimal, version As Decimal) As WorksheetTypeFullDTO
      Return CreateUnitOfWork(EventManagerType.Default).WorksheetType.GetFull(id, version)
    End Function

#Region "ODATA calls"

    <Filters.ActionExceptionMessage("GetWorksheetTypes")>
    Function GetWorksheetTypes(<FromUri> filter As TaskFilterDTO()) As IQueryable(Of WorksheetTypeHeaderDTO)
      ' Ordering and paging use the inherited OrderBy, Skip and Take values, and two further
      ' arguments are passed as Nothing; only the value part of the result is returned.
      Return CreateUnitOfWork(EventManagerType.Default).WorksheetTypes.GetActiveHeaders(filter.ToList, OrderBy, Skip, Take, Nothing, Nothing).value.AsQueryable()
    End Function

    <HttpGet>
    <Filters.ActionExceptionMessage("CreateNewVersion")>
    Function CreateNewVersion(id As Decimal?, version As Decimal?) As WorksheetTypeFullDTO
      ' The unit of work is used without a Using block; SaveChanges below persists the version
      ' that CreateNewVersion built.
      Dim factory = CreateUnitOfWork(EventManagerType.Default)
      Dim newDto As WorksheetTypeFullDTO = factory.WorksheetType.CreateNewVersion(id, version)
      factory.SaveChanges(Nothing, True)
      Return newDto
    End Function

    <Filters.ActionExceptionMessage("GetEditableVersion")>
    Function GetEditableVersion(id As Decimal?) As WorksheetTypeFullDTO
      Return CreateUnitOfWork(EventManagerType.Default).WorksheetType.GetEditableVersion(id)
    End Function

#Region "ODATA calls"
    <Filters.ActionExceptionMessage("GetWorksheetTypesHeader")>
    Function GetHeaders(aOqo As ODataQueryOptions(Of WorksheetTypeFullDTO)) As List(Of WorksheetTypeFullDTO)
      ' When attributes are needed, the query options are applied here to the with-attributes
      ' headers; otherwise GetHeaders applies them in the business layer.
      If (AreAttributesNeeded()) Then
        Return (CType(aOqo.ApplyTo(CreateUnitOfWork(EventManagerType.Default).WorksheetTypes.GetHeadersWithAttributes()), IQueryable(Of WorksheetTypeFullDTO))).ToList
      End If
      Return CreateUnitOfWork(EventManagerType.Default).WorksheetTypes.GetHeaders(aOqo).ToList
    End Function

    <Filters.ActionExceptionMessage("CreateWorksheetType")>
    Function GetEmpty() As WorksheetTypeFullDTO
      ' Builds an unsaved worksheet type DTO; nothing is persisted by this action.
      Return CreateUnitOfWork(EventManagerType.Default).WorksheetType.CreateWorksheetType()
    End Function
#End Region
#End Region


    <HttpPost>
    <Filters.ActionExceptionMessage("SubmitWorksheetType")>
    Function Submit(<FromBody> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
      Dim entries = aChangeSet.ToList()

      For Each lChangeSet In entries
        ' The current DTO is validated on deserialization, while the original snapshot skips
        ' validation.
        Dim lEntity As WorksheetTypeFullDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WorksheetTypeFullDTO)(lChangeSet.Entity.ToString(), JsonSerializerSettings.Settings)
        Dim lOriginal As WorksheetTypeFullDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WorksheetTypeFullDTO)(lChangeSet.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)
        Using factory = CreateUnitOfWork(EventManagerType.Default)
          factory.WorksheetType.UpdateWorksheetType(lEntity, lOriginal)
          factory.SaveChanges(Nothing, True)
          ' After saving, each entry carries the updated worksheet type and a cleared original,
          ' and the whole list is returned with status OK.
          lChangeSet.Entity = lEntity
          lChangeSet.OriginalEntity = Nothing
        End Using
      Next
      Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, entries.ToArray())
    End Function

  End Class
End Namespace
