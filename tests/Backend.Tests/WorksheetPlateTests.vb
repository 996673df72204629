Imports Newtonsoft.Json.Linq
Imports Xunit

' B8: worksheets, worksheet types, plates, plate types, well types and barcode scans through the running app.
<Collection("Backend")>
Public Class WorksheetPlateTests
    ''' <summary>
    ''' Every test in the "Backend" collection shares this one host and its data, so assertions on
    ''' fixed ids depend on rows the host already holds.
    ''' </summary>
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    ''' <summary>
    ''' Reads one decimal key, "Id" by default, from each row of the answer and keeps the rows'
    ''' order. aBody is passed on to Host.Json unchanged.
    ''' </summary>
    Private Function Ids(aPath As String, Optional aKey As String = "Id", Optional aBody As Object = Nothing) As List(Of Decimal)
        Return Host.Json(aPath, aBody).Select(Function(s) s(aKey).Value(Of Decimal)).ToList()
    End Function

    ' Saves a new object from GetEmpty with the given values through Submit; gives its id.
    Private Function Submitted(aController As String, aValues As JObject) As Decimal
        ' GetEmpty gives the defaults. Merge then overwrites the properties named in aValues and
        ' adds the ones GetEmpty lacks.
        Dim lEmpty = CType(Host.Json($"{aController}/GetEmpty"), JObject)
        lEmpty.Merge(aValues)
        ' The merged object is sent as both Entity and OriginalEntity, and the new id is read from
        ' the first answer entry.
        Return Host.Json($"{aController}/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("Id").Value(Of Decimal)
    End Function

    <Fact>
    Public Sub BrowsesCreatesVersionsAndEditsWorksheetTypes()
        Assert.Equal("pH series", Host.Json("WorksheetType/GetFull/1?version=1")("Description").ToString())
        ' Type 1 (WS-PH) is offered by GetWorksheetTypes.
        Assert.Equal({1D}, Ids("WorksheetType/GetWorksheetTypes?filter[0].Field=ShortDescription&filter[0].Value=WS-PH&$top=10"))
        ' WS-OLD isn't offered, yet GetHeaders finds it as type 2 on the next line, so
        ' GetWorksheetTypes leaves out types that GetHeaders includes.
        Assert.Empty(Host.Json("WorksheetType/GetWorksheetTypes?filter[0].Field=ShortDescription&filter[0].Value=WS-OLD&$top=10"))
        Assert.Equal({2D}, Ids("WorksheetType/GetHeaders?$filter=ShortDescription eq 'WS-OLD'"))
        Assert.Equal({1D}, Ids("WorksheetType/GetHeaders?$filter=Attributes/any(a: a/Value eq 'lab')"))
        Dim lId = Submitted("WorksheetType", New JObject From {{"ShortDescription", "WS-FAT"}})
        ' A new version 2 is created from version 1.
        Assert.Equal(2D, Host.Json($"WorksheetType/CreateNewVersion/{lId}?version=1")("Version").Value(Of Decimal))
        ' The editable version keeps the short description given to version 1.
        Assert.Equal("WS-FAT", Host.Json($"WorksheetType/GetEditableVersion/{lId}")("ShortDescription").ToString())
    End Sub

    <Fact>
    Public Sub ListsTheActiveWorksheetTypes()
        ' An empty filter field leaves only the free-text expression. "series" matches type 1
        ' alone.
        Dim lPage = Host.Json("WorksheetTypes/Get?filter[0].Field=&expression=series&$top=10")
        Assert.Equal({1D}, lPage("Value").Select(Function(t) t("Id").Value(Of Decimal)))
    End Sub

    <Fact>
    Public Sub BrowsesPlateTypes()
        ' Plate type 1 has three columns. Its details header below labels them "1" to "3".
        Assert.Equal(3, Host.Json("PlateType/GetFull/1?version=1")("NumberOfColumns").Value(Of Integer))
        Assert.Equal({1D}, Ids("PlateType/GetPlateTypes?filter[0].Field=Description&filter[0].Operator=contains&filter[0].Value=wells&$top=10"))
        ' Inactive plate types are found through OData on Active. Only type 2 is inactive.
        Assert.Equal({2D}, Ids("PlateType/GetHeaders?$filter=Active eq false"))
        Assert.Equal({1D}, Ids("PlateType/GetHeaders?$filter=Attributes/any(a: a/Value eq 'lab')"))
    End Sub

    <Fact>
    Public Sub CreatesVersionsAndSavesPlateTypes()
        ' A one-row, two-column plate type, sent to Submit through the merge of GetEmpty.
        Dim lId = Submitted("PlateType", New JObject From {{"ShortDescription", "P2"}, {"NumberOfRows", 1}, {"NumberOfColumns", 2}})
        Assert.Equal(2D, Host.Json($"PlateType/CreateNewVersion/{lId}?version=1")("Version").Value(Of Decimal))
        Assert.Equal("P2", Host.Json($"PlateType/GetEditableVersion/{lId}")("ShortDescription").ToString())
    End Sub

    <Fact>
    Public Sub ViewsAndEditsAPlateTypesWellLayout()
        ' Rows are labelled with letters and columns with numbers. Two rows and three columns give
        ' "A", "B" and "1", "2", "3".
        Dim lHeader = Host.Json("PlateType/GetPlateTypeDetailsHeader?aId=1&aVersion=1")
        Assert.Equal({"A", "B"}, lHeader("Rows").ToObject(Of String()))
        Assert.Equal({"1", "2", "3"}, lHeader("Columns").ToObject(Of String()))
        ' A 1 by 1 plate type has exactly one well, so Single on the next read can't fail on a
        ' count.
        Dim lId = Submitted("PlateType", New JObject From {{"ShortDescription", "P1"}, {"NumberOfRows", 1}, {"NumberOfColumns", 1}})
        ' Sets the only well, row 1 and column 1, to well type 2. A positive TransactionId shows
        ' it was stored.
        Assert.True(Host.Json($"PlateType/UpdatePlateTypeDetails?Id={lId}&Version=1", New With {.Rows = {New With {.RowNumber = 1, .ColumnNumber = 1, .WellType = 2}}})("TransactionId").Value(Of Decimal) > 0)
        Assert.Equal(2D, Host.Json($"PlateType/GetPlateTypeDetailsData?aId={lId}&aVersion=1")("Rows").Single()("WellType").Value(Of Decimal))
        ' An empty row list is accepted and answers 200.
        Assert.Equal(Net.HttpStatusCode.OK, Host.Send($"PlateType/UpdatePlateTypeDetails?Id={lId}&Version=1", New With {.Rows = New Object() {}}).Status)
    End Sub

    <Fact>
    Public Sub ListsActivePlateTypes()
        ' The repeated scannedElements values are sent along. Only active plate type 1 is listed.
        Assert.Equal({1D}, Host.Json("PlateTypes/Get?filter[0].Field=&scannedElements=1&scannedElements=2&$top=10")("Value").Select(Function(t) t("Id").Value(Of Decimal)))
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsWellTypes()
        Assert.Equal({1D, 2D, 3D}, Ids("WellType/GetHeaders?$filter=Id lt 4"))
        ' GetFilteredHeaders drops well type 3, which GetHeaders returns under the same filter.
        Assert.Equal({1D, 2D}, Ids("WellType/GetFilteredHeaders?$filter=Id lt 4"))
        Assert.Equal("Blank", Host.Json("WellType/GetWellType/2")("Description").ToString())
        ' The sample well type comes back as an array holding only 1.
        Assert.Equal({1D}, Host.Json("WellType/GetSampleWellType").ToObject(Of Decimal()))
        Dim lId = Submitted("WellType", New JObject From {{"Description", "Control"}})
        Assert.Equal("Control", Host.Json($"WellType/GetWellType/{lId}")("Description").ToString())
        ' RemoveWellType answers true.
        Assert.True(Host.Json($"WellType/RemoveWellType?aWellType={lId}", New With {.Id = 0}).Value(Of Boolean))
        ' Reading the removed type then fails, and the body names it as missing.
        Assert.Contains($"Well type {lId} does not exist.", Host.Send($"WellType/GetWellType/{lId}").Body)
    End Sub
    <Fact>
    Public Sub CreatesViewsEditsAndCompletesWorksheets()
        ' Worksheet 1 is "WS-PH-1" and has two rows.
        Assert.Equal({"WS-PH-1", "2"}, {Host.Json("Worksheet/GetWorksheetHeader/1")("ShortDescription").ToString(), Host.Json("Worksheet/GetWorksheetHeader/1")("RowCount").ToString()})
        Assert.Equal("lab", Host.Json("Worksheet/GetWorksheet/1")("Attributes")(0)("Value").ToString())
        Assert.Contains("RowSeqNumber", Host.Json("Worksheet/GetWorksheetDetailsHeader/1")("Columns").ToObject(Of String()))
        ' aSkip=1 with aTake=1 gives only the second row. Total still counts both rows.
        Dim lPage = Host.Json("Worksheet/GetWorksheetDetailsData/1?aSkip=1&aTake=1")
        ' Replace(".0", "") lets a decimal written as "3.0" compare with "3". The second row holds
        ' sample 3.
        Assert.Equal({"2", "3"}, {lPage("Total").ToString(), lPage("Rows").Single()("SampleId").ToString().Replace(".0", "")})
        Assert.Empty(Host.Json("Worksheet/GetWorksheetInfoDetailsLazy/1")("InfoCards")(0)("InfoFields"))
        ' Card 5 is worksheet 1's only info card, and field 8 is its only field on node 1.
        Assert.Equal(5D, Host.Json("Worksheet/GetWorksheetInfoCards/1").Single()("Id").Value(Of Decimal))
        Assert.Equal(8D, Host.Json("Worksheet/GetWorksheetInfoFieldsLazy/1?infoCard=5&infoCardNodeNumber=1").Single()("Id").Value(Of Decimal))
        ' Writes "7.1" into the row with sequence number 2. Reading with skip 1 below shows it.
        Host.Json("Worksheet/UpdateWorksheetDetails/1", New With {.Rows = {New With {.RowSeqNumber = 2, .Value = "7.1"}}})
        Assert.Equal(Net.HttpStatusCode.OK, Host.Send("Worksheet/UpdateWorksheetDetails/1", New With {.Rows = New Object() {}}).Status)
        Assert.Equal("7.1", Host.Json("Worksheet/GetWorksheetDetailsData/1?aSkip=1&aTake=1")("Rows").Single()("Value").ToString())
        ' Creates a worksheet from type 1, version 1, for task T/1. The filter pair supplies
        ' Description "Night shift".
        Dim lNew = Host.Json("Worksheet/CreateWorksheet/1?version=1&taskType=T&task=1&filter[0].Field=Description&filter[0].Value=Night shift")
        ' The short description is type 1's WS-PH followed by the new id; for id 4 it would be
        ' "WS-PH-4".
        Assert.Equal($"WS-PH-{lNew("Id").Value(Of Decimal)}", lNew("ShortDescription").ToString())
        Dim lEdited = lNew.DeepClone()
        lEdited("Description") = "Day shift"
        ' The clone changes the description while lNew stays the original, and Submit stores it.
        Assert.True(Host.Json("Worksheet/Submit", {New With {.Entity = lEdited, .OriginalEntity = lNew}})(0)("Entity")("TransactionId").Value(Of Decimal) > 0)
        Assert.Equal("Day shift", Host.Json($"Worksheet/GetWorksheet/{lNew("Id")}")("Description").ToString())
    End Sub

    <Fact>
    Public Sub LicensedActionsOfTheGroupAreRefused()
        ' One method assignment, for sample 2, method 40, node 1.
        Dim lMethods = {New With {.Sample = 2, .MethodId = 40, .MethodNode = 1}}
        For Each lPath In {"Worksheet/GetWorksheetsForMethodAssignment", "Worksheet/AssignMethodsToWorksheet/1", "Worksheet/CreateWorksheetAndAssignMethods/1?version=1", "Worksheet/RemoveMethod/1", "Worksheet/RemoveSampleFromWorksheet/1",
                           "Plate/GetPlatesForSampleAssignment?aObjectType=Sample",
                           "Plate/GetPlatesForMethodAssignment",
                           "Plate/GetRequestsForPlateAssignment",
                           "Plate/GetPlatesForRequestAssignment",
                           "Plate/GetSamplesForPlateAssignment?aPlateId=1&aRowNumber=1&aColumnNumber=1",
                           "Plate/AssignSamplesToPlate?aPlateId=1&aObjectType=Sample",
                           "Plate/AssignValidatedSamples?aPlateId=1&aRowNumber=1&aColumnNumber=1",
                           "Plate/AssignPlatesToRequest?aRequestId=100",
                           "Plate/AssignRequestsToPlate?aPlateId=1",
                           "Plate/CreateRequestAndAssignPlates/1?version=1",
                           "Plate/CreatePlateAndAssignSamples/1?version=1&aObjectType=Sample",
                           "Plate/CreatePlateAndAssignRequests/1?version=1"}
            ' The Worksheet/Remove paths get the single object, the others the array. CObj gives
            ' both branches of If the type Object.
            Host.LicenceRefuses(lPath, If(lPath.StartsWith("Worksheet/Remove"), CObj(lMethods(0)), lMethods))
        Next
        ' CompleteWorksheet is checked without a body.
        Host.LicenceRefuses("Worksheet/CompleteWorksheet/1")
    End Sub

    <Fact>
    Public Sub ListsWorksheets()
        ' With $top=1, Single also proves the page holds exactly one row, worksheet 1.
        Dim lPage = Host.Json("Worksheets/Get?filter[0].Field=WorksheetType&filter[0].Value=1&expression=ph&$top=1")
        Assert.Equal(1D, lPage("Value").Single()("Id").Value(Of Decimal))
        Assert.Empty(Host.Json("Worksheets/Get?filter[0].Field=ShortDescription&filter[0].Value=none&expression=&$top=10")("Value"))
    End Sub

    <Fact>
    Public Sub SavesEditedWorksheetRows()
        ' A fresh worksheet, so the attribute edit doesn't touch worksheet 1.
        Dim lId = Host.Json("Worksheet/CreateWorksheet/1?version=1&taskType=T&task=1&filter[0].Field=Description&filter[0].Value=Grid worksheet")("Id").Value(Of Decimal)
        ' The Id filter and the expression "grid" must both match it, giving one grid row.
        Dim lRow = Host.Json($"Worksheets/Get?filter[0].Field=Id&filter[0].Value={lId}&expression=grid&$top=10")("Value").Single()
        Dim lEdited = lRow.DeepClone()
        ' Without ShouldSaveChanges the grid's Submit doesn't save the row's attributes and info
        ' fields.
        lEdited("ShouldSaveChanges") = True
        lEdited("Attributes") = New JArray(New JObject From {{"Id", 7}, {"Value", "field"}})
        ' Attribute 7 gets the value "field". A positive TransactionId shows the save.
        Assert.True(Host.Json("Worksheets/Submit", {New With {.Entity = lEdited, .OriginalEntity = lRow}})(0)("Entity")("TransactionId").Value(Of Decimal) > 0)
        Assert.Equal("field", Host.Json($"Worksheet/GetWorksheet/{lId}")("Attributes")(0)("Value").ToString())
        Dim lOriginal = Host.Json("Worksheets/Get?filter[0].Field=Id&filter[0].Value=1&expression=&$top=10")("Value").Single()
        lEdited = lOriginal.DeepClone()
        lEdited("ShouldSaveChanges") = True
        ' Info field 8 of card 5, node 1 on worksheet 1 gets "bench 3". The lazy read below shows
        ' it.
        lEdited("InfoFields") = New JArray(New JObject From {{"Id", 8}, {"InfoCard", 5}, {"InfoCardNodeNumber", 1}, {"Worksheet", 1}, {"InfoFieldValue", "bench 3"}})
        Host.Json("Worksheets/Submit", {New With {.Entity = lEdited, .OriginalEntity = lOriginal}})
        Assert.Equal("bench 3", Host.Json("Worksheet/GetWorksheetInfoFieldsLazy/1?infoCard=5&infoCardNodeNumber=1").Single()("InfoFieldValue").ToString())
    End Sub

    <Fact>
    Public Sub CreatesViewsAndEditsPlates()
        Assert.Equal("P6-1", Host.Json("Plate/GetPlate/1")("ShortDescription").ToString())
        ' The lazy plate details carry cards without fields. Field 9 is read per card on the lines
        ' below.
        Assert.Empty(Host.Json("Plate/GetPlateInfoDetailsLazy/1")("InfoCards")(0)("InfoFields"))
        Assert.Equal(5D, Host.Json("Plate/GetPlateInfoCards/1").Single()("Id").Value(Of Decimal))
        Assert.Equal(9D, Host.Json("Plate/GetPlateInfoFieldsLazy/1?infoCard=5&infoCardNodeNumber=1").Single()("Id").Value(Of Decimal))
        Assert.Equal({"A", "B"}, Host.Json("Plate/GetPlateDetailsHeader/1")("Rows").ToObject(Of String()))
        ' With wellLyId=0, the first row of plate 1 holds sample 1.
        Assert.Equal(1D, Host.Json("Plate/GetPlateDetailsData/1?wellLyId=0")("Rows")(0)("Sample").Value(Of Decimal))
        ' Counter 2 for plate type 1, version 1 creates two plates, both described "Run 7".
        Dim lNew = Host.Json("Plate/CreatePlate/1?version=1&taskType=T&task=1&filter[0].Field=Description&filter[0].Value=Run 7&counter[0].ID=1&counter[0].Version=1&counter[0].Counter=2")
        Assert.Equal({"Run 7", "Run 7"}, lNew.Select(Function(p) p("Description").ToString()))
        ' Counter 0 creates no plate and answers an empty array.
        Assert.Empty(Host.Json("Plate/CreatePlate/1?version=1&taskType=T&task=1&filter[0].Field=&counter[0].ID=1&counter[0].Version=1&counter[0].Counter=0"))
        ' Plate type 1 has 2 rows by 3 columns, so a new plate has 6 wells.
        Assert.Equal(6, Host.Json($"Plate/GetPlate/{lNew(0)("Id")}")("Wells").Count())
        ' The new plate copies the type of plate lNew(0): type 1, described "Six wells".
        Dim lSame = Host.Json($"Plate/CreatePlateWithSamePlateType/{lNew(0)("Id")}?taskType=T&taskId=1")
        Assert.Equal({"1", "Six wells"}, {lSame("PlateType").ToString().Replace(".0", ""), lSame("Description").ToString()})
        Dim lEdited = lSame.DeepClone()
        lEdited("Description") = "Six wells, rerun"
        ' The clone's new description is saved against lSame as the original.
        Assert.True(Host.Json("Plate/Submit", {New With {.Entity = lEdited, .OriginalEntity = lSame}})(0)("Entity")("TransactionId").Value(Of Decimal) > 0)
        Assert.Equal("Six wells, rerun", Host.Json($"Plate/GetPlate/{lSame("Id")}")("Description").ToString())
    End Sub

    <Fact>
    Public Sub RemovesASampleFromAPlate()
        ' Removes sample 3 from plate 1.
        Host.Json("Plate/RemoveSampleFromPlate?aPlateId=1&aSampleId=3", New With {.Id = 0})
        ' Empty wells have no Sample, so ?. and If map them to 0 instead of throwing.
        Assert.DoesNotContain(3D, Host.Json("Plate/GetPlate/1")("Wells").Select(Function(w) If(w("Sample")?.Value(Of Decimal?), 0D)))
        ' A second removal of sample 3 fails, and the body names the sample and the plate.
        Assert.Contains("Sample 3 is not on plate 1.", Host.Send("Plate/RemoveSampleFromPlate?aPlateId=1&aSampleId=3", New With {.Id = 0}).Body)
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsPlatesInTheGrid()
        ' Plate 1 is the only grid row for request 100 matching "six".
        Dim lRow = Host.Json("Plates/Get?filter[0].Field=Request&filter[0].Value=100&expression=six&$top=10")("Value").Single()
        ' Each request entry's Id keys one result list: request 100 gets plate 1, request 101
        ' none.
        Dim lLists = Host.Json("Plates/GetPlateLists", New With {.Requests = {New With {.Id = 1, .RequestId = 100}, New With {.Id = 2, .RequestId = 101}}})
        Assert.Equal(1D, lLists.Single(Function(l) l("Id").Value(Of Integer) = 1)("Result").Single()("Id").Value(Of Decimal))
        Assert.Empty(lLists.Single(Function(l) l("Id").Value(Of Integer) = 2)("Result"))
        Dim lEdited = lRow.DeepClone()
        ' Flagged to save, the row's attribute 7 and its info field 9 on card 5, node 1 are stored
        ' and read back below.
        lEdited("ShouldSaveChanges") = True
        lEdited("Attributes") = New JArray(New JObject From {{"Id", 7}, {"Value", "field"}})
        lEdited("InfoFields") = New JArray(New JObject From {{"Id", 9}, {"InfoCard", 5}, {"InfoCardNodeNumber", 1}, {"Plate", 1}, {"InfoFieldValue", "reader 2"}})
        Assert.True(Host.Json("Plates/Submit", {New With {.Entity = lEdited, .OriginalEntity = lRow}})(0)("Entity")("TransactionId").Value(Of Decimal) > 0)
        Assert.Equal("field", Host.Json("Plate/GetPlate/1")("Attributes")(0)("Value").ToString())
        Assert.Equal("reader 2", Host.Json("Plate/GetPlateInfoFieldsLazy/1?infoCard=5&infoCardNodeNumber=1").Single()("InfoFieldValue").ToString())
    End Sub
    <Fact>
    Public Sub ProcessesBarcodeScans()
        ' Scanned values start with the preamble "LIMS:". "S2" after it is read as sample 2.
        Assert.Equal("LIMS:", Host.Json("BarcodeScanner/GetPreamble").ToString())
        Dim lScan = Host.Json("BarcodeScanner/ExecuteScan?aScannedValue=LIMS:S2", New With {.Id = 0})
        Assert.Equal({"Sample", "2"}, {lScan("ObjectType").ToString(), lScan("ObjectId").ToString().Replace(".0", "")})
        ' An unknown sample answers normally, with MessageType "Error" rather than a failing
        ' status.
        Assert.Equal("Error", Host.Json("BarcodeScanner/ExecuteScan?aScannedValue=LIMS:S99", New With {.Id = 0})("MessageType").ToString())
        ' The worklist scan of sample 1 gives scanned elements that include 1 and not 2.
        Dim lMethods = Host.Json("BarcodeScanner/ExecuteWorklistScan?aScannedValue=LIMS:S1", New With {.Id = 0})("ScannedElements").ToObject(Of Decimal())
        Assert.True(lMethods.Contains(1D) AndAlso Not lMethods.Contains(2D))
        ' In worksheet details a sample selects its row; anything else is the selected row's value.
        Dim lSelected = Host.Json("BarcodeScanner/ExecuteWorksheetDetailsScan?aWorksheetId=1&aScannedValue=LIMS:S3&aSelectedRow=1", New With {.Rows = New Object() {}})
        ' Sample 3 sits in the second worksheet row, as the paged read of worksheet 1 shows, so
        ' row 2 is selected.
        Assert.Equal(2D, lSelected("Selection")("RowNumber").Value(Of Decimal))
        ' "6.9" isn't a sample, so it is written into selected row 1 and the answer asks for a
        ' refresh.
        Assert.True(Host.Json("BarcodeScanner/ExecuteWorksheetDetailsScan?aWorksheetId=1&aScannedValue=6.9&aSelectedRow=1", New With {.Rows = New Object() {}})("Refresh").Value(Of Boolean))
        Assert.Equal("6.9", Host.Json("Worksheet/GetWorksheetDetailsData/1?aSkip=0&aTake=1")("Rows").Single()("Value").ToString())
        ' In plate details a sample goes into the selected well.
        Dim lPlate = Host.Json("Plate/CreatePlate/1?version=1&taskType=T&task=1&filter[0].Field=")(0)("Id")
        Assert.True(Host.Json($"BarcodeScanner/ExecutePlateDetailsScan?aPlateId={lPlate}&aScannedValue=LIMS:S2&aSelectedRow=1&aSelectedColumn=2", New With {.Id = 0})("TransactionId").Value(Of Decimal) > 0)
        ' Wells(1) is the second well, row 1 and column 2, when wells are listed row by row.
        Assert.Equal(2D, Host.Json($"Plate/GetPlate/{lPlate}")("Wells")(1)("Sample").Value(Of Decimal))
        ' The well already holds sample 2, so scanning sample 3 into it fails with a message
        ' naming the well.
        Assert.Contains("Well 1/2 of plate", Host.Send($"BarcodeScanner/ExecutePlateDetailsScan?aPlateId={lPlate}&aScannedValue=LIMS:S3&aSelectedRow=1&aSelectedColumn=2", New With {.Id = 0}).Body)
    End Sub
End Class
