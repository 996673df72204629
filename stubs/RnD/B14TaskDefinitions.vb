' Stand-in for the LIMS business layer's task definitions: versions, personal tasks, users' task preferences, task types, value lists and default values of task keys.
Imports System.Text.RegularExpressions
Imports System.Web.Http.OData.Query
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces
Imports RnD.CustomFunctionTypes

Namespace RnD.Common.Enums
    Public Enum ValueListType
        All
        Distinct
    End Enum
End Namespace

Namespace RnD.CustomFunctionTypes
    Public Interface ITaskKeyDefaultValueFunction
        Function GetDefaultValue() As String
    End Interface
End Namespace

Namespace RnD.CustomFunctions.Examples
    ' A default value function: today's date.
    Public Class Today
        Implements ITaskKeyDefaultValueFunction
        Public Function GetDefaultValue() As String Implements ITaskKeyDefaultValueFunction.GetDefaultValue
            Return Date.Today.ToString("yyyy-MM-dd")
        End Function
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class TaskDefinitionHeaderDTO
        Public Property Active As Boolean
        Public Property Personal As Boolean
        Public Property SchedulerEvent As Boolean
    End Class

    Public Class TaskTypeDTO : Inherits BaseDTO
        Public Property TaskType As String
        Public Property Description As String
    End Class

    ' A column that keys of tasks of a type may filter on.
    Public Class TaskKeyColumnDTO : Inherits BaseDTO
        Public Property TaskType As String
        Public Property ColumnType As String
        Public Property ColumnId As String
    End Class

    Public Class TaskKeyConfigurationDTO
        Public Property TaskType As String
        Public Property SqlValue As String
        Public Property Columns As List(Of TaskKeyColumnDTO)
    End Class

    Public Class TaskKeyValueListDTO
        Public Property Values As List(Of String)
        Public Property Total As Integer
    End Class

    Public Class UserTaskPreferenceDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property User As String
        Public Property TaskType As String
        Public Property TaskId As Decimal?
        Public Property PreferenceName As String
        Public Property Value As String
    End Class

    Public Class TaskPreferenceConfigurationDTO
        Public Property TaskType As String
        Public Property Preferences As List(Of String)
    End Class

    Public Class UserTaskPreferenceConfigurationDTO
        Public Property TaskType As String
        Public Property TaskId As Decimal?
        Public Property TaskVersion As Decimal?
        Public Property PreferenceName As String
        Public Property Value As String
    End Class

    Public Class TaskShortcutDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Task As Decimal?
    End Class

    Public Class CustomFunctionHeaderDTO
        Public Property ShortDescription As String
    End Class

    Public Class InfoFieldForTaskKeysDTO
        Public Property Id As Decimal?
        Public Property ShortDescription As String
    End Class

    Public Class AttributeForTaskKeysDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property ShortDescription As String
    End Class

    Public Class LocationTypeForTaskKeysDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property TaskDefinitions As TaskDefinitionService
        ReadOnly Property TaskKey As TaskKeyService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property TaskDefinitions As TaskDefinitionService Implements Interfaces.Factory.IBusinessObjectFactory.TaskDefinitions
            Get
                Return TaskDefinition
            End Get
        End Property
        Public ReadOnly Property TaskKey As TaskKeyService Implements Interfaces.Factory.IBusinessObjectFactory.TaskKey
            Get
                Return TaskKeys
            End Get
        End Property
    End Class

    Partial Public Class TaskDefinitionService
        Private Function Header(aTask As TaskDefinitionFullDTO) As TaskDefinitionHeaderDTO
            Return New TaskDefinitionHeaderDTO With {.Id = aTask.Id, .Version = aTask.Version, .ShortDescription = aTask.ShortDescription, .TaskType = aTask.TaskType, .Active = aTask.Active, .Personal = aTask.Personal, .SchedulerEvent = aTask.SchedulerEvent}
        End Function
        ' Tasks of a type open only for users granted some access right on the feature of that name.
        Public Sub CheckFeatureAuthorization(aAuthorization As Interfaces.Authorize.Authorization, aTaskType As String)
            If Not Uow.Table(Of UserFarDTO)().All().Any(Function(f) f.Granted AndAlso f.Feature = aTaskType) Then Throw New BusinessException($"No access right on {aTaskType} tasks.")
        End Sub
        Public Overloads Function GetHeaders(aTaskType As String) As IEnumerable(Of TaskDefinitionHeaderDTO)
            Return All().Where(Function(t) t.TaskType = aTaskType AndAlso t.Active).Select(AddressOf Header)
        End Function
        Public Function GetFull(aTaskType As String, aId As Decimal) As TaskDefinitionFullDTO
            Dim lTask = GetActiveVersion(aTaskType, aId)
            If lTask Is Nothing Then Throw New BusinessException($"There is no active {aTaskType} task {aId}.")
            Return GetFull(aId, lTask.Version.Value)
        End Function
        Public Function GetActiveVersion(aTaskType As String, aId As Decimal) As TaskDefinitionFullDTO
            Return All().FirstOrDefault(Function(t) t.Id = aId AndAlso t.TaskType = aTaskType AndAlso t.Active)
        End Function
        Public Function GetTasks(aOqo As ODataQueryOptions(Of TaskDefinitionHeaderDTO)) As IQueryable(Of TaskDefinitionHeaderDTO)
            Return aOqo.ApplyTo(All().Where(Function(t) t.Active).Select(AddressOf Header).AsQueryable()).Cast(Of TaskDefinitionHeaderDTO)()
        End Function
        Public Function GetSchTasks() As IQueryable(Of TaskDefinitionHeaderDTO)
            Return All().Where(Function(t) t.Active AndAlso t.SchedulerEvent).Select(AddressOf Header).AsQueryable()
        End Function
        Public Function GetTaskTypes() As List(Of TaskTypeDTO)
            Return Uow.Table(Of TaskTypeDTO)().All()
        End Function
        Public Function CreateTaskDefinition() As TaskDefinitionFullDTO
            Return New TaskDefinitionFullDTO With {.Version = 1D}
        End Function
        Public Function GetEditableVersion(aId As Decimal?) As TaskDefinitionFullDTO
            Return All().Where(Function(t) Equals(t.Id, aId) AndAlso Not t.Active).OrderByDescending(Function(t) t.Version).FirstOrDefault()
        End Function
        Public Function CreateNewVersion(aId As Decimal, aVersion As Decimal) As TaskDefinitionFullDTO
            Dim lCopy = GetFull(aId, aVersion)
            lCopy.Version = All().Where(Function(t) t.Id = aId).Max(Function(t) t.Version) + 1D
            lCopy.Active = False
            Return Save(lCopy)
        End Function
        Public Sub UpdateTaskDefinition(aTask As TaskDefinitionFullDTO, aOriginal As TaskDefinitionFullDTO)
            If String.IsNullOrWhiteSpace(aTask.ShortDescription) Then Throw New BusinessException("A task needs a short description.")
            Save(aTask)
        End Sub
        ' Keys that filter on no column keep no column id.
        Public Sub CleanTaskDefinitionColumnId(aTask As TaskDefinitionFullDTO)
            aTask.TaskKeys.Where(Function(k) String.IsNullOrEmpty(k.ColumnType)).ToList().ForEach(Sub(k) k.ColumnId = Nothing)
        End Sub
        Public Sub SaveAsPersonalTask(aTask As TaskDefinitionFullDTO)
            aTask.Id = Nothing
            aTask.Version = 1D
            aTask.Personal = True
            aTask.Active = True
            Save(aTask)
        End Sub
        Public Sub DeletePersonalTask(aId As Decimal)
            Dim lTasks = All().Where(Function(t) t.Id = aId).ToList()
            If Not lTasks.Any() OrElse lTasks.Any(Function(t) Not t.Personal) Then Throw New BusinessException($"Task {aId} is not a personal task.")
            lTasks.ForEach(AddressOf Delete)
        End Sub
        Public Function TaskHasShortcuts(aId As Decimal) As Boolean
            Return Uow.Table(Of TaskShortcutDTO)().All().Any(Function(s) s.Task = aId)
        End Function
        Private Function Preferences(aTaskType As String) As IEnumerable(Of UserTaskPreferenceDTO)
            Return Uow.Table(Of UserTaskPreferenceDTO)().All().Where(Function(p) p.TaskType = aTaskType)
        End Function
        Public Function GetTaskPreferenceConfiguration(aTaskType As String) As TaskPreferenceConfigurationDTO
            Return New TaskPreferenceConfigurationDTO With {.TaskType = aTaskType, .Preferences = Preferences(aTaskType).Select(Function(p) p.PreferenceName).Distinct().ToList()}
        End Function
        Public Function GetUserTaskPreferenceConfiguration(aTaskType As String, aTaskId As Decimal, aVersion As Decimal, aPreferenceName As String) As UserTaskPreferenceConfigurationDTO
            Dim lPreference = Preferences(aTaskType).FirstOrDefault(Function(p) p.User = Uow.User.DatabaseUser AndAlso p.TaskId = aTaskId AndAlso p.PreferenceName = aPreferenceName)
            Return New UserTaskPreferenceConfigurationDTO With {.TaskType = aTaskType, .TaskId = aTaskId, .TaskVersion = aVersion, .PreferenceName = aPreferenceName, .Value = lPreference?.Value}
        End Function
        Public Sub SaveUserTaskPreferences(aPreference As UserTaskPreferenceDTO)
            aPreference.User = Uow.User.DatabaseUser
            aPreference.Id = Preferences(aPreference.TaskType).FirstOrDefault(Function(p) p.User = aPreference.User AndAlso Equals(p.TaskId, aPreference.TaskId) AndAlso p.PreferenceName = aPreference.PreferenceName)?.Id
            Uow.Table(Of UserTaskPreferenceDTO)().Save(aPreference)
        End Sub
    End Class

    Partial Public Class TaskKeyService
        Public Function GetTaskKeyConfiguration(aTaskType As String, aSqlValue As String) As TaskKeyConfigurationDTO
            If Not String.IsNullOrEmpty(aSqlValue) Then Uow.SqlQueryMethods.ValidateQuery(aSqlValue)
            Return New TaskKeyConfigurationDTO With {.TaskType = aTaskType, .SqlValue = aSqlValue, .Columns = Uow.Table(Of TaskKeyColumnDTO)().All().Where(Function(c) c.TaskType = aTaskType).ToList()}
        End Function
        Public Function GetEmptyTaskKey() As TaskKeyDTO
            Return New TaskKeyDTO
        End Function
        Public Function ExecuteDefaultValueCustomFunction(aName As String) As String
            Return Uow.CustomFunctionResolver.GetRequired(Of ITaskKeyDefaultValueFunction)(aName).GetDefaultValue()
        End Function
        ' The values of one column (a property) of a stored kind, filtered by the text they contain, paged (a take of 0 takes all).
        Public Function GetValueListForColumn(aColumnType As String, aColumnId As String, aFilter As String, aSkip As Integer, aTake As Integer, Optional aDistinct As Boolean = True) As TaskKeyValueListDTO
            Dim lRows = Uow.MultiColumn.GetFilteredValueList(New MultiColumnHelperDTO With {.columnType = aColumnType, .columnID = aColumnId, .Filter = aFilter}).Values.Select(Function(r) r(aColumnId)?.ToString())
            Dim lValues = If(aDistinct, lRows.Distinct(), lRows).ToList()
            Return New TaskKeyValueListDTO With {.Total = lValues.Count, .Values = lValues.Skip(aSkip).Take(If(aTake > 0, aTake, lValues.Count)).ToList()}
        End Function
        Public Function GetValueList(aTaskType As String, aTaskId As String, aTaskVersion As Decimal, aColumnType As String, aColumnId As String, aSequence As Decimal, aValueListType As ValueListType, aFilter As String, aSkip As Integer, aTake As Integer) As TaskKeyValueListDTO
            Return GetValueListForColumn(aColumnType, aColumnId, aFilter, aSkip, aTake, aValueListType = ValueListType.Distinct)
        End Function
        ' A query of the form SELECT column FROM kind gives that column's values.
        Public Function GetSqlValueList(aQuery As String, aFilter As String, aSkip As Integer, aTake As Integer) As TaskKeyValueListDTO
            Uow.SqlQueryMethods.ValidateQuery(aQuery)
            Dim lMatch = Regex.Match(aQuery, "^\s*SELECT\s+(\w+)\s+FROM\s+(\w+)\s*;?\s*$", RegexOptions.IgnoreCase)
            If Not lMatch.Success Then Throw New BusinessException("Only a query of one column of one table gives a value list.")
            Return GetValueListForColumn(lMatch.Groups(2).Value, lMatch.Groups(1).Value, aFilter, aSkip, aTake)
        End Function
    End Class

    Partial Public Class CustomFunctionResolver
        Public Function GetCustomFunctions(Of T)() As List(Of CustomFunctionHeaderDTO)
            Return GetTypes(Of T)().Select(Function(x) New CustomFunctionHeaderDTO With {.ShortDescription = x.Name}).ToList()
        End Function
    End Class

    Partial Public Class InfoFieldDefinitions
        Public Function GetHeadersForTaskKeys() As IQueryable(Of InfoFieldForTaskKeysDTO)
            Return All().Where(Function(f) f.Active).Select(Function(f) New InfoFieldForTaskKeysDTO With {.Id = f.Id, .ShortDescription = f.ShortDescription}).AsQueryable()
        End Function
    End Class

    Partial Public Class AttributeService
        Public Function GetHeadersForTaskKeys() As IQueryable(Of AttributeForTaskKeysDTO)
            Return GetActiveHeaders().GroupBy(Function(a) a.Id).Select(Function(g) New AttributeForTaskKeysDTO With {.Id = g.Key, .ShortDescription = g.Last().ShortDescription}).AsQueryable()
        End Function
    End Class

    Partial Public Class LocationLinks
        Public Function GetLocationTypesForTaskKeys() As List(Of LocationTypeForTaskKeysDTO)
            Return Uow.Table(Of LocationTypeDTO)().All().Where(Function(t) t.Active).Select(Function(t) New LocationTypeForTaskKeysDTO With {.Id = t.Id, .Description = t.Description}).ToList()
        End Function
    End Class

    Partial Public Class RequestClassFollowers
        Public Function GetAllTaskTypes() As IEnumerable(Of TaskTypeDTO)
            Return Uow.Table(Of TaskTypeDTO)().All()
        End Function
    End Class
End Namespace
