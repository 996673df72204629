' Lists materials and saves edited materials. Get passes filters, layout fields, workspace ids and
' an expression, together with the base controller's ordering, paging and count flag, to the
' material layer. Submit reads each change-set entry's edited and original material from JSON,
' updates and saves each one in its own unit of work, and returns the entries to the client. Read
' failures become HTTP 500. Save failures are handled by the ActionExceptionMessage and
' ValidationResponseFilter attributes.
Imports DralaRiaSuiteBackend
Imports System.Net.Http
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports Microsoft.Web.Http.Data
Imports RnDSuiteBackend.Filters
Imports RnD.Common.Serialization
Imports Newtonsoft.Json

Namespace Global.RnDSuiteBackend.ODataControllers
Public Class MaterialsController
    Inherits RnDSuiteBackend.Controllers.BaseController

    Public Function [Get](<FromUri()> filter As Model.TaskFilterDTO(), <FromUri()> layoutFields As List(Of String), <FromUri()> workspaceIds As List(Of Decimal), <FromUri()> expression As String) As Model.ODataWrapper(Of MaterialDTO)
        Try
            ' The argument order differs from the other controllers: layoutFields comes before
            ' OrderBy, and IncludeCount comes before the workspace ids and expression.
            Return CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None).Interspec.Material.GetHeaders(filter.ToList(), layoutFields, OrderBy, Skip, Take, IncludeCount, workspaceIds, expression)
        Catch ex As Exception
            Log.Error("Get failed in MaterialsController!", ex)
            Throw New HttpResponseException(Me.Request.CreateResponse(Net.HttpStatusCode.InternalServerError, ex.Message))
        End Try
    End Function

    <ActionExceptionMessage("Material save failed! ")>
    <ValidationResponseFilter>
    <HttpPost()>
    Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        If aChangeSet Is Nothing Then
            ' A missing body yields 200 with an empty array.
            Return Me.ControllerContext.Request.CreateResponse(Of ChangeSetEntry())(Net.HttpStatusCode.OK, New List(Of ChangeSetEntry)().ToArray)
        End If

        Dim changeSet As List(Of ChangeSetEntry) = aChangeSet.ToList()
        For Each entry As ChangeSetEntry In changeSet
            Dim material As MaterialDTO = JsonConvert.DeserializeObject(Of MaterialDTO)(entry.Entity.ToString, RnD.Common.Serialization.JsonSerializerSettings.Settings)
            ' The original snapshot is read with SettingsWithoutValidation, while the edited
            ' material uses Settings.
            Dim original As MaterialDTO = JsonConvert.DeserializeObject(Of MaterialDTO)(entry.OriginalEntity.ToString, RnD.Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)

            ' A separate unit of work and SaveChanges for each entry means materials saved earlier
            ' in the loop stay committed if a later one throws.
            Using ctx = CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None)
                ctx.Interspec.Material.UpdateMaterial(material, original, Nothing)

                ctx.EventManagerType = RnD.Common.Enums.EventManagerType.None
                ctx.SaveChanges(Nothing, True)

                ' Only the entity is replaced, and OriginalEntity is left as received.
                entry.Entity = material
            End Using
        Next

        Return Me.ControllerContext.Request.CreateResponse(Of ChangeSetEntry())(Net.HttpStatusCode.OK, changeSet.ToArray)
    End Function

End Class
End Namespace
