Imports DralaRiaSuiteBackend
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web.Http
Imports System.Web.Http.OData
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnDSuiteBackend.Filters
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Serialization
Imports RnD.BusinessLayer.Interfaces.Factory
Imports System.Web.Http.OData.Query
Imports System.Net.Http
Imports System.Net
Imports RnD.Common.Enums
Imports System.Web.Http.Controllers

Namespace Global.RnDSuiteBackend.Controllers
Public Class ProtocolController
    Inherits BaseController

    <Filters.ActionExceptionMessage("GetMatrixHeader")>
    Public Function GetMatrixHeader(id As Decimal, version As Decimal) As Data.DataTable
        ' Both id and version are needed to select one protocol revision; the result is a
        ' DataTable built by the business layer rather than a DTO.
        Return CreateUnitOfWork().Protocol.GetMatrixHeader(id, version)
    End Function

    <Filters.ActionExceptionMessage("GetProtocolHeader")>
    Public Function GetMatrix(id As Decimal, version As Decimal) As Data.DataTable
        Return CreateUnitOfWork().Protocol.GetMatrix(id, version)
    End Function

    <Filters.ActionExceptionMessage("GetProtocolHeader")>
    Public Function GetHeaders() As IQueryable(Of ProtocolHeaderDTO)
        ' ToList runs the header query inside this call, and AsQueryable only wraps the in-memory
        ' list, so any query composed afterwards works on objects already loaded.
        Return CreateUnitOfWork().Protocols.GetProtocolsHeader().ToList.AsQueryable
    End Function

    <Filters.ActionExceptionMessage("GetFullProtocol")>
    Public Function GetFull(id As Decimal, version As Decimal) As ProtocolFullDTO
        Return CreateUnitOfWork().Protocol.GetFull(id, version)
    End Function

    <Filters.ActionExceptionMessage("GetEmptyProtocol")>
    Public Function GetEmpty() As ProtocolFullDTO
        ' CreateProtocol builds the model, but no SaveChanges is called here, unlike
        ' CreateNewVersion.
        Return CreateUnitOfWork().Protocol.CreateProtocol()
    End Function

    <Filters.ActionExceptionMessage("CreateNewVersion")>
    <HttpGet()>
    Public Function CreateNewVersion(id As Decimal?, version As Decimal?) As ProtocolFullDTO
        Dim anAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork()
        ' The nullable id and version pass through unchanged. The new version is produced first
        ' and SaveChanges is then called on the same factory, so the returned DTO is the one
        ' created before saving.
        Dim result As ProtocolFullDTO = anAwareObjectFactory.Protocol.CreateNewVersion(id, version)
        anAwareObjectFactory.SaveChanges()
        Return result
    End Function

    <Filters.ActionExceptionMessage("GetEditableVersion")>
    Public Function GetEditableVersion(id As Decimal?) As ProtocolFullDTO
        Return CreateUnitOfWork().Protocol.GetEditableVersion(id)
    End Function

    <Filters.ActionExceptionMessage("SubmitProtocol")>
    <HttpPost()>
    Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage

        ' Each entry carries the edited protocol and its original as JSON text; ToList takes a
        ' snapshot of the incoming sequence before the loop rewrites the entries.
        For Each entry In aChangeSet.ToList()
            Dim Protocol As ProtocolFullDTO = JsonConvert.DeserializeObject(Of ProtocolFullDTO)(entry.Entity.ToString(), Common.Serialization.JsonSerializerSettings.Settings)
            ' The original is read with SettingsWithoutValidation while the edited entity above
            ' uses Settings, so the two JSON bodies are deserialized under different settings.
            Dim original As ProtocolFullDTO = JsonConvert.DeserializeObject(Of ProtocolFullDTO)(entry.OriginalEntity.ToString(), Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)
            ' Each entry gets its own factory and its own SaveChanges, so if a later entry fails,
            ' the SaveChanges calls for earlier entries have already run.
            Using unitOfWork = CreateUnitOfWork()
                unitOfWork.Protocol.UpdateProtocol(Protocol, original)
                unitOfWork.SaveChanges()
                ' The entry is rewritten with the DTO that went through UpdateProtocol and
                ' SaveChanges, and OriginalEntity is cleared, so the response echoes the updated
                ' object without the original snapshot.
                entry.Entity = Protocol
                entry.OriginalEntity = Nothing
            End Using

        Next
        ' The response holds the same entry objects that were changed in the loop, returned as an
        ' array with status 200.
        Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, aChangeSet.ToArray())

    End Function

End Class
End Namespace
