Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B2: samples, their parameter groups, parameters and methods, and comments through the running app.
<Collection("Backend")>
Public Class SampleTests
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    ' The parameter-group and parameter actions are licensed: the licence stand-in refuses them.
    <Fact>
    Public Sub LicensedParameterActionsAreRefused()
        Dim lAnswer = Host.Send("ParameterGroup/GetParameters?aSampleId=1&aParameterGroup=20&aParameterGroupNode=1")
        Assert.Equal(HttpStatusCode.Unauthorized, lAnswer.Status)
        Assert.Contains("No user license available for InterLimsClient", lAnswer.Body)
    End Sub

    <Fact>
    Public Sub ReadsCommentsAndTheirRules()
        Assert.Equal({"Contaminated", "Retest requested"}, Host.Json("Comment/GetAllComments?commentGroup=Sample").Select(Function(c) c("Comment").ToString()))
        Assert.True(Host.Json("Comment/GetCommentRequiredForReanalysis?ssfrom=2&lc=1").Value(Of Boolean))
        Assert.False(Host.Json("Comment/GetCommentRequiredForReanalysis?ssfrom=1&lc=1").Value(Of Boolean))
    End Sub

    <Fact>
    Public Sub AddsCommentsToARecordsHistory()
        Dim lRecord = New With {.TypeName = "SampleFullDTO", .Id = 3}
        Host.Json("Comment/Add", New With {.DTO = lRecord, .Comment = "Checked twice"})
        Host.Json("Comment/AddComment", New With {.DTO = {lRecord}, .Comment = "Batch note"})
        Dim lHistory = Host.Json("Comment/GetAll", lRecord).Select(Function(h) h("Comment").ToString()).ToList()
        Assert.Equal({"Batch note", "Checked twice"}, lHistory.Take(2))
    End Sub

    <Fact>
    Public Sub ListsTheUsersResultValidationAttributes()
        Assert.Equal({"routine"}, Host.Json("Parameter/GetUserAttributesForResultValidation").ToObject(Of String()))
    End Sub

    Private Function Ids(aPath As String) As List(Of Decimal)
        Return Host.Json(aPath).Select(Function(s) s("Id").Value(Of Decimal)).ToList()
    End Function

    <Fact>
    Public Sub OpensASample()
        Assert.Equal("Chemistry", Host.Json("Sample/GetSample/1")("ParameterGroups")(0)("Description").ToString())
        Dim lLazy = Host.Json("Sample/GetSampleLazy/1")
        Assert.Empty(lLazy("ParameterGroups"))
        Assert.Equal("Milk batch 1", lLazy("Description").ToString())
        Assert.Equal("dairy", Host.Json("Sample/GetSampleAndAttributes/1")("Attributes")(0)("Value").ToString())
        Assert.Empty(Host.Json("Sample/GetSampleHeader/1")("Attributes"))
        Assert.Equal(5D, Host.Json("Sample/GetSampleInfoCards/1")("InfoCards")(0)("Id").Value(Of Decimal))
        Assert.Empty(Host.Json("Sample/GetSampleInfoCardsLazy/1").Single()("InfoFields"))
        Assert.Equal("cold", Host.Json("Sample/GetSampleInfoFieldsLazy/1?infoCard=5&infoCardNodeNumber=1").Single()("InfoFieldValue").ToString())
        Assert.Equal(20D, Host.Json("Sample/GetParameterGroups/1")(0)("ParameterGroup").Value(Of Decimal))
        Assert.Contains("Sample 99 does not exist.", Host.Send("Sample/GetSample/99").Body)
    End Sub

    <Fact>
    Public Sub ListsSamples()
        Dim lCheese = Ids("Sample/GetSamples?filter[0].Field=Request&filter[0].Value=101")
        Assert.Contains(3D, lCheese)
        Assert.DoesNotContain(1D, lCheese)
        Assert.Contains(2D, Ids("Sample/GetRequestSamples/100"))
    End Sub

    <Fact>
    Public Sub CreatesSamples()
        Dim lNew = Host.Json("Sample/CreateSample/10?version=1&taskType=T&task=1&filter[0].Field=Description&filter[0].Value=New milk").Single()
        Assert.Equal("New milk", Host.Json($"Sample/GetSampleHeader/{lNew("Id")}")("Description").ToString())
        ' With a counter, only the counted sample types are created.
        Dim lCounted = Host.Json("Sample/CreateSample/10?version=1&taskType=T&task=1&filter[0].Field=&counter[0].ID=11&counter[0].Version=1&counter[0].Counter=2")
        Assert.Equal({11D, 11D}, lCounted.Select(Function(x) x("SampleType").Value(Of Decimal)))
        Dim lPlanned = Host.Json("Sample/PlanSample/10?version=1&refdate=2026-02-01&number=2")
        Assert.Equal(2, lPlanned.Count())
        Assert.StartsWith("2026-02-01", lPlanned(0)("PlannedDate").ToString(Newtonsoft.Json.Formatting.None).Trim(""""c))
        Assert.Equal(12D, Host.Json("Sample/CreateSampleWithSameSampleType/3?taskType=T&taskId=1")("SampleType").Value(Of Decimal))
        Dim lCopy = Host.Json("Sample/CopySample/1")
        Assert.NotEqual(1D, lCopy("Id").Value(Of Decimal))
        Assert.Equal("dairy", Host.Json($"Sample/GetSampleAndAttributes/{lCopy("Id")}")("Attributes")(0)("Value").ToString())
    End Sub

    <Fact>
    Public Sub AssignsSamplesAndObjectsToASample()
        Dim lParent = Host.Json("Sample/CreateSampleWithSameSampleType/1?taskType=T&taskId=1")("Id").Value(Of Integer)
        Assert.True(Host.Json($"Sample/AssignSamples/{lParent}", {New With {.SampleType = 11, .Version = 1, .Counter = 2}})("TransactionId").Value(Of Decimal) > 0)
        Assert.Equal(2, Host.Json($"Sample/GetSamples?filter[0].Field=ParentSample&filter[0].Value={lParent}").Count())
        Dim lAssigned = Host.Json($"Sample/AssignObjectToSample?aId={lParent}", {New With {.TypeName = "DocumentDTO", .Id = 9, .Description = "Report"}})
        Assert.Equal(9D, lAssigned("AssignedObjects").Single()("Id").Value(Of Decimal))
        Host.Json($"Sample/RemoveAssignedObject?aId={lParent}&aObjectId=9&aDescription=Report", New With {.Id = 0})
        Assert.Empty(Host.Json($"Sample/GetSample/{lParent}")("AssignedObjects"))
    End Sub

    <Fact>
    Public Sub AssignsParameterGroupsToASample()
        Dim lSample = Host.Json("Sample/CreateSampleWithSameSampleType/3?taskType=T&taskId=1")("Id").Value(Of Decimal)
        Dim lGroup = New With {.SampleId = lSample, .ParameterGroup = 21, .Description = "Microbiology"}
        Host.Json("Sample/AssignParameterGroups", {({lGroup, lGroup})})
        Assert.Equal({1D, 2D}, Host.Json($"Sample/GetParameterGroups/{lSample}").Select(Function(g) g("ParameterGroupNode").Value(Of Decimal)))
    End Sub

    <Fact>
    Public Sub ReanalysesMethodsParametersAndParameterGroups()
        Dim lMethod = New JObject From {{"Sample", 1}, {"ParameterGroup", 20}, {"ParameterGroupNode", 1}, {"Parameter", 30}, {"ParameterNode", 1}, {"MethodId", 40}, {"MethodNode", 1}, {"Status", 2}, {"LifeCycle", 1}}
        Assert.Contains("no execution start date", Host.Send("Sample/ReanalyseMethod", lMethod).Body)
        lMethod("ExecutionStartDate") = "2026-01-05T08:00:00"
        ' Status 2 in life cycle 1 needs a comment.
        Assert.Contains("requires a comment", Host.Send("Sample/ReanalyseMethod", lMethod).Body)
        lMethod("Comment") = "Drift"
        Assert.True(Host.Json("Sample/ReanalyseMethod", lMethod)("MethodNode").Value(Of Decimal) > 1)
        Dim lParameter = Host.Json("Sample/ReanalyseParameter", New With {.Sample = 1, .ParameterGroup = 20, .ParameterGroupNode = 1, .Parameter = 30, .ParameterNode = 1, .Status = 1})
        Assert.Equal("pH", lParameter("Description").ToString())
        Assert.True(lParameter("TransactionId").Value(Of Decimal) > 0)
        Dim lGroup = Host.Json("Sample/ReanalyseParameterGroup", New With {.SampleId = 1, .ParameterGroup = 20, .ParameterGroupNode = 1, .Status = 2, .LifeCycle = 1, .Comment = "Again"})
        Assert.True(lGroup("ParameterGroupNode").Value(Of Decimal) > 1)
    End Sub

    <Fact>
    Public Sub EditsASample()
        Dim lSample = Host.Json("Sample/CreateSampleWithSameSampleType/3?taskType=T&taskId=1")
        Dim lId = lSample("Id").Value(Of Decimal)
        Dim lEdited = New With {.Id = lId, .Description = "Aged cheese", .Status = 2, .LifeCycle = 1}
        Dim lSaved = Host.Json("Sample/Submit", {New With {.Entity = lEdited, .OriginalEntity = lSample}})(0)("Entity")
        Assert.True(lSaved("TransactionId").Value(Of Decimal) > 0)
        Assert.Equal("Aged cheese", Host.Json($"Sample/GetSampleHeader/{lId}")("Description").ToString())
        ' Leaving status 2 of life cycle 1 needs a comment.
        Assert.Contains("requires a comment", Host.Send("Sample/Submit", {New With {.Entity = New With {.Id = lId, .Status = 3}, .OriginalEntity = lEdited}}).Body)
    End Sub
End Class
