Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B12: workflows, statuses, life cycles and scheduling through the running app.
<Collection("Backend")>
Public Class WorkflowSchedulingTests
    ''' <summary>
    ''' xUnit hands the fixture of the "Backend" collection to this constructor, so every test in
    ''' the collection shares one host and the data it holds. That is why some checks use Contains
    ''' rather than Equal: other tests add rows to the same lists.
    ''' </summary>
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    ''' <summary>
    ''' Keeps the rows' order and turns each Id into a string, so Assert.Equal against an array also
    ''' checks order. A row without an Id throws a NullReferenceException.
    ''' </summary>
    Private Shared Function Ids(aRows As JToken) As String()
        Return aRows.Select(Function(r) r("Id").ToString()).ToArray()
    End Function

    ' Browses, creates, versions and edits templates of one kind (event, scheduler, workflow, life cycle templates).
    Private Sub EditsVersionedTemplates(aController As String, aFirstId As String)
        ' The filter on the controller's known first id must find exactly that id. For example,
        ' "WorkflowTemplate" is checked against "2".
        Assert.Equal({aFirstId}, Ids(Host.Json($"{aController}/GetHeaders?$filter=Id eq {aFirstId}")))
        Dim lEmpty = Host.Json($"{aController}/GetEmpty")
        lEmpty("Description") = "New " & aController
        ' A brand-new entity is sent as both Entity and OriginalEntity. Submit answers with an
        ' array of change entries, and the new id is read from the Entity of the first entry.
        Dim lId = Host.Json($"{aController}/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("Id").Value(Of Decimal)
        Assert.Equal("New " & aController, Host.Json($"{aController}/GetFull?id={lId}&version=1")("Description").ToString())
        ' Creating a version from version 1 answers version 2. GetEditableVersion then also
        ' answers 2, so the version just created is the one open for editing.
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
        ' The OData any() lambda tests each attribute's Value. Only template 1 carries 'QA'.
        Assert.Equal({"1"}, Ids(Host.Json("WorkflowTemplate/GetHeaders?$filter=Attributes/any(a: a/Value eq 'QA')")))
        ' Only active templates are offered.
        Assert.Equal({"1"}, Ids(Host.Json("WorkflowTemplate/GetWorkflowTemplates?filter[0].Field=Description&filter[0].Operator=contains&filter[0].Value=release&$top=10")))
        ' A new version starts inactive, so the new template is offered once.
        Assert.Single(Host.Json("WorkflowTemplate/GetWorkflowTemplates?filter[0].Field=Description&filter[0].Operator=contains&filter[0].Value=New&$top=10"))
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsLifeCycles()
        EditsVersionedTemplates("LifeCycle", "1")
        ' Only life cycle 2 is of type Request. Life cycle 1, read on the next line, is of type
        ' Sample.
        Assert.Equal({"2"}, Ids(Host.Json("LifeCycle/GetLifeCycles?type=Request")))
        Assert.Equal("Sample", Host.Json("LifeCycle/GetLifeCycle?id=1&version=1")("LifeCycleType").ToString())
        ' Life cycle types come back with their description as Id, so the startswith filter on
        ' 'Req' yields the id "Request".
        Assert.Equal({"Request"}, Ids(Host.Json("LifeCycle/GetLifeCycleTypes?$filter=startswith(Description, 'Req')")))
        Assert.Equal({"1"}, Ids(Host.Json("LifeCycle/GetHeaders?$filter=Attributes/any(a: a/Id eq 1601)")))
    End Sub

    <Fact>
    Public Sub ViewsRunningWorkflows()
        ' The step names come back in workflow order, and the array comparison is order-sensitive.
        Assert.Equal({"Register", "Analyse", "Release"}, Host.Json("Workflow/GetWorkflow?aWorkflowId=1")("Steps").ToObject(Of String()))
        ' Contains instead of Equal, because CreatesEditsAndCompletesWorkflows adds workflows to
        ' the shared host.
        Assert.Contains("1", Ids(Host.Json("Workflow/GetWorkflows")))
        Assert.Equal("Release batch 7", Host.Json("Workflow/GetWorkflowHeader?aWorkflowId=1")("Description").ToString())
        ' The lazy workflow and its cards come without fields; the fields are read per card.
        Assert.Empty(Host.Json("Workflow/GetWorkflowLazy/1")("InfoCards")(0)("InfoFields"))
        ' Workflow 1 has the single info card 5. Its fields are then read by card id and node
        ' number.
        Assert.Equal({"5"}, Ids(Host.Json("Workflow/GetWorkflowInfoCardsLazy/1")))
        Assert.Equal("Batch 7", Host.Json("Workflow/GetWorkflowInfoFieldsLazy/1?infoCard=5&infoCardNodeNumber=1")(0)("InfoFieldValue").ToString())
        ' An unknown workflow id answers with status 500, not with an empty body.
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send("Workflow/GetWorkflow?aWorkflowId=99").Status)
    End Sub

    <Fact>
    Public Sub CreatesEditsAndCompletesWorkflows()
        ' CreateWorkflow starts a workflow from template 1, version 1, and takes the template's
        ' description "Sample release".
        Dim lWorkflow = Host.Json("Workflow/CreateWorkflow", New With {.WorkflowTemplate = 1, .WorkflowTemplateVersion = 1})
        Dim lId = lWorkflow("Id").Value(Of Decimal)
        Assert.Equal("Sample release", lWorkflow("Description").ToString())
        ' The clone keeps lWorkflow unchanged as OriginalEntity, so Submit sees a change to the
        ' description. Editing lWorkflow itself would make both sides equal.
        Dim lEdited = lWorkflow.DeepClone()
        lEdited("Description") = "Release batch 9"
        ' A positive TransactionId in the first answer entry shows the change was stored.
        Assert.True(Host.Json("Workflow/Submit", {New With {.Entity = lEdited, .OriginalEntity = lWorkflow}})(0)("Entity")("TransactionId").Value(Of Decimal) > 0)
        ' Three CompleteStep calls each answer "Success" and finish the workflow. The fourth call,
        ' below, fails.
        For lStep = 1 To 3
            Assert.Equal("Success", Host.Json($"Workflow/CompleteStep/{lId}").ToString())
        Next
        Dim lDone = Host.Json($"Workflow/GetWorkflowHeader?aWorkflowId={lId}")
        Assert.Equal("Release batch 9", lDone("Description").ToString())
        Assert.True(lDone("Completed").Value(Of Boolean))
        ' A completed workflow has no step left.
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send($"Workflow/CompleteStep/{lId}").Status)
    End Sub

    <Fact>
    Public Sub BrowsesWorkflowsInAGridAndSavesGridEdits()
        ' The grid answers a page object whose rows sit under "Value". The Id filter and the
        ' free-text expression "batch" must both match workflow 1.
        Assert.Equal({"1"}, Ids(Host.Json("Workflows/Get?filter[0].Field=Id&filter[0].Value=1&expression=batch&$top=10")("Value")))
        ' The grid saves the info fields of the rows flagged for saving; other rows come back as sent.
        Dim lRow = New With {.Id = 502, .Version = 1, .ShouldSaveChanges = True, .InfoFields = {New With {.Id = 631, .Specification = 502, .SpecificationVersion = 1, .InfoCard = 63, .InfoCardNodeNumber = 1, .InfoFieldValue = "grated"}}}
        ' Entry 0 is flagged to save and carries info field 631. Entry 1 is not flagged and sends
        ' TransactionId as null.
        Dim lAnswer = Host.Json("Workflows/Submit", {New With {.Id = 0, .Entity = lRow, .OriginalEntity = New With {.Id = 502}}, New With {.Id = 1, .Entity = New With {.Id = 502, .TransactionId = CType(Nothing, Decimal?)}, .OriginalEntity = New With {.Id = 502}}})
        ' JTokenType names show that the flagged row came back with a numeric TransactionId
        ' (Float) while the other stayed Null.
        Assert.Equal({"Float", "Null"}, lAnswer.Select(Function(e) e("Entity")("TransactionId").Type.ToString()))
        ' The saved value is read back through the specification info fields of specification 502,
        ' version 1, node 1.
        Assert.Equal("grated", Host.Json("SpecificationInfoCards/GetSpecificationInfoFieldsLazy?aSpecId=502&aVersion=1&aInfoCardNodeNumber=1")(0)("InfoFieldValue").ToString())
    End Sub

    <Fact>
    Public Sub BrowsesStatuses()
        Assert.Equal("Approved", Host.Json("Status/GetStatus?id=3")("Description").ToString())
        ' OData filtering with gt and lt keeps ids 2 and 3.
        Assert.Equal({"2", "3"}, Ids(Host.Json("Status/GetStatuses?$filter=Id gt 1 and Id lt 4")))
        ' The action applies the query options itself: one page, not paged twice.
        Assert.Equal({"2", "3"}, Ids(Host.Json("Status/GetStatuses?$orderby=Id&$skip=1&$top=2")))
        ' Possible statuses are those that life cycles use.
        Assert.Equal({"1", "2", "3"}, Ids(Host.Json("Status/GetPossibleStatuses")))
        ' Of the possible statuses 1, 2 and 3, only 1 and 3 apply to the task type Request.
        Assert.Equal({"1", "3"}, Ids(Host.Json("Status/GetPossibleStatusesByTaskType?aTaskType=Request")))
        ' Status 3 is the only status offered for approval.
        Assert.Equal({"3"}, Ids(Host.Json("Status/GetStatusesForApproval")))
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send("Status/GetStatus?id=99").Status)
    End Sub

    <Fact>
    Public Sub MaintainsStatusDefinitions()
        Dim lStatus = Host.Json("Status/GetEmpty")
        lStatus("Description") = "On hold"
        ' Save answers the stored status with its new id. The id is copied into lStatus before
        ' cloning, so Entity and OriginalEntity both carry it.
        Dim lId = Host.Json("Status/Save", lStatus)("Id").Value(Of Decimal)
        lStatus("Id") = lId
        Dim lEdited = lStatus.DeepClone()
        lEdited("Description") = "Paused"
        Host.Json("Status/Submit", {New With {.Entity = lEdited, .OriginalEntity = lStatus}})
        Assert.Equal("Paused", Host.Json($"Status/GetStatus?id={lId}")("Description").ToString())
        ' After Delete, GetStatus on the same id fails with 500.
        Host.Json("Status/Delete", lEdited)
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send($"Status/GetStatus?id={lId}").Status)
    End Sub

    <Fact>
    Public Sub ChangesTheStatusOfItemsAlongTheirLifeCycle()
        ' An item is addressed by object type and id, with its life cycle, version and current
        ' status. Workflow 2 starts at status 1.
        Dim lItem = New With {.ObjectType = "Workflow", .Id = 2, .LifeCycleID = 1, .LifeCycleVersion = 1, .StatusFrom = 1}
        ' Only a manual transition from the item's status may be taken.
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send("Status/ChangeStatusOfEntities", New With {.Items = {lItem}, .StatusTo = 3}).Status)
        ' The manual transition from 1 to 2 succeeds, and the workflow header then reports status
        ' 2.
        Host.Json("Status/ChangeStatusOfEntities", New With {.Items = {lItem}, .StatusTo = 2, .Comment = "start"})
        Assert.Equal(2, Host.Json("Workflow/GetWorkflowHeader?aWorkflowId=2")("Status").Value(Of Integer))
        ' The anonymous type copies ObjectType, Id, LifeCycleID and LifeCycleVersion by name from
        ' lItem. StatusFrom becomes 2 because the item now stands at 2, and approving takes it to
        ' 3.
        Host.Json("Status/ApproveRejectEntities", New With {.Items = {New With {lItem.ObjectType, lItem.Id, lItem.LifeCycleID, lItem.LifeCycleVersion, .StatusFrom = 2}}, .StatusTo = 3})
        Assert.Equal(3, Host.Json("Workflow/GetWorkflowHeader?aWorkflowId=2")("Status").Value(Of Integer))
    End Sub

    <Fact>
    Public Sub OffersTheNextStatusTransitions()
        ' Life cycle 1 offers rows 2 and 3 from status 2. The next two calls split them: 2 is
        ' manual and 3 is an approve/reject transition.
        Assert.Equal({"2", "3"}, Ids(Host.Json("StatusTransition/GetStatusTransitions?id=1&statusFrom=2")))
        Dim lHelper = New With {.Items = {New With {.LifeCycleID = 1, .LifeCycleVersion = 1, .StatusFrom = 2}}}
        Assert.Equal({"2"}, Ids(Host.Json("StatusTransition/GetAvailableManualStatusTransitions", lHelper)))
        Assert.Equal({"3"}, Ids(Host.Json("StatusTransition/GetApproveRejectTransitions", lHelper)))
        ' For several objects only the target statuses that all of them can reach are offered.
        Dim lForm As New Net.Http.FormUrlEncodedContent({New KeyValuePair(Of String, String)("ids", "[1,2]"), New KeyValuePair(Of String, String)("statusesFrom", "[2,1]")})
        Assert.Equal({"3"}, Ids(Host.Json("StatusTransition/GetStatusTransitionsForAll", lForm)))
        ' The body holds one helper per life cycle, both starting from status 1.
        Assert.Equal({"2", "3"}, Ids(Host.Json("StatusTransition/GetPossibleLifeCycleTransitions", {New With {.LifeCycleID = 1, .LifeCycleVersion = 1, .StatusFrom = 1}, New With {.LifeCycleID = 2, .LifeCycleVersion = 1, .StatusFrom = 1}})))
    End Sub

    <Fact>
    Public Sub MaintainsLifeCycleStatusTransitions()
        ' Conditions and authorization functions come back as plain name arrays.
        Assert.Equal({"AllResultsEntered", "NoOpenMethods"}, Host.Json("StatusTransition/GetAllStatusTransitionConditions").ToObject(Of String()))
        Assert.Equal({"IsReviewer"}, Host.Json("StatusTransition/GetAuthorizationFunctions").ToObject(Of String()))
        ' Saves a new manual transition on life cycle 2 from status 3 to status 1. The answer
        ' carries its new Id.
        Dim lSaved = Host.Json("StatusTransition/Save", New With {.LifeCycle = 2, .LifeCycleVersion = 1, .StatusFrom = 3, .StatusTo = 1, .Manual = True})
        ' The new transition is listed after the existing transition 4.
        Assert.Equal({"4", lSaved("Id").ToString()}, Ids(Host.Json("StatusTransition/GetLifeCycleTransitions?id=2")))
        ' The unfiltered list is shared with other tests, so only membership is checked.
        Assert.Contains(lSaved("Id").ToString(), Ids(Host.Json("StatusTransition/GetStatusTransitions")))
        ' Delete takes the saved entity, and life cycle 2 returns to transition 4 alone.
        Host.Json("StatusTransition/Delete", lSaved)
        Assert.Equal({"4"}, Ids(Host.Json("StatusTransition/GetLifeCycleTransitions?id=2")))
    End Sub

    <Fact>
    Public Sub ListsActiveWorkflowTemplates()
        ' scannedElements is repeated in the query, so the action receives two values. Only
        ' template 1 matches with version 1.
        Assert.Equal({"1"}, Ids(Host.Json("WorkflowTemplates/Get?filter[0].Field=Version&filter[0].Value=1&scannedElements=1&scannedElements=2&$top=10")("Value")))
    End Sub

    <Fact>
    Public Sub CreatesViewsAndSavesSchedulers()
        ' CreateScheduler builds a scheduler from template 1, version 1, and answers it with its
        ' new Id.
        Dim lScheduler = Host.Json("Scheduler/CreateScheduler?id=1&version=1")
        Dim lId = lScheduler("Id").Value(Of Decimal)
        Assert.Equal("Lab calendar", Host.Json($"Scheduler/GetSchedulerLazy?id={lId}")("Description").ToString())
        ' The event templates offered are those the scheduler's template assigns.
        Assert.Equal({"1", "2"}, Ids(Host.Json($"Scheduler/GetPossibleEventTemplates?ID={lId}")))
        ' Each task key is formatted as TaskType/Task. Scheduler 1's keys are Equipment 7 and
        ' Request 5.
        Assert.Equal({"Equipment/7", "Request/5"}, Host.Json("Scheduler/GetSchedulerEventListTaskKeys?ID=1").Select(Function(k) $"{k("TaskType")}/{k("Task")}"))
        Assert.Equal({"1", "2"}, Ids(Host.Json("Scheduler/GetSchedulerGroups")))
        Dim lEdited = lScheduler.DeepClone()
        ' The clone gets group 2 while lScheduler stays the original, so Submit sees the change.
        lEdited("SchedulerGroup") = 2
        Host.Json("Scheduler/Submit", {New With {.Entity = lEdited, .OriginalEntity = lScheduler}})
        Assert.Equal(2, Host.Json($"Scheduler/GetSchedulerLazy?id={lId}")("SchedulerGroup").Value(Of Integer))
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send("Scheduler/GetSchedulerLazy?id=999").Status)
    End Sub

    Private Shared Function Utc(aDate As JToken) As String
        ' Converts the parsed date to UTC and cuts it to the minute, so the check doesn't depend
        ' on the offset the answer is written in.
        Return aDate.Value(Of Date).ToUniversalTime().ToString("yyyy-MM-dd HH:mm")
    End Function

    <Fact>
    Public Sub ViewsSchedulerEventsOfAPeriod()
        Dim lJanuary = "StartDate=2027-01-01T00:00:00Z&EndDate=2027-02-01T00:00:00Z"
        ' Within January 2027, the TaskType filter keeps scheduler 1's events 1 and 2. Events use
        ' the key "ID", not "Id".
        Assert.Equal({"1", "2"}, Host.Json($"SchedulerEvents/GetSchedulerEvents?SchedulerId=1&{lJanuary}&Filter[0].Field=TaskType&Filter[0].Value=Equipment").Select(Function(e) e("ID").ToString()))
        Assert.Equal("Audit", Host.Json("SchedulerEvents/GetSchedulerEventLazy?id=3")("Title").ToString())
    End Sub

    <Fact>
    Public Sub CreatesMovesAndDeletesSchedulerEventsWithExceptionsOfRecurrences()
        ' GetEmptySchedulerEvent prefills an unsaved event for scheduler 2 from event template 1,
        ' including its title, with the given hour on 3 May.
        Dim lEmpty = Host.Json("SchedulerEvents/GetEmptySchedulerEvent?schedulerId=2&id=1&startDate=2027-05-03T08:00:00Z&endDate=2027-05-03T09:00:00Z")
        Assert.Equal("Weekly calibration", lEmpty("Title").ToString())
        lEmpty("RecurrenceRule") = "FREQ=WEEKLY"
        ' A weekly rule makes the event a series, and the new id comes back under "ID".
        Dim lId = Host.Json("SchedulerEvents/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("ID").Value(Of Decimal)
        ' The series moves one day later and its end goes from 09:00 to 10:00. An empty
        ' RecurrenceException leaves no exceptions.
        Dim lMoved = Host.Json($"SchedulerEvents/UpdateEventDates?ID={lId}&StartDate=2027-05-04T08:00:00Z&EndDate=2027-05-04T10:00:00Z&RecurrenceException=")
        Assert.Equal("2027-05-04 10:00", Utc(lMoved("End")))
        ' A copied occurrence is not stored; an exception of the recurrence is, and the series leaves the occurrence out.
        Dim lCopy = Host.Json($"SchedulerEvents/GetCopiedOccurence?eventToCopy={lId}&StartDate=2027-05-11T08:00:00Z&EndDate=2027-05-11T10:00:00Z")
        Assert.Equal(lId, lCopy("RecurrenceId").Value(Of Decimal))
        Assert.Null(lCopy("ID").Value(Of Decimal?))
        ' The exception covers the 18 May occurrence. Its start is recorded on the series in the
        ' compact UTC form "20270518T090000Z", checked below.
        Dim lException = Host.Json($"SchedulerEvents/CreateExceptionOfRecurrence?RecurrenceId={lId}&StartDate=2027-05-18T09:00:00Z&EndDate=2027-05-18T10:00:00Z")
        ' The answer is the saved header, read back: it has no Description.
        Assert.Null(lException("Description"))
        Assert.Equal("20270518T090000Z", Host.Json($"SchedulerEvents/GetSchedulerEventLazy?id={lId}")("RecurrenceException").ToString())
        ' Deleting the series deletes its exceptions.
        Assert.True(Host.Json($"SchedulerEvents/DeleteEvent?ID={lId}").Value(Of Boolean))
        ' The exception's own id, taken from its answer, no longer resolves after the series is
        ' deleted.
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send($"SchedulerEvents/GetSchedulerEventLazy?id={lException("ID")}").Status)
    End Sub

    <Fact>
    Public Sub ListsSchedulersOfWorkspaces()
        ' Only scheduler 2 matches group 2, workspace 2 and the word "calendar".
        Assert.Equal({"2"}, Ids(Host.Json("Schedulers/Get?filter[0].Field=SchedulerGroup&filter[0].Value=2&workspaceIds=2&expression=calendar&$top=10")("Value")))
    End Sub

    <Fact>
    Public Sub ListsSchedulerTemplatesInATaskGrid()
        ' The grid page carries both the rows and a Count of matching rows. Here one active
        ' template matches "stability".
        Dim lPage = Host.Json("SchedulerTemplates/Get?filter[0].Field=Active&filter[0].Value=true&expression=stability&$top=5")
        Assert.Equal({"2"}, Ids(lPage("Value")))
        Assert.Equal(1, lPage("Count").Value(Of Integer))
    End Sub
End Class
