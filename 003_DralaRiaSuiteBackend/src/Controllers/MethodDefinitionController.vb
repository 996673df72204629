' Serves method definitions over Web API: headers for dropdowns and grids, full definitions,
' method cells, new or editable versions, and saving of edited definitions through change sets.
' Each action opens its own unit of work with CreateUnitOfWork(EventManagerType.None) and hands
' the work to one of that object's members, so no state is kept between requests. Only
' CreateNewVersion and Submit call SaveChanges(Nothing, True), after their business call; the
' other actions only read. Most read actions call ToList before returning, so the query runs
' inside the action and the caller gets an in-memory list, sometimes wrapped again with
' AsQueryable.
Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common
Imports RnD.Common.Enums
Imports RnD.Common.Serialization
Imports RnDSuiteBackend.Filters
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports Microsoft.Web.Http.Data
Imports System.Web.Http.OData
Imports System.Web.Http.OData.Query
Imports Newtonsoft.Json

Namespace Global.RnDSuiteBackend.Controllers

    Public Class MethodDefinitionController
        Inherits BaseController

        ''' <summary>
        ''' Slim ID/description pair for dropdown items; besides real headers it carries the
        ''' sentinel rows -1 "&lt;Current&gt;" and -2 "&lt;Any&gt;" added by
        ''' GetMethodDefinitionsHeader.
        ''' </summary>
        Public Class MethodDefinitionIODTO
            Public Property ID As Decimal?
            Public Property ShortDescription As String
        End Class

        <ActionExceptionMessage("GetMethodDefinitionsHeader")>
        Public Function GetMethodDefinitionsHeader(ByVal aParameterDefinitionId As Decimal?, ByVal aParameterDefinitionVersion As Decimal?) As IEnumerable(Of MethodDefinitionIODTO)

            ' GetHeaders takes a non-nullable version (.Value is read below), so a missing version
            ' is sent as -1; the id stays nullable and is passed on unchanged.
            If Not aParameterDefinitionVersion.HasValue Then
                aParameterDefinitionVersion = -1
            End If

            ' Sorting by ShortDescription happens before the sentinels are inserted, so they are
            ' not sorted in; headers "B", "A" give "<Current>", "<Any>", "A", "B".
            Dim lResult As List(Of MethodDefinitionIODTO) = (From mt In CreateUnitOfWork(EventManagerType.None).SampleTypeMethodDefinitions.GetHeaders(aParameterDefinitionId, aParameterDefinitionVersion.Value)
                                                             Select New MethodDefinitionIODTO With {.ID = mt.ID, .ShortDescription = mt.ShortDescription}).OrderBy(Function(mt) mt.ShortDescription).ToList
            ' Inserting at 0 and then at 1 keeps "<Current>" first and "<Any>" second; their
            ' negative IDs let callers tell them apart from the real headers.
            lResult.Insert(0, New MethodDefinitionIODTO With {.ID = -1, .ShortDescription = "<Current>"})
            lResult.Insert(1, New MethodDefinitionIODTO With {.ID = -2, .ShortDescription = "<Any>"})

            ' The list is already filled, so AsQueryable only wraps it in memory and the declared
            ' return type stays IEnumerable.
            Return lResult.AsQueryable

        End Function

        ''' <summary>
        ''' Creates a new version of the given method (check if new version is necessary is done in the logic layer)
        ''' </summary>
        <HttpGet, ActionExceptionMessage("CreateNewVersionMethodDefinition")>
        Public Function CreateNewVersion(ByVal id As Decimal?, ByVal version As Decimal?) As MethodDefinitionFullDTO
            ' The same factory must do both the version creation and the save, otherwise the new
            ' version would not be persisted.
            Dim lFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
            Dim lResult = lFactory.MethodDefinition.CreateNewVersion(id, version)
            ' Saving comes after CreateNewVersion, so the object returned is the one produced by
            ' the business call, not reloaded after the save.
            lFactory.SaveChanges(Nothing, True)
            Return lResult
        End Function

        <ActionExceptionMessage("GetEditableVersion")>
        Public Function GetEditableVersion(ByVal id As Decimal?) As MethodDefinitionFullDTO
            ' Nothing is saved here; any version GetEditableVersion creates or picks is returned
            ' without a SaveChanges call in this action.
            Return CreateUnitOfWork(EventManagerType.None).MethodDefinition.GetEditableVersion(id)
        End Function

        ''' <summary>
        ''' Get items for dropdownlist
        ''' </summary>
        ''' <param name="aParameterDefinitionId">FK ParameterDefinition.db_key</param>
        ''' <param name="aParameterDefinitionVersion">FK ParameterDefinition.db_keyv</param>
        ''' <returns>List from SampleTypeMethodDefinition BusinessObjects</returns>
        <ActionExceptionMessage("GetFullMethodDefinition")>
        Public Function GetMethodDefinitionsFull(ByVal aParameterDefinitionId As Decimal, ByVal aParameterDefinitionVersion As Decimal) As IEnumerable(Of MethodDefinitionFullDTO)
            ' ToList runs the query while the unit of work created in this line is still in use,
            ' before the result is serialized.
            Return (From mt In CreateUnitOfWork(EventManagerType.None).SampleTypeMethodDefinitions.GetAll(aParameterDefinitionId, aParameterDefinitionVersion)).ToList.AsQueryable
        End Function

        ''' <summary>
        ''' Get items for listlayout - grid
        ''' </summary>
        ''' <param name="aParameterDefinitionId">FK ParameterDefinition.db_key</param>
        ''' <param name="aParameterDefinitionVersion">FK ParameterDefinition.db_keyv</param>
        ''' <returns>List of MixedMethods BusinessObjects</returns>
        <ActionExceptionMessage("GetMethodDefinitions")>
        Public Function GetMethodDefinitions(ByVal aParameterDefinitionId As Decimal, ByVal aParameterDefinitionVersion As Decimal) As IEnumerable(Of MixedMethodDTO)
            ' Same pattern as GetMethodDefinitionsFull, but returns the definitions
            ' GetAssignableMethodDefinitions yields for the parameter definition.
            Return (From mt In CreateUnitOfWork(EventManagerType.None).SampleTypeMethodDefinitions.GetAssignableMethodDefinitions(aParameterDefinitionId, aParameterDefinitionVersion)).ToList.AsQueryable
        End Function

        ''' <summary>
        ''' Get selected items for listlayout
        ''' </summary>
        ''' <returns>SampleTypeMethodDefinition BusinessObject</returns>
        <ActionExceptionMessage("GetSampleTypeMethodDefinition")>
        Public Function GetSampleTypeMethodDefinition(ByVal aSampleTypeId As Decimal, ByVal aSampleTypeVersion As Decimal) As IEnumerable(Of MethodDefinitionHeaderDTO)
            ' Lookup is keyed by sample type id and version, not by parameter definition like the
            ' two actions above.
            Return (From mt In CreateUnitOfWork(EventManagerType.None).SampleTypeMethodDefinitions.GetSampleTypeMethodDefinition(aSampleTypeId, aSampleTypeVersion)).ToList.AsQueryable
        End Function

        ''' <summary>
        ''' Creates an empty MethodDefinitionFullDTO
        ''' </summary>
        ''' <returns>New MethodDefinitionFullDTO</returns>
        <ActionExceptionMessage("GetEmptyMethodDefinition")>
        Public Function GetEmpty() As MethodDefinitionFullDTO
            ' Only builds the DTO; nothing is saved until a later Submit.
            Return CreateUnitOfWork(EventManagerType.None).MethodDefinition.CreateMethodDefinition
        End Function

        <ActionExceptionMessage("GetMethodDefinitionHeader")>
        Public Function GetMethodDefinitionHeader(ByVal aMethodDefinitionId As String, ByVal aMethodDefinitionVersion As String) As MethodDefinitionHeaderDTO
            ' The id and version arrive as strings and are passed on without conversion.
            Return CreateUnitOfWork(EventManagerType.None).SampleTypeMethodDefinition.GetHeader(aMethodDefinitionId, aMethodDefinitionVersion)
        End Function

        <ActionExceptionMessage("GetFullMethodDefinition")>
        Public Function GetFull(ByVal id As Decimal, ByVal version As Decimal) As MethodDefinitionFullDTO
            ' Single definition by id and version; unlike GetEditableVersion this takes an
            ' explicit version.
            Return CreateUnitOfWork(EventManagerType.None).MethodDefinition.GetFull(id, version)
        End Function

        ''' <summary>
        ''' Get Headers of methods from MethodDefinition.
        ''' </summary>
        <ActionExceptionMessage("GetMethodDefinitionsHeader")>
        Public Function GetHeaders(ByVal aOqo As ODataQueryOptions(Of MethodDefinitionFullDTO)) As List(Of MethodDefinitionFullDTO)
            ' When AreAttributesNeeded returns true, the OData options are applied here to the
            ' attribute query and the result is cast back to MethodDefinitionFullDTO; otherwise
            ' the options go to GetAllHeaders to apply.
            If AreAttributesNeeded() Then
                Return CType(aOqo.ApplyTo(CreateUnitOfWork(EventManagerType.None).MethodDefinitions.GetMethodDefinitionHeaderAttribute()), IQueryable(Of MethodDefinitionFullDTO)).ToList
            Else
                Return CreateUnitOfWork(EventManagerType.None).MethodDefinitions.GetAllHeaders(aOqo).ToList
            End If
        End Function

        ''' <summary>
        ''' Get all active headers of methods from MethodDefinition.
        ''' </summary>
        <ActionExceptionMessage("GetActiveMethodDefinitionsHeader")>
        Public Function GetActiveHeaders(ByVal aOqo As ODataQueryOptions(Of MethodDefinitionFullDTO)) As List(Of MethodDefinitionFullDTO)
            ' The options object is passed on, so filtering and paging happen in GetActiveHeaders;
            ' ToList runs the result here.
            Return CreateUnitOfWork(EventManagerType.None).MethodDefinitions.GetActiveHeaders(aOqo).ToList
        End Function

        ''' <summary>
        ''' Cells of one method version; GetMethodCells below takes no arguments and asks the same
        ''' member for its parameterless result.
        ''' </summary>
        Public Function GetMethodMethodCells(ByVal aMethodId As Decimal, ByVal aVersion As Decimal) As List(Of MethodCellInformationDTO)
            Return CreateUnitOfWork(EventManagerType.None).MethodDefinitions.GetMethodCells(aMethodId, aVersion)
        End Function

        ''' <summary>
        ''' The list of nullable ids is bound from the query string because of FromUri.
        ''' </summary>
        <ActionExceptionMessage("GetFilteredHeaders has failed! ")>
        Public Function GetFilteredHeaders(<FromUri()> ByVal aChangeSet As List(Of Decimal?)) As List(Of MethodDefinitionFullDTO)
            Return CreateUnitOfWork(EventManagerType.None).MethodDefinitions.GetFilteredHeaders(aChangeSet)
        End Function

        Public Function GetMethodCells() As List(Of MethodCellInformationDTO)
            Return CreateUnitOfWork(EventManagerType.None).MethodDefinitions.GetMethodCells()
        End Function

        ''' <summary>
        ''' Same source as GetMethodCells, but only the short descriptions as strings.
        ''' </summary>
        Public Function GetMethodCellsShortDesc() As List(Of String)
            Return CreateUnitOfWork(EventManagerType.None).MethodDefinitions.GetMethodCellsShortDesc()
        End Function

        ''' <summary>
        ''' returns the list of editable method properties with their save ids
        ''' </summary>
        <ActionExceptionMessage("GetMethodProperties")>
        Public Function GetMethodProperties() As List(Of KeyValuePair(Of String, String))
            ' Ten fixed pairs of display label and SaveId name, in this order; labels need not
            ' match the enum name, for example "Planned Executor" maps to
            ' SaveId.PlanningUser.ToString, which is "PlanningUser".
            Return New List(Of KeyValuePair(Of String, String))({
                                                            New KeyValuePair(Of String, String)("Description", SaveId.StandardText.ToString),
                                                            New KeyValuePair(Of String, String)("Exec Start Date", SaveId.ExecStartDate.ToString),
                                                            New KeyValuePair(Of String, String)("Exec End Date", SaveId.ExecEndDate.ToString),
                                                            New KeyValuePair(Of String, String)("Executor", SaveId.Executor.ToString),
                                                            New KeyValuePair(Of String, String)("Planned Executor", SaveId.PlanningUser.ToString),
                                                            New KeyValuePair(Of String, String)("Real Cost", SaveId.RealCost.ToString),
                                                            New KeyValuePair(Of String, String)("Real Time", SaveId.RealTime.ToString),
                                                            New KeyValuePair(Of String, String)("Unit", SaveId.Unit.ToString),
                                                            New KeyValuePair(Of String, String)("Plausibility Low", SaveId.PlausibilityLow.ToString),
                                                            New KeyValuePair(Of String, String)("Plausibility High", SaveId.PlausibilityHigh.ToString)
                                                            })
        End Function

        <HttpPost, ActionExceptionMessage("SubmitMethodDefinition")>
        Public Function Submit(<FromBody()> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage

            ' Materialized once so the entries changed in the loop are the same objects returned
            ' in the response, and the input is enumerated only once.
            Dim lChangeSet = aChangeSet.ToList

            Dim lEntity As MethodDefinitionFullDTO
            Dim lOriginalEntity As MethodDefinitionFullDTO

            For Each lChange As ChangeSetEntry In lChangeSet
                ' The edited entity uses JsonSerializerSettings.Settings while the original uses
                ' SettingsWithoutValidation, so the two are read with different settings.
                lEntity = JsonConvert.DeserializeObject(Of MethodDefinitionFullDTO)(lChange.Entity.ToString, RnD.Common.Serialization.JsonSerializerSettings.Settings)
                lOriginalEntity = JsonConvert.DeserializeObject(Of MethodDefinitionFullDTO)(lChange.OriginalEntity.ToString, RnD.Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)
                ' Each entry gets its own unit of work and SaveChanges, so entries persist one by
                ' one; if a later entry throws, earlier ones stay saved.
                Using lFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                    lFactory.MethodDefinition.UpdateMethodDefinition(lEntity, lOriginalEntity)
                    lFactory.SaveChanges(Nothing, True)
                    ' The entity object given to UpdateMethodDefinition is written back and
                    ' OriginalEntity is cleared, so the response carries only the current entity
                    ' per entry.
                    lChange.Entity = lEntity
                    lChange.OriginalEntity = Nothing
                End Using
            Next

            ' Answers 200 with all entries in their input order, each as set in the loop.
            Return Request.CreateResponse(HttpStatusCode.OK, lChangeSet.ToArray)

        End Function

        ''' <summary>
        ''' A POST with a body DTO that only reads; the equipment type ids are passed on to
        ''' MethodCell.GetAssignableComponents unchanged.
        ''' </summary>
        <HttpPost, ActionExceptionMessage("GetAssignableComponents has failed! ")>
        Public Function GetAssignableComponents(<FromBody()> ByVal aChangeSet As EquipmentTypeIdsDTO) As List(Of ComponentDTO)
            Return CreateUnitOfWork(EventManagerType.None).MethodCell.GetAssignableComponents(aChangeSet)
        End Function

    End Class

End Namespace
