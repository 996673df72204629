Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B11: info field definitions, info profiles, info cards and SCC enquiries through the running app.
<Collection("Backend")>
Public Class InfoTests
    ''' <summary>
    ''' Every request in this class goes through this host. Json reads the reply as JSON. Send
    ''' returns the raw Status and Body, so the tests can check refused calls.
    ''' </summary>
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    ''' <summary>
    ''' Reads the JSON array at aPath and turns the aKey property of each element into a Decimal,
    ''' keeping the server's order. Assert.Equal on the result therefore checks both the members and
    ''' their order; headers with Id 600, 601 and 602 give {600, 601, 602}.
    ''' </summary>
    Private Function Ids(aPath As String, Optional aKey As String = "Id") As List(Of Decimal)
        Return Host.Json(aPath).Select(Function(s) s(aKey).Value(Of Decimal)).ToList()
    End Function

    ''' <summary>
    ''' Wraps one entity and its original in a one-element change array, with Id 0 and operation
    ''' code 2, which is the shape the Submit endpoints here accept. Their reply is also an array,
    ''' so callers index it with (0).
    ''' </summary>
    Private Shared Function Change(aEntity As Object, aOriginal As Object) As Object
        Return {New With {.Id = 0, .Operation = 2, .Entity = aEntity, .OriginalEntity = aOriginal}}
    End Function

    <Fact>
    Public Sub ListsActiveInfoFieldDefinitions()
        ' The first query pages with OData $top. The second query uses take, sort and filter
        ' parameters instead, and its contains filter on "size" within field type 0 must leave
        ' only definition 501.
        Dim lPage = Host.Json("InfoFieldDefinitions/Get?aInfoFieldType=1&$top=10")
        Assert.Equal({500D}, lPage("Value").Select(Function(f) f("Id").Value(Of Decimal)))
        Dim lFiltered = Host.Json("InfoFieldDefinitions/Get?aInfoFieldType=0&take=10&sort[0].field=ShortDescription&filter.logic=and&filter.filters[0].field=ShortDescription&filter.filters[0].operator=contains&filter.filters[0].value=size")
        Assert.Equal({501D}, lFiltered("Value").Select(Function(f) f("Id").Value(Of Decimal)))
    End Sub

    <Fact>
    Public Sub BrowsesInfoProfiles()
        Assert.Equal("Appearance", Host.Json("InfoProfile/GetFull/600?version=1")("ShortDescription").ToString())
        ' Ordering by Id keeps the comparison stable. Id lt 650 keeps out profile 650, which
        ' CreatesVersionsAndEditsInfoProfiles adds, so the result does not depend on the order in
        ' which tests run.
        Assert.Equal({600D, 601D, 602D}, Ids("InfoProfile/GetHeaders?$orderby=Id&$filter=Id lt 650"))
        ' $infoFieldType is a custom query option, not an OData one; only profile 600 should come
        ' back for field type 1.
        Assert.Equal({600D}, Ids("InfoProfile/GetHeaders?$infoFieldType=1"))
        Assert.Equal({600D}, Ids("InfoProfile/GetHeaders?$filter=Attributes/any(a: a/Value eq 'sensory')"))
        Assert.Equal({600D, 601D}, Ids("InfoProfile/GetEtIpHeaders?$orderby=Id&$filter=Id lt 650"))
        ' Of the active type-2 profiles, $skip=1 with $top=1 takes the second one, which must be
        ' 601.
        Assert.Equal({601D}, Host.Json("InfoProfiles/Get?infoFieldType=2&$top=1&$skip=1&filter[0].Field=Active&filter[0].Value=true")("Value").Select(Function(p) p("Id").Value(Of Decimal)))
        ' Send is used instead of Json because this read fails; only the error text in the body is
        ' checked.
        Assert.Contains("InfoProfile 999 version 1 does not exist.", Host.Send("InfoProfile/GetFull/999?version=1").Body)
    End Sub

    <Fact>
    Public Sub CreatesVersionsAndEditsInfoProfiles()
        ' GetEmpty supplies the blank original that a new profile is submitted against, and it
        ' starts at version 1.
        Dim lEmpty = Host.Json("InfoProfile/GetEmpty")
        Assert.Equal(1D, lEmpty("Version").Value(Of Decimal))
        Dim lNew = JObject.FromObject(New With {.Id = 650, .Version = 1, .ShortDescription = "Packaging", .Active = True})
        ' The reply echoes the stored entity, so the new description is read back from element 0.
        Assert.Equal("Packaging", Host.Json("InfoProfile/Submit", Change(lNew, lEmpty))(0)("Entity")("ShortDescription").ToString())
        ' Version 2 is copied from version 1, and only after that does GetEditableVersion return
        ' version 2, so these two calls must stay in this order.
        Assert.Equal(2D, Host.Json("InfoProfile/CreateNewVersion/650?version=1")("Version").Value(Of Decimal))
        Assert.Equal(2D, Host.Json("InfoProfile/GetEditableVersion/650")("Version").Value(Of Decimal))
        ' lNew is changed in place and submitted again. An empty short description must be refused
        ' with 400 and a message that names the field.
        lNew("ShortDescription") = ""
        Dim lRefused = Host.Send("InfoProfile/Submit", Change(lNew, lEmpty))
        Assert.Equal(HttpStatusCode.BadRequest, lRefused.Status)
        Assert.Contains("short description", lRefused.Body)
    End Sub

    <Fact>
    Public Sub TellsWhereAnInfoProfileIsUsed()
        ' GetDependencies answers with a bare number that counts the places using the profile: one
        ' for 600, two for 601 and none for 602.
        Assert.Equal(1D, Host.Json("InfoProfile/GetDependencies/600").Value(Of Decimal))
        Assert.Equal(2D, Host.Json("InfoProfile/GetDependencies/601").Value(Of Decimal))
        Assert.Equal(0D, Host.Json("InfoProfile/GetDependencies/602").Value(Of Decimal))
    End Sub

    <Fact>
    Public Sub OpensCreatesAndEditsEnquiries()
        Dim lEnquiry = Host.Json("Enquiry/GetEnquiry?aEnquiryId=700")
        ' The full read includes field values. The lazy read below returns each card with an empty
        ' InfoFields list.
        Assert.Equal("white", lEnquiry("InfoCards")(0)("InfoFields")(0)("InfoFieldValue").ToString())
        Assert.Empty(Host.Json("Enquiry/GetEnquiryLazy/700")("InfoCards")(0)("InfoFields"))
        ' Creating an enquiry from profile 601 version 1 gives it one card whose only field is
        ' definition 501.
        Dim lNew = Host.Json("Enquiry/CreateEnquiry", New With {.Description = "Cheese enquiry", .Customer = "Bree", .InfoProfiles = {New With {.Id = 601, .Version = 1}}})
        Assert.Equal({501D}, lNew("InfoCards")(0)("InfoFields").Select(Function(f) f("Id").Value(Of Decimal)))
        ' DeepClone leaves lNew untouched as the original, so the change set carries both the old
        ' customer and the new one.
        Dim lChanged = lNew.DeepClone()
        lChanged("Customer") = "Brie"
        Host.Json("Enquiry/Submit", Change(lChanged, lNew))
        ' The enquiry is read back by the Id the server assigned when it was created.
        Assert.Equal("Brie", Host.Json($"Enquiry/GetEnquiry?aEnquiryId={lNew("Id")}")("Customer").ToString())
        Assert.Contains("Enquiry 999 does not exist.", Host.Send("Enquiry/GetEnquiry?aEnquiryId=999").Body)
    End Sub

    <Fact>
    Public Sub LazyLoadsEnquiryInfoCardsAndListsEnquiries()
        ' Lazy loading takes two steps: first the cards of the enquiry, then the fields of one
        ' card, chosen by its node number.
        Assert.Equal({600D}, Ids("EnquiryInfoCards/GetEnquiryInfoCardsLazy?aEnquiryId=700"))
        Assert.Equal({"white", "20"}, Host.Json("EnquiryInfoCards/GetEnquiryInfoFieldsLazy?aEnquiryId=700&aInfoCardNodeNumber=1").Select(Function(f) f("InfoFieldValue").ToString()))
        ' $includeCount adds a Count of all matches next to the page. Single then requires exactly
        ' one enquiry for customer Acme.
        Dim lPage = Host.Json("Enquirys/Get?filter[0].Field=Customer&filter[0].Value=Acme&$top=5&$includeCount=true")
        Assert.Equal(1, lPage("Count").Value(Of Integer))
        Assert.Equal("Yoghurt enquiry", lPage("Value").Single()("Description").ToString())
    End Sub
    <Fact>
    Public Sub BrowsesAndEditsInfoFieldDefinitions()
        ' GetHeaders takes the same custom $infoFieldType option as the profile headers; here it
        ' yields definitions 500 and 502 in Id order.
        Assert.Equal({500D, 502D}, Ids("InfoField/GetHeaders?$infoFieldType=1&$orderby=Id"))
        Assert.Equal({501D}, Ids("InfoField/GetHeaders?$filter=Attributes/any(a: a/Value eq 'logistics')"))
        Assert.Equal("Colour", Host.Json("InfoField/GetHeader/500?version=1")("ShortDescription").ToString())
        Assert.Equal("Colour of the product", Host.Json("InfoField/GetFull/500?version=1")("Description").ToString())
        ' lookupptr selects which value list of field 500 is read: "List" gives white and red, and
        ' the other lookup gives a single value.
        Assert.Equal({"white", "red"}, Host.Json("InfoField/GetValueList/500?version=1&lookupptr=List").Select(Function(v) v("Value").ToString()))
        Assert.Equal({"RAL9010"}, Host.Json("InfoField/GetValueList/500?version=1&lookupptr=RndtIesql").Select(Function(v) v("Value").ToString()))
        Dim lEmpty = Host.Json("InfoField/GetEmpty?type=Full")
        Assert.Equal(1, lEmpty("DisplayType").Value(Of Integer))
        Dim lNew = JObject.FromObject(New With {.Id = 550, .Version = 1, .ShortDescription = "Shelf life", .InfoFieldType = 4, .Active = True})
        ' A null OriginalEntity in the reply shows that this submit of definition 550 was a
        ' creation.
        Assert.Null(Host.Json("InfoField/Submit", Change(lNew, lEmpty))(0)("OriginalEntity").Value(Of String))
        Assert.Equal(2D, Host.Json("InfoField/CreateNewVersion/550?version=1")("Version").Value(Of Decimal))
        Assert.Equal(2D, Host.Json("InfoField/GetEditableVersion/550")("Version").Value(Of Decimal))
        ' A description of a single space must be refused like an empty one. Here only a non-OK
        ' status is required, unlike the 400 asserted for profiles.
        lNew("ShortDescription") = " "
        Dim lRefused = Host.Send("InfoField/Submit", Change(lNew, lEmpty))
        Assert.NotEqual(HttpStatusCode.OK, lRefused.Status)
        Assert.Contains("short description", lRefused.Body)
    End Sub

    <Fact>
    Public Sub MaintainsTheSpecificationGridOfInfoFields()
        ' With no info profile given, both parameters 40 and 41 can be assigned to the grid of
        ' field 503.
        Assert.Equal({40D, 41D}, Host.Json("InfoField/GetAssignableSpecsGrid/503?version=1")("Parameters").Select(Function(p) p("Parameter").Value(Of Decimal)))
        ' With profile 600 version 1 and sequence 2, only parameter 41 remains assignable, while
        ' sequence 3 still gets both, so the result depends on the sequence passed.
        Assert.Equal({41D}, Host.Json("InfoField/GetAssignableSpecsGridSpecial?ieId=503&ieVersion=1&ipId=600&ipVersion=1&sequence=2")("Parameters").Select(Function(p) p("Parameter").Value(Of Decimal)))
        Assert.Equal(2, Host.Json("InfoField/GetAssignableSpecsGridSpecial?ieId=503&ieVersion=1&ipId=600&ipVersion=1&sequence=3")("Parameters").Count())
        Assert.Equal({"pH", "Fat"}, Host.Json("InfoField/GetParametersForSpecGrid/503?version=1").Select(Function(p) p("Description").ToString()))
        ' The specification-side read needs entityVersion, while the requirement-side read below
        ' takes only entityId.
        Assert.Equal({1D, 3D}, Ids("InfoField/GetSpParametersForSpecGridOpSide?icId=600&icNdNr=1&ieId=503&infoFieldNodeNumber=1&entityId=90&entityVersion=1"))
        Assert.Equal({2D}, Ids("InfoField/GetRqParametersForSpecGridOpSide?icId=600&icNdNr=1&ieId=503&infoFieldNodeNumber=1&entityId=100"))
        ' The units come back as a plain string array.
        Assert.Equal({"pH", "-"}, Host.Json("InfoField/GetSpecificationParameterUnits/90?version=1&pr=40").ToObject(Of String()))
        Assert.Equal(70D, Host.Json("InfoField/GetEmptyParameterForSpecGrid/70?paramId=40")("ParameterProfile").Value(Of Decimal))
        ' Field 500 has no specification grid, so the grid read fails with this text.
        Assert.Contains("has no specification grid", Host.Send("InfoField/GetAssignableSpecsGrid/500?version=1").Body)
    End Sub

    <Fact>
    Public Sub ReadsTheDefaultLayoutsOfInfoFields()
        ' The item and header layouts of field 500 are lists of column descriptors, compared here
        ' by their Field names in order.
        Assert.Equal({"Quantity", "Unit"}, Host.Json("InfoField/GetBomItemLayoutOfInfofield/500?version=1").Select(Function(d) d("Field").ToString()))
        Assert.Equal({"Plant"}, Host.Json("InfoField/GetBomHeaderLayoutOfInfofield/500?version=1").Select(Function(d) d("Field").ToString()))
        Assert.Equal(2, Host.Json("InfoField/GetLayoutOfInfofieldComponentList/500?version=1").Count())
        ' The document list layout is returned as a bare id rather than an object.
        Assert.Equal(7D, Host.Json("InfoField/GetLayoutIdOfInfoFieldDocumentList/500?version=1").Value(Of Decimal))
    End Sub

    <Fact>
    Public Sub RunsInfoFieldPostActions()
        ' The whole card is posted, because the post action of field 500 can change other fields
        ' on it.
        Dim lCard = New With {.Id = 600, .InfoCardNodeNumber = 1, .InfoFields = {New With {.Id = 500, .InfoFieldValue = "red"}, New With {.Id = 501, .InfoFieldValue = "20"}}}
        ' Running the post action of field 500 rewrites another field: the element at index 1
        ' (field 501) goes from "20" to "10".
        Assert.Equal("10", Host.Json("InfoField/PostAction?aInfoFieldId=500&aInfoFieldNodeNumber=1", lCard)("InfoFields")(1)("InfoFieldValue").ToString())
        ' The collection variant runs the actions of each listed field. It reports the ids of the
        ' fields they changed, here only 501, together with the updated card.
        Dim lResults = Host.Json("InfoField/ExecutePostActionCollection", New With {.InfoCard = lCard, .InfoFields = {New With {.Id = 500}}})
        Assert.Equal({501D}, lResults("ChangedInfoFields").ToObject(Of Decimal()))
        Assert.Equal("10", lResults("InfoCard")("InfoFields")(1)("InfoFieldValue").ToString())
    End Sub
    <Fact>
    Public Sub AssignsAndRemovesInfoCards()
        Dim lPath = "InfoCard/GetConfiguredInfoProfiles?aId=7100&aVersion=0&aObjectType=Worksheet"
        Assert.Contains(601D, Ids(lPath))
        ' Adding profile 601 returns the new card. Its node number is kept so that the delete
        ' below removes exactly this card.
        Dim lAdded = Host.Json("InfoCard/AddInfoCards?aId=7100&aVersion=0&aObjectType=Worksheet", {New With {.Id = 601, .Version = 1}})("InfoCards").Single()
        Assert.Equal(501D, lAdded("InfoFields").Single()("Id").Value(Of Decimal))
        ' Once its card is on worksheet 7100, profile 601 is no longer offered. Deleting the card,
        ' with object type WorksheetInfoCard and parent 7100, makes it offered again.
        Assert.DoesNotContain(601D, Ids(lPath))
        Host.Json("InfoCard/DeleteInfoCard", New With {.Id = 601, .InfoCardNodeNumber = lAdded("InfoCardNodeNumber").Value(Of Decimal), .ObjectType = "WorksheetInfoCard", .ParentID = 7100})
        Assert.Contains(601D, Ids(lPath))
        ' An unknown object type is refused with a message that quotes it.
        Assert.Contains("Unsupported object type: 'Car'.", Host.Send("InfoCard/GetConfiguredInfoProfiles?aId=1&aVersion=0&aObjectType=Car").Body)
    End Sub

    <Fact>
    Public Sub ViewsAndEditsInfoCardsAndTheirFields()
        Assert.Equal("cold", Host.Json("InfoCard/GetSampleInfoCards/1")(0)("InfoFields")(0)("InfoFieldValue").ToString())
        Assert.Equal({"4 C", "21 days"}, Host.Json("InfoCard/GetInfoFieldsOfInfoCard?aParentId=500&aParentVersion=1&aInfoCardId=60&aInfoCardNode=1&aObjectType=SpecificationInfoCard").Select(Function(f) f("InfoFieldValue").ToString()))
        Dim lPlate = "aParentId=7200&aParentVersion=0&aInfoCardId=601&aInfoCardNode=1&aObjectType=PlateInfoCard"
        ' Saving returns the stored fields, and the read on the next line must give the same value
        ' back.
        Assert.Equal("8", Host.Json($"InfoCard/SaveInfoFieldsOfInfoCard?{lPlate}", {New With {.Id = 501, .InfoFieldValue = "8"}}).Single()("InfoFieldValue").ToString())
        Assert.Equal("8", Host.Json($"InfoCard/GetInfoFieldsOfInfoCard?{lPlate}").Single()("InfoFieldValue").ToString())
        ' The edit below is made on a fresh copy of sample 2 rather than on sample 2 itself.
        Dim lSample = Host.Json("Sample/CopySample/2")("Id").Value(Of Decimal)
        Dim lCard = Host.Json($"InfoCard/AddInfoCards?aId={lSample}&aVersion=0&aObjectType=Sample", {New With {.Id = 600, .Version = 1}})("InfoCards")(0)
        ' ParentID is set on the card because Submit uses it; changing only ParentID further down
        ' changes the outcome.
        lCard("ParentID") = lSample
        Dim lChanged = lCard.DeepClone()
        lChanged("InfoFields")(0)("InfoFieldValue") = "yellow"
        Host.Json("InfoCard/Submit", Change(lChanged, lCard))
        Assert.Equal("yellow", Host.Json($"InfoCard/GetSampleInfoCards/{lSample}")(0)("InfoFields")(0)("InfoFieldValue").ToString())
        ' Sample 3's status and life cycle call for a comment.
        lChanged("ParentID") = 3
        ' lChanged still holds "yellow" and differs from before only in ParentID, so the refusal
        ' comes from sample 3 alone.
        Assert.Contains("requires a comment", Host.Send("InfoCard/Submit", Change(lChanged, lCard)).Body)
    End Sub
End Class
