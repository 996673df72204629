' Serves workflows over Web API. Read actions create a unit of work with the default event manager
' and return what the Workflow, WorkflowInfoCards or WorkflowInfoField component gives back. Write
' actions open the unit of work in a Using block, call the business method, then SaveChanges.
' Where a DTO is returned, they read the session's TransactionId after saving and put it on that
' DTO. Submit does this for each change-set entry, replacing the entry's entity with the saved
' one.
Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.Interfaces.Model
Imports System.Net
Imports System.Net.Http
Imports RnD.Common.Enums
Imports System.Web.Http
Imports Microsoft.Web.Http.Data
Imports RnD.Common.Serialization
Imports RnD.BusinessLayer.Interfaces
Namespace Global.RnDSuiteBackend.Controllers
  Public Class WorkflowController
    Inherits BaseController

    <Filters.ActionExceptionMessage("GetFullWorkflow")>
    Function GetWorkflow(aWorkflowId As Decimal) As WorkflowFullDTO
      Return CreateUnitOfWork(EventManagerType.Default).Workflow.GetFull(aWorkflowId)
    End Function

    Function GetWorkflows() As IEnumerable(Of WorkflowHeaderDTO)
      Return CreateUnitOfWork(EventManagerType.Default).Workflow.GetWorkflows()
    End Function

    <Filters.ActionExceptionMessage("GetWorkflowHeader")>
    Function GetWorkflowHeader(aWorkflowId As Decimal) As WorkflowHeaderDTO
      Return CreateUnitOfWork(EventManagerType.Default).Workflow.GetHeader(aWorkflowId)
    End Function

    ''' <summary>
    ''' Completes a workflow step and saves it; when no exception is thrown, the reply is the fixed
    ''' text Success with status OK.
    ''' </summary>
    <HttpGet>
    Function CompleteStep(id As Decimal) As HttpResponseMessage
      Dim retval As Decimal
      Using factory = CreateUnitOfWork(DatabaseAccessMode.DatabaseToApplication, Nothing, EventManagerType.Default)
        factory.Workflow.CompleteStep(id)
        factory.SaveChanges(Nothing, True)
        retval = factory.FactorySession.TransactionId
      End Using

      Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, "Success")
    End Function

    <Filters.ActionExceptionMessage("GetWorkflowLazy")>
    Function GetWorkflowLazy(id As Decimal) As WorkflowFullDTO
      Return CreateUnitOfWork(EventManagerType.Default).Workflow.GetLazy(id)
    End Function

    <Filters.ActionExceptionMessage("GetWorkflowInfoCardsLazy")>
    Function GetWorkflowInfoCardsLazy(id As Decimal) As IQueryable(Of InfoCardFullDTO)
      Return CreateUnitOfWork(EventManagerType.Default).WorkflowInfoCards.GetLazy(id)
    End Function

    <Filters.ActionExceptionMessage("GetWorkflowInfoFieldsLazy")>
    Function GetWorkflowInfoFieldsLazy(id As Decimal, infoCard As Decimal, infoCardNodeNumber As Decimal) As IQueryable(Of InfoFieldFullDTO)
      Return CreateUnitOfWork(EventManagerType.Default).WorkflowInfoField.GetLazy(id, infoCardNodeNumber, True)
    End Function

    Function CreateWorkflow(<FromBody> aFrameObject As CreateWorkflowDTO) As WorkflowFullDTO
      ' Uses the ProcessOnly event manager, unlike the Default one used by the other actions.
      Using factory = CreateUnitOfWork(DatabaseAccessMode.DatabaseToApplication, Nothing, EventManagerType.ProcessOnly)
        Dim dto = factory.Workflow.Create(aFrameObject)
        factory.SaveChanges(Nothing, True)
        ' The id is read after SaveChanges, so the returned DTO carries the transaction of the
        ' save that created it.
        dto.TransactionId = factory.FactorySession.TransactionId
        Return dto
      End Using
    End Function
    <HttpPost>
    <Filters.ValidationResponseFilter>
    Function Submit(<FromBody> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
      ' A missing change set yields OK with an empty array instead of an error.
      If aChangeSet Is Nothing Then Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, New List(Of ChangeSetEntry)().ToArray())
      Dim entries = aChangeSet.ToList()
      For Each lChangeSet In entries
        ' The current entity is deserialized with validating settings, while the original snapshot
        ' uses settings without validation.
        Dim lEntity As WorkflowFullDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WorkflowFullDTO)(lChangeSet.Entity.ToString(), JsonSerializerSettings.Settings)
        Dim lOriginal As WorkflowFullDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WorkflowFullDTO)(lChangeSet.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)
        Using factory = CreateUnitOfWork(EventManagerType.Default)
          factory.Workflow.Update(lEntity, lOriginal)
          factory.EventManagerType = EventManagerType.Default
          factory.SaveChanges(Nothing, True)
          lEntity.TransactionId = factory.FactorySession.TransactionId
          ' Each entry gets its own unit of work and save, and is sent back holding the updated
          ' entity with its transaction id and no original.
          lChangeSet.Entity = lEntity
          lChangeSet.OriginalEntity = Nothing
        End Using
      Next

      Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, entries.ToArray())
    End Function
  End Class
End Namespace
