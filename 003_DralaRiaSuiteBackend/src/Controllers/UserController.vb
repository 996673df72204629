' Web API endpoints for users: empty and full user records, user lists, profiles, directory
' lookups of domains and accounts, and saving edited users. Each action gets a unit of work from
' the base controller with EventManagerType.None and forwards its arguments to the User member.
' Only Submit writes: it parses each change-set entry, passes new and original state to SubmitUser
' and saves once per entry.
Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.Interfaces.Model
Imports System.Web.Http
Imports System.Net.Http
Imports Newtonsoft.Json
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports System.Net
Imports Microsoft.Web.Http.Data
Imports System.Web.Http.OData
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common.Enums
Imports RnDSuiteBackend.Controllers

Namespace Global.RnDSuiteBackend.Controllers
    Public Class UserController
        Inherits BaseController


        <Filters.ActionExceptionMessage("GetEmpty")>
        Public Function GetEmpty() As UserFullDTO
            ' Nothing is saved here; the record comes from CreateNewUser without a SaveChanges
            ' call.
            Return CreateUnitOfWork(EventManagerType.None).User.CreateNewUser
        End Function

        <Filters.ActionExceptionMessage("GetUsers")>
        Public Function GetUsers() As IQueryable(Of UserHeaderDTO)
            Return CreateUnitOfWork(EventManagerType.None).User.GetUsersWithContactInformation
        End Function

        <Filters.ActionExceptionMessage("GetUsers")>
        Public Function GetHeaders() As IQueryable(Of UserHeaderDTO)
            ' Same data as GetUsers under a second action name, with AsQueryable making the result
            ' an IQueryable.
            Return CreateUnitOfWork(EventManagerType.None).User.GetUsersWithContactInformation.AsQueryable
        End Function

        <Filters.ActionExceptionMessage("GetFullUser")>
        Public Function GetFull(ByVal Id As Decimal) As UserFullDTO
            Return CreateUnitOfWork(EventManagerType.None).User.GetFull(Id)
        End Function

        <Filters.ActionExceptionMessage("GetAllDomainsFromCurrentForest")>
        Public Function GetAllDomainsFromCurrentForest() As IQueryable(Of String)
            Return CreateUnitOfWork(EventManagerType.None).User.GetAllDomainsFromCurrentForest()
        End Function

        <Filters.ActionExceptionMessage("GetAllUsersFromDomain")>
        Public Function GetAllUsersFromDomain(ByVal domain As String, ByVal filter As String, ByVal skip As Integer, ByVal take As Integer) As IQueryable(Of ContactFullDTO)
            ' The skip and take parameters shadow the base class's Skip and Take, so paging comes
            ' from these explicit query values, together with the domain and text filter.
            Return CreateUnitOfWork(EventManagerType.None).User.GetAllUsersFromDomain(domain, filter, skip, take)
        End Function

        <Filters.ActionExceptionMessage("GetActiveDirectoryUserDetails")>
        Public Function GetActiveDirectoryUserDetails(ByVal aDomainName As String, ByVal aAccountName As String) As ContactFullDTO
            Return CreateUnitOfWork(EventManagerType.None).User.GetActiveDirectoryUserDetails(aDomainName, aAccountName)
        End Function

        <Filters.ActionExceptionMessage("GetAllUsersFromLocalMachine")>
        Public Function GetAllUsersFromLocalMachine() As IQueryable(Of ContactFullDTO)
            Return CreateUnitOfWork(EventManagerType.None).User.GetAllUsersLocalMachine()
        End Function

        <Filters.ActionExceptionMessage("GetUserProfiles")>
        Public Function GetUserProfiles(ByVal aUserId As Decimal) As IQueryable(Of UserProfileHeaderDTO)
            Return CreateUnitOfWork(EventManagerType.None).User.GetUserProfiles(aUserId)
        End Function

        <Filters.ActionExceptionMessage("GetUsersByUserProfile")>
        Public Function GetUsersByUserProfile(ByVal aUserProfile As Decimal, ByVal aUserProfileVersion As Decimal) As IEnumerable(Of UserFullDTO)
            ' Users are selected by profile id and version together.
            Return CreateUnitOfWork(EventManagerType.None).User.GetUsers(aUserProfile, aUserProfileVersion)
        End Function

        <Filters.ActionExceptionMessage("GetUserProfilesAndUsers")>
        Public Function GetUserProfilesAndUsers() As UserProfilesAndUsersInfo
            Return CreateUnitOfWork(EventManagerType.None).User.GetUserProfilesAndUsers()
        End Function

        <HttpPost, Filters.ActionExceptionMessage("SubmitUser")>
        Public Function Submit(<FromBody()> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
            ' Each entry is handled in its own unit of work and save, so earlier entries stay
            ' saved if a later one throws.
            For Each entry As ChangeSetEntry In aChangeSet.ToList()
                Dim dto As UserFullDTO = JsonConvert.DeserializeObject(Of UserFullDTO)(entry.Entity.ToString(), JsonSerializerSettings.Settings)
                ' The original state is parsed with the non-validating settings while the edited
                ' state uses the validating ones; SubmitUser receives both.
                Dim orgDto As UserFullDTO = JsonConvert.DeserializeObject(Of UserFullDTO)(entry.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)
                Using uow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                    uow.User.SubmitUser(dto, orgDto)
                    uow.SaveChanges(Nothing, True)
                End Using
            Next
            ' Unlike the sample type submit, no body is returned and the entries are not rewritten
            ' after saving, so the client gets only the status 200.
            Return Request.CreateResponse(HttpStatusCode.OK)
        End Function
    End Class
End Namespace
