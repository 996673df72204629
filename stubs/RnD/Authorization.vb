' Stand-in for the LIMS licence server and functional access rights: TryGrantUserLicense always refuses; access rights are read from the store.
Imports RnD.Common.Enums

Namespace RnD.BusinessLayer.Interfaces.Authorize
    Public Interface IUserLicenseAuthorization
        Property InSwac As Boolean
        Function GetUserLicenseMessage(aApplication As FunctionalAccessRights.APPLIC) As String
        Function TryGrantUserLicense(aApplication As FunctionalAccessRights.APPLIC, Optional aFeature As FunctionalAccessRights.FEATURE = 0) As Boolean
        Function CheckAuthorization(aApplication As FunctionalAccessRights.APPLIC, aFeature As FunctionalAccessRights.FEATURE, aTopic As FunctionalAccessRights.TOPIC) As Boolean
    End Interface

    Public Class Authorization
        Implements IUserLicenseAuthorization
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub

        Public Property InSwac As Boolean Implements IUserLicenseAuthorization.InSwac

        Public Function GetUserLicenseMessage(aApplication As FunctionalAccessRights.APPLIC) As String Implements IUserLicenseAuthorization.GetUserLicenseMessage
            Return $"No user license available for {aApplication}: the license server refused the request."
        End Function

        Public Function TryGrantUserLicense(aApplication As FunctionalAccessRights.APPLIC, Optional aFeature As FunctionalAccessRights.FEATURE = 0) As Boolean Implements IUserLicenseAuthorization.TryGrantUserLicense
            Return False
        End Function

        Public Function CheckAuthorization(aApplication As FunctionalAccessRights.APPLIC, aFeature As FunctionalAccessRights.FEATURE, aTopic As FunctionalAccessRights.TOPIC) As Boolean Implements IUserLicenseAuthorization.CheckAuthorization
            Return mUow.User.FAR.UserHasFar(aApplication, aFeature, aTopic)
        End Function
    End Class
End Namespace
