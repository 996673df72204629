' Exposes allergen data over Web API. The read actions build a unit of work without event handling
' and return headers, one full record, or a blank record, while Submit writes client changes back.
' Header lists are materialized before being returned as IQueryable, so the OData options from
' EnableQuery run in memory on the fetched list. Submit relies on each change entry carrying both
' the edited and the original entity as JSON.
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


    Public Class AllergenController
        Inherits BaseController


        ''' <summary>
        ''' Same code path as GetAllergens below. MaxNodeCount 450 caps the size of the parsed OData
        ''' query expression, and larger queries are rejected.
        ''' </summary>
        <ActionExceptionMessage("GetAllergenHeaders")>
        <EnableQuery(MaxNodeCount:=450)>
        Function GetHeaders() As IQueryable(Of AllergenDTO)
            Return CreateUnitOfWork(EventManagerType.None).Interspec.Allergen.GetHeaders.ToList.AsQueryable

        End Function

        <ActionExceptionMessage("GetAllergenHeaders")>
        <EnableQuery(MaxNodeCount:=450)>
        Function GetAllergens() As IQueryable(Of AllergenDTO)
            Return CreateUnitOfWork(EventManagerType.None).Interspec.Allergen.GetHeaders.ToList.AsQueryable

        End Function

        ''' <summary>
        ''' Filtering and paging happen in the business layer here, using the Skip and Take values
        ''' held by the base controller; no EnableQuery is applied.
        ''' </summary>
        Function GetAllergens(ByVal filter As String) As IQueryable(Of AllergenDTO)
            Return CreateUnitOfWork(EventManagerType.None).Interspec.Allergen.GetFilteredHeaders(filter, MyClass.Skip, MyClass.Take).ToList.AsQueryable

        End Function

        <ActionExceptionMessage("GetFullAllergen")>
        Function GetFull(ByVal id As Decimal) As AllergenDTO
            Return CreateUnitOfWork(EventManagerType.None).Interspec.Allergen.GetFull(id)
        End Function

        <HttpPost, ActionExceptionMessage("AllergenUpdate")>
        Public Function Submit(<FromBody> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage

            Dim updated = aChangeSet.ToList

            ' Each entry gets its own unit of work and SaveChanges, so entries are committed one
            ' by one; if a later entry throws, earlier ones stay saved.
            For Each changeSetEntry In updated
                Dim update As AllergenDTO = JsonConvert.DeserializeObject(Of AllergenDTO)(changeSetEntry.Entity.ToString(), JsonSerializerSettings.Settings)
                Dim original As AllergenDTO = JsonConvert.DeserializeObject(Of AllergenDTO)(changeSetEntry.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

                Using bof As IEventAwareObjectFactory = CreateUnitOfWork()
                    bof.Interspec.Allergen.UpdateAllergen(update, original)

                    ' Save the changes
                    bof.SaveChanges()

                    ' The entry is rewritten with the updated DTO and its original is cleared, so
                    ' the response echoes only the post-update state.
                    changeSetEntry.Entity = update
                    changeSetEntry.OriginalEntity = Nothing
                End Using

            Next

            Return Request.CreateResponse(HttpStatusCode.OK, updated.ToArray())
        End Function

        <ActionExceptionMessage("CreateAllergen")>
        Public Function GetEmpty() As AllergenDTO
            Return CreateUnitOfWork(EventManagerType.None).Interspec.Allergen.CreateAllergen
        End Function
    End Class

End Namespace
