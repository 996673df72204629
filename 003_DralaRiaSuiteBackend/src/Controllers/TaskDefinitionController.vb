Imports DralaRiaSuiteBackend
Imports System.ComponentModel.DataAnnotations
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http
Imports System.Web.Http.OData
Imports System.Web.Http.OData.Query
Imports Microsoft.Web.Http.Data
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common
Imports RnD.Common.Enums
Imports RnD.Common.Exceptions
Imports RnD.Common.Serialization
Imports RnD.Common.Attributes
Imports RnDSuiteBackend.Filters

Imports Newtonsoft.Json
Imports System.Reflection
Imports System.Web

Namespace Global.RnDSuiteBackend.Controllers
    ''' <summary>
    ''' Exposes task definitions over Web API: reading headers, full definitions, editable versions
    ''' and key configuration, listing values for task keys, and saving definitions, user
    ''' preferences and personal tasks. Every action opens a unit of work through CreateUnitOfWork
    ''' and hands the request to one of its repositories (TaskDefinition, TaskKey, TaskKeys,
    ''' TaskTypes and others). Write actions call SaveChanges on that same unit of work after the
    ''' business call, so nothing persists until that step succeeds. The value-list actions all read
    ''' an optional "filter" pair straight from the query string rather than from a bound parameter.
    ''' Most actions carry an ActionExceptionMessage attribute, while GetEmpty, CreateNewVersion and
    ''' Submit turn exceptions into HTTP error responses themselves.
    ''' </summary>
    Public Class TaskDefinitionController
        Inherits BaseController


        ''' <summary>
        ''' Returns a blank header DTO built by the business layer, with nothing saved.
        ''' </summary>
        Public Function GetEmpty() As TaskDefinitionHeaderDTO
            Try

                Using factory = CreateUnitOfWork()

                    Return factory.TaskDefinition.CreateTaskDefinition()


                End Using


            Catch ex As Exception

                ' Any failure is logged, and the client gets a 500 whose body is the exception
                ' message text.
                Log.Error("GetEmpty has failed!", ex)

                Throw New HttpResponseException(Request.CreateResponse(Of String)(HttpStatusCode.InternalServerError, ex.Message))

            End Try
        End Function
        <ActionExceptionMessage("GetTaskIdsOfType")>
        Public Function GetTaskIdsOfType(ByVal id As String) As IQueryable(Of TaskDefinitionHeaderDTO)
            Using factory = CreateUnitOfWork()

                Dim Authorization = factory.Authorization

                ' The feature check holds for every caller: the InSwac header is the caller's own word.
                factory.TaskDefinitions.CheckFeatureAuthorization(Authorization, id)

                ' ToList runs the query while the unit of work is still open. The queryable handed
                ' back is then built over an in-memory list and does not depend on the disposed
                ' factory.
                Return factory.TaskDefinitions.GetHeaders(id).ToList().AsQueryable
            End Using
        End Function
        <ActionExceptionMessage("GetValuesForKeys")>
        Public Function GetValuesForKey(id As String,
                                        <FromUri()> taskID As String, <FromUri()> taskVersion As Decimal,
                                        <FromUri()> columnType As String, <FromUri()> columnID As String, <FromUri()> Sequence As Decimal,
                                        <FromUri()> valueListType As ValueListType, <FromUri()> SkipElements As String,
                                        <FromUri()> Optional TakeElements As String = "") As TaskKeyValueListDTO
            ' The column, sequence and list-type arguments choose the value list for one key of
            ' one task version. Paging comes from Skip and Take, not from the SkipElements and
            ' TakeElements parameters.
            Using factory = CreateUnitOfWork()
                Dim AllQ = Request.GetQueryNameValuePairs.ToList
                ' FirstOrDefault on key/value pairs gives the default pair when no "filter" key is
                ' present, so filterQ.Value is then Nothing rather than an error. When the key is
                ' repeated, only the first occurrence is used.
                Dim filterQ = AllQ.FirstOrDefault(Function(x) x.Key = "filter")


                Return factory.TaskKey.GetValueList(id, taskID, taskVersion, columnType, columnID, Sequence, valueListType,
                                                    filterQ.Value, Skip, Take)
            End Using
        End Function
        <ActionExceptionMessage("GetValuesForColumn")>
        Public Function GetValuesForColumn(<FromUri()> columnType As String, <FromUri()> columnID As String) As TaskKeyValueListDTO
            ' Same filter and paging handling as GetValuesForKey, but the list depends only on the
            ' column type and ID.
            Using factory = CreateUnitOfWork()
                Dim AllQ = Request.GetQueryNameValuePairs.ToList
                Dim filterQ = AllQ.FirstOrDefault(Function(x) x.Key = "filter")

                Return factory.TaskKey.GetValueListForColumn(columnType, columnID, filterQ.Value, Skip, Take)
            End Using
        End Function
        <ActionExceptionMessage("GetValuesForColumn")>
        Public Function GetAllValuesForColumn(<FromUri()> columnType As String, <FromUri()> columnID As String) As TaskKeyValueListDTO
            Using factory = CreateUnitOfWork()
                Dim AllQ = Request.GetQueryNameValuePairs.ToList

                ' Passes no filter and zero for both skip and take. This differs from
                ' GetValuesForColumn, which forwards the query filter and Skip/Take.
                Return factory.TaskKey.GetValueListForColumn(columnType, columnID, Nothing, 0, 0)
            End Using
        End Function
        <ActionExceptionMessage("GetValuesForSqlQuery")>
        Public Function GetValuesForSqlQuery(<FromUri()> sqlQuery As String) As TaskKeyValueListDTO
            ' The SQL text comes from the query string and goes as is to GetSqlValueList, together
            ' with the optional "filter" pair and paging.
            Using factory = CreateUnitOfWork()
                Dim AllQ = Request.GetQueryNameValuePairs.ToList
                Dim filterQ = AllQ.FirstOrDefault(Function(x) x.Key = "filter")

                Return factory.TaskKey.GetSqlValueList(sqlQuery, filterQ.Value, Skip, Take)
            End Using
        End Function

        <ActionExceptionMessage("GetTaskDefinition")>
        Public Function GetTaskDefinition(ByVal id As Decimal, <FromUri()> ByVal type As String) As TaskDefinitionFullDTO
            Using factory = CreateUnitOfWork()
                ' Looks the definition up by type and ID. The other GetTaskDefinition overload
                ' looks it up by ID and version.
                Return factory.TaskDefinition.GetFull(type, id)
            End Using
        End Function
        <ActionExceptionMessage("GetTaskKeyConfiguration")>
        Public Function GetTaskKeyConfiguration(<FromUri()> ByVal type As String, <FromUri()> Optional ByVal sqlvalue As String = "") As TaskKeyConfigurationDTO
            ' This unit of work is not wrapped in Using, unlike most read actions here.
            Dim factory = CreateUnitOfWork()
            Dim taskTypes As List(Of TaskTypeDTO) = factory.TaskTypes.GetAllTaskTypes().ToList()
            For Each taskType As TaskTypeDTO In taskTypes
                ' String.Equals is an ordinal, case-sensitive match, so "abc" does not match a
                ' task type "ABC" and the loop falls through to the exception.
                If taskType.TaskType.Equals(type) Then
                    Return factory.TaskKeys.GetTaskKeyConfiguration(taskType.TaskType, sqlvalue)
                End If
            Next
            ' Reached only when no task type matches. A plain Exception is thrown, so the response
            ' depends on the ActionExceptionMessage handling.
            Throw New Exception($"Task type {type} does not exists")
        End Function
        <ActionExceptionMessage("GetTaskPreferenceConfiguration")>
        Public Function GetTaskPreferenceConfiguration(<FromUri()> ByVal type As String) As TaskPreferenceConfigurationDTO
            ' Same type check as GetTaskKeyConfiguration, followed by the task-level preference
            ' configuration.
            Dim factory = CreateUnitOfWork()
            Dim taskTypes As List(Of TaskTypeDTO) = factory.TaskTypes.GetAllTaskTypes().ToList()
            For Each taskType As TaskTypeDTO In taskTypes
                If taskType.TaskType.Equals(type) Then
                    Return factory.TaskDefinition.GetTaskPreferenceConfiguration(taskType.TaskType)
                End If
            Next
            Throw New Exception($"Task type {type} does not exists")
        End Function
        <ActionExceptionMessage("GetUserTaskPreferenceConfiguration")>
        Public Function GetUserTaskPreferenceConfiguration(<FromUri()> ByVal type As String, taskId As Decimal, preferenceName As String) As UserTaskPreferenceConfigurationDTO
            Dim factory = CreateUnitOfWork()
            ' Preferences are tied to the task's active version. When GetActiveVersion returns
            ' Nothing, version 0 is used instead.
            Dim Head = factory.TaskDefinition.GetActiveVersion(type, taskId)
            Dim ver = If(Head Is Nothing, 0D, Head.Version)
            Dim taskTypes As List(Of TaskTypeDTO) = factory.TaskTypes.GetAllTaskTypes().ToList()
            For Each taskType As TaskTypeDTO In taskTypes
                If taskType.TaskType.Equals(type) Then
                    ' The final call goes through a second, new unit of work rather than factory.
                    ' Both are left undisposed.
                    Return CreateUnitOfWork().TaskDefinition.GetUserTaskPreferenceConfiguration(taskType.TaskType, taskId, ver, preferenceName)
                End If
            Next
            Throw New Exception($"Task type {type} does not exists")
        End Function

        <ActionExceptionMessage("GetTaskDefinition")>
        Public Function GetTaskDefinition(ByVal id As Decimal, ByVal version As Decimal) As TaskDefinitionFullDTO
            Using factory = CreateUnitOfWork()
                ' Fetches one specific version of a definition.
                Return factory.TaskDefinition.GetFull(id, version)
            End Using
        End Function

        <ActionExceptionMessage("GetEditableVersion")>
        Public Function GetEditableVersion(ByVal id As Decimal?) As TaskDefinitionFullDTO
            Using factory = CreateUnitOfWork()
                ' The ID is nullable and is passed through unchanged to GetEditableVersion.
                Return factory.TaskDefinition.GetEditableVersion(id)
            End Using
        End Function


        ''' <summary>
        ''' Exposed as GET even though it creates a new version and saves it.
        ''' </summary>
        <HttpGet>
        Public Function CreateNewVersion(ByVal id As Decimal, ByVal version As Decimal) As TaskDefinitionFullDTO
            Try
                Dim factory = CreateUnitOfWork()

                ' The new version is built first, and SaveChanges then persists it. The DTO
                ' created before the save is what gets returned.
                Dim res = factory.TaskDefinition.CreateNewVersion(id, version)
                factory.SaveChanges()
                Return res

            Catch ex As Exception
                Log.Error("CreateNewVersion has failed!", ex)
                Throw New HttpResponseException(Request.CreateResponse(Of String)(HttpStatusCode.InternalServerError, ex.Message))
            End Try

        End Function


        ''' <summary>
        ''' Returns active task definitions headers
        ''' </summary>
        <ActionExceptionMessage("GetTaskDefinitionHeaders")>
        Public Function GetHeaders(ByVal aOqo As ODataQueryOptions(Of TaskDefinitionHeaderDTO)) As IQueryable(Of TaskDefinitionHeaderDTO)
            ' OData query options from the request go straight to GetTasks. The unit of work is
            ' left open, so the returned query can still run when the response is serialised.
            Dim factory = CreateUnitOfWork()
            Return factory.TaskDefinition.GetTasks(aOqo)
        End Function
        <ActionExceptionMessage("GetTaskDefinitionHeaders")>
        Public Function GetSchedulerEventTaskHeaders() As IQueryable(Of TaskDefinitionHeaderDTO)
            Dim factory = CreateUnitOfWork()
            ' No OData options are taken here, and the queryable is returned without materialising
            ' it.
            Return factory.TaskDefinition.GetSchTasks()
        End Function
        Public Function GetTaskTypes() As List(Of TaskTypeDTO)
            Using factory = CreateUnitOfWork()
                Return factory.TaskDefinition.GetTaskTypes()
            End Using
        End Function
        Public Function GetEmptyTaskKey() As TaskKeyDTO
            Dim factory = CreateUnitOfWork()
            Return factory.TaskKeys.GetEmptyTaskKey()
        End Function
        ''' <summary>
        ''' Same body as GetEmptyTaskKey, so both return the same empty key.
        ''' </summary>
        Public Function GetEmptyTaskKeyForPersonalTask() As TaskKeyDTO
            Dim factory = CreateUnitOfWork()
            Return factory.TaskKeys.GetEmptyTaskKey()
        End Function

        ''' <summary>
        ''' Response shape for a default-value function, carrying only its display name.
        ''' </summary>
        Public Class DefaultValueCustomFunction
            Public Property Name As String
        End Class

        Function GetDefaultValueFunctions() As IEnumerable(Of DefaultValueCustomFunction)
            ' Finds every custom function that implements ITaskKeyDefaultValueFunction. Each one
            ' is exposed by its ShortDescription alone.
            Dim result = CreateUnitOfWork().CustomFunctionResolver.GetCustomFunctions(Of RnD.CustomFunctionTypes.ITaskKeyDefaultValueFunction)
            Return result.Select(Function(x) New DefaultValueCustomFunction With {.Name = x.ShortDescription})
        End Function

        ''' <summary>
        ''' Same list as GetDefaultValueFunctions, under a separate route for personal tasks.
        ''' </summary>
        Function GetDefaultValueFunctionsForPersonalTask() As IEnumerable(Of DefaultValueCustomFunction)
            Dim result = CreateUnitOfWork().CustomFunctionResolver.GetCustomFunctions(Of RnD.CustomFunctionTypes.ITaskKeyDefaultValueFunction)
            Return result.Select(Function(x) New DefaultValueCustomFunction With {.Name = x.ShortDescription})
        End Function
        <HttpGet>
        Function ExecuteDefaultValueFunction(<FromUri> ByVal aFunctionName As String) As String
            ' The function is picked by the name sent in the query string, and its result is
            ' returned as a string.
            Return CreateUnitOfWork().TaskKeys.ExecuteDefaultValueCustomFunction(aFunctionName)
        End Function
        <HttpGet>
        Function GetInfoFieldHeadersForTaskKeys() As IQueryable(Of InfoFieldForTaskKeysDTO)
            Return CreateUnitOfWork().InfoFields.GetHeadersForTaskKeys()
        End Function
        <HttpGet>
        Function GetAttributeHeadersForTaskKeys() As IQueryable(Of AttributeForTaskKeysDTO)
            Return CreateUnitOfWork().Attributes.GetHeadersForTaskKeys()
        End Function
        <HttpGet>
        Public Function GetLocationTypesForTaskKeys() As List(Of LocationTypeForTaskKeysDTO)
            Dim factory = CreateUnitOfWork()

            Return factory.LocationLink.GetLocationTypesForTaskKeys()
        End Function
        <HttpGet>
        Public Function TaskHasShortcuts(aTaskId As Decimal) As Boolean

            ' Answers for the task ID alone, not for a specific version.
            Return CreateUnitOfWork().TaskDefinition.TaskHasShortcuts(aTaskId)
        End Function

        <HttpPost>
        Public Function Submit(<FromBody()> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
            Dim changeSet As IEnumerable(Of ChangeSetEntry)
            Dim Entity As TaskDefinitionFullDTO
            Dim Original As TaskDefinitionFullDTO
            Try

                Dim CSE As ChangeSetEntry

                ' ToList makes one list that is enumerated and then returned, so the changes made
                ' to each entry in the loop appear in the response.
                changeSet = aChangeSet.ToList()
                For Each CSE In changeSet

                    ' The new state is deserialised with the validating settings. The original
                    ' state below uses SettingsWithoutValidation, so an old value that no longer
                    ' validates does not reject the update.
                    Entity = JsonConvert.DeserializeObject(Of TaskDefinitionFullDTO)(CSE.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
                    Original = JsonConvert.DeserializeObject(Of TaskDefinitionFullDTO)(CSE.OriginalEntity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)

                    ' Each entry gets its own unit of work and its own SaveChanges. If a later
                    ' entry fails, earlier entries have already been saved.
                    Using factory = CreateUnitOfWork()

                        factory.TaskDefinition.UpdateTaskDefinition(Entity, Original)
                        factory.SaveChanges()

                        ' Runs only after the save succeeds, and changes the entity that is then
                        ' sent back to the client.
                        factory.TaskDefinition.CleanTaskDefinitionColumnId(Entity)

                        CSE.Entity = Entity
                        ' Only the updated entity is echoed back; the original is cleared from the
                        ' entry.
                        CSE.OriginalEntity = Nothing

                    End Using

                Next

                Return ControllerContext.Request.CreateResponse(Of ChangeSetEntry())(HttpStatusCode.OK, changeSet.ToArray())


            Catch exBusiness As BusinessException

                ' Business rule failures become a 400 whose body is the exception message.
                Log.Error(String.Format("Task definition update failed!"), exBusiness)

                Throw New HttpResponseException(Request.CreateResponse(Of String)(HttpStatusCode.BadRequest, exBusiness.Message))

            Catch exTarget As TargetInvocationException

                ' Failures raised through reflection are unwrapped, so both the log and the 400
                ' body show the inner exception rather than the wrapper.
                Log.Error(String.Format("Task definition update failed!"), exTarget.InnerException)

                Throw New HttpResponseException(Request.CreateResponse(Of String)(HttpStatusCode.BadRequest, exTarget.InnerException.Message))

            Catch ex As Exception

                Log.Error(String.Format("Task definition update failed!"), ex)

                ' Any other error is rethrown with its stack trace kept, leaving the response to
                ' the Web API pipeline.
                Throw

            End Try

        End Function

        <HttpPost>
        Public Function SaveUserTaskPreference(<FromBody()> ByVal aUserTaskPref As UserTaskPreferenceDTO) As HttpResponseMessage

            ' The preference is stored and committed in one unit of work, and the reply is a bare
            ' 200.
            Using factory = CreateUnitOfWork()
                factory.TaskDefinition.SaveUserTaskPreferences(aUserTaskPref)
                factory.SaveChanges()
            End Using
            Return Request.CreateResponse(HttpStatusCode.OK)
        End Function
        <HttpPost>
        Public Function SaveAsPersonalTask(<FromBody()> ByVal param As Object) As HttpResponseMessage
            Dim Entity As New TaskDefinitionFullDTO
            ' The body arrives as an untyped object, and its string form is parsed as JSON with
            ' the validating settings. This replaces the instance created on the line above.
            Entity = JsonConvert.DeserializeObject(Of TaskDefinitionFullDTO)(param.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)

            Using factory = CreateUnitOfWork()
                factory.TaskDefinition.SaveAsPersonalTask(Entity)
                factory.SaveChanges()
            End Using
            ' Entity.ID is read after SaveChanges, so the reply holds whatever ID the entity has
            ' once the save is done.
            Return Request.CreateResponse(Of Decimal)(HttpStatusCode.OK, Entity.ID)
        End Function
        <HttpPost>
        Public Function DeletePersonalTask(aTaskId As Decimal) As HttpResponseMessage
            Using factory = CreateUnitOfWork()
                ' The delete takes effect only when SaveChanges runs on the next line.
                factory.TaskDefinition.DeletePersonalTask(aTaskId)
                factory.SaveChanges()
            End Using
            Return Request.CreateResponse(HttpStatusCode.OK)
        End Function

    End Class
End Namespace
