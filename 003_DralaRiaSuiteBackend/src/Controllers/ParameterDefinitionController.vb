' Web API actions that read and edit parameter definitions, their versions, specs and assignable
' sets by delegating to repositories on a unit of work that each action creates for itself with
' event management set to None. Most read actions pass their arguments straight through, and many
' run the query with ToList before wrapping the rows in AsQueryable, so the database work happens
' inside the action. CreateNewVersion and Submit change data through the unit of work and then
' call SaveChanges(Nothing, True) on that same instance. The calculation method list is built in
' code rather than read from storage.
Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports System.Net
Imports Microsoft.Web.Http
Imports Microsoft.Web.Http.Data
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Serialization
Imports RDnL.Logger
Imports System.Net.Http
Imports System.Web.Http.OData
Imports System.Web.Http.OData.Query


Namespace Global.RnDSuiteBackend.Controllers
Public Class ParameterDefinitionController
    Inherits BaseController

    ''' <summary>
    ''' Returns a profile's parameter definition headers as ID/short description pairs, sorted by
    ''' description, with three fixed entries on top. The sort runs before the inserts, so the fixed
    ''' entries stay at indices 0 to 2 whatever their text. For headers "pH" and "Density" the
    ''' result is &lt;Current&gt; (-1), &lt;Any&gt; (-2), "/" (-6), Density, pH. With no headers,
    ''' only the three fixed entries come back.
    ''' </summary>
    <RnDSuiteBackend.Filters.ActionExceptionMessage("GetParameterDefinitionsHeader")>
    Public Function GetParameterDefinitionsHeader(ByVal aParameterProfileId As Decimal?) As IEnumerable(Of ParameterDefinitionIODTO)
        Dim list As IEnumerable(Of ParameterDefinitionHeaderDTO) = CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None).SampleTypeParameterDefinitions.GetHeaders(aParameterProfileId)
        Dim result = list.Select(Function(mt) New ParameterDefinitionIODTO() With {.ID = mt.ID,
                                                                                   .ShortDescription = mt.ShortDescription})

        ' ToList is needed so that Insert can be used. Under the default string comparison, null
        ' descriptions sort before all others.
        Dim resultList As List(Of ParameterDefinitionIODTO) = result.OrderBy(Function(x) x.ShortDescription).ToList()

        resultList.Insert(0, New ParameterDefinitionIODTO() With {.ID = -1, .ShortDescription = "<Current>"})
        resultList.Insert(1, New ParameterDefinitionIODTO() With {.ID = -2, .ShortDescription = "<Any>"})
        resultList.Insert(2, New ParameterDefinitionIODTO() With {.ID = -6, .ShortDescription = "/"})

        ' The finished list is wrapped as queryable, so any further query operators run in memory
        ' over these rows.
        Return resultList.AsQueryable
    End Function

    ''' <summary>
    ''' Lightweight ID/description pair that GetParameterDefinitionsHeader builds from the richer
    ''' header DTO, so only these two fields are returned.
    ''' </summary>
    Public Class ParameterDefinitionIODTO
        Public Property ID As Decimal?
        Public Property ShortDescription As String
    End Class

    ''' <summary>
    ''' Has two paths. When AreAttributesNeeded returns True, the OData options are applied here to
    ''' the attribute-enriched queryable. Otherwise the options are passed to the repository's
    ''' GetHeaders overload. On the first path DirectCast requires the applied query to still yield
    ''' ParameterDefinitionFullDTO elements.
    ''' </summary>
    <RnDSuiteBackend.Filters.ActionExceptionMessage("GetParameterDefinitionsHeaders")>
    Public Function GetHeaders(aOqo As ODataQueryOptions(Of ParameterDefinitionFullDTO)) As List(Of ParameterDefinitionFullDTO)

        If AreAttributesNeeded() Then
            Return DirectCast(aOqo.ApplyTo(CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None).SampleTypeParameterDefinitions.GetParameterDefinitionHeaderAttribute()), IQueryable(Of ParameterDefinitionFullDTO)).ToList()
        Else
            Return CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None).SampleTypeParameterDefinitions.GetHeaders(aOqo).ToList()
        End If

    End Function

    ''' <summary>
    ''' Loads spec sets for one parameter definition and sequence within a profile version and
    ''' context. The repository takes context and keys before definition and sequence, which differs
    ''' from this method's own parameter order.
    ''' </summary>
    <RnDSuiteBackend.Filters.ActionExceptionMessage("GetSpecsLazy failed! ")>
    Public Function GetSpecsLazy(aParameterProfile As Decimal,
                                         aParameterProfileVersion As Decimal,
                                         aParameterDefinition As Decimal,
                                         aSequence As Decimal,
                                         aContext As Decimal,
                                         aContextKey1 As String,
                                         aContextKey2 As String,
                                         aContextKey3 As String,
                                         aContextKey4 As String,
                                         aContextKey5 As String) As List(Of SpecSetDTO)

        Dim lUnitOfWork As RnD.BusinessLayer.Interfaces.Factory.IEventAwareObjectFactory = CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None)

        ' Empty or Nothing keys are sent as a single space, so "" and Nothing both become " "
        ' while "K1" passes unchanged. Skip(1) drops the first spec set the repository yields:
        ' three sets return two, and one or zero return an empty list.
        Return lUnitOfWork.ParameterProfileParameterDefinitionSpecs.GetHeaders(aParameterProfile,
                                                                              aParameterProfileVersion,
                                                                              aContext,
                                                                              If(String.IsNullOrEmpty(aContextKey1), " ", aContextKey1),
                                                                              If(String.IsNullOrEmpty(aContextKey2), " ", aContextKey2),
                                                                              If(String.IsNullOrEmpty(aContextKey3), " ", aContextKey3),
                                                                              If(String.IsNullOrEmpty(aContextKey4), " ", aContextKey4),
                                                                              If(String.IsNullOrEmpty(aContextKey5), " ", aContextKey5),
                                                                              aParameterDefinition,
                                                                              aSequence).Skip(1).ToList()

    End Function

    <RnDSuiteBackend.Filters.ActionExceptionMessage("GetParameterDefinitionsHeaders")>
    Public Function GetActiveParameters() As IQueryable(Of ParameterDefinitionFullDTO)

        ' ToList runs the active-definition query here, and AsQueryable lets callers compose
        ' further operators over the loaded rows in memory.
        Return CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None).SampleTypeParameterDefinitions.GetActiveParameterDefinitionHeaderAttribute().ToList().AsQueryable

    End Function

    ''' <summary>
    ''' Creates a new version of the definition identified by id and version, then saves it before
    ''' returning. The DTO returned is the one the repository produced before SaveChanges ran.
    ''' </summary>
    <HttpGet>
    <RnDSuiteBackend.Filters.ActionExceptionMessage("CreateNewVersion")>
    Public Function CreateNewVersion(ByVal id As Decimal?, ByVal version As Decimal?) As ParameterDefinitionFullDTO

        Dim lUnitOfWork = CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None)

        Dim lResult = lUnitOfWork.ParameterDefinition.CreateNewVersion(id, version)
        lUnitOfWork.SaveChanges(Nothing, True)
        Return lResult

    End Function

    <RnDSuiteBackend.Filters.ActionExceptionMessage("GetEditableVersion")>
    Public Function GetEditableVersion(ByVal id As Decimal?) As ParameterDefinitionFullDTO

        Return CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None).ParameterDefinition.GetEditableVersion(id)

    End Function

    ''' <summary>
    ''' Passes all eight arguments unchanged, unlike GetSpecsLazy, so empty keys reach the
    ''' repository exactly as they arrive.
    ''' </summary>
    <RnDSuiteBackend.Filters.ActionExceptionMessage("GetParameterDefinitions")>
    Public Function GetParameterDefinitions(ByVal aParameterProfileId As Decimal, ByVal aParameterProfileVersion As Decimal, ByVal aContext As Decimal,
                                                aKey1 As String, aKey2 As String, aKey3 As String, aKey4 As String, aKey5 As String) As IEnumerable(Of MixedParameterDTO)

        Return CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None).SampleTypeParameterDefinitions.GetAssignableParameterDefinitions(aParameterProfileId, aParameterProfileVersion, aContext, aKey1, aKey2, aKey3, aKey4, aKey5)

    End Function

    ''' <summary>
    ''' Takes the same arguments as GetParameterDefinitions but returns full DTOs from GetAll,
    ''' materialized before being wrapped as queryable.
    ''' </summary>
    <RnDSuiteBackend.Filters.ActionExceptionMessage("GetFullParameterDefinitions")>
    Public Function GetParameterDefinitionsFull(ByVal aParameterProfileId As Decimal, ByVal aParameterProfileVersion As Decimal, ByVal aContext As Decimal,
                                                aKey1 As String, aKey2 As String, aKey3 As String, aKey4 As String, aKey5 As String) As IEnumerable(Of ParameterDefinitionFullDTO)

        Return CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None).SampleTypeParameterDefinitions.GetAll(aParameterProfileId, aParameterProfileVersion, aContext, aKey1, aKey2, aKey3, aKey4, aKey5).ToList.AsQueryable

    End Function

    ''' <summary>
    ''' Returns a new definition from CreateParameterDefinition. No SaveChanges is called here, so
    ''' the result is not persisted by this action.
    ''' </summary>
    <RnDSuiteBackend.Filters.ActionExceptionMessage("GetEmpty")>
    Public Function GetEmpty() As ParameterDefinitionFullDTO

        Return CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None).ParameterDefinition.CreateParameterDefinition()

    End Function

    <RnDSuiteBackend.Filters.ActionExceptionMessage("GetAssignedMethodDefinitionsParameter")>
    Public Function GetAssignedMethodDefinitions(ByVal id As Decimal?, ByVal version As Decimal?) As List(Of MethodDefinitionHeaderDTO)
        Return CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None).ParameterDefinition.GetAssignedMethodDefinitions(id, version)
    End Function

    ''' <summary>
    ''' Reads through SampleTypeParameterDefinition (singular), not the ParameterDefinition
    ''' repository that GetFull uses.
    ''' </summary>
    <RnDSuiteBackend.Filters.ActionExceptionMessage("GetParameterDefinitionHeader")>
    Public Function GetParameterDefinitionHeader(aParameterDefinitionId As Decimal, aParameterDefinitionVersion As Decimal) As ParameterDefinitionHeaderDTO

        Return CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None).SampleTypeParameterDefinition.GetHeader(aParameterDefinitionId, aParameterDefinitionVersion)

    End Function


    <RnDSuiteBackend.Filters.ActionExceptionMessage("GetFullParameter")>
    Public Function GetFull(id As Decimal, version As Decimal) As ParameterDefinitionFullDTO

        Return CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None).ParameterDefinition.GetFull(id, version)

    End Function

    <RnDSuiteBackend.Filters.ActionExceptionMessage("GetParameterDefinitionAttributes")>
    Public Function GetParameterDefinitionAttributes(aParameterDefinitionId As Decimal, aParameterDefinitionVersion As Decimal) As IEnumerable(Of AttributeValueListDTO)

        Return CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None).ParameterDefinition.GetParameterDefinitionAttributes(aParameterDefinitionId, aParameterDefinitionVersion)

    End Function

    ''' <summary>
    ''' Parameterless overload that returns all full definitions, loaded by ToList and then exposed
    ''' for in-memory query composition.
    ''' </summary>
    <RnDSuiteBackend.Filters.ActionExceptionMessage("GetFullParameterDefinition")>
    Public Function GetParameterDefinitionsFull() As IQueryable(Of ParameterDefinitionFullDTO)

        Return CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None).ParameterDefinitions.GetFull().ToList.AsQueryable

    End Function

    ''' <summary>
    ''' Returns a fixed set of one-letter calculation method codes paired with display labels. A new
    ''' list is built on each call, so a caller that changes it affects no other caller.
    ''' </summary>
    <RnDSuiteBackend.Filters.ActionExceptionMessage("GetMethodProperties")>
    Public Function GetParameterCalculationMethods() As List(Of KeyValuePair(Of String, String))

        Return New List(Of KeyValuePair(Of String, String)) From
            {
                New KeyValuePair(Of String, String)("A", "Average"),
                New KeyValuePair(Of String, String)("C", "Custom"),
                New KeyValuePair(Of String, String)("F", "First Executed"),
                New KeyValuePair(Of String, String)("L", "Last Executed"),
                New KeyValuePair(Of String, String)("N", "No Calculation")
            }

    End Function
    ''' <summary>
    ''' Applies a change set of modified parameter definitions one entry at a time, then echoes the
    ''' entries back with status 200.
    ''' </summary>
    <HttpPost>
    <RnDSuiteBackend.Filters.ActionExceptionMessage("SubmitParameterDefinition")>
    Public Function Submit(<FromBody> aChangeSet As IEnumerable(Of ChangeSetEntry)) As System.Net.Http.HttpResponseMessage

        Dim lParameterModified As ParameterDefinitionFullDTO
        Dim lOriginal As ParameterDefinitionFullDTO
        ' ToList fixes the entries, so the objects changed inside the loop are the same objects
        ' serialized in the response.
        Dim lChangeSetList As List(Of ChangeSetEntry) = aChangeSet.ToList

        For Each lChangeSetEntry In lChangeSetList
            ' Each entry holds the current and original entity as JSON. The current one is read
            ' with the normal settings and the original with the settings without validation.
            lParameterModified = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ParameterDefinitionFullDTO)(lChangeSetEntry.Entity.ToString, JsonSerializerSettings.Settings)
            'Removing the Validations
            lOriginal = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ParameterDefinitionFullDTO)(lChangeSetEntry.OriginalEntity.ToString, JsonSerializerSettings.SettingsWithoutValidation)
            ' Each entry gets its own unit of work and SaveChanges. Entries saved before a failing
            ' one stay saved, and the exception ends the loop.
            Using lUnitOfWork = CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None)
                lUnitOfWork.ParameterDefinition.UpdateParameterDefinition(lParameterModified, lOriginal)
                lUnitOfWork.SaveChanges(Nothing, True)

                ' The entry now carries the DTO that was passed to UpdateParameterDefinition, and
                ' OriginalEntity is cleared so the response holds only the current state.
                lChangeSetEntry.Entity = lParameterModified
                lChangeSetEntry.OriginalEntity = Nothing

            End Using

        Next

        Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, lChangeSetList.ToArray())
    End Function

End Class
End Namespace
