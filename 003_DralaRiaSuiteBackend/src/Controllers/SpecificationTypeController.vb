' Serves specification types over Web API: headers for OData queries, a full record by id, a blank
' record, and a change-set Submit that writes edits back. Read actions use a unit of work without
' event handling, while each submitted entry gets the parameterless one. Submit also carries
' ValidationResponseFilter and accepts a missing body.
Option Strict On

Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http

Imports System.Web.Http
Imports System.Web.Http.OData
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnD.Common.Enums
Imports RnD.Common
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers

    Public Class SpecificationTypeController
        Inherits BaseController

        <ActionExceptionMessage("GetSpecificationType")>
        Function GetFull(ByVal id As Decimal) As SpecificationTypeFullDTO
            Return CreateUnitOfWork(EventManagerType.None).Interspec.SpecificationType.GetFull(id)
        End Function


        ''' <summary>
        ''' Headers are fetched in full, then EnableQuery applies the OData options to that
        ''' in-memory list, subject to the 450-node limit.
        ''' </summary>
        <ActionExceptionMessage("GetSpecificationTypeHeaders")>
        <EnableQuery(MaxNodeCount:=450)>
        Function GetHeaders() As IQueryable(Of SpecificationTypeDTO)
            Return CreateUnitOfWork(EventManagerType.None).Interspec.SpecificationType.GetHeaders.ToList.AsQueryable
        End Function

        <ActionExceptionMessage("CreateSpecification")>
        Public Function GetEmpty() As SpecificationTypeFullDTO
            ' This overload takes an access mode and a Nothing argument. The Using block disposes
            ' the factory once GetEmpty's result has been produced.
            Using bof As IEventAwareObjectFactory = CreateUnitOfWork(DatabaseAccessMode.Default, Nothing, EventManagerType.None)
                Return bof.Interspec.SpecificationType.GetEmpty
            End Using
        End Function

        <HttpPost(), _
         ValidationResponseFilter, _
         ActionExceptionMessage("SaveSpecification")>
        Public Function Submit(<FromBody> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
            ' A null change set, as when the request body is empty or does not bind, yields 200
            ' with an empty array instead of an exception.
            If aChangeSet Is Nothing Then Return Request.CreateResponse(HttpStatusCode.OK, New List(Of ChangeSetEntry)().ToArray())
            Dim updated = aChangeSet.ToList

            ' Each entry is saved in its own unit of work, then returned holding the updated DTO
            ' with its original cleared.
            For Each changeSetEntry In updated
                Dim update As SpecificationTypeFullDTO = JsonConvert.DeserializeObject(Of SpecificationTypeFullDTO)(changeSetEntry.Entity.ToString(), JsonSerializerSettings.Settings)
                Dim original As SpecificationTypeFullDTO = JsonConvert.DeserializeObject(Of SpecificationTypeFullDTO)(changeSetEntry.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

                Using bof As IEventAwareObjectFactory = CreateUnitOfWork()
                    bof.Interspec.SpecificationType.Update(update, original)

                    ' Save the changes
                    bof.SaveChanges()

                    changeSetEntry.Entity = update
                    changeSetEntry.OriginalEntity = Nothing
                End Using

            Next

            Return Request.CreateResponse(HttpStatusCode.OK, updated.ToArray())
        End Function


    End Class

End Namespace
