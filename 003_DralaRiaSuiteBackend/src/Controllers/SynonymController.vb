' Serves synonym records over Web API with the same shape as the allergen controller:
' OData-queryable headers, a full record by id, a blank record, and Submit for change sets. Read
' actions use a unit of work without event handling, while Submit uses the parameterless
' CreateUnitOfWork for each entry.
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
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnD.Common.Enums
Imports RnD.Common
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers


    Public Class SynonymController
        Inherits BaseController


        <ActionExceptionMessage("GetSynonymHeaders")>
        <EnableQuery(MaxNodeCount:=450)>
        Function GetHeaders() As IQueryable(Of SynonymHeaderDTO)
            ' Headers are fetched in full, then EnableQuery applies the OData options to that
            ' in-memory list, subject to the 450-node limit.
            Return CreateUnitOfWork(EventManagerType.None).Interspec.Synonym.GetHeaders.ToList.AsQueryable

        End Function

        <ActionExceptionMessage("GetFullSynonym")>
        Function GetFull(ByVal id As Decimal) As SynonymFullDTO
            Return CreateUnitOfWork(EventManagerType.None).Interspec.Synonym.GetFull(id)
        End Function

        <HttpPost, ActionExceptionMessage("SynonymUpdate")>
        Public Function Submit(<FromBody> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage

            Dim updated = aChangeSet.ToList

            ' Entries are committed one at a time, so a failure partway leaves earlier entries
            ' saved.
            For Each changeSetEntry In updated
                Dim update As SynonymFullDTO = JsonConvert.DeserializeObject(Of SynonymFullDTO)(changeSetEntry.Entity.ToString(), JsonSerializerSettings.Settings)
                Dim original As SynonymFullDTO = JsonConvert.DeserializeObject(Of SynonymFullDTO)(changeSetEntry.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

                Using bof As IEventAwareObjectFactory = CreateUnitOfWork()
                    bof.Interspec.Synonym.UpdateSynonym(update, original)

                    ' Save the changes
                    bof.SaveChanges()

                    ' The original is cleared so the client receives only the saved state.
                    changeSetEntry.Entity = update
                    changeSetEntry.OriginalEntity = Nothing
                End Using

            Next

            Return Request.CreateResponse(HttpStatusCode.OK, updated.ToArray())
        End Function

        <ActionExceptionMessage("CreateSynonym")>
        Public Function GetEmpty() As SynonymFullDTO
            Return CreateUnitOfWork(EventManagerType.None).Interspec.Synonym.CreateSynonym
        End Function
    End Class

End Namespace
