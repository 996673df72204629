' Serves location types over ASP.NET Web API: header lists, active-only lists with an optional
' filter and paging, single location types, and the location types linked to sample types, request
' templates, samples and requests. Reads go through the LocationType or LocationLink member of a
' unit of work from the base controller's CreateUnitOfWork. Submit deserializes each change-set
' entry, updates it through LocationType.Update, saves it, and sends the entries back carrying the
' server's version of each entity.
Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports System.Net.Http
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnDSuiteBackend.Filters
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common.Enums
Imports RnD.Common.Exceptions
Imports System.Net
Imports Newtonsoft.Json
Imports RnD.Common
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports System.Web.Http.OData

Namespace Global.RnDSuiteBackend.Controllers
    Public Class LocationTypeController
        Inherits BaseController

        ''' <summary>
        ''' EnableQuery applies OData query options from the request to the result, with
        ''' MaxNodeCount capping the size of the parsed query at 450 nodes. The list is built first,
        ''' so these options run in memory over all headers.
        ''' </summary>
        <EnableQuery(MaxNodeCount:=450)>
        <ActionExceptionMessage("GetLocationTypeHeaders")>
        Function GetHeaders() As IQueryable(Of LocationTypeDTO)
            Return CreateUnitOfWork(EventManagerType.None).LocationType.GetHeaders.ToList.AsQueryable
        End Function

        ''' <summary>
        ''' This overload, used when no filter is given, sorts the active headers by Description
        ''' before building the list and does no paging.
        ''' </summary>
        Function GetActiveLocationTypes() As IQueryable(Of LocationTypeDTO)
            Return CreateUnitOfWork(EventManagerType.None).LocationType.GetActiveHeaders().OrderBy(Function(x) x.Description).ToList.AsQueryable
        End Function

        ''' <summary>
        ''' The filter overload passes the inherited Skip and Take values, so paging is done by
        ''' GetFilteredActiveHeaders rather than here.
        ''' </summary>
        Function GetActiveLocationTypes(filter As String) As IQueryable(Of LocationTypeDTO)
            Return CreateUnitOfWork(EventManagerType.None).LocationType.GetFilteredActiveHeaders(filter, Skip, Take).ToList.AsQueryable()
        End Function

        <ActionExceptionMessage("GetLocationType")>
        Function GetFull(id As Decimal) As LocationTypeDTO
            Return CreateUnitOfWork(EventManagerType.None).LocationType.GetFull(id)
        End Function

        <ActionExceptionMessage("GetLocationType")>
        Function GetFullWithActiveLocations(id As Decimal) As LocationTypeDTO
            Return CreateUnitOfWork(EventManagerType.None).LocationType.GetFullWithActiveLocations(id)
        End Function

        <ActionExceptionMessage("GetLocationTypeEmpty")>
        Function GetEmpty() As LocationTypeDTO
            Return CreateUnitOfWork(EventManagerType.None).LocationType.GetEmpty
        End Function

        <ActionExceptionMessage("GetSampleTypeLocations")>
        Function GetSampleTypeLocations(aSampleTypeId As Decimal, aVersion As Decimal) As List(Of LocationTypeDTO)
            Return CreateUnitOfWork(EventManagerType.None).LocationLink.GetSampleTypeLocations(aSampleTypeId, aVersion)
        End Function

        <ActionExceptionMessage("GetRequestTemplateLocations")>
        Function GetRequestTemplateLocations(aRequestTemplateId As Decimal, aVersion As Decimal) As List(Of LocationTypeDTO)
            Return CreateUnitOfWork(EventManagerType.None).LocationLink.GetRequestTemplateLocations(aRequestTemplateId, aVersion)
        End Function

        <ActionExceptionMessage("GetSampleLocations")>
        Function GetSampleLocations(aSampleId As Decimal) As List(Of LocationTypeDTO)
            Return CreateUnitOfWork(EventManagerType.None).LocationLink.GetSampleLocations(aSampleId)
        End Function

        <ActionExceptionMessage("GetRequestLocations")>
        Function GetRequestLocations(aRequestId As Decimal) As List(Of LocationTypeDTO)
            Return CreateUnitOfWork(EventManagerType.None).LocationLink.GetRequestLocations(aRequestId)
        End Function

        <HttpPost>
        <ValidationResponseFilter>
        <ActionExceptionMessage("SaveLocationType")>
        Function Submit(<FromBody> aChangeSet As IEnumerable(Of Microsoft.Web.Http.Data.ChangeSetEntry)) As HttpResponseMessage
            ' A missing or empty body binds as Nothing. It gets a 200 response with an empty array
            ' instead of failing at ToList.
            If aChangeSet Is Nothing Then
                Return Request.CreateResponse(HttpStatusCode.OK, New List(Of Microsoft.Web.Http.Data.ChangeSetEntry)().ToArray())
            End If
            ' The entries are copied to a list so each item can be changed in the loop and the
            ' same items returned.
            Dim aChangeSetItems = aChangeSet.ToList()
            'In this objects the response from the server side will be stored
            For Each item In aChangeSetItems
                Dim LocationType As LocationTypeDTO = JsonConvert.DeserializeObject(Of LocationTypeDTO)(item.Entity.ToString(), JsonSerializerSettings.Settings)
                ' The edited entity is read with Settings and the original with
                ' SettingsWithoutValidation, and Update receives both.
                Dim LocationTypeOriginal As LocationTypeDTO = JsonConvert.DeserializeObject(Of LocationTypeDTO)(item.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)
                ' Each entry has its own unit of work and its own save, so entries processed
                ' before a failing one remain saved. There is no catch here, so the exception
                ' leaves the method.
                Using Factory = CreateUnitOfWork(EventManagerType.None)
                    Factory.LocationType.Update(LocationType, LocationTypeOriginal)
                    Factory.SaveChanges(Nothing, True)
                    ' The entry now carries the DTO as Update left it, and OriginalEntity is
                    ' cleared before the response is built.
                    item.Entity = LocationType
                    item.OriginalEntity = Nothing
                End Using
            Next
            Return Request.CreateResponse(HttpStatusCode.OK, aChangeSetItems.ToArray())
        End Function

    End Class
End Namespace
