Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B7: formulation, materials and prices through the running app.
<Collection("Backend")>
Public Class FormulationTests
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    Private Function Ids(aToken As JToken) As Decimal()
        Return aToken.Select(Function(r) r("Id").Value(Of Decimal)).ToArray()
    End Function

    <Fact>
    Public Sub CreatesViewsAndSavesPrices()
        Dim lEmpty = Host.Json("Price/GetEmpty")
        lEmpty("Description") = "Cocoa list price" : lEmpty("ObjectType") = "RndvMaterial" : lEmpty("ObjectId") = 501 : lEmpty("Value") = 2.5
        Dim lId = Host.Json("Price/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("Id").Value(Of Decimal)
        Assert.Equal(2.5D, Host.Json($"Price/GetFull/{lId}")("Value").Value(Of Decimal))
        Dim lNewVersion = Host.Json($"Price/GetFull/{lId}?forCreatingNewVersion=true")
        Assert.Equal(JTokenType.Null, lNewVersion("Id").Type)
        Assert.Contains("Price 999 does not exist.", Host.Send("Price/GetFull/999").Body)
    End Sub

    <Fact>
    Public Sub FillsThePriceDropDowns()
        Assert.Equal({501D}, Ids(Host.Json("Price/GetPriceableItem?type=RndvMaterial&filter.logic=and&filter.filters[0].value=coc&$top=10")("Value")))
        Assert.Equal(2, Host.Json("Price/GetPriceableItem?type=RndvMaterial&$top=1")("Count").Value(Of Integer))
        Assert.Equal({1D}, Ids(Host.Json("Price/GetPriceTypes?standardOnly=true")("Value")))
        Assert.Equal(2, Host.Json("Price/GetPriceTypes?standardOnly=false")("Count").Value(Of Integer))
        ' A repeated query key fails the dictionary and answers 500.
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send("Price/GetPriceableItem?type=RndvMaterial&type=RndvMethod").Status)
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsPrices()
        Dim lPage = Host.Json("Prices/Get?filter[0].Field=ObjectType&filter[0].Value=RndvMaterial&layoutFields=Value&expression=sugar&$orderby=Value&$top=1")
        Assert.Equal(2, lPage("Count").Value(Of Integer))
        Assert.Equal({2D}, Ids(lPage("Value")))
        Dim lPrice = Host.Json("Price/GetFull/3")
        Dim lEdited = lPrice.DeepClone() : lEdited("Value") = 14
        Host.Json("Prices/Submit", {New With {.Entity = lEdited, .OriginalEntity = lPrice}})
        Assert.Equal(14D, Host.Json("Price/GetFull/3")("Value").Value(Of Decimal))
    End Sub

    <Fact>
    Public Sub ListsThePriceChoicesOfAFormulationMaterial()
        Dim lPage = Host.Json("FormulationPrices/Get?filter[0].ColumnID=OBJECT_TYPE&filter[0].Value=RndvMaterial&filter[1].Field=ObjectId&filter[1].Value=500&scannedElements=0&$top=10")
        Assert.Equal({1D, 2D}, Ids(lPage("Value")).OrderBy(Function(i) i))
        ' Without the material object type there are no choices.
        Assert.Equal(0, Host.Json("FormulationPrices/Get?filter[0].ColumnID=OBJECT_TYPE&filter[0].Value=RndvMethod&scannedElements=0&$top=10")("Count").Value(Of Integer))
    End Sub

    <Fact>
    Public Sub ViewsCreatesAndEditsMaterials()
        Assert.Equal(500D, Host.Json("Material/GetFull?materialValue=SUGAR-01")("Id").Value(Of Decimal))
        Assert.Equal("COCOA-01", Host.Json("Material/GetMaterial/501")("MaterialValue").ToString())
        Dim lEmpty = Host.Json("Material/GetEmpty")
        lEmpty("MaterialValue") = "SALT-01" : lEmpty("Description") = "Salt"
        Dim lId = Host.Json("Material/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("Id").Value(Of Decimal)
        Assert.Equal("Salt", Host.Json("Material/GetFull?materialValue=SALT-01")("Description").ToString())
        Host.Json($"Material/MakeHistoric?aMaterialId={lId}", New With {.Id = 0})
        Assert.Equal("Historic", Host.Json($"Material/GetMaterial/{lId}")("Status").ToString())
        Assert.Equal("OK", Host.Json($"Material/MakeActive?aMaterialId={lId}", New With {.Id = 0})("Message").ToString())
        Assert.Equal("Active", Host.Json($"Material/GetMaterial/{lId}")("Status").ToString())
        ' An empty change set is refused.
        Assert.Contains("EmptyMaterial", Host.Send("Material/Submit", New Object() {}).Body)
        Assert.Contains("Material NONE does not exist.", Host.Send("Material/GetFull?materialValue=NONE").Body)
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsMaterialsInTheGrid()
        Dim lPage = Host.Json("Materials/Get?filter[0].Field=Status&filter[0].Value=Active&workspaceIds=3&expression=a&$orderby=Description desc&$top=1")
        Assert.Equal(2, lPage("Count").Value(Of Integer))
        Assert.Equal({500D}, Ids(lPage("Value")))
        Dim lMaterial = Host.Json("Material/GetMaterial/502")
        Dim lEdited = lMaterial.DeepClone() : lEdited("Description") = "Whole milk"
        Host.Json("Materials/Submit", {New With {.Entity = lEdited, .OriginalEntity = lMaterial}})
        Assert.Equal("Whole milk", Host.Json("Material/GetMaterial/502")("Description").ToString())
        ' A missing body is answered with an empty change set.
        Assert.Empty(Host.Json("Materials/Submit", JValue.CreateNull()))
    End Sub

    <Fact>
    Public Sub ComparesFormulationsSideBySide()
        Assert.Equal({"Fat", "Sugar"}, Host.Json("FormulationCompare/GetFormulationLayoutProperties?aFM=700").Select(Function(p) p("Description").ToString()))
        Assert.Equal({"Chocolate A", "Chocolate B"}, Host.Json("FormulationCompare/GetFormulationCompareHeaderData", {700, 701})("Columns").ToObject(Of String()))
        Dim lResults = Host.Json("FormulationCompare/LoadSelectedFormulations", New With {.Formulations = {700, 701}, .ValueField = "Value", .ComparisonType = "Difference", .Format = "0.0", .GroupingList = {"Fat"}})
        Assert.Equal({"0.0", "5.0"}, lResults("Rows").Single()("Values").ToObject(Of String()))
        Assert.Equal(2, Host.Json("FormulationCompare/GetFormulationComponentCompareHeaderData", {700, 701})("Columns").Count())
        Dim lComponents = Host.Json("FormulationCompare/LoadComponentCompareData", New With {.Formulations = {700, 701}, .MaterialValue = "COCOA-MIX", .Level = 2})("Rows")
        Assert.Equal({"50", "65"}, lComponents.Single(Function(r) r("Description").ToString() = "Cocoa")("Values").ToObject(Of String()))
        Assert.True(Host.Json("FormulationCompare/FormulationHasFavorites?aFM=700").Value(Of Boolean))
        Assert.Equal({"Chocolate A", "Chocolate B"}, Host.Json("FormulationCompare/LoadFavoriteCompareHeaderData", {700, 701})("Columns").ToObject(Of String()))
        Assert.Equal({"2.1", "2.4"}, Host.Json("FormulationCompare/LoadFavoriteCompareData", {700, 701})("Rows").Single()("Values").ToObject(Of String()))
        Assert.Equal(HttpStatusCode.BadRequest, Host.Send("FormulationCompare/LoadSelectedFormulations", JValue.CreateNull()).Status)
    End Sub
End Class
