' Serves configuration and session data: database names from the config file, the current user's
' languages, culture, preferences, functional access rights and spec-set labels, plus setters that
' write language and culture choices back. Apart from GetDatabases and the two version methods,
' each call opens a unit of work and reads from or writes to it. The three setters record a
' preference and call SaveChanges on that same unit before it is disposed. Three getters turn any
' failure into a logged 500 response that carries the exception message.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Serialization
Imports RnD.Common
Imports RnD.Common.Enums
Imports RnDSuiteBackend.Filters
Imports RnD.BusinessLayer.Interfaces.Factory
Imports System.Configuration

Namespace Global.RnDSuiteBackend.Controllers

#Region " Configuration "
    Public Class ConfigurationController
        Inherits BaseController

        ''' <summary>
        ''' Builds a sorted list of every connection string name in the config file, then removes
        ''' any name listed in the HiddenConnectionStrings app setting. For example, connection
        ''' strings C, A and B with the setting "B;X" give A, C.
        ''' </summary>
        <ActionExceptionMessage("GetDatabasesConfiguration")>
        Function GetDatabases() As IEnumerable(Of String)
            Dim hiddenConnectionStrings As String = ConfigurationManager.AppSettings.Get("HiddenConnectionStrings")
            'this part is obsolete, we now get the names and call them databases
            Dim databaseList As List(Of String) = ConfigurationManager.ConnectionStrings().Cast(Of ConnectionStringSettings)().Select(Function(aConnStrSettings As ConnectionStringSettings) aConnStrSettings.Name).ToList()
            databaseList.Sort()
            'end of deprecated part
            If hiddenConnectionStrings IsNot Nothing Then
                ' Names must match exactly and case-sensitively, and an empty entry from a doubled
                ' or trailing semicolon matches nothing. Except also drops duplicate names from
                ' the result while keeping the sorted order.
                Dim hiddenConnectionStringsList As String() = hiddenConnectionStrings.Split(";"c)
                Return databaseList.Except(hiddenConnectionStringsList) 'that is how we can filter out hidden connection strings
            End If
            Return databaseList
        End Function

        <ActionExceptionMessage("GetApplicationLanguage")>
        Function GetApplicationLanguage() As String
            ' Errors are logged, then rethrown as an HttpResponseException with status 500 and the
            ' raw exception message as its body. GetDataLanguages and GetApplicationCulture follow
            ' the same pattern.
            Try
                Return CreateUnitOfWork().ApplicationLanguage.GetPreference()
            Catch ex As Exception
                Log.Error($"Get failed in ConfigurationController!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

        <ActionExceptionMessage("GetDataLanguages")>
        Function GetDataLanguages() As List(Of DataLanguageDTO)
            Try
                Return CreateUnitOfWork().DataLanguages.GetHeaders()
            Catch ex As Exception
                Log.Error($"Get failed in ConfigurationController!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

        <ActionExceptionMessage("GetApplicationCulture")>
        Function GetApplicationCulture() As String
            Try
                Return CreateUnitOfWork().ApplicationCultures.GetHeader()
            Catch ex As Exception
                Log.Error($"Get failed in ConfigurationController!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Returns a constant string built from fixed interpolated values rather than from assembly
        ''' metadata, so it changes only when this line is edited. The same holds for
        ''' GetFileVersion.
        ''' </summary>
        Function GetVersion() As String
            Return $"{9}.{1}.{0}.{0}.{3}.{0}"
        End Function

        Function GetFileVersion() As String
            Return $"{901}.{0}.{3}00.{11}"
        End Function

        ''' <summary>
        ''' Returns the session user's database user, while GetCurrentUsername returns the full user
        ''' name of that same user.
        ''' </summary>
        Function GetCurrentUser() As String
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork() 'this should really be called GetCurrentWBlogin or something similar
                Return uow.FactorySession.User.DatabaseUser
            End Using
        End Function

        Function GetCurrentUsername() As String 'this is here for compatibility reasons with UA
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.FactorySession.User.FullUserName
            End Using
        End Function

        ''' <summary>
        ''' Looks a preference up by id alone; the next two actions look it up by preference name,
        ''' and by preference name together with an object type and an object.
        ''' </summary>
        <ActionExceptionMessage("GetUserPreference")>
        Function GetUserPreference(id As String) As String
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.UserPreferences.GetValue(id)
            End Using
        End Function

        <ActionExceptionMessage("GetUserPreference")>
         Function GetUserPreferenceByPrefName(id As String) As String
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.UserPreferences.GetValueByPrefName(id)

            End Using
        End Function
        <ActionExceptionMessage("GetUserPreference")>
        Function GetUserPreferenceByPrefNameAndApplicableObject(id As String, type As String, obj As String) As String
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.UserPreferences.GetValueByPrefNameAndApplicableObject(id, type, obj)

            End Using
        End Function

        ''' <summary>
        ''' Overloads GetUserPreference with a task type and task, and returns name-value pairs
        ''' instead of a single value. Web API chooses between the two overloads by which parameter
        ''' names the request supplies.
        ''' </summary>
        <ActionExceptionMessage("GetUserPreferences")>
        Function GetUserPreference(id As String, taskType As String, task As String) As List(Of KeyValuePair(Of String, String))
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.UserPreferences.GetValue(id, taskType, task)
            End Using
        End Function

        ''' <summary>
        ''' Returns the user's access flags for one application and feature, keyed by name, as
        ''' produced by the session user's FAR object.
        ''' </summary>
        Function GetUserFAR(application As String, feature As String) As Dictionary(Of String, Boolean)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.FactorySession.User.FAR.GetFAR(application, feature)
            End Using
            'be aware that the GetFar cannot return nothing, though the dictionary can be empty.
        End Function

        Function GetUserFars() As List(Of UserFarDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.FactorySession.User.FAR.GetAllFars()
            End Using
            'be aware that GetAllFars cannot return nothing
        End Function

        Function GetSpecSetLevels() As List(Of KeyValuePair(Of String, String))

            ' Keeps only the user settings whose key starts with LABEL_SPEC and strips that text
            ' from the key. For example, LABEL_SPEC2 with value "Level B" becomes the pair 2,
            ' "Level B". Replace removes every occurrence of the text, not only the leading one.
            Dim lLabelSettings As List(Of KeyValuePair(Of String, String)) = CreateUnitOfWork(EventManagerType.None).User.Settings.Where(Function(i) i.Key.StartsWith("LABEL_SPEC")).ToList()
            Dim lSpecSetLevels As List(Of KeyValuePair(Of String, String)) = New List(Of KeyValuePair(Of String, String))
            For Each item As KeyValuePair(Of String, String) In lLabelSettings
                Dim modifieditem As KeyValuePair(Of String, String) = New KeyValuePair(Of String, String)(item.Key.Replace("LABEL_SPEC", ""), item.Value)
                lSpecSetLevels.Add(modifieditem)
            Next
            Return lSpecSetLevels
        End Function
#Region " Language "
        <HttpPost>
        <ActionExceptionMessage("SaveDataLanguage")>
        Function SaveDataLanguage(<FromBody()> ByVal aDataLanguageObj As DataLanguageDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                'save it and its type
                uow.DataLanguages.AddOrUpdateUserPreferences(aDataLanguageObj)
                ' SaveChanges runs before the Using block ends, so the preference is written
                ' through the same unit of work that recorded it. The two setters below do the
                ' same.
                uow.SaveChanges(Nothing, True)
            End Using
            Return Nothing
        End Function

        <HttpPost>
        <ActionExceptionMessage("SaveApplicationCulture")>
        Function SaveApplicationCulture(<FromBody()> ByVal aApplicationCultureObj As String)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                'save it and its type
                uow.ApplicationCultures.AddOrUpdateUserPreferences(aApplicationCultureObj)
                uow.SaveChanges(Nothing, True)
            End Using
            Return Nothing
        End Function

        ''' <summary>
        ''' Declared as a Sub rather than a Function returning Nothing like the two setters above,
        ''' so Web API answers with no content.
        ''' </summary>
        <HttpPost>
        <ActionExceptionMessage("SaveApplicationLanguage")>
        Sub SaveApplicationLanguage(<FromBody()> ByVal aApplicationLanguage As String)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                'save the application language
                uow.ApplicationLanguage.AddOrUpdateUserPreferences(aApplicationLanguage)
                uow.SaveChanges(Nothing, True)
            End Using
        End Sub
#End Region

    End Class
#End Region
End Namespace
