' Stand-in for the LIMS business layer's schedulers, scheduler groups and scheduler (calendar) events with their recurrence exceptions.
Imports System.Globalization
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class SchedulerFullDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
        Public Property SchedulerTemplate As Decimal?
        Public Property SchedulerTemplateVersion As Decimal?
        Public Property SchedulerGroup As Decimal?
        Public Property Workspace As Decimal?
    End Class

    Public Class SchedulerGroupDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class

    Partial Public Class TaskKeyDTO : Inherits BaseDTO
        Public Property TaskType As String
        Public Property Task As Decimal?
    End Class

    Public Class SchedulerEventHeaderDTO : Inherits BaseDTO
        Public Property ID As Decimal?
        Public Property Scheduler As Decimal?
        Public Property Title As String
        Public Property Start As DateTimeOffset
        Public Property [End] As DateTimeOffset
        Public Property EventTemplate As Decimal?
        Public Property RecurrenceRule As String
        Public Property RecurrenceId As Decimal?
        Public Property RecurrenceException As String
        Public Property TaskType As String
        Public Property Task As Decimal?
    End Class

    Public Class SchedulerEventFullDTO : Inherits SchedulerEventHeaderDTO
        Public Property Description As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.EF.Scheduler
    Public Class SchedulerEventUtils
        ' An empty text is no date.
        Public Shared Function ParseDateTime(aText As String) As DateTimeOffset?
            If String.IsNullOrWhiteSpace(aText) Then Return Nothing
            Return DateTimeOffset.Parse(aText, CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Scheduler As SchedulerService
        ReadOnly Property Schedulers As SchedulerService
        ReadOnly Property SchedulerEvent As SchedulerEventService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Scheduler As SchedulerService Implements Interfaces.Factory.IBusinessObjectFactory.Scheduler, Interfaces.Factory.IBusinessObjectFactory.Schedulers
            Get
                Return New SchedulerService(Me)
            End Get
        End Property
        Public ReadOnly Property SchedulerEvent As SchedulerEventService Implements Interfaces.Factory.IBusinessObjectFactory.SchedulerEvent
            Get
                Return New SchedulerEventService(Me)
            End Get
        End Property
    End Class

    Public Class SchedulerService
        Inherits Table(Of SchedulerFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetSchedulerLazy(aId As Decimal) As SchedulerFullDTO
            Dim lScheduler = Samples.Copy(Of SchedulerFullDTO)(Find(aId))
            If lScheduler Is Nothing Then Throw New BusinessException($"Scheduler {aId} does not exist.")
            Return lScheduler
        End Function
        ' The latest versions of the event templates that the scheduler's template assigns.
        Public Function GetAssignedEventTemplateHeaders(aId As Decimal) As IEnumerable(Of EventTemplateHeaderDTO)
            Dim lScheduler = GetSchedulerLazy(aId)
            Dim lAssigned = Uow.SchedulerTemplate.GetFull(lScheduler.SchedulerTemplate, lScheduler.SchedulerTemplateVersion).EventTemplates
            Return lAssigned.Select(Function(t) Samples.Copy(Of EventTemplateHeaderDTO)(Uow.EventTemplate.GetEditableVersion(t))).ToList()
        End Function
        Public Function GetSchedulerEventTaskKeys(aId As Decimal) As IEnumerable(Of TaskKeyDTO)
            Return Uow.SchedulerEvent.All().Where(Function(e) Equals(e.Scheduler, aId) AndAlso e.TaskType IsNot Nothing).
                Select(Function(e) New TaskKeyDTO With {.TaskType = e.TaskType, .Task = e.Task}).GroupBy(Function(k) $"{k.TaskType}/{k.Task}").Select(Function(g) g.First()).ToList()
        End Function
        Public Function GetSchedulerGroups() As IEnumerable(Of SchedulerGroupDTO)
            Return Uow.Table(Of SchedulerGroupDTO)().All()
        End Function
        Public Sub UpdateScheduler(aScheduler As SchedulerFullDTO, aOriginal As SchedulerFullDTO)
            Save(aScheduler)
        End Sub
        ' A new scheduler made from a version of a scheduler template, stored.
        Public Function Create(aTemplate As Decimal, aVersion As Decimal) As SchedulerFullDTO
            Dim lTemplate = Uow.SchedulerTemplate.GetFull(aTemplate, aVersion)
            Return Save(New SchedulerFullDTO With {.Description = lTemplate.Description, .SchedulerTemplate = aTemplate, .SchedulerTemplateVersion = aVersion})
        End Function
        Public Overloads Function GetHeaders(aFilters As List(Of TaskFilterDTO), aLayoutFields As List(Of String), aOrderBy As String, aSkip As Integer, aTake As Integer, aScanned As Decimal(), aWorkspaceIds As List(Of Decimal), aExpression As String) As ODataWrapper(Of SchedulerFullDTO)
            Return GetHeaders(aFilters, aOrderBy, aSkip, aTake, aScanned, aExpression, Function(s) If(aWorkspaceIds, New List(Of Decimal)).Count = 0 OrElse (s.Workspace.HasValue AndAlso aWorkspaceIds.Contains(s.Workspace.Value)))
        End Function
    End Class

    Public Class SchedulerEventService
        Inherits Table(Of SchedulerEventFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        ' The scheduler's events within the period (a recurring event from its start on) that pass the task filters.
        Public Function GetSchedulerEvents(aScheduler As Decimal, aStart As DateTimeOffset, aEnd As DateTimeOffset, aFilters As List(Of TaskFilterDTO)) As List(Of SchedulerEventHeaderDTO)
            Return GetHeaders(aFilters, "Start", 0, 0).Value.Where(Function(e) Equals(e.Scheduler, aScheduler) AndAlso e.Start < aEnd AndAlso (e.End > aStart OrElse Not String.IsNullOrEmpty(e.RecurrenceRule))).
                Select(Function(e) Samples.Copy(Of SchedulerEventHeaderDTO)(e)).ToList()
        End Function
        Public Function GetEventLazy(aId As Decimal) As SchedulerEventFullDTO
            Dim lEvent = Samples.Copy(Of SchedulerEventFullDTO)(Find(aId))
            If lEvent Is Nothing Then Throw New BusinessException($"Scheduler event {aId} does not exist.")
            Return lEvent
        End Function
        Public Function GetSchedulerEventHeader(aId As Decimal) As SchedulerEventHeaderDTO
            Return Samples.Copy(Of SchedulerEventHeaderDTO)(GetEventLazy(aId))
        End Function
        ' A new event of an event template on a scheduler, not stored.
        Public Function GetEmptyEvent(aEventTemplate As Decimal, aScheduler As Decimal, aStart As DateTimeOffset, aEnd As DateTimeOffset) As SchedulerEventFullDTO
            Dim lTemplate = Uow.EventTemplate.GetEditableVersion(aEventTemplate)
            Return New SchedulerEventFullDTO With {.Scheduler = aScheduler, .EventTemplate = aEventTemplate, .Title = lTemplate.Description, .Start = aStart, .End = aEnd}
        End Function
        ' A copy of one occurrence of an event, as an exception of its series, not stored.
        Public Function GetCopyOfEvent(aId As Decimal, aStart As DateTimeOffset, aEnd As DateTimeOffset) As SchedulerEventFullDTO
            Dim lCopy = GetEventLazy(aId)
            lCopy.ID = Nothing : lCopy.RecurrenceId = aId : lCopy.RecurrenceRule = Nothing : lCopy.RecurrenceException = Nothing
            lCopy.Start = aStart : lCopy.End = aEnd
            Return lCopy
        End Function
        ' Stores the event; an exception of a series also leaves out its occurrence from the series.
        Public Sub UpdateEvent(aEvent As SchedulerEventFullDTO, aOriginal As SchedulerEventFullDTO, aIsException As Boolean)
            If aIsException AndAlso aEvent.RecurrenceId.HasValue Then UpdateEventDates(aEvent.RecurrenceId.Value, Nothing, Nothing, aEvent.Start)
            Save(aEvent)
        End Sub
        ' Moves the event; a date of a left-out occurrence is added to its recurrence exceptions.
        Public Sub UpdateEventDates(aId As Decimal, aStart As DateTimeOffset?, aEnd As DateTimeOffset?, aException As DateTimeOffset?)
            Dim lEvent = GetEventLazy(aId)
            If aStart.HasValue Then lEvent.Start = aStart.Value
            If aEnd.HasValue Then lEvent.End = aEnd.Value
            If aException.HasValue Then lEvent.RecurrenceException = String.Join(";", {lEvent.RecurrenceException, aException.Value.UtcDateTime.ToString("yyyyMMdd'T'HHmmss'Z'")}.Where(Function(x) Not String.IsNullOrEmpty(x)))
            Save(lEvent)
        End Sub
        ' Deletes the event with the exceptions of its series.
        Public Sub DeleteEvent(aId As Decimal)
            Delete(GetEventLazy(aId))
            All().Where(Function(e) Equals(e.RecurrenceId, aId)).ToList().ForEach(AddressOf Delete)
        End Sub
    End Class
End Namespace
