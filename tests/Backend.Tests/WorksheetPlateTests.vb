Imports Newtonsoft.Json.Linq
Imports Xunit

' B8: worksheets, worksheet types, plates, plate types, well types and barcode scans through the running app.
<Collection("Backend")>
Public Class WorksheetPlateTests
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    Private Function Ids(aPath As String, Optional aKey As String = "Id", Optional aBody As Object = Nothing) As List(Of Decimal)
        Return Host.Json(aPath, aBody).Select(Function(s) s(aKey).Value(Of Decimal)).ToList()
    End Function

    ' Saves a new object from GetEmpty with the given values through Submit; gives its id.
    Private Function Submitted(aController As String, aValues As JObject) As Decimal
        Dim lEmpty = CType(Host.Json($"{aController}/GetEmpty"), JObject)
        lEmpty.Merge(aValues)
        Return Host.Json($"{aController}/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("Id").Value(Of Decimal)
    End Function

    <Fact>
    Public Sub BrowsesCreatesVersionsAndEditsWorksheetTypes()
        Assert.Equal("pH series", Host.Json("WorksheetType/GetFull/1?version=1")("Description").ToString())
        Assert.Equal({1D}, Ids("WorksheetType/GetWorksheetTypes?filter[0].Field=ShortDescription&filter[0].Value=WS-PH&$top=10"))
        Assert.Empty(Host.Json("WorksheetType/GetWorksheetTypes?filter[0].Field=ShortDescription&filter[0].Value=WS-OLD&$top=10"))
        Assert.Equal({2D}, Ids("WorksheetType/GetHeaders?$filter=ShortDescription eq 'WS-OLD'"))
        Assert.Equal({1D}, Ids("WorksheetType/GetHeaders?$filter=Attributes/any(a: a/Value eq 'lab')"))
        Dim lId = Submitted("WorksheetType", New JObject From {{"ShortDescription", "WS-FAT"}})
        Assert.Equal(2D, Host.Json($"WorksheetType/CreateNewVersion/{lId}?version=1")("Version").Value(Of Decimal))
        Assert.Equal("WS-FAT", Host.Json($"WorksheetType/GetEditableVersion/{lId}")("ShortDescription").ToString())
    End Sub

    <Fact>
    Public Sub ListsTheActiveWorksheetTypes()
        Dim lPage = Host.Json("WorksheetTypes/Get?filter[0].Field=&expression=series&$top=10")
        Assert.Equal({1D}, lPage("Value").Select(Function(t) t("Id").Value(Of Decimal)))
    End Sub

    <Fact>
    Public Sub BrowsesPlateTypes()
        Assert.Equal(3, Host.Json("PlateType/GetFull/1?version=1")("NumberOfColumns").Value(Of Integer))
        Assert.Equal({1D}, Ids("PlateType/GetPlateTypes?filter[0].Field=Description&filter[0].Operator=contains&filter[0].Value=wells&$top=10"))
        Assert.Equal({2D}, Ids("PlateType/GetHeaders?$filter=Active eq false"))
        Assert.Equal({1D}, Ids("PlateType/GetHeaders?$filter=Attributes/any(a: a/Value eq 'lab')"))
    End Sub

    <Fact>
    Public Sub CreatesVersionsAndSavesPlateTypes()
        Dim lId = Submitted("PlateType", New JObject From {{"ShortDescription", "P2"}, {"NumberOfRows", 1}, {"NumberOfColumns", 2}})
        Assert.Equal(2D, Host.Json($"PlateType/CreateNewVersion/{lId}?version=1")("Version").Value(Of Decimal))
        Assert.Equal("P2", Host.Json($"PlateType/GetEditableVersion/{lId}")("ShortDescription").ToString())
    End Sub

    <Fact>
    Public Sub ViewsAndEditsAPlateTypesWellLayout()
        Dim lHeader = Host.Json("PlateType/GetPlateTypeDetailsHeader?aId=1&aVersion=1")
        Assert.Equal({"A", "B"}, lHeader("Rows").ToObject(Of String()))
        Assert.Equal({"1", "2", "3"}, lHeader("Columns").ToObject(Of String()))
        Dim lId = Submitted("PlateType", New JObject From {{"ShortDescription", "P1"}, {"NumberOfRows", 1}, {"NumberOfColumns", 1}})
        Assert.True(Host.Json($"PlateType/UpdatePlateTypeDetails?Id={lId}&Version=1", New With {.Rows = {New With {.RowNumber = 1, .ColumnNumber = 1, .WellType = 2}}})("TransactionId").Value(Of Decimal) > 0)
        Assert.Equal(2D, Host.Json($"PlateType/GetPlateTypeDetailsData?aId={lId}&aVersion=1")("Rows").Single()("WellType").Value(Of Decimal))
    End Sub

    <Fact>
    Public Sub ListsActivePlateTypes()
        Assert.Equal({1D}, Host.Json("PlateTypes/Get?filter[0].Field=&scannedElements=1&scannedElements=2&$top=10")("Value").Select(Function(t) t("Id").Value(Of Decimal)))
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsWellTypes()
        Assert.Equal({1D, 2D, 3D}, Ids("WellType/GetHeaders?$filter=Id lt 4"))
        Assert.Equal({1D, 2D}, Ids("WellType/GetFilteredHeaders?$filter=Id lt 4"))
        Assert.Equal("Blank", Host.Json("WellType/GetWellType/2")("Description").ToString())
        Assert.Equal({1D}, Host.Json("WellType/GetSampleWellType").ToObject(Of Decimal()))
        Dim lId = Submitted("WellType", New JObject From {{"Description", "Control"}})
        Assert.Equal("Control", Host.Json($"WellType/GetWellType/{lId}")("Description").ToString())
        Host.Json($"WellType/RemoveWellType?aWellType={lId}", New With {.Id = 0})
        Assert.Contains($"Well type {lId} does not exist.", Host.Send($"WellType/GetWellType/{lId}").Body)
    End Sub
End Class
