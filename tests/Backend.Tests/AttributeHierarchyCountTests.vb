Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B16: attribute definitions, object hierarchies, glossary synchronisation, stored versions, custom action-bar buttons through the running app.
<Collection("Backend")>
Public Class AttributeHierarchyCountTests
    ''' <summary>
    ''' Handed in by xUnit as the fixture of the "Backend" collection and shared with the other
    ''' classes in it; xUnit runs the tests of one collection one after another, not side by side.
    ''' </summary>
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsAttributeDefinitions()
        ' Each attribute is flattened to "Id:Version", so the test requires exactly the two
        ' versions of 1601, version 1 first, and no other match within the first ten.
        Assert.Equal({"1601:1", "1601:2"}, Host.Json("Attribute/GetAttributes?filter=colour&$top=10").Select(Function(a) $"{a("Id")}:{a("Version")}"))
        ' Only the short descriptions are compared, so an attribute named "Odour" anywhere among
        ' the first 50 active ones fails the test.
        Assert.DoesNotContain("Odour", Host.Json("Attribute/GetActiveAttributes?$top=50").Select(Function(a) a("ShortDescription").ToString()))
        ' The full read of 1601 version 2 carries a value list with two entries, while the read
        ' below must send ValueList as JSON null rather than leave the field out, since a missing
        ' field would give no token to take the Type of.
        Assert.Equal(2, Host.Json("Attribute/GetAttribute?id=1601&version=2")("ValueList").Count())
        Assert.Equal(JTokenType.Null, Host.Json("Attribute/GetAttributeWithoutValueList?id=1601&version=2")("ValueList").Type)
        ' This action takes aId and aVersion rather than id and version; the values must come back
        ' in the order red, green.
        Assert.Equal({"red", "green"}, Host.Json("Attribute/GetValueListForAttribute?aId=1601&aVersion=2")("Values").Select(Function(v) v("Value").ToString()))
        ' Repeating ids in the query string binds a list of two ids; only the versions are
        ' compared, in the order returned.
        Assert.Equal({"2", "1"}, Host.Json("Attribute/GetAttributeList?ids=1601&ids=1602").Select(Function(a) a("Version").ToString()))
        ' Creating version 2 of 1602 has to come first, because GetEditableVersion on the next
        ' line is expected to hand back that new version.
        Assert.Equal("2", Host.Json("Attribute/CreateNewVersion?id=1602&version=1")("Version").ToString())
        Assert.Equal("2", Host.Json("Attribute/GetEditableVersion?id=1602")("Version").ToString())
        ' Cast to JObject so that fields can be set on it; a new attribute starts at version 1.
        Dim lNew = CType(Host.Json("Attribute/GetEmpty"), JObject)
        Assert.Equal("1", lNew("Version").ToString())
        lNew("ShortDescription") = "Texture"
        ' The Submit body is a list of change sets, here one with Operation 1, Id 0 and the same
        ' object as Entity and OriginalEntity; the saved entity in the first answer supplies the
        ' Id the server gave, which the read-back below uses at version 1.
        Dim lSaved = Host.Json("Attribute/Submit", {New With {.Id = 0, .Operation = 1, .Entity = lNew, .OriginalEntity = lNew}})(0)("Entity")
        Assert.Equal("Texture", Host.Json($"Attribute/GetAttribute?id={lSaved("Id")}&version=1")("ShortDescription").ToString())
        ' An attribute without a short description is refused; reading a record's attributes needs a user licence.
        lNew("ShortDescription") = ""
        ' The same lNew is sent again with only its short description cleared, so that field is
        ' the one difference from the submit that was accepted.
        Assert.NotEqual(HttpStatusCode.OK, Host.Send("Attribute/Submit", {New With {.Id = 0, .Operation = 1, .Entity = lNew, .OriginalEntity = lNew}}).Status)
        Host.LicenceRefuses("Attribute/GetSampleAttributes?aSampleId=1")
        ' Workflows, documents, types, templates and profiles carry the attributes attached under their own keys.
        Dim lContext = "aContext=0&aContextKey1=&aContextKey2=&aContextKey3=&aContextKey4=&aContextKey5="
        ' Each entry is appended to "Attribute/Get", e.g. "Attribute/GetWorkflowAttributes?aId=1";
        ' the parameter-profile entries add lContext, which sends context 0 with five empty keys,
        ' while the sample-type profile entry gives context 1 and its own keys.
        For Each lPath In {"WorkflowAttributes?aId=1", "DocumentAttributes?aId=1510&aVersion=2", "SampleTypeAttributes?aSampleTypeId=10&aVersion=1", "SchedulerTemplateAttributes?aSchedulerTemplateId=2&aVersion=1",
                           "WorksheetTypeAttributes?aWorksheetTypeId=1&aVersion=1", "PlateTypeAttributes?aPlateTypeId=1&aVersion=1", "WorkflowTemplateAttributes?aWorkflowTemplateId=1&aVersion=1",
                           $"ParameterProfileAttributes?aParameterProfileId=61&aVersion=1&{lContext}", $"ParameterProfileParameterDefinitionAttributes?aParameterProfileId=61&aVersion=1&{lContext}&aParamDefId=51&aParamDefVersion=1&aSeq=1",
                           "SampleTypeParameterProfileAttributes?aSampleTypeId=14&aVersion=1&aParameterProfileId=62&aParameterProfileVersion=1&aContext=1&aContextKey1=14&aContextKey2=1&aContextKey3=0&aContextKey4=0&aContextKey5=0&aSeq=1",
                           "SampleTypeInfoProfileAttributes?aSampleTypeId=10&aVersion=1&aIp=600&aIpVersion=1&aSequence=1", "RequestTemplateInfoProfileAttributes?aRequestTemplateId=60&aVersion=1&aIp=80&aIpVersion=1&aSequence=1",
                           "WorksheetTypeInfoProfileAttributes?aWorksheetTypeId=1&aVersion=1&aIp=601&aIpVersion=1&aSequence=1", "PlateTypeInfoProfileAttributes?aPlateTypeId=1&aVersion=1&aIp=601&aIpVersion=1&aSequence=1",
                           "WorkflowTemplateInfoProfileAttributes?aWorkflowTemplateId=1&aVersion=1&aIp=600&aIpVersion=1&aSequence=1"}
            ' Each call must give exactly one attribute, flattened to "ShortDescription=Value" as
            ' "Colour=red".
            Assert.Equal({"Colour=red"}, Host.Json("Attribute/Get" & lPath).Select(Function(a) $"{a("ShortDescription")}={a("Value")}"))
        Next
        ' Document 1510 has Colour at version 2 but nothing at version 1, so the lookup goes by
        ' version and not only by document id.
        Assert.Empty(Host.Json("Attribute/GetDocumentAttributes?aId=1510&aVersion=1"))
    End Sub

    <Fact>
    Public Sub ListsAttributesForTheGrid()
        ' filter[0].Field and filter[0].Value bind the first entry of a filter list; with $top=1
        ' and $includeCount=true the answer wraps the page in Value and the total in Count.
        Dim lPage = Host.Json("Attributes/Get?filter[0].Field=ShortDescription&filter[0].Value=Colour&$top=1&$includeCount=true")
        ' Count is 2 while Value holds one item, so the total is taken before $top cuts the page.
        Assert.Equal(2, lPage("Count").Value(Of Integer))
        Assert.Equal({"1601:1"}, lPage("Value").Select(Function(a) $"{a("Id")}:{a("Version")}"))
    End Sub

    ''' <summary>
    ''' Flattens each hierarchy node to "TypeName:Id", e.g. "SampleFullDTO:1", so the tests compare
    ''' plain strings; aType is passed as a name such as "Request" or "Plate".
    ''' </summary>
    Private Function Nodes(aAction As String, aId As Integer, aVersion As Integer, aType As String) As List(Of String)
        Return Host.Json($"Hierarchy/{aAction}?aObjectId={aId}&aObjectVersion={aVersion}&aObjectType={aType}").Select(Function(n) $"{n("TypeName")}:{n("Id")}").ToList()
    End Function

    <Fact>
    Public Sub NavigatesChildrenAndParentsOfAnObject()
        Dim lChildren = Nodes("GetChildObjects", 100, 0, "Request")
        ' Assert.Subset takes the superset first: the five listed nodes must all be among the
        ' children, and more may be there, such as the info card checked next, whose Id is not
        ' fixed.
        Assert.Subset(lChildren.ToHashSet(), New HashSet(Of String) From {"RequestFullDTO:101", "SampleFullDTO:1", "SampleFullDTO:2", "AssignedSpecificationDTO:90", "PlateFullDTO:1"})
        Assert.Contains(lChildren, Function(n) n.StartsWith("InfoCardFullDTO:"))
        Assert.Equal({"RequestHeaderDTO:100"}, Nodes("GetParentObjects", 101, 0, "Request"))
        ' Both ancestors of sample 2 come back, request 100 first and then sample 1, which matches
        ' sample 1 listing sample 2 among its children on the next line.
        Assert.Equal({"RequestHeaderDTO:100", "SampleHeaderDTO:1"}, Nodes("GetParentObjects", 2, 0, "Sample"))
        Assert.Contains("SampleHeaderDTO:2", Nodes("GetChildObjects", 1, 0, "Sample"))
        Assert.Equal({"RequestHeaderDTO:100"}, Nodes("GetParentObjects", 90, 1, "Specification"))
        ' Only the number of children of specification 500 version 1 is fixed, not which ones they
        ' are.
        Assert.Equal(2, Nodes("GetChildObjects", 500, 1, "Specification").Count)
        ' Without the functional access right of the object's kind the hierarchy stays empty.
        Assert.Empty(Nodes("GetParentObjects", 1, 0, "Plate"))
    End Sub

    <Fact>
    Public Sub SynchronisesGlossaryObjectsToATargetDatabase()
        Assert.Equal({"GSM"}, Host.Json("GlossarySync/GetTargetDatabases").Select(Function(d) d.ToString()))
        ' The two licence answers are put into one array, so a single assertion checks that GSM
        ' has the glossary licence and LIMS has not.
        Assert.Equal({True, False}, {Host.Json("GlossarySync/CheckLicense?aTargetDatabaseConnectionName=GSM").Value(Of Boolean), Host.Json("GlossarySync/CheckLicense?aTargetDatabaseConnectionName=LIMS").Value(Of Boolean)})
        Dim lAttribute = {New With {.ObjectType = "AttributeDTO", .Id = 1602, .Version = 1}}
        Dim lSpecification = {New With {.ObjectType = "SpecificationFullDTO", .Id = 500, .Version = 1}}
        ' Posts the given objects for a check from source LIMS against target GSM and reads the
        ' flag of the first result only, so each call here passes one object.
        Dim lNeeded = Function(aObjects As Object) Host.Json("GlossarySync/CheckIfSynchronizationIsNeeded?aTargetDatabaseConnectionName=GSM&aSourceDatabaseConnectionName=LIMS", aObjects)(0)("SynchronizationNeeded").Value(Of Boolean)
        ' Order matters: the attribute must need syncing before SynchronizeObjects and no longer
        ' after it, which shows that the sync took effect.
        Assert.True(lNeeded(lAttribute))
        Host.Json("GlossarySync/SynchronizeObjects?aTargetDatabaseConnectionName=GSM", lAttribute)
        Assert.False(lNeeded(lAttribute))
        ' Workspace objects go over only from their own workspace.
        Assert.NotEqual(HttpStatusCode.OK, Host.Send("GlossarySync/SynchronizeWorkspaceObjects?aWorkspaceId=4&aTargetDatabaseConnectionName=GSM", lSpecification).Status)
        ' Still needed after the refused call from workspace 4, so that call did not synchronise
        ' the specification.
        Assert.True(lNeeded(lSpecification))
        Host.Json("GlossarySync/SynchronizeWorkspaceObjects?aWorkspaceId=3&aTargetDatabaseConnectionName=GSM", lSpecification)
        Assert.False(lNeeded(lSpecification))
        ' A target without the glossary licence refuses.
        Assert.NotEqual(HttpStatusCode.OK, Host.Send("GlossarySync/SynchronizeObjects?aTargetDatabaseConnectionName=LIMS", lAttribute).Status)
    End Sub

    <Fact>
    Public Sub LooksUpTheStoredVersionsFromKeyValues()
        ' The body maps field names to values given as strings; Id 500 matches versions 1 and 2,
        ' read as Decimal, hence the Decimal literals.
        Assert.Equal({1D, 2D}, Host.Json("Versions/GetVersions?objType=Specification", New Dictionary(Of String, String) From {{"Id", "500"}}).Select(Function(v) v.Value(Of Decimal)))
        ' Two keys narrow the match: description "Cheese block" with status 2 fits only version 1.
        Assert.Equal({1D}, Host.Json("Versions/GetVersions?objType=Specification", New Dictionary(Of String, String) From {{"Description", "Cheese block"}, {"Status", "2"}}).Select(Function(v) v.Value(Of Decimal)))
    End Sub

    <Fact>
    Public Sub ShowsAndRunsCustomActionBarButtons()
        ' Exactly one custom button is expected.
        Assert.Equal({"CancelMethods"}, Host.Json("ActionBar/GetCustomActionBarButtons").Select(Function(b) b("ShortDescription").ToString()))
        ' The button's generic function runs once per selected object (by its id); the changes are saved.
        ' An object that names no known type is passed on as Nothing, like a null one.
        Dim lRun = Host.Json("ActionBar/ExecuteActionBarCustomFunction?aCustomFunctionShortDescription=CancelMethods", {New With {.TypeName = "MethodHeaderDTO", .Id = 1601}, Nothing, New With {.Id = 1602}})
        Assert.True(lRun("TransactionId").Value(Of Long) > 0)
        Assert.Equal({"1601"}, lRun("Result").Select(Function(m) m("Id").ToString()))
        ' Read back through the Method controller after the run: method 1601 is reported as not
        ' allowed for reanalysis.
        Assert.False(Host.Json("Method/ReanalysisAllowed", New With {.Id = 1601}).Value(Of Boolean))
        ' A short description that matches no custom function is refused instead of running
        ' nothing.
        Assert.NotEqual(HttpStatusCode.OK, Host.Send("ActionBar/ExecuteActionBarCustomFunction?aCustomFunctionShortDescription=Nope", {New With {.TypeName = "MethodHeaderDTO", .Id = 1601}}).Status)
    End Sub
End Class
