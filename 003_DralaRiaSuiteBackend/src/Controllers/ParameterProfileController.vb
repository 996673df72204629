' Serves parameter profile reads and updates over Web API, with each action opening a unit of work
' through CreateUnitOfWork and delegating to one of its repositories. Reads mostly return results
' that are already materialized, either as lists or as queryables over lists. CreateNewVersion and
' Submit hold the unit of work in a Using block and call SaveChanges before returning.
' CreateNewVersion and GetFull replace null or empty key strings with a single space before
' passing them down, while the other keyed reads pass keys through unchanged. Submit handles
' change-set entries one at a time, giving each its own unit of work.
Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common
Imports RnD.Common.Enums
Imports RnD.Common.Extensions
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnDSuiteBackend.Filters
Imports RnD.Customizations.Interfaces.Repositories
Imports RnDSuiteBackend.Utils
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Cors
Imports System.Web.Http.OData
Imports System.Web.Http.OData.Query
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json

Namespace Global.RnDSuiteBackend.Controllers
  <EnableCors("*", "*", "*")>
  Public Class ParameterProfileController : Inherits BaseController


#Region "Get"
    ''' <summary>
    ''' Get Parameter Profiles that can be assgined to Sample Type.
    ''' </summary>
    ''' <param name="id"> Sample Type Macro Characteristic ID. </param>
    ''' <returns>Mixed Parameter Profiles.</returns>
    <ActionExceptionMessage("GetMixedParameterProfiles")>
    Public Function GetMixedParameterProfiles(id As Decimal, <FromUri()> taskfilters As List(Of TaskFilterDTO)) As IEnumerable(Of MixedParameterGroupDTO)
      ' ToList runs the query inside the action, so the caller receives a finished list rather
      ' than a deferred query.
      Return CreateUnitOfWork.SampleTypeParameterProfiles.GetAssignableParameterProfiles(id, taskfilters).ToList()
    End Function

    ''' <summary>
    ''' Creates PP version.
    ''' </summary>
    <HttpGet>
    <ActionExceptionMessage("CreateNewVersionParameterProfile")>
    Public Function CreateNewVersion(id As Decimal?, version As Decimal?, context As Decimal, key1 As String, key2 As String, key3 As String, key4 As String, key5 As String) As ParameterProfileFullDTO
      Using Scope = CreateUnitOfWork
        ' Each null or empty key becomes " ", so "" or Nothing becomes " " while "A" stays "A".
        ' The repository receives context right after id and receives version last, which is a
        ' different order from this action's own parameters.
        Dim result = Scope.ParameterProfile.CreateNewVersion(id, context, If(String.IsNullOrEmpty(key1), " ", key1), If(String.IsNullOrEmpty(key2), " ", key2), If(String.IsNullOrEmpty(key3), " ", key3), If(String.IsNullOrEmpty(key4), " ", key4), If(String.IsNullOrEmpty(key5), " ", key5), version)
        ' The new version is only persisted here, so the DTO returned to the caller reflects a
        ' saved record.
        Scope.SaveChanges()
        Return result
      End Using
    End Function

    ''' <summary>
    ''' Get top editable parameter profile version
    ''' </summary>
    <ActionExceptionMessage("GetEditableVersion")>
    Public Function GetEditableVersion(id As Decimal?, context As Decimal, key1 As String, key2 As String, key3 As String, key4 As String, key5 As String) As ParameterProfileFullDTO
      ' Unlike CreateNewVersion and GetFull, the keys are not replaced with " " here, so null or
      ' empty keys reach the repository as they are.
      Return CreateUnitOfWork.ParameterProfile.GetEditableVersion(id, context, key1, key2, key3, key4, key5)
    End Function

    ''' <summary>
    ''' Gets only those Parameter Profile headers which needs to be granted with current user. 
    ''' </summary>
    ''' <remarks>Creating custom Security Control.
    ''' Calls method GetHeaders(ODataQueryOptions(Of ParameterProfileFullDTO)) when CustomSecurity is enabled for this property.NG.IMT.2631</remarks>
    <ActionExceptionMessage("GetParameterProfilesHeaders")>
    Public Function GetHeaders(aOqo As ODataQueryOptions(Of ParameterProfileFullDTO)) As List(Of ParameterProfileFullDTO)
      ' AreAttributesNeeded picks between two query paths. In the first, the OData options are
      ' applied here to the header-with-attributes query. In the second, the options are handed to
      ' the repository's GetHeaders.
      If AreAttributesNeeded() Then
        ' ApplyTo returns an untyped IQueryable, so it is cast back to the DTO type before ToList
        ' runs it.
        Return CType(aOqo.ApplyTo(CreateUnitOfWork.ParameterProfiles.GetHeadersAttributes), IQueryable(Of ParameterProfileFullDTO)).ToList()
      Else
        Return CreateUnitOfWork.ParameterProfiles.GetHeaders(aOqo).ToList()
      End If
    End Function


    ''' <summary>
    ''' Gets Parameter Profile headers.
    ''' </summary>
    <ActionExceptionMessage("GetParameterProfileHeaders")>
    Public Function GetParameterProfileHeaders() As IQueryable(Of ParameterProfileIODTO)
      ' Headers are reduced to ID and ShortDescription, sorted by description, and materialized
      ' into a list so that fixed entries can be inserted in front of them.
      Dim pphList = CreateUnitOfWork.ParameterProfiles.GetHeader().
          Select(Function(mt) New ParameterProfileIODTO() With {.ID = mt.ID, .ShortDescription = mt.ShortDescription}).
          OrderBy(Function(x) x.ShortDescription).ToList
      ' Three pseudo-entries are placed at the top in a fixed order: "<Current>" (-1), "<Any>"
      ' (-2) and "/" (-6). They come before every sorted real header.
      pphList.Insert(0, New ParameterProfileIODTO With {
                     .ShortDescription = "<Current>",
                     .ID = -1D})
      pphList.Insert(1, New ParameterProfileIODTO With {
                       .ShortDescription = "<Any>",
                       .ID = -2D})
      pphList.Insert(2, New ParameterProfileIODTO With {
                .ShortDescription = "/",
                .ID = -6D})

      ' GroupBy on a list keeps the first item per ID, in order of first appearance. If a real
      ' header also had ID -1, "<Current>" would win because it comes first. Two real headers
      ' sharing an ID collapse to whichever sorts first by description.
      Return pphList.GroupBy(Function(x) x.ID).Select(Function(x) x.First()).AsQueryable()
    End Function

    ''' <summary>
    ''' Gets Parameter Profile unique headers.
    ''' </summary>
    <ActionExceptionMessage("GetParameterProfileUniqueHeaders")>
    Public Function GetUniqueHeaders() As IQueryable(Of ParameterProfileHeaderDTO)
      ' Only active headers are kept, sorted by ShortDescription, and the query is returned
      ' unexecuted.
      Return CreateUnitOfWork.ParameterProfiles.GetHeaders.Where(Function(pp) pp.IsActive = True).OrderBy(Function(x) x.ShortDescription)
    End Function


    ''' <summary>
    ''' Gets all Parameter Profiles with all their children with custom security rights control.
    ''' </summary>
    ''' <remarks>Header security is not performed here. Rights controlled data is handled in all lower layers (ensure...).</remarks>
    <ActionExceptionMessage("GetFullParameterProfiles")>
    Public Function GetParameterProfilesFull() As IQueryable(Of ParameterProfileFullDTO)
      ' The query is executed here, so any further filtering applied to the returned queryable
      ' runs in memory over the list.
      Return CreateUnitOfWork.ParameterProfiles.GetFull().ToList().AsQueryable()
    End Function

    ''' <summary>
    ''' Provides an empty dto for Parameter Profile
    ''' </summary>
    <ActionExceptionMessage("GetEmpty")>
    Public Function GetEmpty() As ParameterProfileFullDTO
      ' Returns a new DTO built by the repository; nothing is saved.
      Return CreateUnitOfWork.ParameterProfile.CreateParameterProfile()
    End Function

    <ActionExceptionMessage("GetParameterProfilesParameterDefinitions")>
    Public Function GetParameterProfilesParameterDefinitions() As IQueryable(Of ParameterProfileFullDTO)
      Return CreateUnitOfWork.ParameterProfiles.GetParameterProfilesParameterDefinitions().ToList().AsQueryable()
    End Function

    ''' <summary>
    ''' Get a single Parameter Profile Parameter Definition, full object tree. Used when parameter profile is open as editor to limit load times.
    ''' </summary>
    <ActionExceptionMessage("GetFullParameterProfileParameterDefinition")>
    Public Function GetParameterProfileParameterDefinitionFull(ppid As Decimal, ppversion As Decimal, context As Decimal, key1 As String, key2 As String, key3 As String, key4 As String, key5 As String, seq As Decimal) As ParameterProfileParameterDefinitionFullDTO
      ' The keys and seq are passed through unchanged to fetch one definition with its full tree.
      Return CreateUnitOfWork.ParameterProfileParameterDefinition.GetFull(ppid, ppversion, context, key1, key2, key3, key4, key5, seq)
    End Function

    ''' <summary>
    ''' Gets full Parameter Profile. Used when Sample Type is open as editor to limit load times.
    ''' </summary>
    <ActionExceptionMessage("GetFullParameterProfile")>
    Public Function GetParameterProfilesFull(aSampleTypeId As Decimal, aSampleTypeVersion As Decimal) As IEnumerable(Of ParameterProfileHeaderDTO)
      ' Results are filtered by sample type id and version, then materialized before being
      ' returned.
      Return CreateUnitOfWork.SampleTypeParameterProfiles.GetAll(aSampleTypeId, aSampleTypeVersion).ToList().AsQueryable()
    End Function


    <ActionExceptionMessage("GetParameterProfileHeader")>
    Public Function GetParameterProfileHeader(aParameterProfileId As Decimal, aParameterProfileVersion As Decimal, aContext As Decimal, aKey1 As Decimal, aKey2 As Decimal, aKey3 As Decimal, aKey4 As Decimal, aKey5 As Decimal) As ParameterProfileHeaderDTO
      ' Here the keys are Decimal rather than String, and the lookup goes through the
      ' SampleTypeParameterProfile repository.
      Return CreateUnitOfWork.SampleTypeParameterProfile.GetHeader(aParameterProfileId, aParameterProfileVersion, aContext, aKey1, aKey2, aKey3, aKey4, aKey5)
    End Function


    <ActionExceptionMessage("GetFullPp")>
    Public Function GetFull(ppid As Decimal, ppversion As Decimal, context As Decimal, key1 As String, key2 As String, key3 As String, key4 As String, key5 As String) As ParameterProfileFullDTO
      ' Null or empty keys are replaced with " " in the same way as in CreateNewVersion, and the
      ' last argument is always False.
      Return CreateUnitOfWork.ParameterProfile.GetFull(ppid, ppversion, context, If(String.IsNullOrEmpty(key1), " ", key1), If(String.IsNullOrEmpty(key2), " ", key2), If(String.IsNullOrEmpty(key3), " ", key3), If(String.IsNullOrEmpty(key4), " ", key4), If(String.IsNullOrEmpty(key5), " ", key5), False)
    End Function


#End Region

#Region "Post"

    ''' <summary>
    ''' Update parameter profile configuration.
    ''' </summary>
    <HttpPost>
    <ActionExceptionMessage("SubmitParameterProfile")>
    Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
      ' The change set is materialized so that its entries can be mutated in the loop and then
      ' returned as the same objects.
      Dim lChangeSetList = aChangeSet.ToList()
      For Each lChangeSetEntry In lChangeSetList
        ' The changed entity and the original entity are deserialized with different serializer
        ' settings.
        Dim lChangedParameterProfile = JsonConvert.DeserializeObject(Of ParameterProfileFullDTO)(lChangeSetEntry.Entity.ToString(), JsonSerializerSettings.Settings)
        Dim lOriginalParameterProfile = JsonConvert.DeserializeObject(Of ParameterProfileFullDTO)(lChangeSetEntry.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)
        ' Each entry gets its own unit of work and its own SaveChanges, so entries already saved
        ' stay saved if a later entry throws.
        Using Scope = CreateUnitOfWork()
          Scope.ParameterProfiles.UpdateParameterProfile(lChangedParameterProfile, lOriginalParameterProfile)
          Scope.SaveChanges()
          ' The entry is given back the DTO that was passed to UpdateParameterProfile, and its
          ' original is cleared before the response is built.
          lChangeSetEntry.Entity = lChangedParameterProfile
          lChangeSetEntry.OriginalEntity = Nothing
        End Using
      Next lChangeSetEntry

      ' All processed entries are returned with status 200.
      Return Request.CreateResponse(HttpStatusCode.OK, lChangeSetList.ToArray())
    End Function

#End Region

    ''' <summary>
    ''' Lightweight ID/description pair used by GetParameterProfileHeaders. ID is nullable, while
    ''' the pseudo-entries use negative IDs.
    ''' </summary>
    Public Class ParameterProfileIODTO
      Public Property ID As Decimal?
      Public Property ShortDescription As String
    End Class

  End Class

End Namespace
