Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B4: requests, request templates, request classes, studies and sample types through the running app.
<Collection("Backend")>
Public Class RequestTests
    ''' <summary>
    ''' Holds the host that xUnit passes in for the "Backend" collection; data written by these
    ''' tests stays visible to the other tests.
    ''' </summary>
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    ''' <summary>
    ''' Reads the given key (Id by default) of each element of the answer as a Decimal.
    ''' </summary>
    Private Function Ids(aPath As String, Optional aKey As String = "Id") As List(Of Decimal)
        Return Host.Json(aPath).Select(Function(s) s(aKey).Value(Of Decimal)).ToList()
    End Function

    ''' <summary>
    ''' Writes the token as compact JSON and strips the quotes. A date therefore comes out in its
    ''' serialized ISO form, not a culture-formatted one, which lets the date checks use StartsWith.
    ''' </summary>
    Private Function Text(aToken As JToken) As String
        Return aToken.ToString(Newtonsoft.Json.Formatting.None).Trim(""""c)
    End Function

    <Fact>
    Public Sub OpensARequestAndItsDetails()
        Assert.Equal("Milk spec", Host.Json("Request/GetRequest/100")("Specifications")(0)("Description").ToString())
        ' The full details carry the value of the info fields.
        Assert.Equal("truck", Host.Json("Request/GetRequestInfoDetails/100")("InfoCards")(0)("InfoFields")(0)("InfoFieldValue").ToString())
        Assert.Empty(Host.Json("Request/GetRequestInfoDetailsLazy/100")("InfoCards")(0)("InfoFields"))
        ' Request 100 has exactly one info card.
        Assert.Empty(Host.Json("Request/GetRequestInfoCards/100").Single()("InfoFields"))
        Assert.Equal({90D}, Ids("Request/GetRequestSpecifications/100"))
        Assert.Equal("truck", Host.Json("Request/GetRequestInfoFieldsLazy/100?infoCard=5&infoCardNodeNumber=1").Single()("InfoFieldValue").ToString())
        Assert.Equal("Milk release 1", Host.Json("Request/GetRequestHeader/100")("Description").ToString())
        ' Each entry's Id only pairs the answers with the questions. The second entry has no
        ' RequestId.
        Dim lLists = Host.Json("Request/GetChildRequestLists", New With {.Requests = {New With {.Id = 1, .RequestId = 100}, New With {.Id = 2}}})
        ' Request 101 is a child of request 100.
        Assert.Contains(101D, lLists.Single(Function(l) l("Id").Value(Of Integer) = 1)("Result").Select(Function(r) r("Id").Value(Of Decimal)))
        ' The entry without a RequestId is answered with an empty Result.
        Assert.Empty(lLists.Single(Function(l) l("Id").Value(Of Integer) = 2)("Result"))
        ' The body is only the type code STAB, and the description comes back in the stored
        ' language.
        Assert.Equal("Stabilität", Host.Json("Request/GetRequestTemplateTypeDescription", "STAB").ToString())
        ' Send is used because the call fails; the body names the missing request.
        Assert.Contains("Request 99 does not exist.", Host.Send("Request/GetRequest/99").Body)
    End Sub

    <Fact>
    Public Sub CreatesPlansAndCopiesRequests()
        ' The filter's Description value becomes the new request's description. Single requires
        ' exactly one request.
        Dim lNew = Host.Json("Request/CreateRequest/60?version=1&taskType=T&task=1&filter[0].Field=Description&filter[0].Value=New release").Single()
        Assert.Equal("New release", lNew("Description").ToString())
        ' The template's sample types (two of sample type 10) become the request's samples.
        Assert.Equal({10D, 10D}, Ids($"Sample/GetRequestSamples/{lNew("Id")}", "SampleType"))
        ' With an empty filter field, the counter entry asks for two requests of template 61.
        Dim lCounted = Host.Json("Request/CreateRequest/60?version=1&taskType=T&task=1&filter[0].Field=&counter[0].ID=61&counter[0].Version=1&counter[0].Counter=2")
        Assert.Equal({61D, 61D}, lCounted.Select(Function(r) r("RequestTemplate").Value(Of Decimal)))
        ' With number=2 the planning call returns two requests.
        Dim lPlanned = Host.Json("Request/PlanRequest/60?version=1&refdate=2026-03-01&number=2", New With {.Id = 0})
        Assert.Equal(2, lPlanned.Count())
        ' Each planned request carries the reference date as its planned date.
        Assert.StartsWith("2026-03-01", Text(lPlanned(0)("PlannedDate")))
        ' A copy gets a new id and keeps request 100's attributes, as the next line shows.
        Dim lCopy = Host.Json("Request/CopyRequest/100")
        Assert.NotEqual(100D, lCopy("Id").Value(Of Decimal))
        Assert.Equal("dairy", Host.Json($"Request/GetRequest/{lCopy("Id")}")("Attributes")(0)("Value").ToString())
    End Sub

    <Fact>
    Public Sub AssignsAndRemovesSamplesSubRequestsAndObjects()
        ' Works on its own copy so that request 100, which other tests read, is left unchanged.
        Dim lId = Host.Json("Request/CopyRequest/100")("Id").Value(Of Decimal)
        ' Licensed: the licence stand-in refuses.
        Host.LicenceRefuses($"Request/GetAssignableSamples/{lId}")
        ' Only template 61 can be assigned as a STAB request.
        Assert.Equal({61D}, Ids($"Request/GetAssignableRequests/{lId}?requestType=STAB", "RequestTemplate"))
        ' Counter 2 assigns two samples of type 11 in one transaction.
        Assert.True(Host.Json($"Request/AssignSamples/{lId}?taskType=T&task=1", {New With {.SampleType = 11, .Version = 1, .Counter = 2}})("TransactionId").Value(Of Decimal) > 0)
        ' The exact match shows the copy held no samples before the assignment.
        Assert.Equal({11D, 11D}, Ids($"Sample/GetRequestSamples/{lId}", "SampleType"))
        ' One child request from template 61, which the next lines read back.
        Host.Json($"Request/AssignRequests/{lId}?taskType=T&task=1", {New With {.RequestTemplate = 61, .Version = 1, .Counter = 1}})
        Dim lChildren = Host.Json("Request/GetChildRequestLists", New With {.Requests = {New With {.Id = 1, .RequestId = lId}}}).Single()("Result")
        Assert.Equal(61D, lChildren.Single()("RequestTemplate").Value(Of Decimal))
        ' The answer lists sample 3 as the only assigned object so far.
        Assert.Equal(3D, Host.Json($"Request/AssignObjectToRequest?aId={lId}&aObjectType=Sample", {New With {.Id = 3, .Description = "Cheese"}})("AssignedObjects").Single()("Id").Value(Of Decimal))
        ' After the phantom method, the request holds two assigned objects.
        Assert.Equal(2, Host.Json($"Request/AssignPhantomObjectToRequest?aId={lId}&aObjectType=Method", {New With {.Id = 40, .Description = "pH-meter"}})("AssignedObjects").Count())
        Host.Json($"Request/RemoveAssignedObject?aId={lId}&aObjectType=Sample&aObjectId=3&aDescription=Cheese", New With {.Id = 0})
        Host.Json($"Request/RemoveAssignedSpecFromRequest?aId={lId}&aObjectId=90&aObjectVersion=1&aDescription=Milk spec", New With {.Id = 0})
        Dim lRequest = Host.Json($"Request/GetRequest/{lId}")
        ' After removing sample 3, only method 40 is left, marked as phantom.
        Assert.Equal(40D, lRequest("AssignedObjects").Single()("Id").Value(Of Decimal))
        Assert.True(lRequest("AssignedObjects").Single()("Phantom").Value(Of Boolean))
        ' Removing specification 90 leaves the request with no specifications.
        Assert.Empty(lRequest("Specifications"))
    End Sub

    <Fact>
    Public Sub ShowsAndSavesTheRequestResultsPivotTable()
        ' The pivot columns are the result names, pH then Fat.
        Assert.Equal({"pH", "Fat"}, Host.Json("Request/GetRequestPivotTableHeader/100?aSkip=0&aTake=10")("Columns").ToObject(Of String()))
        ' The custom header puts a Sample column in front of the result columns.
        Assert.Equal({"Sample", "pH", "Fat"}, Host.Json("Request/GetRequestCustomHeader/100").Single()("Cells").ToObject(Of String()))
        ' Sets pH of sample 2 on request 100 in one transaction.
        Assert.True(Host.Json("Request/UpdatePivotTable/100", New With {.Rows = {New With {.Request = 100, .Sample = 2, .Column = "pH", .Value = "6.9"}}})("TransactionId").Value(Of Decimal) > 0)
        ' aSkip=1 and aTake=1 give the second row only.
        Dim lPage = Host.Json("Request/GetRequestPivotTableData/100?aSkip=1&aTake=1")
        ' Total counts all rows, 2, whatever the page size.
        Assert.Equal(2, lPage("Total").Value(Of Integer))
        ' The one row on this page has a single cell, which holds the new value 6.9.
        Assert.Equal("6.9", lPage("Rows").Single()("Cells").Single()("Value").ToString())
    End Sub

    <Fact>
    Public Sub EditsAndCancelsARequest()
        ' The request is copied first, so the edit and the cancel below leave request 100
        ' unchanged.
        Dim lRequest = Host.Json("Request/CopyRequest/100")
        Dim lId = lRequest("Id").Value(Of Decimal)
        ' The clone is edited, so the original stays unchanged and goes along as OriginalEntity.
        Dim lEdited = lRequest.DeepClone()
        lEdited("Description") = "Edited release"
        ' A successful save reports a transaction id above zero in the answer's Entity.
        Assert.True(Host.Json("Request/Submit", {New With {.Entity = lEdited, .OriginalEntity = lRequest}})(0)("Entity")("TransactionId").Value(Of Decimal) > 0)
        Assert.Equal("Edited release", Host.Json($"Request/GetRequestHeader/{lId}")("Description").ToString())
        ' Leaving status 2 of life cycle 1 needs a comment.
        Assert.Contains("requires a comment", Host.Send("Request/Submit", {New With {.Entity = New With {.Id = 101, .Status = 3}, .OriginalEntity = New With {.Id = 101}}}).Body)
        ' Cancel answers the header as it was before.
        Assert.Equal(1D, Host.Json("Request/Cancel", lId)("Status").Value(Of Decimal))
        ' Request/Cancel answered status 1, the status before cancelling; the header now shows 9.
        Assert.Equal(9D, Host.Json($"Request/GetRequestHeader/{lId}")("Status").Value(Of Decimal))
    End Sub

    <Fact>
    Public Sub ListsRequestsForTheGrid()
        ' $top=1 leaves one row on the page.
        Dim lPage = Host.Json("Requests/Get?filter[0].Field=RequestTemplate&filter[0].Value=60&workspaceId=3&expression=milk&$orderby=Id&$top=1")
        Assert.Equal(100D, lPage("Value").Single()("Id").Value(Of Decimal))
        ' Count is the number of all matches, not of the page, so it is only required to be at
        ' least 1.
        Assert.True(lPage("Count").Value(Of Integer) >= 1)
        ' With scanned ids 100 and 101 and the expression "cheese", only request 101 remains.
        Dim lScanned = Host.Json("Requests/Get?filter[0].Field=&scannedElements=100&scannedElements=101&expression=cheese&$top=10")
        Assert.Equal(101D, lScanned("Value").Single()("Id").Value(Of Decimal))
    End Sub

    <Fact>
    Public Sub SavesGridEditsOfRequests()
        ' A fresh copy of request 100 takes the grid edits.
        Dim lId = Host.Json("Request/CopyRequest/100")("Id").Value(Of Decimal)
        ' This info field value belongs to card 5, node 1, of the copy.
        Dim lField = New With {.Id = 52, .Request = lId, .InfoCard = 5, .InfoCardNodeNumber = 1, .InfoFieldValue = "train"}
        Dim lRows = Host.Json("Requests/Submit", {
            New With {.Entity = New With {.Id = lId, .ShouldSaveChanges = True, .Attributes = {New With {.Id = 7, .Value = "cheese"}}, .InfoFields = {lField}}, .OriginalEntity = New With {.Id = lId}},
            New With {.Entity = New With {.Id = 101, .ShouldSaveChanges = False, .Attributes = {New With {.Id = 7, .Value = "not saved"}}}, .OriginalEntity = New With {.Id = 101}}})
        ' Only the first row's answer is checked for a transaction id.
        Assert.True(lRows(0)("Entity")("TransactionId").Value(Of Decimal) > 0)
        Dim lRequest = Host.Json($"Request/GetRequest/{lId}")
        ' The attribute and the info field take the new values. Description was not sent in the
        ' row, and it keeps the copied value.
        Assert.Equal({"cheese", "train", "Milk release 1"}, {lRequest("Attributes")(0)("Value"), lRequest("InfoCards")(0)("InfoFields")(0)("InfoFieldValue"), lRequest("Description")}.Select(Function(x) x.ToString()))
        ' The row not saved left request 101 without attributes.
        Assert.Empty(Host.Json("Request/GetRequest/101")("Attributes"))
    End Sub

    <Fact>
    Public Sub BrowsesRequestTemplatesAndTheirParts()
        Assert.Equal("Milk release", Host.Json("RequestTemplate/GetFull/60?version=1")("Description").ToString())
        Assert.Contains(61D, Ids("RequestTemplate/GetRequestTemplatesFull"))
        Assert.Equal({61D}, Ids("RequestTemplate/GetHeaders?$filter=RequestType eq 'STAB'"))
        ' A $filter can name a true/false property on its own; only template 60 is a training
        ' template.
        Assert.Equal({60D}, Ids("RequestTemplate/GetHeaders?$filter=Training"))
        Assert.Equal("dairy", Host.Json("RequestTemplate/GetRequestTemplateAttributes/60?version=1").Single()("Value").ToString())
        Assert.Equal(2, Host.Json("RequestTemplate/GetRequestTemplateSampleTypeFull?rqid=60&rqversion=1&stid=10&seq=1")("Counter").Value(Of Integer))
        Assert.Equal({10D}, Ids("RequestTemplate/GetRequestTemplateSampleTypeHeaders/60?version=1", "SampleType"))
        Assert.Equal({80D}, Ids("RequestTemplate/GetRequestTemplateInfoProfilesHeader/60?version=1", "InfoProfile"))
        Assert.Equal("Shipping", Host.Json("RequestTemplate/GetRequestTemplateInfoProfileFull?rqid=60&rqversion=1&ipid=80&seq=1")("Description").ToString())
    End Sub

    <Fact>
    Public Sub CreatesVersionsSchedulesAndSavesRequestTemplates()
        Dim lEmpty = Host.Json("RequestTemplate/GetEmpty")
        lEmpty("ShortDescription") = "RT-NEW" : lEmpty("RequestType") = "QC"
        ' The new template is sent with itself as OriginalEntity, and its new id is read from the
        ' answer.
        Dim lId = Host.Json("RequestTemplate/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("Id").Value(Of Decimal)
        ' A new version of the fresh template is version 2.
        Assert.Equal(2D, Host.Json($"RequestTemplate/CreateNewVersion/{lId}?version=1")("Version").Value(Of Decimal))
        Assert.Equal(2D, Host.Json($"RequestTemplate/GetEditableVersion/{lId}")("Version").Value(Of Decimal))
        ' LastScheduled is set on version 2 only.
        Host.Json("RequestTemplate/UpdateLastScheduled", New With {.Id = lId, .Version = 2, .LastScheduled = "2026-04-01T00:00:00"})
        ' The header is looked up by both id and version. Text keeps the ISO date form so
        ' StartsWith can compare it.
        Assert.StartsWith("2026-04-01", Text(Host.Json($"RequestTemplate/GetHeaders?$filter=Id eq {lId} and Version eq 2")(0)("LastScheduled")))
        ' Version 1 keeps its short description after version 2 was made.
        Assert.Equal("RT-NEW", Host.Json($"RequestTemplate/GetFull/{lId}?version=1")("ShortDescription").ToString())
    End Sub

    <Fact>
    Public Sub PicksActiveTrainingRequestTemplates()
        ' Template 60 is the active training template matching "milk".
        Assert.Equal({60D}, Ids("RequestTemplate/GetActiveTrainingRequestTemplates?filter=milk&$top=10"))
        Assert.Empty(Host.Json("RequestTemplate/GetActiveTrainingRequestTemplates?filter=stab&$top=10"))
    End Sub

    <Fact>
    Public Sub ListsRequestTemplatesForTheGrid()
        ' Of scanned templates 60 and 61, only 61 is active and matches "stab".
        Dim lPage = Host.Json("RequestTemplates/Get?filter[0].Field=Active&filter[0].Value=true&scannedElements=60&scannedElements=61&expression=stab&$top=10")
        Assert.Equal({61D}, lPage("Value").Select(Function(t) t("Id").Value(Of Decimal)))
    End Sub

    <Fact>
    Public Sub ListsTheSampleTypesOfARequestTemplate()
        ' Template 60 holds one sample-type line, and its counter is 2.
        Assert.Equal(2, Host.Json("RequestTemplateSampleType/GetRequestTemplateSampleTypesFull/60?version=1").Single()("Counter").Value(Of Integer))
        ' That one line has sequence 1.
        Assert.Equal({1D}, Ids("RequestTemplateSampleType/GetRequestTemplateSampleTypesHeaders/60?version=1", "Sequence"))
    End Sub

    <Fact>
    Public Sub CreatesAStudyFromATemplate()
        Dim lStudy = Host.Json("Study/CreateStudy/70?version=1&taskType=T&task=1&filter[0].Field=Description&filter[0].Value=Shelf life")
        ' The number token for the template may print with a trailing ".0", so it is removed
        ' before comparing with "70".
        Assert.Equal({"Shelf life", "70"}, {lStudy("Description"), lStudy("StudyTemplate")}.Select(Function(x) x.ToString().Replace(".0", "")))
        ' The new study gets an id and a transaction id above zero.
        Assert.True(lStudy("Id").Value(Of Decimal) > 0 AndAlso lStudy("TransactionId").Value(Of Decimal) > 0)
    End Sub

    <Fact>
    Public Sub ViewsTheRequestClassHierarchy()
        ' Subset takes the returned ids as the larger set, so QC, STAB and ENV must all be among
        ' them; other classes may be present too.
        Assert.Subset(Host.Json("RequestClassHierarchy/GetRequestClassHierarchy")("RequestClasses").Select(Function(c) c("Id").ToString()).ToHashSet(), New HashSet(Of String) From {"QC", "STAB", "ENV"})
        ' The plain list gives the stored description, while the next call gives the one in the
        ' default language.
        Assert.Equal("Stabilität", Host.Json("RequestClassHierarchy/GetRequestClasses").Single(Function(c) c("Id").ToString() = "STAB")("Description").ToString())
        Assert.Equal("Stability", Host.Json("RequestClassHierarchy/GetRequestClassesOnDefaultLanguage").Single(Function(c) c("Id").ToString() = "STAB")("Description").ToString())
    End Sub

    <Fact>
    Public Sub TellsWhatDependsOnARequestClass()
        ' STAB has request templates and ENV has none.
        Assert.True(Host.Json("RequestClassHierarchy/GetRequestTemplates?RequestClassType=STAB").Value(Of Boolean))
        Assert.False(Host.Json("RequestClassHierarchy/GetRequestTemplates?RequestClassType=ENV").Value(Of Boolean))
        ' STAB has 1 dependency and ENV has 2; the unknown class NONE gives 0.
        Assert.Equal({1D, 2D, 0D}, {"STAB", "ENV", "NONE"}.Select(Function(c) Host.Json($"RequestClassHierarchy/GetDependencies?RequestClassType={c}").Value(Of Decimal)))
    End Sub

    <Fact>
    Public Sub EditsTheRequestClassHierarchy()
        ' The empty hierarchy has no request classes.
        Assert.Empty(Host.Json("RequestClassHierarchy/GetEmptyRequestClassHierarchy")("RequestClasses"))
        Dim lOld = Host.Json("RequestClassHierarchy/GetRequestClassHierarchy")
        ' The clone receives the new class, so lOld keeps the hierarchy as it was.
        Dim lNew = lOld.DeepClone()
        ' MICRO is added under QC, with both a description and a default-language description.
        CType(lNew("RequestClasses"), JArray).Add(New JObject From {{"Id", "MICRO"}, {"Description", "Mikro"}, {"DefaultDescription", "Micro"}, {"ParentClass", "QC"}})
        Host.Json("RequestClassHierarchy/Submit", {New With {.Entity = lNew, .OriginalEntity = lOld}})
        ' A new class gets its life cycle; a removed one loses it.
        Assert.Equal(2D, Host.Json("RequestClassHierarchy/GetDependencies?RequestClassType=MICRO").Value(Of Decimal))
        ' The same change set with the roles swapped removes MICRO again.
        Host.Json("RequestClassHierarchy/Submit", {New With {.Entity = lOld, .OriginalEntity = lNew}})
        ' After MICRO is removed, it has no dependencies left.
        Assert.Equal(0D, Host.Json("RequestClassHierarchy/GetDependencies?RequestClassType=MICRO").Value(Of Decimal))
        ' MICRO is gone from the class list too.
        Assert.DoesNotContain("MICRO", Host.Json("RequestClassHierarchy/GetRequestClasses").Select(Function(c) c("Id").ToString()))
    End Sub

    <Fact>
    Public Sub BrowsesCreatesVersionsAndEditsSampleTypes()
        Assert.Equal("Raw milk", Host.Json("SampleType/GetFull/10?version=1")("Description").ToString())
        ' The filter on ShortDescription MILK finds only sample type 10.
        Assert.Equal({10D}, Ids("SampleType/GetSampleTypes?filter[0].Field=ShortDescription&filter[0].Value=MILK&$top=10"))
        Assert.Contains(11D, Ids("SampleType/GetSampleTypesFull"))
        Assert.Equal({11D}, Ids("SampleType/GetHeaders?$filter=ShortDescription eq 'ALIQ'"))
        ' A filter on attributes finds sample type 10 through its dairy value.
        Assert.Equal({10D}, Ids("SampleType/GetHeaders?$filter=Attributes/any(a: a/Value eq 'dairy')"))
        ' Here the filters use nested filter.logic and filter.filters parameters, and the page
        ' wraps its rows in Value.
        Assert.Equal(11D, Host.Json("SampleType/GetCurrentHeaders?filter.logic=and&filter.filters[0].field=ShortDescription&filter.filters[0].operator=eq&filter.filters[0].value=ALIQ&take=10")("Value").Single()("Id").Value(Of Decimal))
        ' Sample type 11 is the sub-sample type of type 10, version 1.
        Assert.Equal({11D}, Ids("SampleType/GetSampleTypeSubSamples?aSampleTypeId=10&aVersion=1", "SubSampleType"))
        Dim lEmpty = Host.Json("SampleType/GetEmpty")
        lEmpty("ShortDescription") = "CHEESE"
        ' The new sample type is sent with itself as OriginalEntity, and its new id is read from
        ' the answer.
        Dim lId = Host.Json("SampleType/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("Id").Value(Of Decimal)
        ' A new version of the fresh sample type is version 2.
        Assert.Equal(2D, Host.Json($"SampleType/CreateNewVersion/{lId}?version=1")("Version").Value(Of Decimal))
        ' The editable version still carries the short description given at creation.
        Assert.Equal("CHEESE", Host.Json($"SampleType/GetEditableVersion/{lId}")("ShortDescription").ToString())
    End Sub

    <Fact>
    Public Sub PicksSampleTypesInOtherScreens()
        Dim lActive = Ids("SampleType/GetActiveSampleTypeHeaders")
        Assert.Contains(10D, lActive)
        ' Sample type 11 is not active, so it is left out while 10 is listed.
        Assert.DoesNotContain(11D, lActive)
        Assert.Equal({10D}, Ids("SampleType/GetHeadersFiltered?$filter=ShortDescription eq 'MILK'"))
        ' Template 60, version 1, offers sample type 10 for its requests.
        Assert.Equal({10D}, Ids("SampleType/GetSampleTypesHeaderForRequest/60?version=1"))
    End Sub

    <Fact>
    Public Sub RecordsWhenASampleTypeWasLastScheduled()
        ' LastScheduled is set on sample type 11, version 1.
        Host.Json("SampleType/UpdateLastScheduled", New With {.Id = 11, .Version = 1, .LastScheduled = "2026-05-01T00:00:00"})
        ' Text keeps the ISO date form so StartsWith can compare it.
        Assert.StartsWith("2026-05-01", Text(Host.Json("SampleType/GetFull/11?version=1")("LastScheduled")))
    End Sub

    <Fact>
    Public Sub BrowsesSampleTypesInATaskGrid()
        ' Of the active sample types, only type 10 matches "milk" within $top=10.
        Dim lPage = Host.Json("SampleTypes/Get?filter[0].Field=Active&filter[0].Value=true&expression=milk&$top=10")
        Assert.Equal({10D}, lPage("Value").Select(Function(t) t("Id").Value(Of Decimal)))
    End Sub
End Class
