Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B9: equipment, equipment types, interventions, SOP documents, locations, competences and contacts through the running app.
<Collection("Backend")>
Public Class EquipmentLocationTests
    ''' <summary>
    ''' The one BackendHost shared by every class in the Backend collection, so rows that one test
    ''' saves stay visible to the other tests for the rest of the run.
    ''' </summary>
    Private ReadOnly Host As BackendHost
    ''' <summary>
    ''' xUnit passes the collection fixture in here; this class starts nothing and never disposes
    ''' the host.
    ''' </summary>
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    ''' <summary>
    ''' Turns a JSON array of rows into their Id texts in the order the back end returned them, so
    ''' the assertions below also check row order; a row without an Id throws on ToString.
    ''' </summary>
    Private Shared Function Ids(aRows As JToken) As String()
        Return aRows.Select(Function(r) r("Id").ToString()).ToArray()
    End Function

    ''' <summary>
    ''' Equipment is keyed by id and version together: id 7 exists as version 1, and asking for
    ''' version 9 of the same id fails with 500 instead of giving an empty answer.
    ''' </summary>
    <Fact>
    Public Sub BrowsesEquipment()
        Assert.Equal("Balance BX-200", Host.Json("Equipment/GetFull?id=7&version=1")("Description").ToString())
        ' The filter joins type and description with and, so only equipment 8 of type 3 matches.
        Assert.Equal({"8"}, Ids(Host.Json("Equipment/GetHeaders?$filter=EquipmentType eq 3 and Description eq 'Weighing pan'")))
        ' A filter on attributes reads the headers with their attributes.
        Assert.Equal({"7"}, Ids(Host.Json("Equipment/GetHeaders?$filter=Attributes/any(a: a/Value eq 'calibrated')")))
        ' Child equipment is looked up by the parent's id and version; 7 version 1 has 8 as its
        ' only child.
        Assert.Equal({"8"}, Ids(Host.Json("Equipment/GetChildEquipments?equipmentId=7&equipmentVersion=1")))
        ' A missing version is a business error.
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send("Equipment/GetFull?id=7&version=9").Status)
    End Sub

    <Fact>
    Public Sub CreatesAndEditsEquipment()
        ' GetEmpty returns a template that has never been saved, which shows as a null Id;
        ' Value(Of Decimal?) turns the JSON null into Nothing.
        Dim lEmpty = Host.Json("Equipment/GetEmpty")
        Assert.Null(lEmpty("Id").Value(Of Decimal?))
        ' Categories are compared by description and currencies by Id, both in the order returned.
        Assert.Equal({"Weighing", "Heating"}, Host.Json("Equipment/GetCategory").Select(Function(c) c("Description").ToString()))
        Assert.Equal({"EUR", "USD"}, Ids(Host.Json("Equipment/GetCurrency")))
        lEmpty("Description") = "pH meter"
        ' Submit takes an array of change entries, each with Entity and OriginalEntity; the same
        ' template is passed as both, and entry 0 of the answer is the saved row.
        Dim lSaved = Host.Json("Equipment/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)
        ' After a save the entry comes back without an original, which Value(Of String) reads as
        ' Nothing.
        Assert.Null(lSaved("OriginalEntity").Value(Of String))
        ' The Id is given by the back end on save and replaces the template's null Id.
        Dim lId = lSaved("Entity")("Id").Value(Of Decimal)
        ' A newly saved equipment is read back as version 1.
        Assert.Equal("pH meter", Host.Json($"Equipment/GetFull?id={lId}&version=1")("Description").ToString())
    End Sub

    <Fact>
    Public Sub ReadsEquipmentConstants()
        ' The equipment types are posted as an array, and the answer is one flat string array over
        ' both: type 3's two constants followed by type 4's one.
        Assert.Equal({"Tare", "Drift", "MaxTemperature"}, Host.Json("Equipment/GetEquipmentConstants", {New With {.EquipmentType = 3}, New With {.EquipmentType = 4}}).ToObject(Of String()))
        ' The body is a dummy object because Send only uses POST when a body is given; the
        ' equipment is chosen by the query string alone.
        Assert.Equal({"Tare", "Drift"}, Host.Json("Equipment/GetEquipmentConstantsForEquipment?EquipmentId=7&EquipmentVersion=1", New With {.x = 0}).Select(Function(c) c("Description").ToString()))
        ' Constants are asked for by Id in a posted array; constant 3 has the value 250, read as
        ' text.
        Assert.Equal({"250"}, Host.Json("Equipment/GetConstants", {New With {.Id = 3}}).Select(Function(c) c("Value").ToString()))
        ' No constants asked for is an error.
        Dim lNone = Host.Send("Equipment/GetConstants", New Object() {})
        ' An empty Object() is not Nothing, so Send still POSTs it, as the JSON array [].
        Assert.Equal(HttpStatusCode.InternalServerError, lNone.Status)
        Assert.Contains("No constants provided!", lNone.Body)
    End Sub

    <Fact>
    Public Sub FindsActiveEquipmentForAMethodOrMethodCell()
        ' Both equipments linked to method 41 come back, and the comparison fixes the order 7 then
        ' 8.
        Assert.Equal({"7", "8"}, Ids(Host.Json("Equipment/GetEquipmentsForMethod", New With {.MethodId = 41})))
        ' Narrowing to cell 2 of the same method leaves only 7.
        Assert.Equal({"7"}, Ids(Host.Json("Equipment/GetEquipmentsForMethodCell", New With {.MethodId = 41, .CellId = 2})))
    End Sub

    <Fact>
    Public Sub StartsValidatesAndInvalidatesInterventions()
        ' The units of a custom function are looked up by function name and come back in a Units
        ' array, in order.
        Assert.Equal({"g", "mg"}, Host.Json("Equipment/GetCustomFunctionUnits?functionName=CalibrateBalance")("Units").ToObject(Of String()))
        ' StartIntervention answers a bare JSON string, not an object.
        Assert.Equal("OK", Host.Json("Intervention/StartIntervention", New With {.Description = "Cleaning"}).ToString())
        ' Single fails when no intervention or more than one is described Cleaning, so this
        ' description must stay unique in the shared back end.
        Dim lStarted = Host.Json("Intervention/GetHeaders?$filter=Description eq 'Cleaning'").Single()
        Assert.Equal("Started", lStarted("Status").ToString())
        ' The header row just read is posted back unchanged to validate it.
        Assert.Equal("OK", Host.Json("Equipment/ValidateIntervention", lStarted).ToString())
        ' Interpolating the Id token writes its number straight into the OData filter.
        Assert.Equal("Validated", Host.Json($"Intervention/GetHeaders?$filter=Id eq {lStarted("Id")}").Single()("Status").ToString())
        ' The invalidation answer is not checked, but Json still fails the test on any status
        ' other than 200 or 204.
        Host.Json("Equipment/InvalidateIntervention", lStarted)
        Assert.Equal("Invalidated", Host.Json($"Intervention/GetHeaders?$filter=Id eq {lStarted("Id")}").Single()("Status").ToString())
        ' An unknown intervention gives a 500, not an empty answer.
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send("Equipment/ValidateIntervention", New With {.Id = 999}).Status)
    End Sub

    <Fact>
    Public Sub ListingEquipmentForTheOpenWizardNeedsALicence()
        ' The plural Equipments controller serves the wizard grid; its filter arrives as indexed
        ' query fields together with an empty expression.
        Host.LicenceRefuses("Equipments/Get?filter[0].Field=EquipmentType&filter[0].Value=3&expression=")
    End Sub

    <Fact>
    Public Sub BrowsesCreatesAndSavesEquipmentTypes()
        ' The id goes in the route; the type's constants come back as plain strings, the same two
        ' that the equipment constants lookup gives for type 3.
        Assert.Equal({"Tare", "Drift"}, Host.Json("EquipmentType/GetFull/3")("Constants").ToObject(Of String()))
        ' The text filter ov, paged with skip 0 and take 5, matches only type 4.
        Assert.Equal({"4"}, Ids(Host.Json("EquipmentType/GetEquipmentTypes?filter=ov&skip=0&take=5")))
        Dim lEmpty = Host.Json("EquipmentType/GetEmpty")
        lEmpty("Description") = "Titrator"
        ' The submit answer is ignored; the check below requires exactly one Titrator afterwards.
        Host.Json("EquipmentType/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})
        Assert.Single(Host.Json("EquipmentType/GetHeaders?$filter=Description eq 'Titrator'"))
    End Sub

    <Fact>
    Public Sub ShowsStandardOperatingProcedures()
        ' With aIncludeBinaryData=true the document carries its file content in Data as a string.
        Dim lDocument = Host.Json("SOPDocument/GetSampleSOP?aSampleTypeId=12&aSampleTypeVersion=1&aIncludeBinaryData=true")
        Assert.Equal("SGVsbG8=", lDocument("Data").ToString())
        Dim lWithoutData = Host.Json("SOPDocument/GetMethodSOP?aMethodId=41&aMethodVersion=1&aIncludeBinaryData=false")
        Assert.Equal("SOP weighing", lWithoutData("Description").ToString())
        ' With the flag false Data comes back as JSON null, while the description is still filled
        ' in.
        Assert.Equal(JTokenType.Null, lWithoutData("Data").Type)
        ' Equipment 7 version 1 is linked to the same SOP document as method 41.
        Assert.Equal("SOP weighing", Host.Json("SOPDocument/GetEquipmentSOP?aEquipmentId=7&aEquipmentVersion=1&aIncludeBinaryData=true")("Description").ToString())
        ' Without an SOP there is no document; an unknown object is an error.
        Assert.Equal(JTokenType.Null, Host.Json("SOPDocument/GetMethodSOP?aMethodId=42&aMethodVersion=1&aIncludeBinaryData=true").Type)
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send("SOPDocument/GetEquipmentSOP?aEquipmentId=70&aEquipmentVersion=1&aIncludeBinaryData=true").Status)
    End Sub

    <Fact>
    Public Sub BrowsesLocations()
        ' Locations are read by route id; 31 is a location of type 21.
        Assert.Equal("Fridge 1", Host.Json("Location/GetFull/31")("Description").ToString())
        ' The ne null condition keeps only locations that have a short description.
        Assert.Equal({"31"}, Ids(Host.Json("Location/GetHeaders?$filter=LocationType eq 21 and ShortDescription ne null")))
        ' Cold store is left out because CreatesAndSavesLocations adds it to the shared back end
        ' and xUnit sets no order between tests; the remaining locations must match in the order
        ' returned.
        Assert.Equal({"Dairy supplier", "Fridge 1", "Plant Basel", "Plant Utrecht"}, Host.Json("Location/GetActiveLocations").Select(Function(l) l("Description").ToString()).Where(Function(d) d <> "Cold store"))
        ' The query key is spelt aLocationtype; type 20 lists 30, 32 and 33 here, while
        ' GetFullWithActiveLocations for the same type gives only 30 and 33.
        Assert.Equal({"30", "32", "33"}, Ids(Host.Json("Location/GetLocations?aLocationtype=20")))
    End Sub

    <Fact>
    Public Sub PicksPlantsAndSupplierCompanies()
        ' All three plants are compared by description, in the order returned.
        Assert.Equal({"Plant Antwerp", "Plant Basel", "Plant Utrecht"}, Host.Json("Location/GetPlants").Select(Function(l) l("Description").ToString()))
        ' Filter, skip and take work together: of the plants matching the text plant, skipping two
        ' leaves one.
        Assert.Equal({"Plant Utrecht"}, Host.Json("Location/GetPlants?filter=plant&skip=2&take=5").Select(Function(l) l("Description").ToString()))
        ' The plants of the specification's material; no specification, no plants.
        Assert.Equal({"33", "30"}, Ids(Host.Json("Location/GetSpecificationPlants?aSpecId=500")))
        ' An empty aSpecId gives an empty array, not an error.
        Assert.Empty(Host.Json("Location/GetSpecificationPlants?aSpecId="))
        ' Only location 34 is listed as a company.
        Assert.Equal({"34"}, Ids(Host.Json("Location/GetCompanies")))
    End Sub

    <Fact>
    Public Sub CreatesAndSavesLocations()
        Dim lEmpty = Host.Json("Location/GetEmpty")
        lEmpty("Description") = "Cold store"
        ' LocationType 21 is the storage room type.
        lEmpty("LocationType") = 21
        ' This uses the same change-entry shape as the other Submit calls; entry 0 holds the saved
        ' location.
        Dim lSaved = Host.Json("Location/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)
        Assert.Null(lSaved("OriginalEntity").Value(Of String))
        ' The new Id token is written straight into the route.
        Assert.Equal("Cold store", Host.Json($"Location/GetFull/{lSaved("Entity")("Id")}")("Description").ToString())
    End Sub

    <Fact>
    Public Sub BrowsesLocationTypes()
        Assert.Equal({"20", "21", "22"}, Ids(Host.Json("LocationType/GetHeaders?$filter=Id le 22")))
        ' Cabinet is left out because CreatesAndSavesLocationTypes adds it to the shared back end.
        Assert.Equal({"Plant", "Storage room"}, Host.Json("LocationType/GetActiveLocationTypes").Select(Function(t) t("Description").ToString()).Where(Function(d) d <> "Cabinet"))
        ' The text filter room, paged with skip and take, narrows the active types to 21.
        Assert.Equal({"21"}, Ids(Host.Json("LocationType/GetActiveLocationTypes?filter=room&skip=0&take=5")))
        Assert.Equal("Storage room", Host.Json("LocationType/GetFull/21")("Description").ToString())
        ' The type is read together with its active locations, which sit under Locations.
        Assert.Equal({"30", "33"}, Ids(Host.Json("LocationType/GetFullWithActiveLocations/20")("Locations")))
    End Sub

    ''' <summary>
    ''' JValue.CreateNull() is not Nothing, so the empty-submit check at the end is a POST whose
    ''' body is the JSON literal null.
    ''' </summary>
    <Fact>
    Public Sub CreatesAndSavesLocationTypes()
        Dim lEmpty = Host.Json("LocationType/GetEmpty")
        lEmpty("Description") = "Cabinet"
        ' The new id is taken as a token from entry 0 of the submit answer and is used unchanged
        ' in the route.
        Dim lId = Host.Json("LocationType/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("Id")
        Assert.Equal("Cabinet", Host.Json($"LocationType/GetFull/{lId}")("Description").ToString())
        ' No change set: nothing is saved.
        Assert.Empty(Host.Json("LocationType/Submit", JValue.CreateNull()))
    End Sub

    <Fact>
    Public Sub ShowsTheLocationTypesLinkedToAnObject()
        ' The location types linked to sample type 12 version 1 are 20 and 21, in that order.
        Assert.Equal({"20", "21"}, Ids(Host.Json("LocationType/GetSampleTypeLocations?aSampleTypeId=12&aVersion=1")))
        Assert.Equal({"20"}, Ids(Host.Json("LocationType/GetRequestTemplateLocations?aRequestTemplateId=61&aVersion=1")))
        ' For a single sample or request the rows carry a Location id rather than an Id, so the
        ' first row's Location is read directly.
        Assert.Equal("31", Host.Json("LocationType/GetSampleLocations?aSampleId=3")(0)("Location").ToString())
        Assert.Equal("32", Host.Json("LocationType/GetRequestLocations?aRequestId=101")(0)("Location").ToString())
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsCompetences()
        ' The OData filter is on the short code; only competence 2 has WGH.
        Assert.Equal({"2"}, Ids(Host.Json("Competence/GetHeaders?$filter=ShortDescription eq 'WGH'")))
        Assert.Equal("Weighing", Host.Json("Competence/GetCompetence?id=2")("Description").ToString())
        ' take=2 pages the active competences, and the first page is PIP then WGH.
        Assert.Equal({"PIP", "WGH"}, Host.Json("Competence/GetActiveCompetences?skip=0&take=2").Select(Function(c) c("ShortDescription").ToString()))
        ' GetMoreActiveCompetences adds a text filter to the same skip and take paging.
        Assert.Equal({"2"}, Ids(Host.Json("Competence/GetMoreActiveCompetences?filter=weigh&skip=0&take=5")))
        Dim lEmpty = Host.Json("Competence/GetEmpty")
        lEmpty("ShortDescription") = "TIT"
        ' The saved competence is entry 0 of the answer, and it carries the new Id.
        Dim lSaved = Host.Json("Competence/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)
        Assert.Null(lSaved("OriginalEntity").Value(Of String))
        Assert.Equal("TIT", Host.Json($"Competence/GetCompetence?id={lSaved("Entity")("Id")}")("ShortDescription").ToString())
    End Sub

    <Fact>
    Public Sub ShowsCompetenceTrainings()
        ' Competence 2 is linked to trainings 60 and 61.
        Assert.Equal({"60", "61"}, Ids(Host.Json("Competence/GetCompetenceTrainings?aCompetenceId=2")))
        ' The details for one competence, training and training version form exactly one row.
        Dim lDetails = Host.Json("Competence/GetCompetenceTrainingsDetails?aCompetenceId=2&aTrainingId=60&aTrainingVersion=1").Single()
        ' SampleType and Counter are compared together as texts.
        Assert.Equal({"10", "2"}, {lDetails("SampleType").ToString(), lDetails("Counter").ToString()})
        ' Over all trainings, the details name training 60 only, even though 61 is also linked.
        Assert.Equal({"60"}, Host.Json("Competence/GetCompetenceAllTrainingsDetails?aCompetenceId=2").Select(Function(d) d("Training").ToString()))
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsContacts()
        ' Contacts are read by an Id taken from the query string.
        Assert.Equal("Ann Smith", Host.Json("Contact/GetFull?Id=1")("Name").ToString())
        Dim lEmpty = Host.Json("Contact/GetEmpty")
        lEmpty("Name") = "Bob Jones"
        ' The submit answer is ignored; the lookup by name below must then find exactly one
        ' contact.
        Host.Json("Contact/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})
        Assert.Equal("Bob Jones", Host.Json("Contact/GetHeaders?$filter=Name eq 'Bob Jones'").Single()("Name").ToString())
    End Sub

    <Fact>
    Public Sub ViewsAndUploadsContactImages()
        ' Contact 1 already has a document, read back by route id together with its FileName.
        Assert.Equal("ann.png", Host.Json("Contact/GetDocument/1")("FileName").ToString())
        ' Three bytes are uploaded as the file content.
        Dim lFile As New Net.Http.ByteArrayContent({1, 2, 3})
        ' The part is labelled image/png.
        lFile.Headers.ContentType = New Net.Http.Headers.MediaTypeHeaderValue("image/png")
        ' The multipart content goes through Send unchanged, with the form field named file and a
        ' PNG file name; the body is parsed directly, so its status is not asserted.
        Dim lUploaded = JObject.Parse(Host.Send("Contact/PostFileFromCO", New Net.Http.MultipartFormDataContent From {{lFile, "file", "bob.png"}}).Body)
        ' The uploaded document is found by the returned Id, and its Data holds the uploaded bytes
        ' as text.
        Assert.Equal("AQID", Host.Json($"Contact/GetDocument/{lUploaded("Id")}")("Data").ToString())
        ' A body that is not multipart gives no image.
        Assert.Equal(JTokenType.Null, Host.Json("Contact/PostFileFromCO", New With {.x = 1}).Type)
    End Sub
End Class
