' Location endpoints that read full locations, header lists, plants and companies through an
' unevented business-object factory, plus a POST that applies client change sets. Reads go through
' either the Location or the Locations object of the factory, and several turn their results into
' IQueryable for the caller. Submit gives each change entry its own unit of work and save. Entries
' are therefore processed and committed one after another, not as a single batch.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common.Enums
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnDSuiteBackend.Filters
Imports RnD.BusinessLayer.Interfaces.Model


Namespace Global.RnDSuiteBackend.Controllers
    Public Class LocationController
        Inherits BaseController

        <ActionExceptionMessage("GetFullLocation")>
        Public Function GetFull(ByVal id As Decimal) As LocationFullDTO

            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            Return boe.Location.GetFull(id)

        End Function

        <ActionExceptionMessage("GetLocationHeaders")>
        Public Function GetHeaders() As IQueryable(Of LocationHeaderDTO)
            Dim locationHeaders As List(Of LocationHeaderDTO)
            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            ' ToList loads all headers before the list is exposed as IQueryable, so later query
            ' options run over memory and not against the business layer.
            locationHeaders = boe.Locations.GetHeaders().ToList()

            Return locationHeaders.AsQueryable()
        End Function

        ''' <summary>
        ''' This action shares the "GetLocationHeaders" message key with GetHeaders, so failures in
        ''' either action report the same message.
        ''' </summary>
        <ActionExceptionMessage("GetLocationHeaders")>
        Public Function GetActiveLocations() As IQueryable(Of LocationHeaderDTO)

            Dim locationHeaders As List(Of LocationHeaderDTO)
            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            locationHeaders = boe.Locations.GetActiveHeaders().ToList()

            ' Active headers are sorted by Description before being returned. For example, "Plant
            ' B", "Lab A" comes back as "Lab A", "Plant B".
            Return locationHeaders.OrderBy(Function(x) x.Description).ToList().AsQueryable()
        End Function

        <ActionExceptionMessage("GetEmptyLocation")>
        Public Function GetEmpty() As LocationFullDTO

            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            Return boe.Location.GetEmpty()

        End Function

        <ActionExceptionMessage("GetLocations")>
        Public Function GetLocations(ByVal aLocationtype As Decimal) As IEnumerable(Of LocationHeaderDTO)
            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            Return boe.Locations.GetLocations(aLocationtype)
        End Function

        <ActionExceptionMessage("GetPlants")>
        Public Function GetPlants() As IQueryable(Of LocationHeaderDTO)
            Dim plants As IEnumerable(Of LocationHeaderDTO)
            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            plants = boe.Location.GetPlants()

            Return plants.AsQueryable()
        End Function

        ''' <summary>
        ''' Skip and Take are not parameters of this overload and are not declared in this class;
        ''' they supply the paging window passed with the filter text. ToList runs the filtered page
        ''' immediately.
        ''' </summary>
        Public Function GetPlants(filter As String) As IQueryable(Of LocationHeaderDTO)
            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            Return boe.Location.GetFilteredPlants(filter, Skip, Take).ToList().AsQueryable()
        End Function

        <ActionExceptionMessage("GetPlantsOfSpecification")>
        Public Function GetSpecificationPlants(aSpecId As Decimal?) As IQueryable(Of LocationHeaderDTO)

            ' A missing spec id returns an empty queryable without creating a unit of work.
            If (aSpecId.HasValue) Then
                Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return boe.Interspec.Material.GetSpecPlants(aSpecId.Value).AsQueryable()
            Else
                Return New List(Of LocationHeaderDTO)().AsQueryable()
            End If

        End Function


        <ActionExceptionMessage("GetSupplierCompanies")>
        Public Function GetCompanies() As IQueryable(Of LocationHeaderDTO)

            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            Return boe.Location.GetCompanies()

        End Function

        <HttpPost>
        <ActionExceptionMessage("SubmitLocation")>
        Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage

            ' Deserialization is not checked for null here, so a null change set makes ToList
            ' throw before any entry is processed.
            Dim changes = aChangeSet.ToList()

            For Each change In changes
                ' The current entity is read with the validating settings and the original with
                ' SettingsWithoutValidation, so only the edited state has to pass validation.
                Dim currentEntity = JsonConvert.DeserializeObject(Of LocationFullDTO)(change.Entity.ToString(), JsonSerializerSettings.Settings)
                Dim originalEntity = JsonConvert.DeserializeObject(Of LocationFullDTO)(change.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

                ' Each entry opens and saves its own unit of work. If a later entry throws,
                ' entries earlier in the list are already saved.
                Using eventAwareBoe As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                    eventAwareBoe.Location.UpdateLocation(currentEntity, originalEntity)
                    eventAwareBoe.SaveChanges(Nothing, True)

                    ' Swapping the raw JSON for the typed DTO and clearing OriginalEntity makes
                    ' the response carry only the current state of each entry.
                    change.Entity = currentEntity
                    change.OriginalEntity = Nothing
                End Using
            Next

            Return Request.CreateResponse(HttpStatusCode.OK, changes.ToArray())
        End Function

    End Class
End Namespace
