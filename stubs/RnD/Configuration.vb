' Stand-in for the LIMS business layer's configuration services: user preferences, languages, cultures, time zones, units, licences.
Imports System.Configuration
Imports System.IO
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Utilities
Imports TimeZoneConverter

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property UserPreferences As UserPreferences
        ReadOnly Property ApplicationLanguage As PreferenceService
        ReadOnly Property ApplicationCultures As PreferenceService
        ReadOnly Property DataLanguages As DataLanguageService
        ReadOnly Property TimeZone As TimeZoneService
        ReadOnly Property Interspec As InterspecServices
        ReadOnly Property License As LicenseService
        ReadOnly Property IsSolverInstalled As Boolean
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property UserPreferences As UserPreferences Implements Interfaces.Factory.IBusinessObjectFactory.UserPreferences
            Get
                Return New UserPreferences(Me)
            End Get
        End Property
        Public ReadOnly Property ApplicationLanguage As PreferenceService Implements Interfaces.Factory.IBusinessObjectFactory.ApplicationLanguage
            Get
                Return New PreferenceService(Me, "ApplicationLanguage")
            End Get
        End Property
        Public ReadOnly Property ApplicationCultures As PreferenceService Implements Interfaces.Factory.IBusinessObjectFactory.ApplicationCultures
            Get
                Return New PreferenceService(Me, "ApplicationCulture")
            End Get
        End Property
        Public ReadOnly Property DataLanguages As DataLanguageService Implements Interfaces.Factory.IBusinessObjectFactory.DataLanguages
            Get
                Return New DataLanguageService(Me)
            End Get
        End Property
        Public ReadOnly Property TimeZone As TimeZoneService Implements Interfaces.Factory.IBusinessObjectFactory.TimeZone
            Get
                Return New TimeZoneService()
            End Get
        End Property
        Public ReadOnly Property Interspec As InterspecServices Implements Interfaces.Factory.IBusinessObjectFactory.Interspec
            Get
                Return New InterspecServices(Me)
            End Get
        End Property
        Public ReadOnly Property License As LicenseService Implements Interfaces.Factory.IBusinessObjectFactory.License
            Get
                Return New LicenseService(Me)
            End Get
        End Property
        ''' The planning solver counts as installed when the SolverPath app setting names an existing file.
        Public ReadOnly Property IsSolverInstalled As Boolean Implements Interfaces.Factory.IBusinessObjectFactory.IsSolverInstalled
            Get
                Dim lPath = ConfigurationManager.AppSettings("SolverPath")
                Return Not String.IsNullOrEmpty(lPath) AndAlso File.Exists(Environment.ExpandEnvironmentVariables(lPath))
            End Get
        End Property
    End Class

    Public Class UserPreference
        Public Property Id As String
        Public Property Name As String
        Public Property TaskType As String
        Public Property Task As String
        Public Property ApplicableObject As String
        Public Property Value As String
    End Class

    ''' Preferences of the signed-in user; a task preference is one with TaskType and Task set.
    Public Class UserPreferences
        Protected ReadOnly Uow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            Uow = aUow
        End Sub

        Private Function Find(aName As String, Optional aTaskType As String = Nothing, Optional aTask As String = Nothing, Optional aObject As String = Nothing) As IEnumerable(Of UserPreference)
            Return Uow.Table(Of UserPreference)().All().Where(Function(p) p.Name = aName AndAlso p.TaskType = aTaskType AndAlso p.Task = aTask AndAlso p.ApplicableObject = aObject)
        End Function

        Public Function GetValue(aName As String) As String
            Return Find(aName).FirstOrDefault()?.Value
        End Function

        Public Function GetValueByPrefName(aName As String) As String
            Return Uow.Table(Of UserPreference)().All().FirstOrDefault(Function(p) p.Name = aName)?.Value
        End Function

        Public Function GetValueByPrefNameAndApplicableObject(aName As String, aType As String, aObject As String) As String
            Return If(Find(aName, aType, Nothing, aObject).FirstOrDefault()?.Value, GetValue(aName))
        End Function

        Public Function GetValue(aName As String, aTaskType As String, aTask As String) As List(Of KeyValuePair(Of String, String))
            Return Find(aName, aTaskType, aTask).Select(Function(p) New KeyValuePair(Of String, String)(p.Name, p.Value)).ToList()
        End Function

        Public Sub SetValue(aName As String, aValue As String, Optional aTaskType As String = Nothing, Optional aTask As String = Nothing)
            Uow.Table(Of UserPreference)().Save(New UserPreference With {.Id = $"{Uow.User.DatabaseUser}/{aName}/{aTaskType}/{aTask}", .Name = aName, .TaskType = aTaskType, .Task = aTask, .Value = aValue})
        End Sub
    End Class

    Partial Public Class SessionUser
        Public ReadOnly Property Preferences As UserPreferences
            Get
                Return New UserPreferences(mUow)
            End Get
        End Property
    End Class

    ''' One preference of the user, read back with the session's language when none is saved.
    Public Class PreferenceService
        Private ReadOnly mUow As ObjectFactory
        Private ReadOnly mName As String
        Public Sub New(aUow As ObjectFactory, aName As String)
            mUow = aUow
            mName = aName
        End Sub
        Public Function GetPreference() As String
            Return If(mUow.UserPreferences.GetValue(mName), mUow.FactorySession.UserAppLanguagePref)
        End Function
        Public Function GetHeader() As String
            Return GetPreference()
        End Function
        Public Sub AddOrUpdateUserPreferences(aValue As String)
            mUow.UserPreferences.SetValue(mName, aValue)
        End Sub
    End Class

    Public Class DataLanguageService
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub
        Public Function GetHeaders() As List(Of DataLanguageDTO)
            Return mUow.Table(Of DataLanguageDTO)().All()
        End Function
        Public Sub AddOrUpdateUserPreferences(aDataLanguage As DataLanguageDTO)
            mUow.UserPreferences.SetValue("DataLanguage", aDataLanguage.Id)
        End Sub
    End Class

    Public Class TimeZoneService
        Public Function ConvertToWindowsTimeZone(aIanaId As String) As TimeZoneInfo
            Dim lZone = TZConvert.GetTimeZoneInfo(aIanaId)
            ' Mono's rules follow each other day on day (one ends on the day the next starts), which CreateCustomTimeZone refuses: the rules with daylight time stay, each ending before the next begins.
            Dim lRules = lZone.GetAdjustmentRules().Where(Function(r) r.DaylightDelta <> TimeSpan.Zero).ToArray()
            Return TimeZoneInfo.CreateCustomTimeZone(TZConvert.IanaToWindows(aIanaId), lZone.BaseUtcOffset, lZone.DisplayName, lZone.StandardName, lZone.DaylightName, lRules.Select(Function(r, i) If(i + 1 < lRules.Length AndAlso r.DateEnd >= lRules(i + 1).DateStart,
                TimeZoneInfo.AdjustmentRule.CreateAdjustmentRule(r.DateStart, lRules(i + 1).DateStart.AddDays(-1), r.DaylightDelta, r.DaylightTransitionStart, r.DaylightTransitionEnd), r)).ToArray())
        End Function
    End Class

    Public Class InterspecServices
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub
        Public ReadOnly Property Unit As UnitService
            Get
                Return New UnitService(mUow)
            End Get
        End Property
    End Class

    Public Class UnitService
        Inherits Table(Of UnitDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetHeaders() As List(Of UnitDTO)
            Return All()
        End Function
        Public Function GetFull(aId As Decimal?) As UnitDTO
            Return Find(aId)
        End Function
        Public Function CreateUnit() As UnitDTO
            Return New UnitDTO
        End Function
        Public Sub UpdateUnit(aUnit As UnitDTO, aOriginal As UnitDTO)
            Save(aUnit)
        End Sub
    End Class

    ''' Licences as the database lists them; the owner is the LicenseOwner setting.
    Public Class LicenseService
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub
        Public Function GetLicenses() As List(Of LicenseDTO)
            Return mUow.Table(Of LicenseDTO)().All()
        End Function
        Public Function GetOwner() As CustomKeyValuePair(Of String, Boolean)
            Dim lOwner = mUow.Table(Of UserSetting)().Find("LicenseOwner")?.Value
            Return New CustomKeyValuePair(Of String, Boolean) With {.Key = lOwner, .Value = lOwner = mUow.User.DatabaseUser}
        End Function
    End Class
End Namespace
