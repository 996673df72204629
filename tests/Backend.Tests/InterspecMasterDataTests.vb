Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B6: Interspec master data (regulations, component groups and functions, synonyms, allergens, specification types, components, frames) through the running app.
<Collection("Backend")>
Public Class InterspecMasterDataTests
    ''' <summary>
    ''' Every request in this class goes through this host. Json reads the reply as JSON, and Send
    ''' returns the raw Status and Body.
    ''' </summary>
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    ' GetEmpty gives a new object without id; Submit stores it with a new id and then stores an edit of it; GetFull and GetHeaders read it back.
    Private Function CreatesEditsAndReads(aController As String, aDescription As String, Optional aHeaders As String = "GetHeaders") As Decimal
        ' Value(Of Decimal?) reads a null Id as Nothing instead of throwing, so Assert.Null can
        ' check that GetEmpty assigns no id.
        Assert.Null(Host.Json($"{aController}/GetEmpty")("Id").Value(Of Decimal?))
        ' An entity without an Id and an original with Id 0 make the server insert a new record.
        ' The first element of the reply holds the stored entity with its new Id.
        Dim lSaved = Host.Json($"{aController}/Submit", {New With {.Entity = New With {.Description = "draft"}, .OriginalEntity = New With {.Id = 0}}})(0)
        Assert.Null(lSaved("OriginalEntity").Value(Of String))
        Dim lId = lSaved("Entity")("Id").Value(Of Decimal)
        ' The stored entity becomes the original of the second submit, so this submit updates the
        ' same record.
        Host.Json($"{aController}/Submit", {New With {.Entity = New With {.Id = lId, .Description = aDescription}, .OriginalEntity = lSaved("Entity")}})
        Assert.Equal(aDescription, Host.Json($"{aController}/GetFull/{lId}")("Description").ToString())
        ' Single requires the description to match exactly one header. aHeaders lets Allergen and
        ' ComponentFunction use their own list endpoints here.
        Assert.Equal(lId, Host.Json($"{aController}/{aHeaders}?$filter=Description eq '{aDescription}'").Single()("Id").Value(Of Decimal))
        Return lId
    End Function

    <Fact>
    Public Sub BrowsesAndEditsRegulations()
        CreatesEditsAndReads("Regulation", "EU 1169/2011")
    End Sub

    <Fact>
    Public Sub BrowsesCreatesAndSavesComponentGroups()
        Dim lId = CreatesEditsAndReads("ComponentGroup", "Sweeteners")
        ' The group with the highest Id is expected to be the one just created.
        Assert.Contains(Host.Json("ComponentGroup/GetGroups?$orderby=Id desc&$top=1"), Function(g) g("Id").Value(Of Decimal) = lId)
    End Sub

    <Fact>
    Public Sub BrowsesCreatesAndEditsSynonyms()
        CreatesEditsAndReads("Synonym", "Saccharose")
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsSpecificationTypes()
        CreatesEditsAndReads("SpecificationType", "Raw material")
        ' No change set: nothing is saved.
        Assert.Empty(Host.Json("SpecificationType/Submit", JValue.CreateNull()))
    End Sub

    <Fact>
    Public Sub BrowsesCreatesAndEditsAllergens()
        ' The allergen is read back through GetAllergens and is then also looked for in the plain
        ' header list.
        Dim lId = CreatesEditsAndReads("Allergen", "Peanut", "GetAllergens")
        Assert.Contains(Host.Json("Allergen/GetHeaders"), Function(a) a("Id").Value(Of Decimal) = lId)
        ' The filtered list searches the description and pages by skip and take.
        Host.Json("Allergen/Submit", {New With {.Entity = New With {.Description = "Peanut oil"}, .OriginalEntity = New With {.Id = 0}}})
        ' The filter ignores case, so PEANUT and peanut both match both allergens. With skip=1,
        ' the first of the two matches is dropped.
        Assert.Equal({"Peanut", "Peanut oil"}, Host.Json("Allergen/GetAllergens?filter=PEANUT&skip=0&take=5").Select(Function(a) a("Description").ToString()))
        Assert.Equal({"Peanut oil"}, Host.Json("Allergen/GetAllergens?filter=peanut&skip=1&take=5").Select(Function(a) a("Description").ToString()))
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsComponentFunctions()
        Dim lId = CreatesEditsAndReads("ComponentFunction", "Emulsifier", "GetFunctions")
        Assert.Contains(Host.Json("ComponentFunction/GetHeaders"), Function(f) f("Id").Value(Of Decimal) = lId)
    End Sub

    <Fact>
    Public Sub BrowsesFrames()
        ' A filter on Attributes runs on the query with attributes; the other query leaves them out.
        Assert.Equal({"1", "3"}, Host.Json("Frame/GetHeaders?$filter=Attributes/any(a:a/Value eq 'food') and Version eq 1&$orderby=Id").Select(Function(f) f("Id").ToString()))
        ' This query has no Attributes filter, so the frame comes back with an empty Attributes
        ' list.
        Assert.Empty(Host.Json("Frame/GetHeaders?$filter=Id eq 1").Single()("Attributes"))
        ' Frame 2 exists per context, and context 2 selects the plant B variant.
        Assert.Equal("Dairy products, plant B", Host.Json("Frame/GetFull?id=2&version=1&context=2")("Description").ToString())
        Assert.Equal(3, Host.Json("Frame/GetFrameInfo?frameValue=FR-BAKERY")("Id").Value(Of Integer))
        ' GetFrameContexts lists every context that a frame value has, here 1 and 2.
        Assert.Equal({1, 2}, Host.Json("Frame/GetFrameContexts?frameValue=FR-DAIRY")("Contexts").ToObject(Of Integer()))
    End Sub

    <Fact>
    Public Sub CreatesVersionsAndEditsFrames()
        Assert.Equal(1, Host.Json("Frame/GetEmpty")("Version").Value(Of Integer))
        ' Version 2 is copied from frame 3 version 1 in context 1. It starts inactive and keeps
        ' the old description.
        Dim lNew = Host.Json("Frame/CreateNewVersion?id=3&version=1&context=1")
        Assert.Equal({"2", "False", "Bakery products"}, {lNew("Version").ToString(), lNew("Active").ToString(), lNew("Description").ToString()})
        Assert.Equal(2, Host.Json("Frame/GetEditableVersion?id=3&context=1")("Version").Value(Of Integer))
        ' CType to JObject allows the description to be set by key, and the clone leaves lNew
        ' unchanged for use as the original.
        Dim lEdited = CType(lNew.DeepClone(), JObject)
        lEdited("Description") = "Bakery and pastry"
        Host.Json("Frame/Submit", {New With {.Entity = lEdited, .OriginalEntity = lNew}})
        ' Editing version 2 must leave version 1 as it was, as the next read checks.
        Assert.Equal("Bakery and pastry", Host.Json("Frame/GetFull?id=3&version=2&context=1")("Description").ToString())
        Assert.Equal("Bakery products", Host.Json("Frame/GetFull?id=3&version=1&context=1")("Description").ToString())
    End Sub

    <Fact>
    Public Sub ListsFrameHeaders()
        ' Count covers both FR-DAIRY frames while take=1 returns only one. Context desc puts the
        ' plant B frame first.
        Dim lPage = Host.Json("Frames/Get?filter[0].Field=ShortDescription&filter[0].Value=FR-DAIRY&$orderby=Context desc&take=1")
        Assert.Equal(2, lPage("Count").Value(Of Integer))
        Assert.Equal("Dairy products, plant B", lPage("Value").Single()("Description").ToString())
        ' This list endpoint leaves Attributes null, whereas GetHeaders returns an empty list.
        Assert.Null(lPage("Value")(0)("Attributes"))
    End Sub

    <Fact>
    Public Sub BrowsesComponents()
        Assert.Equal({"CHOC", "COCOA"}, Host.Json("SpecificationComponent/GetHeaders?$filter=startswith(ShortDescription,'C')").Select(Function(c) c("ShortDescription").ToString()))
        ' Count 2 includes every component whose description contains "milk". ShortDescription
        ' desc makes MILK-POWDER the single row returned.
        Dim lPage = Host.Json("SpecificationComponent/Get?filter[0].Field=Description&filter[0].Operator=contains&filter[0].Value=milk&$orderby=ShortDescription desc&take=1")
        Assert.Equal({"2", "MILK-POWDER"}, {lPage("Count").ToString(), lPage("Value").Single()("ShortDescription").ToString()})
        ' GetFull includes the composition, which has three rows for component 4.
        Assert.Equal(3, Host.Json("SpecificationComponent/GetFull?id=4&version=1")("Composition").Count())
    End Sub

    <Fact>
    Public Sub CreatesVersionsAndEditsComponents()
        Assert.Equal(1, Host.Json("SpecificationComponent/GetEmpty")("Version").Value(Of Integer))
        ' Version 2 is copied from component 2 version 1 and starts inactive. The edit below must
        ' leave version 1 ("Sugar") unchanged.
        Dim lNew = Host.Json("SpecificationComponent/CreateNewVersion?id=2&version=1")
        Assert.Equal({"2", "False"}, {lNew("Version").ToString(), lNew("Active").ToString()})
        Assert.Equal(2, Host.Json("SpecificationComponent/GetEditableVersion?id=2")("Version").Value(Of Integer))
        Dim lEdited = CType(lNew.DeepClone(), JObject)
        lEdited("Description") = "Cane sugar"
        Host.Json("SpecificationComponent/Submit", {New With {.Entity = lEdited, .OriginalEntity = lNew}})
        Assert.Equal("Cane sugar", Host.Json("SpecificationComponent/GetFull?id=2&version=2")("Description").ToString())
        Assert.Equal("Sugar", Host.Json("SpecificationComponent/GetFull?id=2&version=1")("Description").ToString())
    End Sub

    <Fact>
    Public Sub PicksComponentsToAdd()
        ' The current versions of the picked components, less the parent they are added to.
        Dim lPicked = Host.Json("SpecificationComponent/GetComponentsToAdd?parent=4&aObjectType=Sample", {New With {.Id = 1}, New With {.Id = 4}, New With {.Id = 3}})
        ' Of ids 1, 4 and 3, the parent 4 is dropped, leaving COCOA and MILK-POWDER in this order.
        Assert.Equal({"COCOA", "MILK-POWDER"}, lPicked.Select(Function(c) c("ShortDescription").ToString()))
    End Sub

    <Fact>
    Public Sub ExplodesAndReconstitutesComponents()
        Dim lList = New With {.Component = 4, .Components = {New With {.Component = 4, .Quantity = 50}, New With {.Component = 2, .Quantity = 50}}}
        Dim lExploded = Host.Json("SpecificationComponent/ExplodeComponent", lList)("Components")
        ' Each row is formatted as short description, quantity rounded to a whole number, and
        ' parent. The 50 of component 4 splits into rows of 15, 25 and 10 with parent 4, and the
        ' second row stays at 50 with an empty description and parent.
        Assert.Equal({"COCOA:15:4", "SUGAR:25:4", "MILK-POWDER:10:4", ":50:"}, lExploded.Select(Function(r) $"{r("ShortDescription")}:{r("Quantity").Value(Of Decimal):0}:{r("Parent")}"))
        ' CanReconstitute answers with a flag and, when the list cannot be reconstituted, a
        ' message.
        Assert.True(Host.Json("SpecificationComponent/CanReconstitute", New With {.Component = 4, .Components = lExploded})("CanReconstitute").Value(Of Boolean))
        Dim lBack = Host.Json("SpecificationComponent/Reconstitute", New With {.Component = 4, .Components = lExploded})("Components")
        ' Reconstitution folds the three exploded rows back into CHOC at 50 and leaves the other
        ' row unchanged.
        Assert.Equal({"CHOC:50", ":50"}, lBack.Select(Function(r) $"{r("ShortDescription")}:{r("Quantity").Value(Of Decimal):0}"))
        ' Without all its sub-components a component is not reconstituted.
        Dim lPartial = New With {.Component = 4, .Components = lExploded.Skip(1)}
        ' Skip(1) drops the COCOA row, so the check fails and names it. Reconstitute then refuses
        ' the same list with status 500.
        Assert.Equal("CHOC cannot be reconstituted without COCOA.", Host.Json("SpecificationComponent/CanReconstitute", lPartial)("Message").ToString())
        Dim lRefused = Host.Send("SpecificationComponent/Reconstitute", lPartial)
        Assert.Equal(HttpStatusCode.InternalServerError, lRefused.Status)
        Assert.Contains("without COCOA", lRefused.Body)
    End Sub
End Class
