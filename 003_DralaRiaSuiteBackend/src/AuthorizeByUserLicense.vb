Imports DralaRiaSuiteBackend
Imports System.Web.Http.Controllers
Imports RnD.BusinessLayer.Interfaces.Authorize
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common.Enums
Imports RnD.Common.LicenseServer
Imports RnDSuiteBackend.Helpers

Namespace Global.RnDSuiteBackend
    ''' <summary>
    ''' Web API authorization filter that decides access from request data (database, browser guid,
    ''' language preferences, SWAC flag) through a unit of work. Per-request results are kept in
    ''' fields so HandleUnauthorizedRequest can pick a reason. The fields are written in
    ''' IsAuthorized and read in GetUnauthorizedReason during the same OnAuthorization call.
    ''' </summary>
    <AttributeUsage(AttributeTargets.All)>
    Public Class AuthorizeByUserLicense
        Inherits CustomAuthorize
        ''' <summary>
        ''' Feature 0 and topic Nothing go to the base constructor because IsAuthorized below never
        ''' calls CheckAuthorization. Only the application is used.
        ''' </summary>
        Public Sub New(ByVal aApplication As FunctionalAccessRights.APPLIC)
            MyBase.New(aApplication, 0, Nothing)
        End Sub

        ''' <summary>
        ''' Decides on the user license alone. No functional access rights are checked, unlike the
        ''' base IsAuthorized.
        ''' </summary>
        Protected Overrides Function IsAuthorized(ByVal actionContext As HttpActionContext) As Boolean
            Dim lDatabase As String = GetDatabase()
            Dim lUseDataLanguagePref As NullableBool = GetDataLanguagePreference()
            Dim lBrowserGuid As Guid = GetBrowserGuidFromRequestHeader()
            Dim lInSwac As Boolean = GetInSwacFromRequestHeader()

            ' With mShouldCheckFar False, GetUnauthorizedReason always returns the license message
            ' for this attribute.
            mHasFar = False : mShouldCheckFar = False

            ' A missing database ends the request with an exception rather than a 401.
            If String.IsNullOrEmpty(lDatabase) Then
                Log.Error("Request header does not contain database!")
                Throw New Exception("An error has occurred!")
            Else
                Using lUOW As IEventAwareObjectFactory = BaseHelper.CreateUnitOfWork(lDatabase, Nothing, Nothing, lBrowserGuid, lUseDataLanguagePref)
                    Dim ua As IUserLicenseAuthorization = CType(lUOW.Authorization, IUserLicenseAuthorization)

                    If lInSwac Then
                        ua.InSwac = True
                        ' In SWAC, a referrer query of fromApplication=true grants access at once.
                        ' No license is taken and no messages are loaded.
                        If GetFromApplicationItemRequestHeader(actionContext) Then
                            Return True
                        End If
                    End If

                    ' Both messages are loaded before the grant attempt so a refusal has its
                    ' reason text ready.
                    mNoUserLicenseMessage = ua.GetUserLicenseMessage(mApplication)
                    mNoUserFarMessage = lUOW.GetTranslatedException("UnauthorizedNoUserFar")
                    mHasUserLicense = ua.TryGrantUserLicense(mApplication)

                    Return mHasUserLicense
                End Using
            End If
        End Function
    End Class
End Namespace
