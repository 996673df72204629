Imports DralaRiaSuiteBackend
Imports System.Linq
Imports System.Web.Http
Imports System.Collections.Generic
Imports Microsoft.Web.Http.Data
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Factory
Imports System.Web.Http.OData.Query
Imports System.Net.Http
Imports System.Net
Imports System.Web.Http.Controllers

Namespace Global.RnDSuiteBackend.Controllers
    Public Class UserProfileController
        Inherits BaseController

        ''' <summary>
        ''' Gets all UserProfile headers
        ''' </summary>
        <Filters.ActionExceptionMessage("GetUserProfileHeaders")>
        Public Function GetHeaders(aOqo As ODataQueryOptions(Of UserProfileHeaderDTO)) As List(Of UserProfileHeaderDTO)
            ' The OData options are handed to GetAllUserProfiles, and ToList runs the query before
            ' returning, so any filtering, sorting or paging comes from how that method applies
            ' aOqo.
            Return CreateUnitOfWork().UserProfile.GetAllUserProfiles(aOqo).ToList
        End Function
        
        ''' <summary>
        ''' Web API picks this overload when a filter string is supplied instead of OData query
        ''' options.
        ''' </summary>
        <Filters.ActionExceptionMessage("GetUserProfileHeaders")>
        Public Function GetHeaders(filter As String) As IQueryable(Of UserProfileHeaderDTO)
            ' Paging comes from the Skip and Take members available to the controller, not from
            ' parameters of this action. ToList loads the page, and AsQueryable only wraps it in
            ' memory.
            Return CreateUnitOfWork().UserProfile.GetFilteredUsers(filter, Skip, Take).ToList.AsQueryable
        End Function
        ''' <summary>
        ''' Gets full details of UserProfile
        ''' </summary>
        <Filters.ActionExceptionMessage("GetFullUserProfile")>
        Public Function GetFull(id As Decimal, version As Decimal) As UserProfileFullDTO
            ' The id and version together select one user profile revision.
            Return CreateUnitOfWork().UserProfile.GetFull(id, version)
        End Function

        ''' <summary>
        ''' Fills the model object with the default values 
        ''' </summary>
        <Filters.ActionExceptionMessage("GetEmptyUserProfile")>
        Public Function GetEmpty() As UserProfileFullDTO
            ' No SaveChanges is called, so the default profile is only returned to the caller.
            Return CreateUnitOfWork().UserProfile.CreateUserProfile()
        End Function

        ''' <summary>
        ''' Updates or creates the UserProfile
        ''' </summary>
        <Filters.ActionExceptionMessage("SubmitUserProfile")>
        <HttpPost()>
        Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
            ' ToList snapshots the incoming entries; each holds the edited profile and its
            ' original as JSON text.
            For Each entry In aChangeSet.ToList()
                Dim userProfile As UserProfileFullDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of UserProfileFullDTO)(entry.Entity.ToString(), Common.Serialization.JsonSerializerSettings.Settings)
                ' The original uses SettingsWithoutValidation, while the edited profile above uses
                ' Settings.
                Dim original As UserProfileFullDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of UserProfileFullDTO)(entry.OriginalEntity.ToString(), Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)

                ' Each entry gets its own factory and its own SaveChanges, so entries are saved
                ' one after another. A failure stops the loop after the earlier saves have already
                ' run.
                Using objectFactory As IEventAwareObjectFactory = CreateUnitOfWork()
                    objectFactory.UserProfile.SubmitUserProfile(userProfile, original)
                    objectFactory.SaveChanges()
                    ' The entry now holds the DTO passed through SubmitUserProfile and loses its
                    ' original, so the 200 response returns only the submitted state.
                    entry.Entity = userProfile
                    entry.OriginalEntity = Nothing
                End Using
            Next

            Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, aChangeSet.ToArray())
        End Function

    End Class
End Namespace
