' Lists specifications awaiting approval and saves grid edits to them. It also exposes read-only
' queries for configured approvals, approval statuses, users who approved and pending approvals
' for a specification id and version. Submit applies all entries in one unit of work and saves
' once at the end. Each saved row is stamped with that session's transaction id.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.Common
Imports RnD.Common.Serialization
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.ODataControllers
Public Class SignOffSpecificationsController
    Inherits RnDSuiteBackend.Controllers.BaseController

    Public Function [Get](<FromUri()> filter As Model.TaskFilterDTO(), <FromUri()> expression As String, <FromUri()> Optional ByVal workspaceId As Decimal? = Nothing) As Model.ODataWrapper(Of SpecificationHeaderDTO)
        Try
            ' The optional workspaceId is passed on as Nothing when absent.
            Return CreateUnitOfWork(Enums.EventManagerType.None).Interspec.Specification.GetSpecificationsToApprove(filter.ToList(), OrderBy, Skip, Take, expression, workspaceId)
        Catch ex As Exception
            Log.Error("Get failed in SpecificationsController!", ex)
            Throw New HttpResponseException(Me.Request.CreateResponse(Net.HttpStatusCode.InternalServerError, ex.Message))
        End Try
    End Function

    <ActionExceptionMessage("Specifications save changes failed!")>
    <ValidationResponseFilter>
    <HttpPost()>
    Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        If aChangeSet Is Nothing Then
            Return Me.ControllerContext.Request.CreateResponse(Of ChangeSetEntry())(Net.HttpStatusCode.OK, New List(Of ChangeSetEntry)().ToArray)
        End If

        Dim specChangeSet As List(Of ChangeSetEntry) = aChangeSet.ToList()
        ' One unit of work spans the whole change set, so all applied edits are persisted together
        ' by the single SaveChanges after the loop.
        Using factory = CreateUnitOfWork(Enums.EventManagerType.None)
            ' The transaction id is read once from the session, so every row saved in this request
            ' gets the same value.
            Dim transactionId As Int64 = factory.FactorySession.TransactionId
            For Each entry As ChangeSetEntry In specChangeSet
                Dim spec As SpecificationGridRowDTO = JsonConvert.DeserializeObject(Of SpecificationGridRowDTO)(entry.Entity.ToString, RnD.Common.Serialization.JsonSerializerSettings.Settings)
                ' Unlike the other Submit actions, the original row here is read with the same
                ' Settings as the edited one.
                Dim original As SpecificationGridRowDTO = JsonConvert.DeserializeObject(Of SpecificationGridRowDTO)(entry.OriginalEntity.ToString, RnD.Common.Serialization.JsonSerializerSettings.Settings)

                ' Rows whose ShouldSaveChanges is false are skipped and returned unchanged,
                ' keeping the transaction id they were sent with.
                If spec.ShouldSaveChanges Then
                    ' Standard properties, info fields, attributes and plants are each updated by
                    ' comparing the edited row with its original, all within the same session
                    ' before saving.
                    factory.Interspec.Specification.UpdateStandardProperties(spec, original)
                    factory.Interspec.SpecificationInfoField.UpdateInfoFields(spec.InfoFields, original.InfoFields)
                    factory.Interspec.SpecificationAttributes.UpdateAttributes(spec, original)          'update standard attribute values
                    factory.Interspec.Material.UpdateSpecificationPlants(spec.MaterialId, spec.Plants, original.Plants)

                    spec.TransactionId = transactionId
                    entry.Entity = spec
                End If
            Next
            ' SaveChanges runs even when no entry was flagged for saving.
            factory.SaveChanges(Nothing, True)
        End Using

        Return Me.ControllerContext.Request.CreateResponse(Of ChangeSetEntry())(Net.HttpStatusCode.OK, specChangeSet.ToArray)
    End Function

    ''' <summary>
    ''' Reads configured approvals for a specification id and version, using a unit of work disposed
    ''' on return.
    ''' </summary>
    Public Function GetConfigApprovals(specID As Decimal, v As Decimal) As List(Of Model.ApprovalStatusInfo)
        Using ctx = CreateUnitOfWork(Enums.EventManagerType.None)
            Return ctx.Interspec.Specification.GetConfigApprovals(specID, v)
        End Using
    End Function

    ''' <summary>
    ''' Reads the approval statuses for a specification id and version.
    ''' </summary>
    Public Function GetApprovalStatuses(specID As Decimal, v As Decimal) As List(Of Model.BaseStatusDTO)
        Using ctx = CreateUnitOfWork(Enums.EventManagerType.None)
            Return ctx.Interspec.Specification.GetApprovalStatuses(specID, v)
        End Using
    End Function

    ''' <summary>
    ''' Returns the users who approved the given specification id and version.
    ''' </summary>
    <ActionExceptionMessage("GetUsersThatApproved")>
    Public Function GetUsersThatApproved(id As Decimal, v As Decimal) As IQueryable(Of Model.UserStatusApproval)
        Using ctx = CreateUnitOfWork(Enums.EventManagerType.None)
            Return ctx.Interspec.Specification.GetUsersThatApprovedSpec(id, v)
        End Using
    End Function

    ''' <summary>
    ''' Returns the pending approvals for the given specification id and version.
    ''' </summary>
    <ActionExceptionMessage("GetPendingApprovals")>
    Public Function GetPendingApprovals(id As Decimal, v As Decimal) As Model.ApprovalInfo
        Using ctx = CreateUnitOfWork(Enums.EventManagerType.None)
            Return ctx.Interspec.Specification.GetSpecificationPendingApprovals(id, v)
        End Using
    End Function

End Class
End Namespace
