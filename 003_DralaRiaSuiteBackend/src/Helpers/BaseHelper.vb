Imports DralaRiaSuiteBackend
Imports System.Web
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common.Enums
Imports RnD.Common.TimeZone

Namespace Global.RnDSuiteBackend.Helpers
''' <summary>
''' Creates units of work (IEventAwareObjectFactory) through the ServiceLocator and caches one per
''' request in HttpContext.Items under "UnitOfWork", where Application_EndRequest finds it and
''' disposes it.
''' </summary>
Public Class BaseHelper

    ''' <summary>
    ''' This overload always asks for LocalEditable access. It is the only public path that passes
    ''' the GSM session flag and the source database through.
    ''' </summary>
    Public Shared Function CreateUnitOfWork(aDatabase As String, Optional aEventManagerType As EventManagerType = EventManagerType.NoEventManagement, Optional aBrowserGuid As Guid = Nothing, Optional aUseDataLanguagePref As NullableBool = NullableBool.Null, _
                                              Optional aDataLanguage As String = Nothing, Optional aUserAppLanguagePref As String = Nothing, Optional aClientTimeZoneId As TimeZoneId = Nothing, Optional aIsGsmSession As Boolean = False, Optional aSourceDatabase As String = Nothing) As IEventAwareObjectFactory
        Return CreateLocalUnitOfWork(aDatabase, DatabaseAccessMode.LocalEditable, aEventManagerType, aBrowserGuid, aUseDataLanguagePref, aDataLanguage, aUserAppLanguagePref, aClientTimeZoneId, aIsGsmSession, aSourceDatabase)
    End Function

    Public Shared Function CreateUnitOfWork(aDatabase As String, Optional aDatabaseAccessMode As DatabaseAccessMode = DatabaseAccessMode.LocalEditable, Optional aEventManagerType As EventManagerType = EventManagerType.NoEventManagement,
                                          Optional aBrowserGuid As Guid = Nothing, Optional aUseDataLanguagePref As NullableBool = NullableBool.Null, Optional aDataLanguage As String = Nothing, Optional aUserAppLanguagePref As String = Nothing,
                                          Optional aClientTimeZoneId As TimeZoneId = Nothing) As IEventAwareObjectFactory
        ' The caller chooses the access mode here, but aIsGsmSession and aSourceDatabase fall back
        ' to CreateLocalUnitOfWork's defaults of False and Nothing.
        Return CreateLocalUnitOfWork(aDatabase, aDatabaseAccessMode, aEventManagerType, aBrowserGuid, aUseDataLanguagePref, aDataLanguage, aUserAppLanguagePref, aClientTimeZoneId)
    End Function

    Public Shared Function CreateUnitOfWorkWithoutHttpContext(aDatabase As String, aDatabaseAccessMode As DatabaseAccessMode, Optional aEventManagerType As EventManagerType = EventManagerType.NoEventManagement,
                                          Optional aBrowserGuid As Guid = Nothing, Optional aClientTimeZoneId As TimeZoneId = Nothing) As IEventAwareObjectFactory
        ' Skips the task lookup and the request cache, so Application_EndRequest never disposes
        ' this factory and the caller must dispose it. The language preferences take GetFactory's
        ' defaults.
        Return ServiceLocator.ServiceLocator.Instance.GetFactory(aDatabase, aDatabaseAccessMode, aEventManagerType, aBrowserGuid:=aBrowserGuid, aClientTimeZoneId:=aClientTimeZoneId)
    End Function

    Private Shared Function GetFactoryObject(aDataBase As String, aDatabaseAccessMode As DatabaseAccessMode, aEventManagerType As EventManagerType, aTask As String, aTaskType As String, Optional aBrowserGuid As Guid = Nothing, Optional aUseDataLanguagePref As NullableBool = Nothing,
                                             Optional aDataLanguage As String = Nothing, Optional aUserAppLanguagePref As String = Nothing, Optional aClientTimeZoneId As TimeZoneId = Nothing, Optional aIsGsmSession As Boolean = False, Optional aSourceDataBase As String = Nothing) As IEventAwareObjectFactory

        Dim lUoW As IEventAwareObjectFactory = ServiceLocator.ServiceLocator.Instance.GetFactory(aDataBase, aDatabaseAccessMode, aEventManagerType, aTask, aTaskType, aBrowserGuid, aUseDataLanguagePref, aDataLanguage, aUserAppLanguagePref, aClientTimeZoneId, aIsGsmSession, aSourceDataBase)
        ' Items.Add throws if the key already exists, which is why CreateLocalUnitOfWork removes a
        ' disposed entry before it calls here.
        HttpContext.Current.Items.Add("UnitOfWork", lUoW)
        Return lUoW
    End Function

    Private Shared Function CreateLocalUnitOfWork(aDatabase As String, aDatabaseAccessMode As DatabaseAccessMode, Optional aEventManagerType As EventManagerType = EventManagerType.NoEventManagement, Optional aBrowserGuid As Guid = Nothing,
                                                  Optional aUseDataLanguagePref As NullableBool = NullableBool.Null, Optional aDataLanguage As String = Nothing, Optional aUserAppLanguagePref As String = Nothing, Optional aClientTimeZoneId As TimeZoneId = Nothing, Optional aIsGsmSession As Boolean = False, Optional aSourceDatabase As String = Nothing) As IEventAwareObjectFactory

        If (HttpContext.Current Is Nothing) Then
            Throw New InvalidOperationException("No HttpContext")
        End If
        Dim lTask As String = Nothing
        Dim lTaskType As String = Nothing
        ' Task and type are resolved before the cache check, but they reach the factory only when
        ' a new one is built.
        GetTask(lTask, lTaskType)

        ' One unit of work per request: once one is cached, later calls get it back whatever
        ' database, access mode or language arguments they pass. For example, a second call naming
        ' another database still receives the first factory.
        If HttpContext.Current.Items.Contains("UnitOfWork") Then
            Dim lUoW As IEventAwareObjectFactory

            lUoW = HttpContext.Current.Items("UnitOfWork")

            ' A factory disposed earlier in the same request is replaced by a fresh one built from
            ' this call's arguments.
            If lUoW.IsDisposed Then
                HttpContext.Current.Items.Remove("UnitOfWork")
                lUoW = GetFactoryObject(aDatabase, aDatabaseAccessMode, aEventManagerType, lTask, lTaskType, aBrowserGuid, aUseDataLanguagePref, aDataLanguage, aUserAppLanguagePref, aClientTimeZoneId, aIsGsmSession, aSourceDatabase)
            End If

            Return lUoW
        End If

        Return GetFactoryObject(aDatabase, aDatabaseAccessMode, aEventManagerType, lTask, lTaskType, aBrowserGuid, aUseDataLanguagePref, aDataLanguage, aUserAppLanguagePref, aClientTimeZoneId, aIsGsmSession, aSourceDatabase)

    End Function

    ''' <summary>
    ''' Fills task and type from the first source that supplies both. The order is the request's
    ''' id/type, then taskId (or task) with taskType, then the referrer's id/type, then the
    ''' referrer's taskId/taskType. For ?task=7&amp;taskType=3 the first pair is missing, task gives
    ''' 7 and taskType gives 3, so the referrer is never read.
    ''' </summary>
    Private Shared Sub GetTask(ByRef aTask As String, ByRef aTaskType As String)
        aTask = HttpContext.Current.Request.QueryString("id")
        aTaskType = HttpContext.Current.Request.QueryString("type")

        ' Two_Wave_Urls Id=number in the caching process
        ' Grid urls Task=number;Type=number in the search or list
        ' Other urls taskId=number;taskType=number

        If aTask Is Nothing OrElse aTaskType Is Nothing Then
            aTask = HttpContext.Current.Request.QueryString("taskId")
            ' Unlike the Nothing checks, this test also sends an empty taskId on to the task key.
            If String.IsNullOrEmpty(aTask) Then
                aTask = HttpContext.Current.Request.QueryString("task")
            End If
            ' Keeps the type value from the first lookup when taskType is absent.
            aTaskType = If(HttpContext.Current.Request.QueryString("taskType"), aTaskType)

            If aTask Is Nothing OrElse aTaskType Is Nothing Then
                If HttpContext.Current.Request.UrlReferrer IsNot Nothing Then
                    Dim lQs As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(HttpContext.Current.Request.UrlReferrer.Query)
                    ' Both values are overwritten from the referrer, even one already found in the
                    ' request's own query string. The referrer has no task fallback, so either
                    ' value may end up Nothing.
                    aTask = lQs("id")
                    aTaskType = lQs("type")

                    If (aTask Is Nothing OrElse aTaskType Is Nothing) Then
                        aTask = lQs("taskId")
                        aTaskType = lQs("taskType")
                    End If
                End If
            End If
        End If
    End Sub

End Class
End Namespace
