' Web API endpoints for sample types: reading full records, headers and sub-samples, creating
' empty records and new versions, and saving edits. Every action gets a unit of work from the base
' controller with EventManagerType.None and delegates to its SampleType or SampleTypes members.
' Only CreateNewVersion, UpdateLastScheduled and Submit call SaveChanges, each inside a Using
' block. GetCurrentHeaders builds its filter and sort from raw query-string keys through GetFilter
' and SortBy, while GetHeaders and GetHeadersFiltered take OData query options.
Imports DralaRiaSuiteBackend
Imports System.Web.Http.OData.Query
Imports RnD.BusinessLayer.Interfaces.Model
Imports System.Web.Http
Imports Newtonsoft.Json
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports Microsoft.Web.Http.Data
Imports System.Net.Http
Imports System.Net
Imports System.Web.Http.OData
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common.Enums
Imports RnDSuiteBackend.Controllers

Namespace Global.RnDSuiteBackend.Controllers
    Public Class SampleTypeController
        Inherits BaseController

        <Filters.ActionExceptionMessage("GetFullSampleType")>
        Public Function GetFull(ByVal id As Decimal, ByVal version As Decimal) As SampleTypeFullDTO
            Return CreateUnitOfWork(EventManagerType.None).SampleType.GetFull(id, version)
        End Function

        <HttpGet(), Filters.ActionExceptionMessage("CreateNewVersion")>
        Public Function CreateNewVersion(ByVal id As Decimal?, ByVal version As Decimal?) As SampleTypeFullDTO
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Dim newSampleType = uow.SampleType.CreateNewVersion(id, version)
                ' SaveChanges runs before returning, so the client receives the new version only
                ' after the save has succeeded; if it throws, the exception propagates instead.
                uow.SaveChanges(Nothing, True)

                Return newSampleType
            End Using
        End Function

        <Filters.ActionExceptionMessage("GetEditableVersion")>
        Public Function GetEditableVersion(ByVal id As Decimal?) As SampleTypeFullDTO
            Return CreateUnitOfWork(EventManagerType.None).SampleType.GetEditableVersion(id)
        End Function

        <Filters.ActionExceptionMessage("GetActiveSampleTypeHeaders")>
        Public Function GetActiveSampleTypeHeaders() As IQueryable(Of SampleTypeHeaderDTO)
            Return CreateUnitOfWork(EventManagerType.None).SampleTypes.GetActiveSampleTypeHeaders().AsQueryable()
        End Function

        ' GET: api/SampleType
        <Filters.ActionExceptionMessage("GetSampleTypes")>
        Public Function GetSampleTypes(<FromUri()> ByVal filter() As TaskFilterDTO) As IQueryable(Of SampleTypeHeaderDTO)
            ' The headers call returns a wrapper, and only its value collection is sent back;
            ' ordering and paging come from the base class's OrderBy, Skip and Take, and filter
            ' must be bound to a non-null array for ToList.
            Return CreateUnitOfWork(EventManagerType.None).SampleTypes.GetHeaders(filter.ToList(), OrderBy, Skip, Take, Nothing, Nothing).value.AsQueryable()
        End Function

        <Filters.ActionExceptionMessage("GetEmptySampleType")>
        Public Function GetEmpty() As SampleTypeFullDTO
            Return CreateUnitOfWork(EventManagerType.None).SampleType.CreateSampleType()
        End Function

        <Filters.ActionExceptionMessage("GetFullSampleTypes")>
        Public Function GetSampleTypesFull() As IQueryable(Of SampleTypeFullDTO)
            Return CreateUnitOfWork(EventManagerType.None).SampleTypes.GetSampleTypesFull().ToList().AsQueryable()
        End Function
        <Filters.ActionExceptionMessage("GetSampleTypesHeader")>
        Public Function GetHeaders(oqp As ODataQueryOptions(Of SampleTypeFullDTO)) As List(Of SampleTypeFullDTO)
            ' AreAttributesNeeded from the base class picks the path: with attributes, the OData
            ' options are applied here to the attribute query; otherwise the options are handed to
            ' the data layer.
            If AreAttributesNeeded() Then
                ' ApplyTo returns an untyped IQueryable, so Cast restores the DTO type before the
                ' list is built.
                Return oqp.ApplyTo(CreateUnitOfWork(EventManagerType.None).SampleTypes.GetSampleTypesHeaderAttribute()).Cast(Of SampleTypeFullDTO).ToList()
            Else
                Return CreateUnitOfWork(EventManagerType.None).SampleTypes.GetSampleTypesHeader(oqp).ToList()
            End If
        End Function

        <Filters.ActionExceptionMessage("GetSampleTypesHeader")>
        Public Function GetHeadersFiltered(oqp As ODataQueryOptions(Of SampleTypeKeysDTO)) As IQueryable(Of SampleTypeKeysDTO)
            Return CreateUnitOfWork(EventManagerType.None).SampleTypes.GetSampleTypesHeaderFiltered(oqp)
        End Function

        <Filters.ActionExceptionMessage("GetSampleTypesHeader")>
        Public Function GetCurrentHeaders() As ODataWrapper(Of SampleTypeFullDTO)
            ' The filter is built before the Try, so a malformed query string fails outside this
            ' handler's logging and 500 response.
            Dim filterList As List(Of TaskFilterDTO) = GetFilter()
            Try
                Return CreateUnitOfWork(EventManagerType.None).SampleTypes.GetHeaders(filterList, SortBy, Skip, Take, Nothing, Nothing)
            Catch ex As Exception
                Log.Error($"Cannot retrieve the list of Sample Types!", ex)
                ' Any failure from the data layer is logged and rethrown as a 500 response whose
                ' body is the exception message.
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Turns the query string into at most one filter, reading only index 0. Example:
        ''' filter.logic=and, filter.filters[0].field=Name, filter.filters[0].operator=contains,
        ''' filter.filters[0].value=abc gives one filter with Value abc and the fixed ColumnType and
        ''' ColumnID; without the logic or value key the list stays empty.
        ''' </summary>
        Private Function GetFilter() As List(Of TaskFilterDTO)
            Dim listOfFilters As List(Of TaskFilterDTO) = New List(Of TaskFilterDTO)()
            ' ToDictionary throws if a key appears twice in the query string, so repeated
            ' parameters fail the request.
            Dim dict As Dictionary(Of String, String) = Request.GetQueryNameValuePairs().ToDictionary(Function(x) x.Key, Function(x) x.Value)
            ' Only logic and value are checked, yet the field and operator keys must also be
            ' present, since reading a missing key throws KeyNotFoundException.
            If dict.ContainsKey("filter.logic") AndAlso dict.ContainsKey("filter.filters[0].value") Then
                Dim filter As TaskFilterDTO = New TaskFilterDTO()
                filter.Logic = dict("filter.logic")
                filter.Field = dict("filter.filters[0].field")
                filter.Operator = dict("filter.filters[0].operator")
                filter.Value = dict("filter.filters[0].value")
                ' Column type and id are constants, so whatever field the client names, the filter
                ' always carries these two values.
                filter.ColumnType = "RndvSt"
                filter.ColumnID = "DESCRIPTION"
                listOfFilters.Add(filter)
            End If

            Return listOfFilters
        End Function

        ''' <summary>
        ''' Reads only the first sort field from the query string; no sort direction is read.
        ''' </summary>
        Private ReadOnly Property SortBy() As String
            Get
                Dim pairs = Request.GetQueryNameValuePairs()
                ' When the key is absent, FirstOrDefault yields a default pair, so this returns
                ' Nothing and the headers call gets no sort field.
                Return pairs.FirstOrDefault(Function(x) x.Key = "sort[0].field").Value
            End Get
        End Property

        <Filters.ActionExceptionMessage("GetSampleTypesHeader")>
        Public Function GetSampleTypesHeaderForRequest(ByVal id As Decimal, ByVal version As Decimal) As IQueryable(Of SampleTypeHeaderDTO)
            Return CreateUnitOfWork(EventManagerType.None).SampleTypes.GetHeaders(id, version).ToList().AsQueryable()
        End Function

        <Filters.ActionExceptionMessage("GetSampleTypesHeader")>
        Public Function GetSampleTypeSubSamples(ByVal aSampleTypeId As Decimal, ByVal aVersion As Decimal) As IQueryable(Of SampleTypeSampleTypeFullDTO)
            Return CreateUnitOfWork(EventManagerType.None).SampleType.GetSampleTypeSubSamples(aSampleTypeId, aVersion).ToList().AsQueryable()
        End Function

        <HttpPost, Filters.ActionExceptionMessage("SubmitSampleType")>
        Public Function UpdateLastScheduled(<FromBody()> ByVal aSampleType As Object) As HttpResponseMessage
            ' The body is turned back into text and parsed with the shared settings; ID and
            ' Version must have values, because reading Value on an empty nullable throws.
            Dim st = (JsonConvert.DeserializeObject(Of SampleTypeHeaderDTO)(aSampleType.ToString(), JsonSerializerSettings.Settings))
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                uow.SampleType.UpdateLastScheduled(st.ID.Value, st.Version.Value, st.LastScheduled)
                uow.SaveChanges(Nothing, True)
            End Using
            ' The header as parsed from the request is echoed back with status 200.
            Return ControllerContext.Request.CreateResponse(Of SampleTypeHeaderDTO)(HttpStatusCode.OK, st)
        End Function

        <HttpPost, Filters.ActionExceptionMessage("SubmitSampleType")>
        Public Function Submit(<FromBody()> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
            ' Each entry gets its own unit of work and save, so entries saved before a failing one
            ' stay saved.
            For Each entry As ChangeSetEntry In aChangeSet.ToList()
                Dim dto As SampleTypeFullDTO = (JsonConvert.DeserializeObject(Of SampleTypeFullDTO)(entry.Entity.ToString(), JsonSerializerSettings.Settings))
                ' The original is parsed with SettingsWithoutValidation while the edited entity
                ' uses the validating settings; UpdateSampleType receives both as new and old
                ' state.
                Dim orgDto As SampleTypeFullDTO = (JsonConvert.DeserializeObject(Of SampleTypeFullDTO)(entry.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation))

                Using uow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                    uow.SampleType.UpdateSampleType(dto, orgDto)
                    uow.SaveChanges(Nothing, True)

                    ' After the save the entry carries the DTO as it stands after UpdateSampleType
                    ' and no original, and these entries form the response.
                    entry.Entity = dto
                    entry.OriginalEntity = Nothing
                End Using
            Next
            Return Request.CreateResponse(HttpStatusCode.OK, aChangeSet.ToArray())
        End Function

    End Class
End Namespace
