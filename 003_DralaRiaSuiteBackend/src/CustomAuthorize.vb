Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.Interfaces.Authorize
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common.Enums
Imports System.Web.Http.Controllers
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports RDnL.Logger
Imports System.Web.Http
Imports RnD.Common.LicenseServer
Imports RnD.Common.TimeZone
Imports RnDSuiteBackend.Helpers


Namespace Global.RnDSuiteBackend
    <AttributeUsage(AttributeTargets.All)>
    Public Class CustomAuthorize
        Inherits AuthorizeAttribute

        ''' <summary>
        ''' Created from the runtime type, so subclasses such as AuthorizeByUserLicense log under
        ''' their own type.
        ''' </summary>
        Protected ReadOnly Log As ILog = LogManager.GetLogger(Me.GetType())

        Protected mApplication As FunctionalAccessRights.APPLIC
        Private mTop As FunctionalAccessRights.TOPIC
        Private mFeature As FunctionalAccessRights.FEATURE
        ''' <summary>
        ''' Result of CheckAuthorization, used by GetUnauthorizedReason.
        ''' </summary>
        Protected mHasFar As Boolean
        ''' <summary>
        ''' Only assigned on the paths that try a license. On other paths it keeps its earlier
        ''' value.
        ''' </summary>
        Protected mHasUserLicense As Boolean
        ''' <summary>
        ''' True when the rights check was run, so a failed check may be reported as the rights
        ''' message.
        ''' </summary>
        Protected mShouldCheckFar As Boolean
        Protected mNoUserFarMessage As String
        Protected mNoUserLicenseMessage As String
        ''' <summary>
        ''' Name of the request header read by GetInSwacFromRequestHeader.
        ''' </summary>
        Protected ReadOnly mInSwac As String = "InSwac"
        ''' <summary>
        ''' Query key looked up in the referrer URL by GetFromApplicationItemRequestHeader.
        ''' </summary>
        Protected ReadOnly mFromApplication As String = "fromApplication"

        ''' <summary>
        ''' Application, feature and topic are stored for CheckAuthorization and
        ''' TryGrantUserLicense.
        ''' </summary>
        Public Sub New(ByVal aApplication As FunctionalAccessRights.APPLIC, ByVal aFeature As FunctionalAccessRights.FEATURE, ByVal aTopic As FunctionalAccessRights.TOPIC)
            mApplication = aApplication
            mTop = aTopic
            mFeature = aFeature
        End Sub

        ''' <summary>
        ''' Both rights and license are needed. The database, browser guid and preferences from the
        ''' request choose the unit of work that performs both checks.
        ''' </summary>
        Protected Overrides Function IsAuthorized(ByVal actionContext As HttpActionContext) As Boolean
            Dim lDatabase As String = GetDatabase()
            Dim lUseDataLanguagePref As NullableBool = GetDataLanguagePreference()
            Dim lAppLanguagePref As String = GetAppLanguagePreference()
            Dim lBrowserGuid As Guid = GetBrowserGuidFromRequestHeader()
            Dim lInSwac As Boolean = GetInSwacFromRequestHeader()
            Dim lFromApplication As Boolean = False

            ' Marks the rights check as applicable so a refusal caused by it reports
            ' mNoUserFarMessage.
            mShouldCheckFar = True

            ' An empty database becomes an exception with a generic message, not a 401.
            If String.IsNullOrEmpty(lDatabase) Then
                Log.Error("Request header does not contain database!")
                Throw New Exception("An error has occurred!")
            Else
                ' The unit of work is disposed when the Using block ends, after the result is
                ' computed.
                Using lUOW As IEventAwareObjectFactory = BaseHelper.CreateUnitOfWork(lDatabase, Nothing, Nothing, lBrowserGuid, lUseDataLanguagePref, , lAppLanguagePref)
                    Dim ua As IUserLicenseAuthorization = CType(lUOW.Authorization, IUserLicenseAuthorization)

                    If lInSwac Then
                        ua.InSwac = True
                        ' fromApplication is read only in SWAC. Outside it, it stays False.
                        lFromApplication = GetFromApplicationItemRequestHeader(actionContext)
                    End If

                    ' Messages are loaded before the checks so HandleUnauthorizedRequest has text
                    ' whatever the outcome.
                    mNoUserLicenseMessage = ua.GetUserLicenseMessage(mApplication)
                    mNoUserFarMessage = lUOW.GetTranslatedException("UnauthorizedNoUserFar")
                    mHasFar = ua.CheckAuthorization(mApplication, mFeature, mTop)

                    ' In SWAC the license is tried whatever the rights result, unless the caller
                    ' came from the application; then it counts as granted. Outside SWAC the
                    ' license is tried only after the rights check passes. Example: InSwac and
                    ' fromApplication true but CheckAuthorization false returns False, and the
                    ' reason is the rights message.
                    If lInSwac Then
                        If lFromApplication = False Then
                            mHasUserLicense = ua.TryGrantUserLicense(mApplication, mFeature)
                        Else
                            mHasUserLicense = True
                        End If
                    Else
                        If mHasFar = True Then
                            mHasUserLicense = ua.TryGrantUserLicense(mApplication, mFeature)
                        End If
                    End If

                    ' Access needs both the rights check and a license.
                    Return mHasFar AndAlso mHasUserLicense
                End Using
            End If
        End Function

        ''' <summary>
        ''' Looks first at the BrowserGuid header, then at Request.Params. Then it tries query keys
        ''' BrowserGuid and aBrowserGuid. Guid.Parse throws if nothing was found or the text is not
        ''' a guid, and that exception leaves IsAuthorized.
        ''' </summary>
        Protected Function GetBrowserGuidFromRequestHeader() As Guid
            Dim lBrowserGuidAsString As String = Nothing

            Try
                If Web.HttpContext.Current.Request.Headers.GetValues("BrowserGuid") IsNot Nothing Then
                    lBrowserGuidAsString = Web.HttpContext.Current.Request.Headers.GetValues("BrowserGuid").FirstOrDefault
                Else
                    lBrowserGuidAsString = Web.HttpContext.Current.Request.Params("BrowserGuid")
                End If
            Catch ex As Exception
                Log.Error("No browser guid specified, checking in the url...")
                Throw New Exception("No browser guid specified, checking in the url...")
            End Try

            If String.IsNullOrEmpty(lBrowserGuidAsString) Then
                lBrowserGuidAsString = HttpContext.Current.Request.QueryString("BrowserGuid")
            End If
            If String.IsNullOrEmpty(lBrowserGuidAsString) Then
                lBrowserGuidAsString = HttpContext.Current.Request.QueryString("aBrowserGuid")
            End If

            Return Guid.Parse(lBrowserGuidAsString)
        End Function

        ''' <summary>
        ''' An absent header gives False. The header must hold exactly one value, or Single throws.
        ''' CBool accepts "true" or "false" text; other text throws.
        ''' </summary>
        Protected Function GetInSwacFromRequestHeader() As Boolean
            Dim lInSwacFromAspNetHeader As IEnumerable(Of String) = Web.HttpContext.Current.Request.Headers.GetValues(mInSwac)

            If lInSwacFromAspNetHeader IsNot Nothing Then
                Return CBool(lInSwacFromAspNetHeader.Single)
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Reads fromApplication from the query string of the Referrer URL, not from the current
        ''' request. A single value is required, as with InSwac.
        ''' </summary>
        Protected Function GetFromApplicationItemRequestHeader(aActionContext As HttpActionContext) As Boolean
            Dim lFromApplicationItemFromNetHeader As IEnumerable(Of String) = aActionContext.Request.Headers.Referrer.ParseQueryString.GetValues(mFromApplication)

            If lFromApplicationItemFromNetHeader IsNot Nothing Then
                Return CBool(lFromApplicationItemFromNetHeader.Single)
            Else
                Return False
            End If
        End Function


        ''' <summary>
        ''' Same lookup order as the browser guid, but read errors are ignored. Nothing is returned
        ''' when every source is empty, which IsAuthorized treats as fatal.
        ''' </summary>
        Protected Function GetDatabase() As String
            Dim lDatabase As String = Nothing

            Try
                If HttpContext.Current.Request.Headers.GetValues("Database") IsNot Nothing Then
                    lDatabase = HttpContext.Current.Request.Headers.GetValues("Database").FirstOrDefault
                Else
                    lDatabase = HttpContext.Current.Request.Params("Database")
                End If
            Catch ex As Exception
            End Try

            If String.IsNullOrEmpty(lDatabase) Then
                lDatabase = HttpContext.Current.Request.QueryString("Database")
            End If
            If String.IsNullOrEmpty(lDatabase) Then
                lDatabase = HttpContext.Current.Request.QueryString("aDatabase")
            End If

            Return lDatabase
        End Function

        ''' <summary>
        ''' Returns Nothing when the header is absent. Several values make Single throw, which is
        ''' logged, and Nothing is returned.
        ''' </summary>
        Protected Function GetAppLanguagePreference() As String
            Dim lAppLanguagePreference As String = Nothing

            Try
                Dim lAppLanguagePreferenceAsString As IEnumerable(Of String) = HttpContext.Current.Request.Headers.GetValues("UserAppLanguagePref")
                If lAppLanguagePreferenceAsString IsNot Nothing Then
                    lAppLanguagePreference = lAppLanguagePreferenceAsString.Single
                End If
            Catch ex As Exception
                Log.Error("Request header doesn't contain the UserAppLanguagePref.")
            End Try

            Return lAppLanguagePreference
        End Function

        ''' <summary>
        ''' Empty when the header is absent. "true" gives True. Unparseable text leaves TryParse's
        ''' False, so False. Multiple values throw in Single, are logged, and leave Empty.
        ''' </summary>
        Protected Function GetDataLanguagePreference() As NullableBool
            Dim lUseDataLanguagePref As NullableBool = NullableBool.Empty

            Try
                Dim lUseDataLanguagePrefAsString As IEnumerable(Of String) = HttpContext.Current.Request.Headers.GetValues("UseDataLanguagePref")
                If lUseDataLanguagePrefAsString IsNot Nothing Then
                    Dim lBooleanValue As Boolean
                    Boolean.TryParse(lUseDataLanguagePrefAsString.Single, lBooleanValue)
                    lUseDataLanguagePref = If(lBooleanValue, NullableBool.True, NullableBool.False)
                End If
            Catch ex As Exception
                Log.Error("Request header contains an unsuported UseDataLanguagePref input. The preference is set automatically to true.")
            End Try
            Return lUseDataLanguagePref
        End Function

        ''' <summary>
        ''' Calls IsAuthorized directly for each request, and refuses only when it returns False.
        ''' </summary>
        Public Overrides Sub OnAuthorization(ByVal actionContext As HttpActionContext)
            If Not IsAuthorized(actionContext) Then
                HandleUnauthorizedRequest(actionContext)
            End If
        End Sub

        ''' <summary>
        ''' The base sets a 401 response. The throw then replaces it with a 401 whose reason phrase
        ''' explains the refusal.
        ''' </summary>
        Protected Overrides Sub HandleUnauthorizedRequest(ByVal actionContext As HttpActionContext)
            MyBase.HandleUnauthorizedRequest(actionContext)
            Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Unauthorized) With {.ReasonPhrase = GetUnauthorizedReason()})
        End Sub

        ''' <summary>
        ''' The rights message is used only when the rights check applied and failed. Every other
        ''' refusal reports the license message.
        ''' </summary>
        Private Function GetUnauthorizedReason() As String
            If Not mHasFar AndAlso mShouldCheckFar Then
                Return mNoUserFarMessage
            Else
                Return mNoUserLicenseMessage
            End If
        End Function

    End Class
End Namespace
