' Serves component functions over Web API by passing every action to the Interspec function
' service of a unit of work from the inherited CreateUnitOfWork. Header reads load the full list
' into memory, so the EnableQuery attribute applies the client's OData options to that list.
' Submit walks a change set entry by entry: it deserializes the current and original DTOs, then
' updates and saves each in its own unit of work, and sends the entries back.
Option Strict On

Imports DralaRiaSuiteBackend
Imports RnD.Common
Imports RnD.BusinessLayer
Imports RnD.Common.Model
Imports RnD.BusinessLayer.Extensions
Imports RnD.BusinessLayer.Model
Imports RnD.Common.Enums
Imports System.Web.Http
Imports System.Web.Http.OData
Imports Microsoft.Web.Http.Data
Imports RnDSuiteBackend.Filters

Imports RnDSuiteBackend
Imports RnDSuiteBackend.Models
Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Model
Imports System.Data.Entity.SqlServer
Imports RnD.BusinessLayer.EntityFramework
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Services
Imports RnD.Common.Serialization
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports CastUtils.Cast

Namespace Global.RnDSuiteBackend.Controllers
''' <summary>
''' Component Function Controller class
''' </summary>
Public Class ComponentFunctionController
  Inherits BaseController

    <ActionExceptionMessage("GetComponentFunctionHeaders")>
    <EnableQuery(MaxNodeCount:=450)>
    Public Function GetHeaders() As IQueryable(Of ComponentFunctionDTO)

      Using lUnit As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Unknown)
        ' ToList runs the query while the unit is still open. OData filtering, sorting and paging
        ' then run over the in-memory list, with the filter capped at 450 expression nodes.
        Return lUnit.Interspec.Function.GetHeaders().ToList().AsQueryable()
        End Using

    End Function

    <ActionExceptionMessage("GetComponentFunctionHeaders")>
    <EnableQuery(MaxNodeCount:=450)>
    Public Function GetFunctions() As IQueryable(Of ComponentFunctionDTO)

      Return CreateUnitOfWork(EventManagerType.Unknown).Interspec.Function.GetHeaders().ToList().AsQueryable()

    End Function

  <ActionExceptionMessage("GetFullComponentFunction")>
  Public Function GetFull(id As Decimal) As ComponentFunctionDTO

    Return CreateUnitOfWork(EventManagerType.Unknown).Interspec.Function.GetFull(id)

  End Function

    <HttpPost()> _
    <ActionExceptionMessage("ComponentFunctionUpdate")> _
    Public Function Submit(<FromBody()> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage

        Dim res = aChangeSet.ToList()
        For Each entry As ChangeSetEntry In res
            Dim itemAsDTO = JsonConvert.DeserializeObject(Of ComponentFunctionDTO)(entry.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
            Dim itemAsOriginalDTO = JsonConvert.DeserializeObject(Of ComponentFunctionDTO)(entry.OriginalEntity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)
            ' Each entry gets its own unit and save. With three entries where the second fails,
            ' the first is already stored and the third is never reached.
            Using lUnit As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Unknown)
                lUnit.Interspec.Function.UpdateFunction(itemAsDTO, itemAsOriginalDTO)
                lUnit.SaveChanges()
                ' The returned entry carries the DTO that was passed to UpdateFunction, with its
                ' original snapshot cleared.
                entry.Entity = itemAsDTO
                entry.OriginalEntity = Nothing
            End Using
        Next
        Return Request.CreateResponse(Of ChangeSetEntry())(HttpStatusCode.OK, res.ToArray())
    End Function

  <ActionExceptionMessage("CreateComponentFunction")>
  Public Function GetEmpty() As ComponentFunctionDTO

    Using lUnit As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Unknown)
        Return lUnit.Interspec.Function.CreateFunction()
      End Using

  End Function

End Class
End Namespace
