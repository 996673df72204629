Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B16: attribute definitions, stored versions, custom action-bar buttons through the running app.
<Collection("Backend")>
Public Class AttributeHierarchyCountTests
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    <Fact>
    Public Sub ListsAttributesForTheGrid()
        Dim lPage = Host.Json("Attributes/Get?filter[0].Field=ShortDescription&filter[0].Value=Colour&$top=1&$includeCount=true")
        Assert.Equal(2, lPage("Count").Value(Of Integer))
        Assert.Equal({"1601:1"}, lPage("Value").Select(Function(a) $"{a("Id")}:{a("Version")}"))
    End Sub

    <Fact>
    Public Sub LooksUpTheStoredVersionsFromKeyValues()
        Assert.Equal({1D, 2D}, Host.Json("Versions/GetVersions?objType=Specification", New Dictionary(Of String, String) From {{"Id", "500"}}).Select(Function(v) v.Value(Of Decimal)))
        Assert.Equal({1D}, Host.Json("Versions/GetVersions?objType=Specification", New Dictionary(Of String, String) From {{"Description", "Cheese block"}, {"Status", "2"}}).Select(Function(v) v.Value(Of Decimal)))
    End Sub

    <Fact>
    Public Sub ShowsAndRunsCustomActionBarButtons()
        Assert.Equal({"CancelMethods"}, Host.Json("ActionBar/GetCustomActionBarButtons").Select(Function(b) b("ShortDescription").ToString()))
        ' The button's generic function runs once per selected object (by its id); the changes are saved.
        Dim lRun = Host.Json("ActionBar/ExecuteActionBarCustomFunction?aCustomFunctionShortDescription=CancelMethods", {New With {.TypeName = "MethodHeaderDTO", .Id = 1601}, Nothing})
        Assert.True(lRun("TransactionId").Value(Of Long) > 0)
        Assert.Equal({"1601"}, lRun("Result").Select(Function(m) m("Id").ToString()))
        Assert.False(Host.Json("Method/ReanalysisAllowed", New With {.Id = 1601}).Value(Of Boolean))
        Assert.NotEqual(HttpStatusCode.OK, Host.Send("ActionBar/ExecuteActionBarCustomFunction?aCustomFunctionShortDescription=Nope", {New With {.TypeName = "MethodHeaderDTO", .Id = 1601}}).Status)
    End Sub
End Class
