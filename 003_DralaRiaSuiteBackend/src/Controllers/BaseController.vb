' Base Web API controller that turns per-request HTTP headers and query-string values into the
' settings the business layer needs. Each header-backed property reads its header again on every
' access, keeps the result in a backing field, and turns a read or parse failure into a 400
' response with a short message. Query-string paging values come from one list, built once per
' controller instance. The CreateUnitOfWork overloads gather these values and pass them to
' BaseHelper, so the default overload needs the Database, BrowserGuid, UserAppLanguagePref and
' Client-TimeZone headers to succeed.
Imports DralaRiaSuiteBackend
Imports System.Globalization
Imports System.Resources
Imports System.Runtime.CompilerServices
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports System.Configuration

Imports System.Web.Http.ValueProviders.Providers
Imports RDnL.Logger

Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common
Imports RnD.Common.Enums
Imports RnD.Common.Interfaces
Imports RnD.Common.TimeZone
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnDSuiteBackend.Helpers

Namespace Global.RnDSuiteBackend.Controllers
Public Class BaseController
    Inherits ApiController

    ''' <summary>
    ''' Culture used when the UserAppLanguagePref header names a culture that the CultureInfo
    ''' constructor rejects.
    ''' </summary>
    Private Shared mDefaultCulture As String = "en-US"
    ''' <summary>
    ''' Set only as a side effect of reading UserAppLanguagePref, so it stays Nothing until that
    ''' property has been read, for example through the default CreateUnitOfWork.
    ''' </summary>
    Private mCurrentCulture As CultureInfo
#Region "Fields"
    ''' <summary>
    ''' The header fields below, apart from mQueryNameValuePairs, hold the last value their property
    ''' read; the getters always re-read the header and never return these fields alone.
    ''' </summary>
    Private mDatabaseName As String
    Private mUseDataLanguagePref As NullableBool = NullableBool.Undefined
    Private mDataLanguage As String
    Private mUserAppLanguagePref As String
    Private mBrowserGuid As Guid
    ''' <summary>
    ''' Cached query string, filled lazily by QueryNameValuePairs.
    ''' </summary>
    Private mQueryNameValuePairs As List(Of KeyValuePair(Of String, String))
    Private mTimeZoneId As RnD.Common.TimeZone.TimeZoneId = Nothing

    Protected Const mClientTimezoneIdRequestHeaderIdentifier As String = "Client-TimeZone"
#End Region

#Region "Properties"
    ''' <summary>
    ''' Me.GetType gives the derived controller's type, so each subclass logs under its own name.
    ''' </summary>
    Protected ReadOnly Log As ILog = LogManager.GetLogger(Me.GetType)

    Public ReadOnly Property CurrentCulture() As CultureInfo
        Get
            Return mCurrentCulture
        End Get
    End Property

    Public ReadOnly Property OrderBy As String
        Get
            ' The key match is case-sensitive, and FirstOrDefault yields an empty pair when
            ' $orderby is absent, so the result is then Nothing.
            Return QueryNameValuePairs.FirstOrDefault(Function(x) x.Key = "$orderby").Value
        End Get
    End Property

    Public ReadOnly Property Take As Integer
        Get
            ' Tries $top in any case first, then take and takeelements in any case with or without
            ' a leading $; for example ?Take=20 gives 20. There is no default, so with none of
            ' these present Integer.Parse receives Nothing and throws.
            Dim aNameValuePair = QueryNameValuePairs.FirstOrDefault(Function(x) x.Key.ToLower = "$top")
            If String.IsNullOrEmpty(aNameValuePair.Value) Then aNameValuePair = QueryNameValuePairs.FirstOrDefault(Function(x) x.Key.ToLower.Replace("$", "") = "take")
            If String.IsNullOrEmpty(aNameValuePair.Value) Then aNameValuePair = QueryNameValuePairs.FirstOrDefault(Function(x) x.Key.ToLower.Replace("$", "") = "takeelements")
            Return Integer.Parse(aNameValuePair.Value)
        End Get
    End Property

    Public ReadOnly Property Skip As Integer
        Get
            ' Tries the exact $skip key first, then skip in any case with or without $. With
            ' neither present the result is 0.
            Dim aNameValuePair = QueryNameValuePairs.FirstOrDefault(Function(x) x.Key = "$skip")
            If String.IsNullOrEmpty(aNameValuePair.Value) Then aNameValuePair = QueryNameValuePairs.FirstOrDefault(Function(x) x.Key.ToLower.Replace("$", "") = "skip")
            Return If(String.IsNullOrEmpty(aNameValuePair.Value), 0, Integer.Parse(aNameValuePair.Value))
        End Get
    End Property

    Public ReadOnly Property IncludeCount As Boolean
        Get
            Dim aNameValuePair = QueryNameValuePairs.FirstOrDefault(Function(x) x.Key = "$includeCount")
            ' Only an exact $includeCount key counts, and only the value true in any case gives
            ' True; any other value, or no key, gives False.
            Return If(String.IsNullOrEmpty(aNameValuePair.Value), False, aNameValuePair.Value.ToLower = "true")
        End Get
    End Property

    Public ReadOnly Property Database As String
        Get
            ' GetValues throws when the header is missing and Single throws when it repeats, and
            ' both become a 400 here; an HttpResponseException that is already built passes
            ' through unchanged.
            Try
                mDatabaseName = GetDatabaseFromRequestHeader()
                Return mDatabaseName
            Catch ex As HttpResponseException
                Throw
            Catch ex As Exception
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "No database specified!"))
            End Try
        End Get
    End Property

    Public ReadOnly Property UseDataLanguagePref As NullableBool
        Get
            ' An absent header is handled inside the helper, so only failures such as a repeated
            ' header reach this catch and become a 400.
            Try
                mUseDataLanguagePref = GetLanguagePreferenceFromRequestHeader()
                Return mUseDataLanguagePref
            Catch ex As Exception
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "UseDefaultLanguage perference is not correctly set!"))
            End Try
        End Get
    End Property

    Public ReadOnly Property DataLanguage As String
        Get
            Try
                ' A missing DataLanguage header gives Nothing rather than an error.
                mDataLanguage = GetDataLanguageFromRequestHeader()
                Return mDataLanguage
            Catch ex As Exception
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "DataLanguage is not correctly set!"))
            End Try
        End Get
    End Property

    Public ReadOnly Property UserAppLanguagePref As String
        Get
            Try
                mUserAppLanguagePref = GetApplicationLanguagePrefFromRequestHeader()
                ' An unknown culture name does not fail the request, because the inner catch falls
                ' back to en-US; the outer catch turns only a missing or repeated header into a
                ' 400.
                Try
                    mCurrentCulture = New CultureInfo(mUserAppLanguagePref)
                Catch ex As Exception
                    mCurrentCulture = New CultureInfo(mDefaultCulture)
                End Try
                Return mUserAppLanguagePref
            Catch ex As Exception
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "UserAppLanguagePref perference is not correctly set!"))
            End Try
        End Get
    End Property

    Public ReadOnly Property BrowserGuid As Guid
        Get
            Try
                ' A value that is not a Guid makes Guid.Parse throw, and that also ends as a 400.
                mBrowserGuid = GetBrowserGuidFromRequestHeader()
                Return mBrowserGuid
            Catch ex As HttpResponseException
                Throw
            Catch ex As Exception
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "No browser guid specified!"))
            End Try
        End Get
    End Property

    Public ReadOnly Property TimeZoneId As RnD.Common.TimeZone.TimeZoneId
        Get
            Try
                mTimeZoneId = GetClientTimeZoneIdFromRequestHeader()
                Return mTimeZoneId
            Catch ex As HttpResponseException
                Throw
            Catch ex As Exception
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "Client timezone not specified"))
            End Try
        End Get
    End Property

