Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B7: formulation, materials and prices through the running app.
<Collection("Backend")>
Public Class FormulationTests
    ''' <summary>
    ''' The shared BackendHost of the Backend collection; prices, materials and sheets saved here
    ''' stay in it for later tests.
    ''' </summary>
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    ''' <summary>
    ''' Reads each row's Id as a Decimal, so assertions compare against D literals such as 501D; the
    ''' order returned is kept.
    ''' </summary>
    Private Function Ids(aToken As JToken) As Decimal()
        Return aToken.Select(Function(r) r("Id").Value(Of Decimal)).ToArray()
    End Function

    <Fact>
    Public Sub CreatesViewsAndSavesPrices()
        Dim lEmpty = Host.Json("Price/GetEmpty")
        ' Several assignments share one line, separated by :, to fill the template; ObjectType and
        ' ObjectId tie the price to material 501, which GetMaterial/501 shows as COCOA-01.
        lEmpty("Description") = "Cocoa list price" : lEmpty("ObjectType") = "RndvMaterial" : lEmpty("ObjectId") = 501 : lEmpty("Value") = 2.5
        ' The new Id is read from entry 0 of the submit answer.
        Dim lId = Host.Json("Price/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("Id").Value(Of Decimal)
        Assert.Equal(2.5D, Host.Json($"Price/GetFull/{lId}")("Value").Value(Of Decimal))
        ' forCreatingNewVersion=true returns the price with its Id cleared.
        Dim lNewVersion = Host.Json($"Price/GetFull/{lId}?forCreatingNewVersion=true")
        Assert.Equal(JTokenType.Null, lNewVersion("Id").Type)
        ' Send leaves the status unchecked, so only the message naming the missing id is asserted.
        Assert.Contains("Price 999 does not exist.", Host.Send("Price/GetFull/999").Body)
    End Sub

    <Fact>
    Public Sub FillsThePriceDropDowns()
        ' The dropdown filter arrives as filter.logic and filter.filters[n].value fields; coc
        ' matches only material 501, which is listed under Value.
        Assert.Equal({501D}, Ids(Host.Json("Price/GetPriceableItem?type=RndvMaterial&filter.logic=and&filter.filters[0].value=coc&$top=10")("Value")))
        ' Count is the total number of matches, so it stays 2 while $top=1 limits the page.
        Assert.Equal(2, Host.Json("Price/GetPriceableItem?type=RndvMaterial&$top=1")("Count").Value(Of Integer))
        ' standardOnly=true keeps only price type 1; with false the count is 2.
        Assert.Equal({1D}, Ids(Host.Json("Price/GetPriceTypes?standardOnly=true")("Value")))
        Assert.Equal(2, Host.Json("Price/GetPriceTypes?standardOnly=false")("Count").Value(Of Integer))
        ' A repeated query key fails the dictionary and answers 500.
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send("Price/GetPriceableItem?type=RndvMaterial&type=RndvMethod").Status)
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsPrices()
        ' This grid query combines an ObjectType filter, layoutFields, the free-text expression
        ' sugar, ordering by Value and a one-row page; Count reports both matches while Value
        ' holds only price 2.
        Dim lPage = Host.Json("Prices/Get?filter[0].Field=ObjectType&filter[0].Value=RndvMaterial&layoutFields=Value&expression=sugar&$orderby=Value&$top=1")
        Assert.Equal(2, lPage("Count").Value(Of Integer))
        Assert.Equal({2D}, Ids(lPage("Value")))
        Dim lPrice = Host.Json("Price/GetFull/3")
        ' DeepClone leaves lPrice unchanged, so the change entry carries the old value as
        ' OriginalEntity and 14 as the new one.
        Dim lEdited = lPrice.DeepClone() : lEdited("Value") = 14
        ' The price is saved through the plural Prices controller and read back through Price;
        ' price 3 keeps the value 14 for the rest of the run.
        Host.Json("Prices/Submit", {New With {.Entity = lEdited, .OriginalEntity = lPrice}})
        Assert.Equal(14D, Host.Json("Price/GetFull/3")("Value").Value(Of Decimal))
    End Sub

    <Fact>
    Public Sub ListsThePriceChoicesOfAFormulationMaterial()
        ' This query mixes a ColumnID filter on OBJECT_TYPE with a Field filter on ObjectId 500.
        Dim lPage = Host.Json("FormulationPrices/Get?filter[0].ColumnID=OBJECT_TYPE&filter[0].Value=RndvMaterial&filter[1].Field=ObjectId&filter[1].Value=500&scannedElements=0&$top=10")
        ' The ids are sorted before comparing, so the back end's order does not matter.
        Assert.Equal({1D, 2D}, Ids(lPage("Value")).OrderBy(Function(i) i))
        ' Without the material object type there are no choices.
        Assert.Equal(0, Host.Json("FormulationPrices/Get?filter[0].ColumnID=OBJECT_TYPE&filter[0].Value=RndvMethod&scannedElements=0&$top=10")("Count").Value(Of Integer))
    End Sub

    <Fact>
    Public Sub ViewsCreatesAndEditsMaterials()
        ' A material is looked up by its MaterialValue code; SUGAR-01 is id 500.
        Assert.Equal(500D, Host.Json("Material/GetFull?materialValue=SUGAR-01")("Id").Value(Of Decimal))
        Assert.Equal("COCOA-01", Host.Json("Material/GetMaterial/501")("MaterialValue").ToString())
        Dim lEmpty = Host.Json("Material/GetEmpty")
        ' The template gets its code and description before it is submitted.
        lEmpty("MaterialValue") = "SALT-01" : lEmpty("Description") = "Salt"
        ' The new id is needed for the status calls that follow.
        Dim lId = Host.Json("Material/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("Id").Value(Of Decimal)
        Assert.Equal("Salt", Host.Json("Material/GetFull?materialValue=SALT-01")("Description").ToString())
        ' The dummy body only makes Send use POST; the material is named by aMaterialId in the
        ' query.
        Host.Json($"Material/MakeHistoric?aMaterialId={lId}", New With {.Id = 0})
        Assert.Equal("Historic", Host.Json($"Material/GetMaterial/{lId}")("Status").ToString())
        ' MakeActive answers an object whose Message is OK, after which the status reads Active
        ' again.
        Assert.Equal("OK", Host.Json($"Material/MakeActive?aMaterialId={lId}", New With {.Id = 0})("Message").ToString())
        Assert.Equal("Active", Host.Json($"Material/GetMaterial/{lId}")("Status").ToString())
        ' An empty change set is refused.
        Assert.Contains("EmptyMaterial", Host.Send("Material/Submit", New Object() {}).Body)
        ' Send leaves the status unchecked, so only the message naming the missing code is
        ' asserted.
        Assert.Contains("Material NONE does not exist.", Host.Send("Material/GetFull?materialValue=NONE").Body)
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsMaterialsInTheGrid()
        ' This selects active materials in workspace 3 that match the expression a, sorted by
        ' description descending, one per page: two match and 500 heads the list.
        Dim lPage = Host.Json("Materials/Get?filter[0].Field=Status&filter[0].Value=Active&workspaceIds=3&expression=a&$orderby=Description desc&$top=1")
        Assert.Equal(2, lPage("Count").Value(Of Integer))
        Assert.Equal({500D}, Ids(lPage("Value")))
        Dim lMaterial = Host.Json("Material/GetMaterial/502")
        ' The clone holds the new description while lMaterial stays as read, and the two are
        ' submitted as one change entry through the plural Materials controller.
        Dim lEdited = lMaterial.DeepClone() : lEdited("Description") = "Whole milk"
        Host.Json("Materials/Submit", {New With {.Entity = lEdited, .OriginalEntity = lMaterial}})
        ' Material 502 keeps the description Whole milk for the rest of the run.
        Assert.Equal("Whole milk", Host.Json("Material/GetMaterial/502")("Description").ToString())
        ' A missing body is answered with an empty change set.
        Assert.Empty(Host.Json("Materials/Submit", JValue.CreateNull()))
    End Sub

    <Fact>
    Public Sub ComparesFormulationsSideBySide()
        ' The layout properties of formulation 700 are compared by description, in the order
        ' returned.
        Assert.Equal({"Fat", "Sugar"}, Host.Json("FormulationCompare/GetFormulationLayoutProperties?aFM=700").Select(Function(p) p("Description").ToString()))
        ' The formulation ids are posted as a bare array, and Columns holds one header per
        ' formulation.
        Assert.Equal({"Chocolate A", "Chocolate B"}, Host.Json("FormulationCompare/GetFormulationCompareHeaderData", {700, 701})("Columns").ToObject(Of String()))
        ' Grouping on Fat gives a single row whose values are already formatted with Format 0.0,
        ' one per formulation.
        Dim lResults = Host.Json("FormulationCompare/LoadSelectedFormulations", New With {.Formulations = {700, 701}, .ValueField = "Value", .ComparisonType = "Difference", .Format = "0.0", .GroupingList = {"Fat"}})
        Assert.Equal({"0.0", "5.0"}, lResults("Rows").Single()("Values").ToObject(Of String()))
        ' The component comparison also has one column per posted formulation.
        Assert.Equal(2, Host.Json("FormulationCompare/GetFormulationComponentCompareHeaderData", {700, 701})("Columns").Count())
        Dim lComponents = Host.Json("FormulationCompare/LoadComponentCompareData", New With {.Formulations = {700, 701}, .MaterialValue = "COCOA-MIX", .Level = 2})("Rows")
        ' The Cocoa row is picked by description; its values per formulation are 50 and 65, as
        ' texts.
        Assert.Equal({"50", "65"}, lComponents.Single(Function(r) r("Description").ToString() = "Cocoa")("Values").ToObject(Of String()))
        ' The answer is a bare JSON boolean.
        Assert.True(Host.Json("FormulationCompare/FormulationHasFavorites?aFM=700").Value(Of Boolean))
        Assert.Equal({"Chocolate A", "Chocolate B"}, Host.Json("FormulationCompare/LoadFavoriteCompareHeaderData", {700, 701})("Columns").ToObject(Of String()))
        ' The favourite comparison gives a single row with one value per formulation.
        Assert.Equal({"2.1", "2.4"}, Host.Json("FormulationCompare/LoadFavoriteCompareData", {700, 701})("Rows").Single()("Values").ToObject(Of String()))
        ' A JSON null body gives 400 here, whereas the Submit calls answer null with an empty
        ' change set.
        Assert.Equal(HttpStatusCode.BadRequest, Host.Send("FormulationCompare/LoadSelectedFormulations", JValue.CreateNull()).Status)
    End Sub

    <Fact>
    Public Sub OpensFormulationSheetsAndWorkbenches()
        ' Sheet 1 loads with four rows.
        Assert.Equal(4, Host.Json("FormulationBuilder/LoadFormulationBuilder?aSheetId=1")("Rows").Count())
        ' The sheet search takes Filter and Take in a posted object; Contains only requires sheet
        ' 1 to be among the matches.
        Assert.Contains(1D, Ids(Host.Json("FormulationBuilder/GetFormulationBuilderSheets", New With {.Filter = "trial", .Take = 10})("Sheets")))
        ' With rq=100, c=4 and one posted column, the workbench comes back with two rows and four
        ' cells.
        Dim lLoaded = Host.Json("FormulationBuilder/LoadFormulaWorkbench?rq=100&c=4", {New With {.Id = 1}})
        Assert.Equal({"Sugar", "Cocoa"}, lLoaded("Rows").Select(Function(r) r("Description").ToString()))
        ' The cell at index 1 of the first row holds 45.
        Assert.Equal(45D, lLoaded("Rows")(0)("Cells")(1)("Quantity").Value(Of Decimal))
        Assert.Equal(4, lLoaded("Cells").Count())
        ' The answer is a bare JSON string.
        Assert.Equal("Recipe class", Host.Json("FormulationBuilder/GetAttributeDescription").ToString())
    End Sub

    <Fact>
    Public Sub AddsMaterialsAndFormulationColumns()
        Dim lFirst = Host.Json("FormulationBuilder/GetFormulationBuilderMaterialUniqueID").Value(Of Decimal)
        ' Each call hands out the next material id, so two calls in a row differ by exactly 1.
        Assert.Equal(lFirst + 1, Host.Json("FormulationBuilder/GetFormulationBuilderMaterialUniqueID").Value(Of Decimal))
        ' aCells=3 gives a new column with three cells.
        Dim lColumn = Host.Json("FormulationBuilder/GetNewFormulationColumn?aSheetId=1&aCells=3")
        Assert.Equal(3, lColumn("Cells").Count())
        ' The formulation id asked for after the new column is greater than that column's Id.
        Assert.True(Host.Json("FormulationBuilder/GetFormulationBuilderFormulationUniqueID").Value(Of Decimal) > lColumn("Column")("Id").Value(Of Decimal))
        Dim lColumns = {New With {.Id = 1}, New With {.Id = 2}}
        ' COCOA-MIX is loaded with its bill of materials under a parent at level 0, for two
        ' formulation columns.
        Dim lWithBom = Host.Json("FormulationBuilder/LoadMaterialWithBOM", New With {.Materials = {New With {.MaterialValue = "COCOA-MIX", .Description = "Cocoa mix"}}, .ParentLvl = 0, .Formulations = lColumns, .BomExplosionParameters = New With {.Id = 0}})("Rows")
        ' The material lands one level below ParentLvl and its two components one level further
        ' down, giving 1, 2, 2.
        Assert.Equal({1D, 2D, 2D}, lWithBom.Select(Function(r) r("Level").Value(Of Decimal)))
        ' The components point at the material's row through ParentId.
        Assert.Equal(lWithBom(0)("Id"), lWithBom(1)("ParentId"))
        ' Without a BOM a single row is made, one level below its parent at level 1, with as many
        ' cells as asked for.
        Dim lSingle = Host.Json("FormulationBuilder/LoadMaterialWithoutBOM", New With {.Parent = New With {.Id = 2, .Level = 1}, .Material = New With {.MaterialValue = "SALT-01"}, .Cells = 2})("Rows").Single()
        Assert.Equal(2D, lSingle("Level").Value(Of Decimal))
        Assert.Equal(2, lSingle("Cells").Count())
        ' A null body gives a 400.
        Assert.Equal(HttpStatusCode.BadRequest, Host.Send("FormulationBuilder/LoadMaterialWithoutBOM", JValue.CreateNull()).Status)
    End Sub

    <Fact>
    Public Sub RecalculatesFormulations()
        ' Each calculation below posts the whole sheet together with what changed.
        Dim lSheet = Host.Json("FormulationBuilder/LoadFormulationBuilder?aSheetId=1")
        ' Recalculating column 1 gives a total of 100.
        Assert.Equal(100D, Host.Json("FormulationBuilder/TriggerCalculations", New With {.Sheet = lSheet, .Column = 1})("Total").Value(Of Decimal))
        ' Removing row 3 leaves a total of 50 in the first result.
        Assert.Equal(50D, Host.Json("FormulationBuilder/TriggerCalculationsOnRemove", New With {.Sheet = lSheet, .Rows = {3}})("Results")(0)("Total").Value(Of Decimal))
        ' Row 4 is moved under row 1.
        Dim lMoved = Host.Json("FormulationBuilder/TriggerCalculationsOnMaterialMove", New With {.Sheet = lSheet, .Row = 4, .NewParent = 1})
        ' The moved milk (10) now makes up the sugar row: 10 + cocoa mix 50.
        Assert.Equal(60D, lMoved("Results")(0)("Total").Value(Of Decimal))
        ' The moved row takes level 2 under its new parent.
        Assert.Equal(2D, lMoved("Results")(0)("Rows").Single(Function(r) r("Id").Value(Of Decimal) = 4)("Level").Value(Of Decimal))
        ' Removing row 1 from column 1 alone gives a total of 60.
        Assert.Equal(60D, Host.Json("FormulationBuilder/TriggerCalculationsOnRemoveSingle", New With {.Sheet = lSheet, .Column = 1, .Row = 1})("Total").Value(Of Decimal))
    End Sub

    <Fact>
    Public Sub SavesAFormulationSheet()
        Dim lSheet = Host.Json("FormulationBuilder/LoadFormulationBuilder?aSheetId=1")
        ' A null Id makes the sheet a new one; a row and a column get id 900, so the id sequences
        ' must afterwards move past it.
        lSheet("Id") = Nothing : lSheet("Description") = "Chocolate trials 2" : lSheet("Rows")(0)("Id") = 900 : lSheet("Columns")(0)("Id") = 900
        ' Save answers the stored sheet, and its Id is used to load it back.
        Dim lId = Host.Json("FormulationBuilder/Save", New With {.Sheet = lSheet})("Id").Value(Of Decimal)
        Assert.Equal("Chocolate trials 2", Host.Json($"FormulationBuilder/LoadFormulationBuilder?aSheetId={lId}")("Description").ToString())
        ' New row and column ids are unused by any sheet.
        Assert.True(Host.Json("FormulationBuilder/GetFormulationBuilderMaterialUniqueID").Value(Of Decimal) > 900)
        ' The id of a new column likewise lies above 900.
        Assert.True(Host.Json("FormulationBuilder/GetNewFormulationColumn?aSheetId=1&aCells=0")("Column")("Id").Value(Of Decimal) > 900)
    End Sub

    ' The request of formula workbench 100 as the workbench screen sends it.
    Private Function Request() As JObject
        ' Each call builds a fresh JObject and fetches the workbench again, so a test can change
        ' its copy without touching any other test's.
        Return New JObject From {{"Id", 100}, {"FormulaWorkbench", Host.Json("Formulation/GetRequestFwbLazy/100")}}
    End Function

    <Fact>
    Public Sub OpensAFormulationWorkbench()
        ' Formulation 700 answers with a material described Chocolate A.
        Assert.Equal("Chocolate A", Host.Json("Formulation/GetFormulationMaterials/700")("Description").ToString())
        ' The lazy workbench of request 100 holds Milk chocolate as its formulation material.
        Assert.Equal("Milk chocolate", Host.Json("Formulation/GetRequestFwbLazy/100")("FormulationMaterial")("Description").ToString())
        ' The plant location type id comes back as a bare number.
        Assert.Equal(4D, Host.Json("Formulation/GetPlantLocationTypeID").Value(Of Decimal))
        Dim lId = Host.Json("Formulation/GetFormulationMaterialUniqueID").Value(Of Decimal)
        ' Above the ids of workbench 100's materials (10-12).
        Assert.True(lId > 12)
        ' Consecutive calls advance by exactly 1.
        Assert.Equal(lId + 1, Host.Json("Formulation/GetFormulationMaterialUniqueID").Value(Of Decimal))
        ' Favourite ids are above 2.
        Assert.True(Host.Json("Formulation/GetFormulationFavoriteUniqueId").Value(Of Decimal) > 2)
    End Sub

    <Fact>
    Public Sub BuildsTheFormulationTree()
        ' Licensed: the licence stand-in refuses.
        Host.LicenceRefuses("Formulation/BuildFormulation", New With {.Request = Request(), .BomExplosionParameters = New With {.SpecId = 300}})
        ' COCOA-01 with a quantity of 10 joins the workbench, and the total of 110 matches the
        ' workbench's 100 plus the 10 added.
        Dim lLoaded = Host.Json("Formulation/LoadDataForFormulationMaterial", New With {.Request = Request(), .Material = New With {.MaterialValue = "COCOA-01", .Quantity = 10}})
        Assert.Equal(110D, lLoaded("CalculationResults")("Total").Value(Of Decimal))
        ' The answer carries the updated workbench, whose third material is Cocoa.
        Assert.Equal("Cocoa", lLoaded("FormulaWorkbench")("FormulationMaterial")("Materials")(2)("Description").ToString())
        ' Exploding specification 300 version 1 for selected material 12 returns that material
        ' with Cocoa as its only component and a quantity of 55.
        Dim lExploded = Host.Json("Formulation/AddIntermediateLevelFromExplosion", New With {.Request = Request(), .BomExplosionParameters = New With {.SpecId = 300, .SpecVersion = 1}, .SelectedMaterials = {12}})
        Assert.Equal({"Cocoa"}, lExploded("Material")("Materials").Select(Function(m) m("Description").ToString()))
        Assert.Equal(55D, lExploded("Material")("Quantity").Value(Of Decimal))
        ' Grouping materials 11 and 12 under specification 300 gives an intermediate level named
        ' Cocoa mix.
        Dim lLevel = Host.Json("Formulation/AddIntermediateLevel", New With {.Request = Request(), .BomHeader = New With {.Specification = 300}, .SelectedMaterials = {11, 12}})
        Assert.Equal("Cocoa mix", lLevel("Material")("Description").ToString())
        ' Exactly two component details either have a share of 100 or are named Sugar.
        Assert.Equal(2, lLevel("FormulationComponentDetails").Count(Function(c) c("Share").Value(Of Decimal) = 100D OrElse c("Description").ToString() = "Sugar"))
        Assert.Equal(HttpStatusCode.BadRequest, Host.Send("Formulation/AddIntermediateLevel", JValue.CreateNull()).Status)
    End Sub

    <Fact>
    Public Sub LoadsPricesAndParametersIntoAFormulation()
        Dim lMaterial = Host.Json("Formulation/GetRequestFwbLazy/100")("FormulationMaterial")
        ' One price item is posted, so one list comes back, which Single takes.
        Dim lPrices = Host.Json("Formulation/LoadPricesForFormulation", New With {.MaterialList = lMaterial, .ItemList = {Host.Json("Price/GetFull/1")}}).Single()
        ' Sugar at 0.8 makes 45 of 100; cocoa has no price of this type.
        Assert.Equal(0.36D, lPrices.Single(Function(p) p("Material").Value(Of Decimal) = 10)("Value").Value(Of Decimal))
        ' The Fat parameter with Id 1 is loaded the same way, and material 10 gets 27.5.
        Dim lParameters = Host.Json("Formulation/LoadParametersForFormulation", New With {.MaterialList = lMaterial, .ItemList = {New With {.Id = 1, .Description = "Fat"}}}).Single()
        Assert.Equal(27.5D, lParameters.Single(Function(p) p("Material").Value(Of Decimal) = 10)("Value").Value(Of Decimal))
    End Sub

    <Fact>
    Public Sub RecalculatesAFormulation()
        ' A fresh request, so the changes below stay inside this test.
        Dim lRequest = Request()
        lRequest("FormulaWorkbench")("FormulationMaterial")("Materials")(0)("Quantity") = 55
        ' Fat is set to 0 on the first material and to 50 on the second.
        lRequest("FormulaWorkbench")("FormulationMaterial")("Materials")(0)("Parameters") = New JArray(New JObject From {{"Id", 1}, {"Description", "Fat"}, {"Value", 0}})
        lRequest("FormulaWorkbench")("FormulationMaterial")("Materials")(1)("Parameters") = New JArray(New JObject From {{"Id", 1}, {"Description", "Fat"}, {"Value", 50}})
        ' Without CalculationsFor the column identifier decides.
        Dim lResult = Host.Json("Formulation/TriggerCalculations", New With {.Request = lRequest, .ColumnIdentifier = "Parameters_1"})
        Assert.Equal(110D, lResult("Total").Value(Of Decimal))
        ' Only Fat was asked for, so Parameters holds one value, 25.
        Assert.Equal(25D, lResult("Parameters").Single()("Value").Value(Of Decimal))
        ' Once CalculationsFor 0 is given, the column identifier no longer decides, and no
        ' parameter values come back.
        Assert.Empty(Host.Json("Formulation/TriggerCalculations", New With {.Request = lRequest, .CalculationsFor = 0, .ColumnIdentifier = "Parameters_1"})("Parameters"))
    End Sub

    <Fact>
    Public Sub RefreshesAMaterialToANewerSpecificationVersion()
        ' Specification 300 version 1 can be refreshed, and version 2 is the newest.
        Dim lState = Host.Json("Formulation/CheckMaterialRefreshState", New With {.Specification = 300, .SpecificationVersion = 1})
        Assert.True(lState("CanRefresh").Value(Of Boolean))
        Assert.Equal(2D, lState("NewestVersion").Value(Of Decimal))
        ' Material 12 of the request is moved to the newest version of specification 300.
        Dim lRefreshed = Host.Json("Formulation/RefreshVersion", New With {.RequestDTO = Request(), .MaterialUniqueId = 12, .Specification = 300})
        ' Materials is an object here, not an array; its first property holds the refreshed
        ' material.
        Dim lMaterial = CType(lRefreshed("Materials").First, JProperty).Value
        Assert.Equal(2D, lMaterial("SpecificationVersion").Value(Of Decimal))
        ' The new version brings Cocoa and Skimmed milk as components.
        Assert.Equal({"Cocoa", "Skimmed milk"}, lMaterial("Materials").Select(Function(m) m("Description").ToString()))
        ' The workbench is recalculated with the new version, to a total of 100.
        Assert.Equal(100D, lRefreshed("CalculationResults")("Total").Value(Of Decimal))
    End Sub

    <Fact>
    Public Sub OptimisesWithTheSolver()
        ' The default solver settings are filled into the posted request, with a target of 200.
        Dim lRequest = Host.Json("Formulation/LoadDefaultSolverSettings", Request())
        Assert.Equal(200D, lRequest("FormulaWorkbench")("SolverTarget").Value(Of Decimal))
        ' The request is posted again exactly as it came back.
        Dim lResult = Host.Json("Formulation/OptimizeWithSolver", lRequest)
        ' The solver sets the first material to 90.
        Assert.Equal(90D, lResult("FormulationMaterial")("Materials")(0)("Quantity").Value(Of Decimal))
    End Sub
End Class
