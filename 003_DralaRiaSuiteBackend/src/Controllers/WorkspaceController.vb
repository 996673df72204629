' Serves workspace data over Web API: header lists, full and empty workspace DTOs, deactivation
' and reactivation, entity transfer, and adding or removing items given as string identifiers.
' Each action gets a unit of work from CreateUnitOfWork with the System event manager type and
' hands the work to its Workspaces member. Write actions then call SaveChanges(Nothing, True)
' inside a Using block, so the unit of work is disposed only after the save has run. Submit turns
' each change-set entry into a pair of WorkspaceFullDTO objects, applies the pair in its own unit
' of work, and echoes the entries back.
Imports DralaRiaSuiteBackend
Imports System.Net.Http
Imports System.Web.Http
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common
Imports RnD.Common.Enums
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces
Imports RnD.Common.Model
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers
    Public Class WorkspaceController
        Inherits BaseController
        <ActionExceptionMessage("GetWorkspaceHeader")>
        Public Function GetHeaders() As IQueryable(Of WorkspaceHeaderDTO)
            ' ToList runs the query at once; AsQueryable only wraps the resulting list, so any
            ' further query composition runs in memory against it.
            Return CreateUnitOfWork(EventManagerType.System).Workspaces.GetHeaders().ToList().AsQueryable()
        End Function

        <ActionExceptionMessage("GetWorkspaceHeader")>
        Public Function GetAllHeaders() As IQueryable(Of WorkspaceHeaderDTO)
            ' Differs from GetHeaders only in calling GetAllHeaders, and it reports failures under
            ' the same message key.
            Return CreateUnitOfWork(EventManagerType.System).Workspaces.GetAllHeaders().ToList().AsQueryable()
        End Function

        <ActionExceptionMessage("GetHeadersContentSearch")>
        Public Function GetHeadersContentSearch(aDescription As String) As IQueryable(Of WorkspaceHeaderDTO)
            ' Calls the GetHeaders overload that takes a description and materializes the result
            ' in the same way.
            Return CreateUnitOfWork(EventManagerType.System).Workspaces.GetHeaders(aDescription).ToList().AsQueryable()
        End Function

        <HttpGet>
        <ActionExceptionMessage("DeactivateWorkspace")>
        Public Function DeactivateWorkspace(aWorkspace As Decimal) As Boolean

            Using uow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.System)
                uow.Workspaces.DeactivateWorkspace(aWorkspace)
                ' The deactivation and its save use one unit of work, and disposal comes only
                ' after both.
                uow.SaveChanges(Nothing, True)
            End Using
        End Function

        <HttpGet>
        <ActionExceptionMessage("ReactivateWorkspace")>
        Public Function ReactivateWorkspace(aWorkspace As Decimal) As Boolean

            Using uow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.System)
                uow.Workspaces.ReactivateWorkspace(aWorkspace)
                uow.SaveChanges(Nothing, True)
            End Using
        End Function

        <HttpGet>
        <ActionExceptionMessage("GetWorkspacesDropdownData")>
        Public Function GetWorkspacesDropdownData() As List(Of WorkspaceDropdownObjectDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.System)
                Return CreateUnitOfWork(EventManagerType.System).Workspaces.GetAvailableWorkspaceDropdownElements()
            End Using
        End Function

        <ActionExceptionMessage("TransferEntitiesWorkspace")>
        Public Function TransferEntities(aWorkspace As Decimal) As Boolean

            Using uow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.System)
                uow.Workspaces.TransferEntities(aWorkspace)
                uow.SaveChanges(Nothing, True)
            End Using
        End Function

        <ActionExceptionMessage("AssignToWorkspace")>
        Public Function AssignToWorkspace(aWorkspaceId As Decimal, <FromBody()> aDTOs As List(Of String)) As Boolean
            ' Declared outside the Using block so the result can still be read after the unit of
            ' work is disposed.
            Dim result As AssignObjectsResultDTO = Nothing
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.System)
                result = uow.Workspaces.AssignToWorkspace(aWorkspaceId, aDTOs)
                ' The save runs before the error check, so anything the unit of work accepted is
                ' saved even when some identifiers failed.
                uow.SaveChanges(Nothing, True)
            End Using
            If result.HasErrors Then
                ' The errors are joined into one message; for example, the errors "x" and "y"
                ' become "x;y".
                Throw New BusinessException(String.Join(";", result.Errors))
            End If
        End Function

        <ActionExceptionMessage("RemoveFromWorkspace")>
        Public Function RemoveFromWorkspace(aWorkspaceId As Decimal, <FromBody()> aDTOs As List(Of String)) As Boolean
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.System)
                ' Unlike AssignToWorkspace, no result is checked here, so only a thrown exception
                ' signals failure.
                uow.Workspaces.RemoveFromWorkspace(aWorkspaceId, aDTOs)
                uow.SaveChanges(Nothing, True)
            End Using
        End Function

        <ActionExceptionMessage("GetFullWorkspace")>
        Public Function GetFull(id As Decimal) As WorkspaceFullDTO
            ' A read-only action, so no SaveChanges is called.
            Return CreateUnitOfWork(EventManagerType.System).Workspaces.GetFull(id)
        End Function

        <ActionExceptionMessage("GetEmptyWorkspace")>
        Public Function GetEmpty() As WorkspaceFullDTO
            Return CreateUnitOfWork(EventManagerType.System).Workspaces.GetEmpty()
        End Function

        <HttpPost()>
        Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
            ' The list is materialized so the same entry objects can be changed in the loop and
            ' returned at the end.
            Dim nChangeSet = aChangeSet.ToList()
            For Each changeSetEntry As ChangeSetEntry In nChangeSet
                Dim current = JsonConvert.DeserializeObject(Of WorkspaceFullDTO)(changeSetEntry.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
                ' The original snapshot is parsed with a different settings object from the one
                ' used for the current state.
                Dim original = JsonConvert.DeserializeObject(Of WorkspaceFullDTO)(changeSetEntry.OriginalEntity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)
                ' Each entry gets its own unit of work and save, so if a later entry throws, the
                ' entries before it stay saved.
                Using uow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.System)
                    uow.Workspaces.UpdateWorkspaces(current, original)
                    uow.SaveChanges(Nothing, True)
                    ' The entry now carries the DTO as it stands after UpdateWorkspaces.
                    ' OriginalEntity is cleared, so the response holds only the resulting state.
                    changeSetEntry.Entity = current
                    changeSetEntry.OriginalEntity = Nothing
                End Using
            Next
            ' Returns every entry, in input order, with status 200.
            Return ControllerContext.Request.CreateResponse(Of ChangeSetEntry())(Net.HttpStatusCode.OK, nChangeSet.ToArray())
        End Function
    End Class
End Namespace