#End Region

#Region "Public Methods"
    Friend Function GetResource(aResourceName As String) As ResourceManager
        ' The Resources app setting may hold environment variables such as %ProgramData%, which
        ' are expanded into the directory that holds the .resources files; Nothing selects the
        ' default ResourceSet type.
        Dim aResPath = Environment.ExpandEnvironmentVariables(ConfigurationManager.AppSettings.Get("Resources"))
        Return ResourceManager.CreateFileBasedResourceManager(aResourceName, aResPath, Nothing)
    End Function

#End Region

#Region "Helper Methods"
    Protected Shared Function FormatMessage(aValue As String) As String
        ' Returns the text after the first #, so E42#Not found becomes Not found; text without a #
        ' comes back unchanged.
        Return If(aValue.Contains("#"), aValue.Substring(aValue.IndexOf("#", StringComparison.Ordinal) + 1, aValue.Length - aValue.IndexOf("#", StringComparison.Ordinal) - 1), aValue)
    End Function

    Protected Function CreateUnitOfWork(Optional aEventManagerType As EventManagerType = EventManagerType.EntityManager) As IEventAwareObjectFactory
        ' Each argument reads its header afresh, and reading UserAppLanguagePref here also sets
        ' CurrentCulture.
        Return BaseHelper.CreateUnitOfWork(Database, aEventManagerType, BrowserGuid, UseDataLanguagePref, DataLanguage, UserAppLanguagePref, TimeZoneId, False, Nothing)
    End Function
    Protected Function CreateUnitOfWork(aDatabaseAccessMode As DatabaseAccessMode,
                                        Optional filter As TaskFilterDTO() = Nothing,
                                        Optional aEventManagerType As EventManagerType = EventManagerType.EntityManager) As IEventAwareObjectFactory
        ' Uses the same header values as the first overload, but the caller chooses the database
        ' access mode.
        Return BaseHelper.CreateUnitOfWork(Database, aDatabaseAccessMode, aEventManagerType, BrowserGuid, UseDataLanguagePref, DataLanguage, UserAppLanguagePref, TimeZoneId)
    End Function

    Protected Function CreateUnitOfWork(aDatabase As String,
                                        Optional aEventManagerType As EventManagerType = EventManagerType.EntityManager,
                                        Optional aBrowserGuid As Guid = Nothing,
                                        Optional aIsGsmSession As Boolean = False) As IEventAwareObjectFactory
        ' The caller supplies the database and browser guid, and the language settings stay unset,
        ' but TimeZoneId is still read, so the Client-TimeZone header must be present.
        Return BaseHelper.CreateUnitOfWork(aDatabase, aEventManagerType, aBrowserGuid, NullableBool.Undefined, Nothing, Nothing, TimeZoneId, aIsGsmSession, Nothing)
    End Function

    Protected Function CreateUnitOfWorkWithoutHttpContext(aDatabase As String, aDatabaseAccessMode As DatabaseAccessMode, Optional aEventManagerType As EventManagerType = EventManagerType.EntityManager, Optional aBrowserGuid As Guid = Nothing) As IEventAwareObjectFactory
        ' TimeZoneId is still read from the current request's headers here.
        Return BaseHelper.CreateUnitOfWorkWithoutHttpContext(aDatabase, aDatabaseAccessMode, aEventManagerType, aBrowserGuid, TimeZoneId)
    End Function

    Protected Function CreateUnitOfWorkWithoutHttpContext(aDatabase As String, Optional aEventManagerType As EventManagerType = EventManagerType.EntityManager, Optional aBrowserGuid As Guid = Nothing) As IEventAwareObjectFactory
        ' The access mode defaults to ReadWrite.
        Return BaseHelper.CreateUnitOfWorkWithoutHttpContext(aDatabase, DatabaseAccessMode.ReadWrite, aEventManagerType, aBrowserGuid, TimeZoneId)
    End Function

    Protected Function AreAttributesNeeded() As Boolean
        Dim aQueryParameters = Request.GetQueryNameValuePairs.ToDictionary(Function(x) x.Key, Function(x) x.Value)
        ' A case-sensitive substring test, so any $filter text containing Attributes gives True.
        ' Duplicate query keys make ToDictionary throw before the test runs.
        If aQueryParameters.ContainsKey("$filter") AndAlso aQueryParameters("$filter")?.Contains("Attributes") Then
            Return True
        End If
        Return False
    End Function
