Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports RnD
Imports RnD.Common.Enums
Imports RnD.Common.Exceptions
Imports RnD.BusinessLayer.Interfaces.Model

Namespace Global.RnDSuiteBackend.Controllers
    Public Class GlossarySyncController
        Inherits BaseController

        ''' <summary>
        ''' Shared, so one lock object serves every instance of this controller in the process.
        ''' SynchronizeObjects and SynchronizeWorkspaceObjects therefore run one at a time across
        ''' all requests, while CheckIfSynchronizationIsNeeded does not take the lock.
        ''' </summary>
        Private Shared ReadOnly mLocker As New Object()
        ''' <summary>
        ''' Pushes the posted objects from the session's own Database into the target database. It
        ''' first checks the license and the functional access right in the target, then lets the
        ''' target's synchronizer do the work while holding mLocker.
        ''' </summary>
        <System.Web.Mvc.HttpPost()>
        <Filters.ActionExceptionMessage("SynchronizeObjects")>
        Public Function SynchronizeObjects(<FromBody> aObjects As List(Of SyncObjectDTO), aTargetDatabaseConnectionName As String) As System.Net.Http.HttpResponseMessage
            ' Declared outside the Using so the synchronizer taken from the target unit of work
            ' can still be called after that unit of work is disposed.
            Dim lSynchronizer As BusinessLayer.Interfaces.GlossarySync.IGlossarySynchronizer = Nothing

            Dim lDatabaseUser As String = String.Empty
            Dim lTargetUserName As String = String.Empty

            SyncLock mLocker
                ' Opens a unit of work on the target connection. Only the connection name and the
                ' True flag are set; the last argument is Nothing here, whereas
                ' CheckIfSynchronizationIsNeeded passes the source connection name in that
                ' position.
                Using lUnitOfWork = Helpers.BaseHelper.CreateUnitOfWork(aTargetDatabaseConnectionName, EventManagerType.None, Nothing, NullableBool.NotSet, Nothing, Nothing, Nothing, True, Nothing)
                    ' Both guards run against the target database, so a missing GSM license or
                    ' right there throws before any object is touched.
                    If Not lUnitOfWork.License.Licenses.RnDSuiteGSM Then
                        Throw New BusinessException("No license available")
                    End If

                    ' The right is checked for the user as known in the target database, so having
                    ' the right only in the source database is not enough.
                    If Not lUnitOfWork.Authorization.CheckAuthorization(FunctionalAccessRights.APPLIC.InterSpecApplication, FunctionalAccessRights.FEATURE.GlossarySynchronization, FunctionalAccessRights.TOPIC.GlossarySynchronization) Then
                        Throw New BusinessException($"The user {lUnitOfWork.FactorySession.User.DatabaseUser} does not have the necessary functional access right in the target database {aTargetDatabaseConnectionName}.")
                    End If

                    SetDefaultLanguageSetting()

                    ' Captured while the target unit of work is still open, because only the plain
                    ' string is used after the Using ends.
                    lDatabaseUser = lUnitOfWork.FactorySession.User.DatabaseUser
                    lSynchronizer = lUnitOfWork.GlossarySynchronizer
                End Using

                ' The target user and the source session's user are passed as separate arguments,
                ' together with the time zone and browser id of the calling session.
                lSynchronizer.SynchronizeOnline(aObjects, Database, aTargetDatabaseConnectionName, lDatabaseUser, TimeZoneId, CreateUnitOfWork(EventManagerType.None).User.DatabaseUser, BrowserGuid, Nothing)
            End SyncLock

            ' Success carries no body; any failure surfaces as an exception from the calls above.
            Return Request.CreateResponse(System.Net.HttpStatusCode.OK)
        End Function

        ''' <summary>
        ''' Reports per object whether synchronization is needed without changing anything. It
        ''' checks only the license, with no access-right check, and it does not take mLocker, so it
        ''' can run while a synchronization is in progress.
        ''' </summary>
        <System.Web.Mvc.HttpPost()>
        <Filters.ActionExceptionMessage("SynchronizeObjects")>
        Public Function CheckIfSynchronizationIsNeeded(<FromBody> aObjects As List(Of SyncObjectFromWorkspaceDTO), aTargetDatabaseConnectionName As String, aSourceDatabaseConnectionName As String) As System.Net.Http.HttpResponseMessage
            Dim lDatabaseUser As String = String.Empty

            Using lUnitOfWork = Helpers.BaseHelper.CreateUnitOfWork(aTargetDatabaseConnectionName, EventManagerType.None, Nothing, NullableBool.NotSet, Nothing, Nothing, Nothing, True, aSourceDatabaseConnectionName)
                If Not lUnitOfWork.License.Licenses.RnDSuiteGSM Then
                    Throw New BusinessException("No license available")
                End If

                lDatabaseUser = lUnitOfWork.FactorySession.User.DatabaseUser
            End Using

            ' Set after the target unit of work is disposed and before the source unit of work is
            ' created on the next line.
            SetDefaultLanguageSetting()
            ' The status is computed by the workspace synchronizer of the current session's
            ' database, comparing against the target named by connection name for the target user.
            Dim lResponse As List(Of SyncObjectFromWorkspaceResponseDTO) = CreateUnitOfWork(EventManagerType.None).GlossarySynchronizerForWorkspace.CheckSynchronisationStatus(aObjects, Database, aTargetDatabaseConnectionName, lDatabaseUser)
            Return Request.CreateResponse(lResponse)
        End Function

        ''' <summary>
        ''' Has the same guards and lock as SynchronizeObjects, but the synchronizer comes from the
        ''' current session's unit of work instead of the target's, and the work is scoped to
        ''' aWorkspaceId.
        ''' </summary>
        <System.Web.Mvc.HttpPost()>
        <Filters.ActionExceptionMessage("SynchronizeObjects")>
        Public Function SynchronizeWorkspaceObjects(aWorkspaceId As Decimal, <FromBody> aObjects As List(Of SyncObjectFromWorkspaceDTO), aTargetDatabaseConnectionName As String) As System.Net.Http.HttpResponseMessage
            Dim lSynchronizer As BusinessLayer.Interfaces.GlossarySync.IGlossarySynchronizerForWorkspace = Nothing
            Dim lDatabaseUser As String = String.Empty
            Dim lUsernameOfTargetDb As String = String.Empty

            SyncLock mLocker
                Using lUnitOfWork = Helpers.BaseHelper.CreateUnitOfWork(aTargetDatabaseConnectionName, EventManagerType.None, Nothing, NullableBool.NotSet, Nothing, Nothing, Nothing, True, Nothing)
                    If Not lUnitOfWork.License.Licenses.RnDSuiteGSM Then
                        Throw New BusinessException("No license available")
                    End If

                    If Not lUnitOfWork.Authorization.CheckAuthorization(FunctionalAccessRights.APPLIC.InterSpecApplication, FunctionalAccessRights.FEATURE.GlossarySynchronization, FunctionalAccessRights.TOPIC.GlossarySynchronization) Then
                        Throw New BusinessException($"The user {lUnitOfWork.FactorySession.User.DatabaseUser} does not have the necessary functional access right in the target database {aTargetDatabaseConnectionName}.")
                    End If
                    lDatabaseUser = lUnitOfWork.FactorySession.User.DatabaseUser
                End Using

                SetDefaultLanguageSetting()


                ' This unit of work belongs to the current session's database. lUsernameOfTargetDb
                ' is therefore that session's user, whatever the variable name suggests.
                Dim lDefaultUnitOfWork = CreateUnitOfWork(EventManagerType.None)
                lSynchronizer = lDefaultUnitOfWork.GlossarySynchronizerForWorkspace
                lUsernameOfTargetDb = lDefaultUnitOfWork.User.DatabaseUser

                lSynchronizer.SynchronizeWorkspaceObjects(aObjects, aWorkspaceId, Database, aTargetDatabaseConnectionName, lDatabaseUser, lUsernameOfTargetDb, BrowserGuid)
            End SyncLock

            Return Request.CreateResponse(System.Net.HttpStatusCode.OK)
        End Function

        ''' <summary>
        ''' Returns the target connection names configured for the current Database. No license or
        ''' access-right check happens here.
        ''' </summary>
        <System.Web.Mvc.HttpGet()>
        <Filters.ActionExceptionMessage("SynchronizeObjects")>
        Public Function GetTargetDatabases() As System.Net.Http.HttpResponseMessage
            Dim lTargetDatabases As List(Of String) = CreateUnitOfWork(EventManagerType.None).GlossarySynchronizerSettings.GetTargetDatabases(Database)

            Return Request.CreateResponse(lTargetDatabases)
        End Function

        ''' <summary>
        ''' Returns the GSM license flag of the target database as a bare Boolean, so a client can
        ''' test it before calling the synchronizing endpoints.
        ''' </summary>
        <System.Web.Http.HttpGet()>
        <Filters.ActionExceptionMessage("CheckLicense")>
        Public Function CheckLicense(aTargetDatabaseConnectionName As String) As System.Net.Http.HttpResponseMessage
            Using lTargetUnitOfWork = CreateUnitOfWork(aTargetDatabaseConnectionName, Common.Enums.EventManagerType.None, Nothing, True)
                Return Request.CreateResponse(lTargetUnitOfWork.License.Licenses.RnDSuiteGSM)
            End Using
        End Function

        ''' <summary>
        ''' Forces UseDataLanguagePref to the single value "False". Removing it first matters
        ''' because Headers.Add on an existing name appends a second value instead of replacing the
        ''' first.
        ''' </summary>
        Private Sub SetDefaultLanguageSetting()
            If Request.Headers.Contains("UseDataLanguagePref") Then
                Request.Headers.Remove("UseDataLanguagePref")
            End If

            Request.Headers.Add("UseDataLanguagePref", "False")
        End Sub

    End Class

End Namespace
