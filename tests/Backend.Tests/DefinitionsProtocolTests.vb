Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B10: method and parameter definitions, parameter profiles, test plans, conditions, condition sets and protocols through the running app.
<Collection("Backend")>
Public Class DefinitionsProtocolTests
    ''' <summary>
    ''' Passed in by xUnit through the Backend collection, so every test here works on the same
    ''' seeded backend and sees rows other tests have added.
    ''' </summary>
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    ''' <summary>
    ''' Projects one field of each array element to text so whole ordered lists can be compared; a
    ''' missing field yields a null token and ToString then throws.
    ''' </summary>
    Private Shared Function Texts(aRows As JToken, aField As String) As String()
        Return aRows.Select(Function(r) r(aField).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub ListsConditions()
        ' Assert.Equal on arrays compares position by position, so the conditions must come back
        ' in exactly this order.
        Assert.Equal({"25 °C / 60 % RH", "40 °C / 75 % RH"}, Texts(Host.Json("Condition/GetConditions"), "Description"))
    End Sub

    <Fact>
    Public Sub BrowsesCreatesAndEditsConditionSets()
        Assert.Contains("Accelerated", Texts(Host.Json("ConditionSet/GetHeaders"), "Description"))
        ' The full condition set lists its conditions as ids; set 1 holds condition 1 only.
        Assert.Equal({"1"}, Host.Json("ConditionSet/GetFull?id=1")("Conditions").ToObject(Of String()))
        Dim lEmpty = Host.Json("ConditionSet/GetEmpty")
        lEmpty("Description") = "Photostability"
        ' Submit takes an array of Entity/OriginalEntity pairs and answers an array; the empty
        ' template goes in as both halves and the first answer is read.
        Dim lSaved = Host.Json("ConditionSet/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)
        Assert.Null(lSaved("OriginalEntity").Value(Of String))
        ' Reading back by the Id the server assigned proves the new description was stored, not
        ' just echoed.
        Assert.Equal("Photostability", Host.Json($"ConditionSet/GetFull?id={lSaved("Entity")("Id")}")("Description").ToString())
        ' An unknown condition set is a business error.
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send("ConditionSet/GetFull?id=99").Status)
    End Sub

    <Fact>
    Public Sub BrowsesVersionsAndEditsProtocols()
        Assert.Contains("Stability 6 months", Texts(Host.Json("Protocol/GetHeaders"), "Description"))
        ' Protocol 1 version 1 has two time points, the same two that head the matrix in
        ' ShowsAProtocolMatrix.
        Assert.Equal(2, Host.Json("Protocol/GetFull?id=1&version=1")("TimePoints").Count())
        Dim lEmpty = Host.Json("Protocol/GetEmpty")
        lEmpty("Description") = "Stability 12 months"
        Dim lId = Host.Json("Protocol/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("Id").Value(Of Decimal)
        ' A new version made from version 1 is numbered 2, and the next line shows it becomes the
        ' editable one.
        Assert.Equal("2", Host.Json($"Protocol/CreateNewVersion?id={lId}&version=1")("Version").ToString())
        Assert.Equal("2", Host.Json($"Protocol/GetEditableVersion?id={lId}")("Version").ToString())
        ' Version 1 still answers with the submitted description after version 2 exists.
        Assert.Equal("Stability 12 months", Host.Json($"Protocol/GetFull?id={lId}&version=1")("Description").ToString())
        ' Listing protocols needs a licence.
        Host.LicenceRefuses("Protocols/Get?filter[0].Field=Description&filter[0].Value=x")
    End Sub

    <Fact>
    Public Sub ShowsAProtocolMatrix()
        ' The matrix header lists the time points in order, T0 then T3M.
        Assert.Equal({"T0", "T3M"}, Texts(Host.Json("Protocol/GetMatrixHeader?id=1&version=1"), "Description"))
        ' Each matrix row is a condition set with one property per time point description, so the
        ' header texts double as column keys.
        Dim lMatrix = Host.Json("Protocol/GetMatrix?id=1&version=1")
        Assert.Equal({"Accelerated", "Long term"}, Texts(lMatrix, "ConditionSet"))
        ' Row 0, Accelerated, holds 1 under T0 and 2 under T3M.
        Assert.Equal({"1", "2"}, {lMatrix(0)("T0").ToString(), lMatrix(0)("T3M").ToString()})
    End Sub
    ''' <summary>
    ''' Query for profile 61 version 1 in context 0 with all five keys empty; tests swap "=61" or
    ''' "aContext=0" to aim it at another profile or context, and only the profile id contains
    ''' "=61".
    ''' </summary>
    Private Const Profile As String = "aParameterProfileId=61&aParameterProfileVersion=1&aContext=0&aKey1=&aKey2=&aKey3=&aKey4=&aKey5="

    <Fact>
    Public Sub BrowsesParameterDefinitions()
        ' Ids up to 53 come back in id order: 51 pH, 52 Moisture, 53 Colour (old), as the single
        ' lookups below confirm.
        Assert.Equal({"pH", "Moisture", "Colour (old)"}, Texts(Host.Json("ParameterDefinition/GetHeaders?$filter=Id le 53"), "ShortDescription"))
        ' The any() filter matches on attribute values; only 51 carries "critical", the attribute
        ' listed again at the GetParameterDefinitionAttributes check.
        Assert.Equal({"51"}, Texts(Host.Json("ParameterDefinition/GetHeaders?$filter=Attributes/any(a: a/Value eq 'critical')"), "Id"))
        ' Definition 53, Colour (old), must be absent from the active list.
        Assert.DoesNotContain("53", Texts(Host.Json("ParameterDefinition/GetActiveParameters"), "Id"))
        Assert.Equal("Moisture", Host.Json("ParameterDefinition/GetFull?id=52&version=1")("ShortDescription").ToString())
        Assert.Equal("pH", Host.Json("ParameterDefinition/GetParameterDefinitionHeader?aParameterDefinitionId=51&aParameterDefinitionVersion=1")("ShortDescription").ToString())
        Assert.Contains("Colour (old)", Texts(Host.Json("ParameterDefinition/GetParameterDefinitionsFull"), "ShortDescription"))
        Assert.Equal({"critical"}, Texts(Host.Json("ParameterDefinition/GetParameterDefinitionAttributes?aParameterDefinitionId=51&aParameterDefinitionVersion=1"), "Value"))
        ' Parameter 51 is assigned method 42, Potentiometry, the header looked up in
        ' PicksMethodDefinitionsForAParameterOrSampleType.
        Assert.Equal({"Potentiometry"}, Texts(Host.Json("ParameterDefinition/GetAssignedMethodDefinitions?id=51&version=1"), "ShortDescription"))
        ' The grid list pages the filtered rows.
        Dim lPage = Host.Json("ParameterDefinitions/Get?filter[0].Field=Active&filter[0].Value=true&$orderby=ShortDescription&$top=1")
        ' Colour (old) would sort before Moisture, so getting Moisture as the single first row
        ' proves the Active filter dropped it before paging.
        Assert.Equal({"Moisture"}, Texts(lPage("Value"), "ShortDescription"))
    End Sub

    <Fact>
    Public Sub PicksParameterDefinitionsOfAProfile()
        ' The profile picker starts with three fixed entries, <Current>, <Any> and /, before the
        ' profile's real definitions.
        Assert.Equal({"<Current>", "<Any>", "/", "pH"}, Texts(Host.Json("ParameterDefinition/GetParameterDefinitionsHeader?aParameterProfileId=61"), "ShortDescription"))
        ' In context 0, profile 61's full list holds definition 51 and nothing else.
        Assert.Equal({"51"}, Texts(Host.Json("ParameterDefinition/GetParameterDefinitionsFull?" & Profile), "Id"))
        ' The plain list leaves out 51, the definition the profile already holds.
        Assert.DoesNotContain("51", Texts(Host.Json("ParameterDefinition/GetParameterDefinitions?" & Profile), "Parameter"))
        ' The parameter's own row is left out of its specifications.
        Assert.Equal({"6.5 - 7.5"}, Texts(Host.Json("ParameterDefinition/GetSpecsLazy?aParameterProfile=61&aParameterProfileVersion=1&aParameterDefinition=51&aSequence=1&aContext=0&aContextKey1=&aContextKey2=&aContextKey3=&aContextKey4=&aContextKey5="), "Description"))
        ' Another context has no such profile.
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send(("ParameterDefinition/GetParameterDefinitionsFull?" & Profile).Replace("aContext=0", "aContext=3")).Status)
    End Sub

    <Fact>
    Public Sub CreatesVersionsAndEditsParameterDefinitions()
        ' The first calculation method offered is Average.
        Assert.Equal("Average", Host.Json("ParameterDefinition/GetParameterCalculationMethods")(0)("Value").ToString())
        Dim lEmpty = Host.Json("ParameterDefinition/GetEmpty")
        lEmpty("ShortDescription") = "Viscosity"
        Dim lId = Host.Json("ParameterDefinition/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("Id").Value(Of Decimal)
        Dim lProfile = Host.Json("ParameterProfile/GetEmpty")
        ' The new profile gets a single row pointing at the new definition at sequence 1, so the
        ' definition is assigned before its new version is made.
        lProfile("ParameterDefinitions") = JArray.FromObject({New With {.ParameterDefinition = lId, .Sequence = 1}})
        Dim lProfileId = Host.Json("ParameterProfile/Submit", {New With {.Entity = lProfile, .OriginalEntity = lProfile}})(0)("Entity")("Id").Value(Of Decimal)
        ' The versioning is done after the profile exists, which is what lets the next check see
        ' the assigned definition move to version 2.
        Assert.Equal("2", Host.Json($"ParameterDefinition/CreateNewVersion?id={lId}&version=1")("Version").ToString())
        ' The profile's full list holds the assigned definition once, in its new version.
        Assert.Equal({"2"}, Texts(Host.Json("ParameterDefinition/GetParameterDefinitionsFull?" & Profile.Replace("=61", $"={lProfileId}")), "Version"))
        ' The editable version keeps the submitted description.
        Assert.Equal("Viscosity", Host.Json($"ParameterDefinition/GetEditableVersion?id={lId}")("ShortDescription").ToString())
        ' The pickers list it once.
        Assert.Single(Texts(Host.Json("ParameterDefinition/GetParameterDefinitionsHeader?aParameterProfileId="), "ShortDescription"), Function(d) d = "Viscosity")
        ' Profile 61 does not hold the new definition, so the plain list must show its id exactly
        ' once even though it now has two versions.
        Assert.Single(Texts(Host.Json("ParameterDefinition/GetParameterDefinitions?" & Profile), "Parameter"), Function(d) d = lId.ToString())
    End Sub
    <Fact>
    Public Sub BrowsesMethodDefinitions()
        Assert.Equal("Karl Fischer titration", Host.Json("MethodDefinition/GetFull?id=41&version=1")("ShortDescription").ToString())
        Assert.Equal({"42"}, Texts(Host.Json("MethodDefinition/GetHeaders?$filter=ShortDescription eq 'Potentiometry'"), "Id"))
        ' Only definitions with id at most 42 are asked for, so the active headers are exactly 41
        ' and 42 in order.
        Assert.Equal({"41", "42"}, Texts(Host.Json("MethodDefinition/GetActiveHeaders?$filter=Id le 42"), "Id"))
        ' Of the change set ids 42 and 99, only 42 comes back; the unknown id is dropped rather
        ' than failing the call.
        Assert.Equal({"42"}, Texts(Host.Json("MethodDefinition/GetFilteredHeaders?aChangeSet[0]=42&aChangeSet[1]=99"), "Id"))
    End Sub

    <Fact>
    Public Sub CreatesVersionsAndEditsMethodDefinitions()
        Dim lEmpty = Host.Json("MethodDefinition/GetEmpty")
        lEmpty("ShortDescription") = "Loss on drying"
        Dim lId = Host.Json("MethodDefinition/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("Id").Value(Of Decimal)
        ' Version 1 of the new method definition yields version 2.
        Assert.Equal("2", Host.Json($"MethodDefinition/CreateNewVersion?id={lId}&version=1")("Version").ToString())
        Assert.Equal("Loss on drying", Host.Json($"MethodDefinition/GetEditableVersion?id={lId}")("ShortDescription").ToString())
        ' The pickers list it once.
        Assert.Single(Texts(Host.Json("MethodDefinition/GetMethodDefinitions?aParameterDefinitionId=52&aParameterDefinitionVersion=1"), "MethodId"), Function(m) m = lId.ToString())
        Dim lParameter = Host.Json("ParameterDefinition/GetEmpty")
        ' The new parameter lists the new method as its only method definition; New JArray wraps
        ' the Decimal id as a single element.
        lParameter("ShortDescription") = "Water content" : lParameter("MethodDefinitions") = New JArray(lId)
        Dim lParameterId = Host.Json("ParameterDefinition/Submit", {New With {.Entity = lParameter, .OriginalEntity = lParameter}})(0)("Entity")("Id").Value(Of Decimal)
        ' With the version left empty, the picker gives the two fixed entries followed by the one
        ' assigned method.
        Assert.Equal({"<Current>", "<Any>", "Loss on drying"}, Texts(Host.Json($"MethodDefinition/GetMethodDefinitionsHeader?aParameterDefinitionId={lParameterId}&aParameterDefinitionVersion="), "ShortDescription"))
    End Sub

    <Fact>
    Public Sub PicksMethodDefinitionsForAParameterOrSampleType()
        ' Parameter 51 has one assigned method, Potentiometry, after the two fixed entries.
        Assert.Equal({"<Current>", "<Any>", "Potentiometry"}, Texts(Host.Json("MethodDefinition/GetMethodDefinitionsHeader?aParameterDefinitionId=51&aParameterDefinitionVersion="), "ShortDescription"))
        ' Parameter 52 version 1 has method 41, Karl Fischer titration, in its full list, while
        ' the plain list on the next line must leave 41 out.
        Assert.Equal({"41"}, Texts(Host.Json("MethodDefinition/GetMethodDefinitionsFull?aParameterDefinitionId=52&aParameterDefinitionVersion=1"), "Id"))
        Assert.DoesNotContain("41", Texts(Host.Json("MethodDefinition/GetMethodDefinitions?aParameterDefinitionId=52&aParameterDefinitionVersion=1"), "MethodId"))
        ' A tablet's profile lists pH, which is measured by potentiometry.
        Assert.Equal({"Potentiometry"}, Texts(Host.Json("MethodDefinition/GetSampleTypeMethodDefinition?aSampleTypeId=14&aSampleTypeVersion=1"), "ShortDescription"))
        Assert.Equal("Potentiometry", Host.Json("MethodDefinition/GetMethodDefinitionHeader?aMethodDefinitionId=42&aMethodDefinitionVersion=1")("ShortDescription").ToString())
    End Sub

    <Fact>
    Public Sub LooksUpMethodCellsPropertiesAndComponents()
        ' Method 41 version 1 has four cells, ids 1 to 4 in order.
        Assert.Equal({"1", "2", "3", "4"}, Texts(Host.Json("MethodDefinition/GetMethodMethodCells?aMethodId=41&aVersion=1"), "CellId"))
        Assert.Contains("Weight after", Texts(Host.Json("MethodDefinition/GetMethodCells"), "ShortDescription"))
        Assert.Contains("Appearance", Host.Json("MethodDefinition/GetMethodCellsShortDesc").ToObject(Of String()))
        ' Index 4 is the fifth method property, so this check depends on the order of the list.
        Assert.Equal("PlanningUser", Host.Json("MethodDefinition/GetMethodProperties")(4)("Value").ToString())
        ' The equipment type ids 3 and 4 go in the body; the only component assignable to them is
        ' Water.
        Assert.Equal({"Water"}, Texts(Host.Json("MethodDefinition/GetAssignableComponents", New With {.EquipmentTypeIds = {3, 4}}), "Description"))
    End Sub
    <Fact>
    Public Sub BrowsesAndEditsParameterProfiles()
        ' Context 0 with five empty keys, appended to each profile call and switched to context=1
        ' in the last check.
        Const Keys As String = "context=0&key1=&key2=&key3=&key4=&key5="
        Assert.Equal({"61"}, Texts(Host.Json("ParameterProfile/GetHeaders?$filter=Attributes/any(a: a/Value eq 'release')"), "Id"))
        ' The header rows carry no ParameterDefinitions value; only the full reads further down
        ' fill it in.
        Assert.Null(Host.Json("ParameterProfile/GetHeaders?$filter=Id eq 61")(0)("ParameterDefinitions").Value(Of String))
        ' Take(3) checks only the three fixed entries that lead the list.
        Assert.Equal({"<Current>", "<Any>", "/"}, Texts(Host.Json("ParameterProfile/GetParameterProfileHeaders"), "ShortDescription").Take(3))
        Assert.DoesNotContain("Tablet stability", Texts(Host.Json("ParameterProfile/GetUniqueHeaders"), "ShortDescription"))
        ' Tablet stability is missing from the unique headers but present in the full list.
        Assert.Contains("Tablet stability", Texts(Host.Json("ParameterProfile/GetParameterProfilesFull"), "ShortDescription"))
        ' Single picks profile 61 from the list; its first row points at definition 51.
        Assert.Equal("51", Host.Json("ParameterProfile/GetParameterProfilesParameterDefinitions").Single(Function(p) p("Id").ToString() = "61")("ParameterDefinitions")(0)("ParameterDefinition").ToString())
        ' Row seq=1 of profile 61 carries the specification 6.5 - 7.5, the same text GetSpecsLazy
        ' returned for definition 51.
        Assert.Equal("6.5 - 7.5", Host.Json("ParameterProfile/GetParameterProfileParameterDefinitionFull?ppid=61&ppversion=1&" & Keys & "&seq=1")("Specs")(0)("Description").ToString())
        Assert.Equal("Release tests", Host.Json("ParameterProfile/GetFull?ppid=61&ppversion=1&" & Keys)("ShortDescription").ToString())
        Dim lEmpty = Host.Json("ParameterProfile/GetEmpty")
        lEmpty("ShortDescription") = "In-process tests"
        Dim lId = Host.Json("ParameterProfile/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("Id").Value(Of Decimal)
        ' The keys follow the id and version, so the new profile is versioned in context 0.
        Assert.Equal("2", Host.Json($"ParameterProfile/CreateNewVersion?id={lId}&version=1&" & Keys)("Version").ToString())
        Assert.Equal("In-process tests", Host.Json($"ParameterProfile/GetEditableVersion?id={lId}&" & Keys)("ShortDescription").ToString())
        ' The profile is kept per context: in another one it does not exist.
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send($"ParameterProfile/GetEditableVersion?id={lId}&" & Keys.Replace("context=0", "context=1")).Status)
    End Sub

    <Fact>
    Public Sub ListsAndReadsTheParameterProfilesOfASampleType()
        ' The task filter keeps profiles whose short description starts with Release for id 5; the
        ' rows report profile 61 as ParameterGroup and give 5 back as SampleId.
        Dim lGroups = Host.Json("ParameterProfile/GetMixedParameterProfiles?id=5&taskfilters[0].Field=ShortDescription&taskfilters[0].Operator=startswith&taskfilters[0].Value=Release")
        Assert.Equal({"61"}, Texts(lGroups, "ParameterGroup"))
        Assert.Equal("5", lGroups(0)("SampleId").ToString())
        ' Sample type 14 version 1 lists one profile, Release tests.
        Assert.Equal({"Release tests"}, Texts(Host.Json("ParameterProfile/GetParameterProfilesFull?aSampleTypeId=14&aSampleTypeVersion=1"), "ShortDescription"))
        ' Profile 62 is found in context 1 keyed by sample type 14 version 1, with the remaining
        ' keys 0.
        Assert.Equal("Tablet stability", Host.Json("ParameterProfile/GetParameterProfileHeader?aParameterProfileId=62&aParameterProfileVersion=1&aContext=1&aKey1=14&aKey2=1&aKey3=0&aKey4=0&aKey5=0")("ShortDescription").ToString())
    End Sub
    <Fact>
    Public Sub ViewsAndAssignsATestPlan()
        ' Every test plan call here targets sample 5 through the type and args query.
        Const Target As String = "?type=Sample&args=5"
        Dim lProfile = Host.Json("TestPlan/GetTestPlanParameterProfiles" & Target, New With {.x = 0}).Single(Function(i) i("Id").ToString() = "61")
        ' Before assignment, profile 61 is reported as not assigned.
        Assert.False(lProfile("Assigned").Value(Of Boolean))
        ' The profile row itself is posted back to list its parameters; exactly one comes back,
        ' pH.
        Dim lParameter = Host.Json("TestPlan/GetTestPlanParameterDefinitions" & Target, lProfile).Single()
        Assert.Equal("pH", lParameter("ShortDescription").ToString())
        ' The parameter row, posted back the same way, lists its methods.
        Assert.Equal({"Potentiometry"}, Texts(Host.Json("TestPlan/GetTestPlanMethodDefinitions" & Target, lParameter), "ShortDescription"))
        ' Assigning posts the profile and parameter rows together; the answer body is an empty
        ' JSON string, two quote characters.
        Assert.Equal("""""", Host.Send("TestPlan/AssignTestPlan" & Target, {lProfile, lParameter}).Body)
        ' The filter on ItemType keeps only parameter rows of the plan, which must now hold pH.
        Assert.Equal({"pH"}, Texts(Host.Json("TestPlan/GetFull" & Target & "&$filter=ItemType eq 'ParameterDefinition'"), "ShortDescription"))
        ' Re-reading the profiles now shows 61 as assigned.
        Assert.True(Host.Json("TestPlan/GetTestPlanParameterProfiles" & Target, New With {.x = 0}).Single(Function(i) i("Id").ToString() = "61")("Assigned").Value(Of Boolean))
        ' Another object's test plan stays empty.
        Assert.Empty(Host.Json("TestPlan/GetFull?type=Request&args=5"))
    End Sub
    <Fact>
    Public Sub ReadsParameterSpecificationSets()
        ' Copying profile 61 version 1 into a specification set gives exactly one row.
        Dim lCopy = Host.Json("ParameterSpecSet/GetSpecSetCopyOfParameterProfile?id=61&version=1").Single()
        Assert.Equal({"pH", "6.5 - 7.5", "51"}, {lCopy("Item").ToString(), lCopy("Value").ToString(), lCopy("ParameterDefinition").ToString()})
        ' Base query for parameter 51 version 1 at nodes 1 and 2; the entity part is appended per
        ' check.
        Const Parameter As String = "ParameterSpecSet/GetSpecSetFromParameter?aIcNode=1&aIiNode=2&aParamId=51&aParamVersion=1"
        ' With an entity version the set is a specification's, without one a request's.
        Assert.Equal("6.8 - 7.2", Host.Json(Parameter & "&aEntity=100&aEntityVersion=1")("Specs")(0)("Value").ToString())
        Assert.Equal("6.0 - 8.0", Host.Json(Parameter & "&aEntity=200")("Specs")(0)("Value").ToString())
        ' Entity 100 without a version is looked up on the request side, where it does not exist,
        ' so the call fails.
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send(Parameter & "&aEntity=100").Status)
    End Sub
End Class
