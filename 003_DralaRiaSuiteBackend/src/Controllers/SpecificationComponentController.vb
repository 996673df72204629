' Serves specification components over Web API: header lists, a paged filtered query, full records
' by id and version, blank and versioned records, component-list operations (add, explode,
' reconstitution check, reconstitute) and a change-set Submit. Each action creates a unit of work
' and forwards to the matching Interspec service, so the controller holds no state of its own.
' POST actions that take an Object body turn it back into JSON text and deserialize it with the
' shared serializer settings into the specific DTO the service expects.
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
Imports RnD.Common
Imports RnD.Common.Enums
Imports RnD.Common.Interfaces
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers

    Public Class SpecificationComponentController
        Inherits BaseController


        <ActionExceptionMessage("GetComponentHeaders")>
        <EnableQuery(MaxNodeCount:=450)>
        Function GetHeaders() As IQueryable(Of ComponentHeaderDTO)
            ' Results are sorted by ShortDescription before materializing, so they come back
            ' ordered unless the client sends its own $orderby, which EnableQuery applies
            ' afterwards on the in-memory list.
            Return CreateUnitOfWork(EventManagerType.None).Interspec.Component.GetHeaders.OrderBy(Function(x) x.ShortDescription).ToList.AsQueryable
        End Function

        <ActionExceptionMessage("GetComponents")>
        Function [Get](<FromUri> filter() As TaskFilterDTO) As ODataWrapper(Of ComponentHeaderDTO)
            Return CreateUnitOfWork(EventManagerType.None).Interspec.Component.GetHeaders(filter.ToList(), OrderBy, Skip, Take, IncludeCount)
        End Function

        <ActionExceptionMessage("GetFullComponent")>
        Function GetFull(ByVal id As Decimal, ByVal version As Decimal) As ComponentFullDTO
            Return CreateUnitOfWork(EventManagerType.None).Interspec.Component.GetFull(id, version)
        End Function

        <HttpPost,
                ActionExceptionMessage("GetSpecificationComponentsToAdd")>
        Public Function GetComponentsToAdd(ByVal keys As List(Of GenericDTOKeys),
                                           parent As Nullable(Of Decimal),
                                           ByVal aObjectType As String) As List(Of ComponentFullDTO)
            ' Enum.Parse is case-sensitive and throws for a name that matches no ObjectType
            ' member. A numeric string is accepted as the underlying value.
            Return CreateUnitOfWork(EventManagerType.None).Interspec.InfoFieldComponentList.GetComponentsToAdd(keys, parent, CType([Enum].Parse(GetType(ObjectType), aObjectType), ObjectType))
        End Function

        <HttpPost,
                ActionExceptionMessage("CanReconstitute")>
        Public Function CanReconstitute(<FromBody> ByVal reconsitutionDataContext As Object) As ReconstitutionValidationResultDTO
            ' Binding to Object leaves the JSON as a token; ToString gives the raw text back so it
            ' is deserialized with the shared Settings, as in the two actions below.
            Dim dataContext As ComponentListDataContextDTO = JsonConvert.DeserializeObject(Of ComponentListDataContextDTO)(
                    reconsitutionDataContext.ToString(),
                    JsonSerializerSettings.Settings)

            Return CreateUnitOfWork(EventManagerType.None).Interspec.ComponentDeclaration.CanReconstitute(dataContext)
        End Function

        <HttpPost,
                 ActionExceptionMessage("ExplodeComponent")>
        Public Function ExplodeComponent(<FromBody> ByVal dataContext As Object) As ComponentListComponentsDTO
            Dim deserializedDataContext As ExplodeComponentDataContextDTO = JsonConvert.DeserializeObject(Of ExplodeComponentDataContextDTO)(
                    dataContext.ToString(),
                    JsonSerializerSettings.Settings)

            Return CreateUnitOfWork(EventManagerType.None).Interspec.ComponentDeclaration.ExplodeComponent(deserializedDataContext)
        End Function

        <HttpPost,
                ActionExceptionMessage("Reconstitute")>
        Public Function Reconstitute(<FromBody> ByVal reconsitutionContext As Object) As ComponentListComponentsDTO
            Dim context As ReconstitutionContextDTO = JsonConvert.DeserializeObject(Of ReconstitutionContextDTO)(
                    reconsitutionContext.ToString(),
                    JsonSerializerSettings.Settings)

            Return CreateUnitOfWork(EventManagerType.None).Interspec.ComponentDeclaration.Reconstitute(context)
        End Function


        <HttpPost, ActionExceptionMessage("ComponentUpdate")>
        Public Function Submit(<FromBody> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage

            Dim updated = aChangeSet.ToList

            ' Same per-entry pattern as the other Submit actions: deserialize the edit and the
            ' original, update, save in its own unit of work, then return the entry holding only
            ' the new state.
            For Each changeSetEntry In updated
                Dim update As ComponentFullDTO = JsonConvert.DeserializeObject(Of ComponentFullDTO)(changeSetEntry.Entity.ToString(), JsonSerializerSettings.Settings)
                Dim original As ComponentFullDTO = JsonConvert.DeserializeObject(Of ComponentFullDTO)(changeSetEntry.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

                Using bof As IEventAwareObjectFactory = CreateUnitOfWork()
                    bof.Interspec.Component.UpdateComponent(update, original)

                    ' Save the changes
                    bof.SaveChanges()

                    changeSetEntry.Entity = update
                    changeSetEntry.OriginalEntity = Nothing
                End Using

            Next

            Return Request.CreateResponse(HttpStatusCode.OK, updated.ToArray())
        End Function


        ''' <summary>
        ''' Returns a component DTO built by the business layer for the client to fill in; no
        ''' SaveChanges is called here.
        ''' </summary>
        <ActionExceptionMessage("CreateComponent")>
        Public Function GetEmpty() As ComponentFullDTO
            Return CreateUnitOfWork(EventManagerType.None).Interspec.Component.CreateComponent

        End Function

        ''' <summary>
        ''' id and version are nullable and passed through unchanged to Component.CreateNewVersion.
        ''' </summary>
        <HttpGet,
        ActionExceptionMessage("CreateNewVersion")>
        Public Function CreateNewVersion(ByVal id As Nullable(Of Decimal), ByVal version As Nullable(Of Decimal)) As ComponentFullDTO
            Dim unitOfWorkObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
            Dim componentFull As ComponentFullDTO = CreateUnitOfWork(EventManagerType.None).Interspec.Component.CreateNewVersion(id, version)
            unitOfWorkObjectFactory.SaveChanges()
            Return componentFull
        End Function

        ''' <summary>
        ''' Returns the business layer's editable version for the given id; nothing is saved in this
        ''' action.
        ''' </summary>
        <ActionExceptionMessage("GetEditableVersion")>
        Public Function GetEditableVersion(ByVal id As Nullable(Of Decimal)) As ComponentFullDTO
            Dim unitOfWorkObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
            Return CreateUnitOfWork(EventManagerType.None).Interspec.Component.GetEditableVersion(id)

        End Function


    End Class

End Namespace
