Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B12: workflows, statuses, life cycles and scheduling through the running app.
<Collection("Backend")>
Public Class WorkflowSchedulingTests
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    Private Shared Function Ids(aRows As JToken) As String()
        Return aRows.Select(Function(r) r("Id").ToString()).ToArray()
    End Function

    ' Browses, creates, versions and edits templates of one kind (event, scheduler, workflow, life cycle templates).
    Private Sub EditsVersionedTemplates(aController As String, aFirstId As String)
        Assert.Equal({aFirstId}, Ids(Host.Json($"{aController}/GetHeaders?$filter=Id eq {aFirstId}")))
        Dim lEmpty = Host.Json($"{aController}/GetEmpty")
        lEmpty("Description") = "New " & aController
        Dim lId = Host.Json($"{aController}/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("Id").Value(Of Decimal)
        Assert.Equal("New " & aController, Host.Json($"{aController}/GetFull?id={lId}&version=1")("Description").ToString())
        Assert.Equal(2D, Host.Json($"{aController}/CreateNewVersion?id={lId}&version=1")("Version").Value(Of Decimal))
        Assert.Equal(2D, Host.Json($"{aController}/GetEditableVersion?id={lId}")("Version").Value(Of Decimal))
        ' A missing version is a business error.
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send($"{aController}/GetFull?id={lId}&version=9").Status)
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsEventTemplates()
        EditsVersionedTemplates("EventTemplate", "1")
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsSchedulerTemplates()
        EditsVersionedTemplates("SchedulerTemplate", "2")
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsWorkflowTemplates()
        EditsVersionedTemplates("WorkflowTemplate", "2")
        Assert.Equal({"1"}, Ids(Host.Json("WorkflowTemplate/GetHeaders?$filter=Attributes/any(a: a/Value eq 'QA')")))
        ' Only active templates are offered.
        Assert.Equal({"1"}, Ids(Host.Json("WorkflowTemplate/GetWorkflowTemplates?filter[0].Field=Description&filter[0].Operator=contains&filter[0].Value=release&$top=10")))
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsLifeCycles()
        EditsVersionedTemplates("LifeCycle", "1")
        Assert.Equal({"2"}, Ids(Host.Json("LifeCycle/GetLifeCycles?type=Request")))
        Assert.Equal("Sample", Host.Json("LifeCycle/GetLifeCycle?id=1&version=1")("LifeCycleType").ToString())
        Assert.Equal({"Request"}, Ids(Host.Json("LifeCycle/GetLifeCycleTypes?$filter=startswith(Description, 'Req')")))
    End Sub

    <Fact>
    Public Sub ListsActiveWorkflowTemplates()
        Assert.Equal({"1"}, Ids(Host.Json("WorkflowTemplates/Get?filter[0].Field=Version&filter[0].Value=1&scannedElements=1&scannedElements=2&$top=10")("Value")))
    End Sub

    <Fact>
    Public Sub CreatesViewsAndSavesSchedulers()
        Dim lScheduler = Host.Json("Scheduler/CreateScheduler?id=1&version=1")
        Dim lId = lScheduler("Id").Value(Of Decimal)
        Assert.Equal("Lab calendar", Host.Json($"Scheduler/GetSchedulerLazy?id={lId}")("Description").ToString())
        ' The event templates offered are those the scheduler's template assigns.
        Assert.Equal({"1", "2"}, Ids(Host.Json($"Scheduler/GetPossibleEventTemplates?ID={lId}")))
        Assert.Equal({"Equipment/7", "Request/5"}, Host.Json("Scheduler/GetSchedulerEventListTaskKeys?ID=1").Select(Function(k) $"{k("TaskType")}/{k("Task")}"))
        Assert.Equal({"1", "2"}, Ids(Host.Json("Scheduler/GetSchedulerGroups")))
        Dim lEdited = lScheduler.DeepClone()
        lEdited("SchedulerGroup") = 2
        Host.Json("Scheduler/Submit", {New With {.Entity = lEdited, .OriginalEntity = lScheduler}})
        Assert.Equal(2, Host.Json($"Scheduler/GetSchedulerLazy?id={lId}")("SchedulerGroup").Value(Of Integer))
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send("Scheduler/GetSchedulerLazy?id=999").Status)
    End Sub

    Private Shared Function Utc(aDate As JToken) As String
        Return aDate.Value(Of Date).ToUniversalTime().ToString("yyyy-MM-dd HH:mm")
    End Function

    <Fact>
    Public Sub ViewsSchedulerEventsOfAPeriod()
        Dim lJanuary = "StartDate=2027-01-01T00:00:00Z&EndDate=2027-02-01T00:00:00Z"
        Assert.Equal({"1", "2"}, Host.Json($"SchedulerEvents/GetSchedulerEvents?SchedulerId=1&{lJanuary}&Filter[0].Field=TaskType&Filter[0].Value=Equipment").Select(Function(e) e("ID").ToString()))
        Assert.Equal("Audit", Host.Json("SchedulerEvents/GetSchedulerEventLazy?id=3")("Title").ToString())
    End Sub

    <Fact>
    Public Sub CreatesMovesAndDeletesSchedulerEventsWithExceptionsOfRecurrences()
        Dim lEmpty = Host.Json("SchedulerEvents/GetEmptySchedulerEvent?schedulerId=2&id=1&startDate=2027-05-03T08:00:00Z&endDate=2027-05-03T09:00:00Z")
        Assert.Equal("Weekly calibration", lEmpty("Title").ToString())
        lEmpty("RecurrenceRule") = "FREQ=WEEKLY"
        Dim lId = Host.Json("SchedulerEvents/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("ID").Value(Of Decimal)
        Dim lMoved = Host.Json($"SchedulerEvents/UpdateEventDates?ID={lId}&StartDate=2027-05-04T08:00:00Z&EndDate=2027-05-04T10:00:00Z&RecurrenceException=")
        Assert.Equal("2027-05-04 10:00", Utc(lMoved("End")))
        ' A copied occurrence is not stored; an exception of the recurrence is, and the series leaves the occurrence out.
        Dim lCopy = Host.Json($"SchedulerEvents/GetCopiedOccurence?eventToCopy={lId}&StartDate=2027-05-11T08:00:00Z&EndDate=2027-05-11T10:00:00Z")
        Assert.Equal(lId, lCopy("RecurrenceId").Value(Of Decimal))
        Assert.Null(lCopy("ID").Value(Of Decimal?))
        Dim lException = Host.Json($"SchedulerEvents/CreateExceptionOfRecurrence?RecurrenceId={lId}&StartDate=2027-05-18T09:00:00Z&EndDate=2027-05-18T10:00:00Z")
        Assert.Equal("20270518T090000Z", Host.Json($"SchedulerEvents/GetSchedulerEventLazy?id={lId}")("RecurrenceException").ToString())
        ' Deleting the series deletes its exceptions.
        Assert.True(Host.Json($"SchedulerEvents/DeleteEvent?ID={lId}").Value(Of Boolean))
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send($"SchedulerEvents/GetSchedulerEventLazy?id={lException("ID")}").Status)
    End Sub

    <Fact>
    Public Sub ListsSchedulersOfWorkspaces()
        Assert.Equal({"2"}, Ids(Host.Json("Schedulers/Get?filter[0].Field=SchedulerGroup&filter[0].Value=2&workspaceIds=2&expression=calendar&$top=10")("Value")))
    End Sub

    <Fact>
    Public Sub ListsSchedulerTemplatesInATaskGrid()
        Dim lPage = Host.Json("SchedulerTemplates/Get?filter[0].Field=Active&filter[0].Value=true&expression=stability&$top=5")
        Assert.Equal({"2"}, Ids(lPage("Value")))
        Assert.Equal(1, lPage("Count").Value(Of Integer))
    End Sub
End Class