#End Region

#Region "Request Properties Helper Methods"
    Private Function GetDatabaseFromRequestHeader() As String
        Return Request.Headers.GetValues("Database").Single
    End Function

    Private Function GetBrowserGuidFromRequestHeader() As Guid
        Return Guid.Parse(Request.Headers.GetValues("BrowserGuid").Single)
    End Function

    Private Function GetLanguagePreferenceFromRequestHeader() As NullableBool
        If Request.Headers.Contains("UseDataLanguagePref") Then
            Dim aUseDefaultLanguage As Boolean
            ' A value that Boolean.TryParse rejects, such as yes, leaves the flag False, so it
            ' gives NullableBool.False rather than an error.
            Boolean.TryParse((Request.Headers.GetValues("UseDataLanguagePref").Single()), aUseDefaultLanguage)
            Return If(aUseDefaultLanguage, NullableBool.True, NullableBool.False)
        End If
        Return NullableBool.Undefined
    End Function

    Private Function GetDataLanguageFromRequestHeader() As String
        If Request.Headers.Contains("DataLanguage") Then
            Return Request.Headers.GetValues("DataLanguage").Single()
        End If
        Return Nothing
    End Function

    Private Function GetClientTimeZoneIdFromRequestHeader() As RnD.Common.TimeZone.TimeZoneId
        Dim aTimeZoneId As String = Request.Headers.GetValues(mClientTimezoneIdRequestHeaderIdentifier).Single()
        ' The header value is read as a Windows time zone ID, such as W. Europe Standard Time, not
        ' as an IANA name.
        Return New RnD.Common.TimeZone.TimeZoneId(aTimeZoneId, TimeZoneDatabase.Windows)
    End Function

    Private Function GetApplicationLanguagePrefFromRequestHeader() As String
        Return (Request.Headers.GetValues("UserAppLanguagePref").Single())
    End Function

    Private Function GetCultureByItsEnglishName(englishName As String) As CultureInfo

        ' Compares EnglishName ignoring case across specific and installed cultures, so german
        ' (germany) finds de-DE; the result is Nothing when no culture matches.
        Return CultureInfo.GetCultures(CultureTypes.SpecificCultures Or CultureTypes.InstalledWin32Cultures) _
        .FirstOrDefault(Function(c) c.EnglishName.Equals(englishName, StringComparison.InvariantCultureIgnoreCase))
    End Function

    Private ReadOnly Property QueryNameValuePairs As List(Of KeyValuePair(Of String, String))
        Get
            ' Built from the request on first use, so Take, Skip, OrderBy and IncludeCount all
            ' share one parsed list.
            If mQueryNameValuePairs Is Nothing Then
                mQueryNameValuePairs = Request.GetQueryNameValuePairs().ToList()
            End If
            Return mQueryNameValuePairs
        End Get
    End Property
#End Region

End Class
End Namespace
