Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B2: samples, their parameter groups, parameters and methods, and comments through the running app.
<Collection("Backend")>
Public Class SampleTests
    ''' <summary>
    ''' The host comes in through the constructor from the Backend collection, and every test here
    ''' works against it, so records written by one test stay visible to the others. That is why the
    ''' editing tests make their own samples first.
    ''' </summary>
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    ' The parameter-group and parameter actions are licensed: the licence stand-in refuses them.
    <Fact>
    Public Sub LicensedParameterActionsAreRefused()
        ' Send is used because the answer is an error. Its status and body are read directly
        ' instead of being parsed as JSON.
        Dim lAnswer = Host.Send("ParameterGroup/GetParameters?aSampleId=1&aParameterGroup=20&aParameterGroupNode=1")
        Assert.Equal(HttpStatusCode.Unauthorized, lAnswer.Status)
        Assert.Contains("No user license available for InterLimsClient", lAnswer.Body)
        ' So are the cancels (whose saving no request can reach).
        For Each lCancel In {"Sample/Cancel", "Parameter/Cancel", "ParameterGroup/Cancel"}
            ' Each cancel path is checked with the number 1 as its body.
            Host.LicenceRefuses(lCancel, 1)
        Next
    End Sub

    <Fact>
    Public Sub ReadsCommentsAndTheirRules()
        ' Only the comments of the Sample group are expected, in this order. The Select reduces
        ' each row to its Comment text before comparing.
        Assert.Equal({"Contaminated", "Retest requested"}, Host.Json("Comment/GetAllComments?commentGroup=Sample").Select(Function(c) c("Comment").ToString()))
        ' Whether reanalysis needs a comment depends on the status being left (ssfrom) within the
        ' life cycle (lc). Leaving status 2 of life cycle 1 needs one, and leaving status 1 does
        ' not.
        Assert.True(Host.Json("Comment/GetCommentRequiredForReanalysis?ssfrom=2&lc=1").Value(Of Boolean))
        Assert.False(Host.Json("Comment/GetCommentRequiredForReanalysis?ssfrom=1&lc=1").Value(Of Boolean))
    End Sub

    <Fact>
    Public Sub AddsCommentsToARecordsHistory()
        ' One anonymous object names the record by type name and id. The same object serves for
        ' both additions and for the history read.
        Dim lRecord = New With {.TypeName = "SampleFullDTO", .Id = 3}
        Host.Json("Comment/Add", New With {.DTO = lRecord, .Comment = "Checked twice"})
        ' AddComment takes an array of records, so one comment can be attached to several records
        ' in a single call.
        Host.Json("Comment/AddComment", New With {.DTO = {lRecord}, .Comment = "Batch note"})
        Dim lHistory = Host.Json("Comment/GetAll", lRecord).Select(Function(h) h("Comment").ToString()).ToList()
        ' The history lists newest first, so the comment added second comes first. Take(2) ignores
        ' any older entries the record already carries.
        Assert.Equal({"Batch note", "Checked twice"}, lHistory.Take(2))
    End Sub

    <Fact>
    Public Sub ListsTheUsersResultValidationAttributes()
        ' ToObject(Of String()) requires the answer to be a JSON array of strings.
        Assert.Equal({"routine"}, Host.Json("Parameter/GetUserAttributesForResultValidation").ToObject(Of String()))
    End Sub

    ''' <summary>
    ''' Reads the Id of every row as Decimal. That is why the checks that use this helper compare
    ''' against D literals.
    ''' </summary>
    Private Function Ids(aPath As String) As List(Of Decimal)
        Return Host.Json(aPath).Select(Function(s) s("Id").Value(Of Decimal)).ToList()
    End Function

    <Fact>
    Public Sub OpensASample()
        ' GetSample fills the parameter groups eagerly. GetSampleLazy returns the same header with
        ' an empty group list.
        Assert.Equal("Chemistry", Host.Json("Sample/GetSample/1")("ParameterGroups")(0)("Description").ToString())
        Dim lLazy = Host.Json("Sample/GetSampleLazy/1")
        Assert.Empty(lLazy("ParameterGroups"))
        Assert.Equal("Milk batch 1", lLazy("Description").ToString())
        ' Only GetSampleAndAttributes fills Attributes, while the header read leaves them empty.
        Assert.Equal("dairy", Host.Json("Sample/GetSampleAndAttributes/1")("Attributes")(0)("Value").ToString())
        Assert.Empty(Host.Json("Sample/GetSampleHeader/1")("Attributes"))
        Assert.Equal(5D, Host.Json("Sample/GetSampleInfoCards/1")("InfoCards")(0)("Id").Value(Of Decimal))
        ' The lazy info-card read leaves InfoFields empty. The fields are fetched per card with
        ' the card id (5) and node number (1), as the next line does.
        Assert.Empty(Host.Json("Sample/GetSampleInfoCardsLazy/1").Single()("InfoFields"))
        Assert.Equal("cold", Host.Json("Sample/GetSampleInfoFieldsLazy/1?infoCard=5&infoCardNodeNumber=1").Single()("InfoFieldValue").ToString())
        Assert.Equal(20D, Host.Json("Sample/GetParameterGroups/1")(0)("ParameterGroup").Value(Of Decimal))
        ' For an unknown sample the body carries the message naming the id.
        Assert.Contains("Sample 99 does not exist.", Host.Send("Sample/GetSample/99").Body)
    End Sub

    <Fact>
    Public Sub ListsSamples()
        ' The filter is bound from indexed query keys, filter[0].Field and filter[0].Value.
        ' Request 101 yields sample 3 but not sample 1.
        Dim lCheese = Ids("Sample/GetSamples?filter[0].Field=Request&filter[0].Value=101")
        Assert.Contains(3D, lCheese)
        Assert.DoesNotContain(1D, lCheese)
        Assert.Contains(2D, Ids("Sample/GetRequestSamples/100"))
    End Sub

    <Fact>
    Public Sub CreatesSamples()
        ' When a Description filter is given, CreateSample returns a list holding exactly one new
        ' sample, and the filter value becomes its description.
        Dim lNew = Host.Json("Sample/CreateSample/10?version=1&taskType=T&task=1&filter[0].Field=Description&filter[0].Value=New milk").Single()
        Assert.Equal("New milk", Host.Json($"Sample/GetSampleHeader/{lNew("Id")}")("Description").ToString())
        ' With a counter, only the counted sample types are created.
        Dim lCounted = Host.Json("Sample/CreateSample/10?version=1&taskType=T&task=1&filter[0].Field=&counter[0].ID=11&counter[0].Version=1&counter[0].Counter=2")
        Assert.Equal({11D, 11D}, lCounted.Select(Function(x) x("SampleType").Value(Of Decimal)))
        ' A counter of 0 creates nothing and answers an empty list.
        Assert.Empty(Host.Json("Sample/CreateSample/10?version=1&taskType=T&task=1&filter[0].Field=&counter[0].ID=10&counter[0].Version=1&counter[0].Counter=0"))
        Assert.Contains("SampleType 999 version 1 does not exist.", Host.Send("Sample/CreateSample/999?version=1&taskType=T&task=1&filter[0].Field=").Body)
        ' number=2 asks for two planned samples from the reference date.
        Dim lPlanned = Host.Json("Sample/PlanSample/10?version=1&refdate=2026-02-01&number=2")
        Assert.Equal(2, lPlanned.Count())
        ' ToString(Formatting.None) renders the date as JSON text with quotes, and Trim strips
        ' them. StartsWith then checks only the date part, whatever time or offset follows.
        Assert.StartsWith("2026-02-01", lPlanned(0)("PlannedDate").ToString(Newtonsoft.Json.Formatting.None).Trim(""""c))
        ' The new sample takes its type from sample 3, which is type 12.
        Assert.Equal(12D, Host.Json("Sample/CreateSampleWithSameSampleType/3?taskType=T&taskId=1")("SampleType").Value(Of Decimal))
        Dim lCopy = Host.Json("Sample/CopySample/1")
        ' The copy gets a new id, and the next line shows that its attributes come along.
        Assert.NotEqual(1D, lCopy("Id").Value(Of Decimal))
        Assert.Equal("dairy", Host.Json($"Sample/GetSampleAndAttributes/{lCopy("Id")}")("Attributes")(0)("Value").ToString())
    End Sub

    <Fact>
    Public Sub AssignsSamplesAndObjectsToASample()
        ' A fresh parent keeps the child count in the next checks free of earlier data.
        Dim lParent = Host.Json("Sample/CreateSampleWithSameSampleType/1?taskType=T&taskId=1")("Id").Value(Of Integer)
        ' The body is a list of counters. Counter 2 of type 11 creates two child samples, and both
        ' are found through the ParentSample filter.
        Assert.True(Host.Json($"Sample/AssignSamples/{lParent}", {New With {.SampleType = 11, .Version = 1, .Counter = 2}})("TransactionId").Value(Of Decimal) > 0)
        Assert.Equal(2, Host.Json($"Sample/GetSamples?filter[0].Field=ParentSample&filter[0].Value={lParent}").Count())
        Dim lAssigned = Host.Json($"Sample/AssignObjectToSample?aId={lParent}", {New With {.TypeName = "DocumentDTO", .Id = 9, .Description = "Report"}})
        Assert.Equal(9D, lAssigned("AssignedObjects").Single()("Id").Value(Of Decimal))
        ' The object to remove is named in the query by id and description. The body is only an
        ' object with Id 0.
        Host.Json($"Sample/RemoveAssignedObject?aId={lParent}&aObjectId=9&aDescription=Report", New With {.Id = 0})
        Assert.Empty(Host.Json($"Sample/GetSample/{lParent}")("AssignedObjects"))
    End Sub

    <Fact>
    Public Sub AssignsParameterGroupsToASample()
        Dim lSample = Host.Json("Sample/CreateSampleWithSameSampleType/3?taskType=T&taskId=1")("Id").Value(Of Decimal)
        Dim lGroup = New With {.SampleId = lSample, .ParameterGroup = 21, .Description = "Microbiology"}
        ' The body is an array holding one array of two identical groups. Assigning the same group
        ' twice gives successive nodes, 1 and 2, because the fresh sample starts with none.
        Host.Json("Sample/AssignParameterGroups", {({lGroup, lGroup})})
        Assert.Equal({1D, 2D}, Host.Json($"Sample/GetParameterGroups/{lSample}").Select(Function(g) g("ParameterGroupNode").Value(Of Decimal)))
    End Sub

    <Fact>
    Public Sub ReanalysesMethodsParametersAndParameterGroups()
        ' A JObject is used so that properties can be added between the calls, one refusal at a
        ' time.
        Dim lMethod = New JObject From {{"Sample", 1}, {"ParameterGroup", 20}, {"ParameterGroupNode", 1}, {"Parameter", 30}, {"ParameterNode", 1}, {"MethodId", 40}, {"MethodNode", 1}, {"Status", 2}, {"LifeCycle", 1}}
        ' The first refusal comes from the missing execution start date, before the comment is
        ' checked.
        Assert.Contains("no execution start date", Host.Send("Sample/ReanalyseMethod", lMethod).Body)
        lMethod("ExecutionStartDate") = "2026-01-05T08:00:00"
        ' Status 2 in life cycle 1 needs a comment.
        Assert.Contains("requires a comment", Host.Send("Sample/ReanalyseMethod", lMethod).Body)
        lMethod("Comment") = "Drift"
        ' A successful reanalysis answers a new method node above the original node 1.
        Assert.True(Host.Json("Sample/ReanalyseMethod", lMethod)("MethodNode").Value(Of Decimal) > 1)
        ' Status 1 needs no comment, so the parameter reanalysis passes without one.
        Dim lParameter = Host.Json("Sample/ReanalyseParameter", New With {.Sample = 1, .ParameterGroup = 20, .ParameterGroupNode = 1, .Parameter = 30, .ParameterNode = 1, .Status = 1})
        Assert.Equal("pH", lParameter("Description").ToString())
        Assert.True(lParameter("TransactionId").Value(Of Decimal) > 0)
        ' Status 2 of life cycle 1 needs a comment, so the group reanalysis carries one and gets a
        ' new node.
        Dim lGroup = Host.Json("Sample/ReanalyseParameterGroup", New With {.SampleId = 1, .ParameterGroup = 20, .ParameterGroupNode = 1, .Status = 2, .LifeCycle = 1, .Comment = "Again"})
        Assert.True(lGroup("ParameterGroupNode").Value(Of Decimal) > 1)
    End Sub

    <Fact>
    Public Sub EditsASample()
        Dim lSample = Host.Json("Sample/CreateSampleWithSameSampleType/3?taskType=T&taskId=1")
        Dim lId = lSample("Id").Value(Of Decimal)
        Dim lEdited = New With {.Id = lId, .Description = "Aged cheese", .Status = 2, .LifeCycle = 1}
        ' Submit takes an array of entity/original pairs and answers the same shape. The saved
        ' entity carries a TransactionId.
        Dim lSaved = Host.Json("Sample/Submit", {New With {.Entity = lEdited, .OriginalEntity = lSample}})(0)("Entity")
        Assert.True(lSaved("TransactionId").Value(Of Decimal) > 0)
        Assert.Equal("Aged cheese", Host.Json($"Sample/GetSampleHeader/{lId}")("Description").ToString())
        ' Leaving status 2 of life cycle 1 needs a comment.
        Assert.Contains("requires a comment", Host.Send("Sample/Submit", {New With {.Entity = New With {.Id = lId, .Status = 3}, .OriginalEntity = lEdited}}).Body)
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsSamplesInTheGrid()
        ' Count is the total before paging (at least samples 1 and 2 of request 100), while Value
        ' holds one row. Ordered by Id and skipping 1, that row is sample 2.
        Dim lPage = Host.Json("Samples/Get?filter[0].Field=Request&filter[0].Value=100&workspaceId=3&expression=&$orderby=Id&$skip=1&$top=1")
        Assert.True(lPage("Count").Value(Of Integer) >= 2)
        Assert.Equal(2D, lPage("Value").Single()("Id").Value(Of Decimal))
        ' Scanned samples and the search expression narrow the task filter.
        Dim lScanned = Host.Json("Samples/Get?filter[0].Field=Description&filter[0].Operator=contains&filter[0].Value=milk&scannedElements=1&scannedElements=3&expression=batch&$top=10")
        ' Only sample 1 passes all three conditions: the description filter, the scanned ids 1 and
        ' 3, and the expression.
        Assert.Equal(1D, lScanned("Value").Single()("Id").Value(Of Decimal))
        Dim lId = Host.Json("Sample/CopySample/1")("Id").Value(Of Decimal)
        ' This info field edits card 5, node 1 of the copied sample. The new value is read back on
        ' the lazy-field line further down.
        Dim lField = New With {.Id = 51, .Sample = lId, .InfoCard = 5, .InfoCardNodeNumber = 1, .InfoFieldValue = "frozen"}
        ' The first row asks to be saved. The second sets ShouldSaveChanges False, so it comes
        ' back as sent, and sample 3 keeps its stored description.
        Dim lRows = Host.Json("Samples/Submit", {
            New With {.Entity = New With {.Id = lId, .ShouldSaveChanges = True, .Description = "Grid edit", .Attributes = {New With {.Id = 7, .Value = "cheese"}}, .InfoFields = {lField}, .LocationTypes = {New With {.Id = 1, .Location = 5}}}, .OriginalEntity = New With {.Id = lId}},
            New With {.Entity = New With {.Id = 3, .ShouldSaveChanges = False, .Description = "Not saved"}, .OriginalEntity = New With {.Id = 3}}})
        Assert.True(lRows(0)("Entity")("TransactionId").Value(Of Decimal) > 0)
        Assert.Equal("Not saved", lRows(1)("Entity")("Description").ToString())
        ' Fields the row leaves empty keep their values.
        Dim lSample = Host.Json($"Sample/GetSample/{lId}")
        ' Values serialised as decimals print like "100.0", so Replace(".0", "") lets them compare
        ' as plain text. Request keeps 100 because the row left it out.
        Assert.Equal({"Grid edit", "100", "cheese", "5"}, {lSample("Description"), lSample("Request"), lSample("Attributes")(0)("Value"), lSample("LocationTypes")(0)("Location")}.Select(Function(x) x.ToString().Replace(".0", "")))
        Assert.Equal("frozen", Host.Json($"Sample/GetSampleInfoFieldsLazy/{lId}?infoCard=5&infoCardNodeNumber=1").Single()("InfoFieldValue").ToString())
        Assert.Equal("Cheese", Host.Json("Sample/GetSampleHeader/3")("Description").ToString())
    End Sub

    <Fact>
    Public Sub LoadsChildSamplesOfRequestsAndSubSamplesOfSamples()
        Dim lChildren = Host.Json("Samples/GetSampleLists", New With {.Requests = {New With {.Id = 1, .RequestId = 100}, New With {.Id = 2, .RequestId = 101}}})
        ' Looks up a result row by the row Id sent (1 or 2), not by the request id, and lists the
        ' sample ids found for it.
        Dim lOf = Function(aId As Integer) lChildren.Single(Function(r) r("Id").Value(Of Integer) = aId)("Result").Select(Function(x) x("Id").Value(Of Decimal)).ToList()
        Assert.Contains(1D, lOf(1))
        Assert.DoesNotContain(2D, lOf(1))
        Assert.Contains(3D, lOf(2))
        Dim lSubs = Host.Json("Samples/GetSubSampleLists", New With {.Samples = {New With {.Id = 7, .SampleId = 1}}}).Single()
        ' Every sub-sample row carries its own Success flag next to its Result.
        Assert.True(lSubs("Success").Value(Of Boolean))
        Assert.Contains(2D, lSubs("Result").Select(Function(x) x("Id").Value(Of Decimal)))
    End Sub
End Class
