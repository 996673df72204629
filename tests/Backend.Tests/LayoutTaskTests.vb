Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B14: layouts, tasks, select dialogs, multi-column lists and contexts through the running app.
<Collection("Backend")>
Public Class LayoutTaskTests
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    Private Function Texts(aPath As String, aKey As String, Optional aBody As Object = Nothing) As List(Of String)
        Return Host.Json(aPath, aBody).Select(Function(s) s(aKey).ToString()).ToList()
    End Function

    <Fact>
    Public Sub BrowsesContextsAndTheirKeys()
        Assert.Equal({"Request", "Sample"}, Texts("Context/GetContextList", "Description"))
        Assert.Equal({"", "Request", "Sample"}, Texts("Context/GetContextList?aIsNullable=true", "Description"))
        Assert.Equal({"Sample type", "Plant"}, Texts("Context/GetContextDetails?aContextId=1400", "Description"))
    End Sub

    <Fact>
    Public Sub ValidatesQueryText()
        Assert.Equal(HttpStatusCode.OK, Host.Send("Context/ValidateQuery?aQuery=" & Uri.EscapeDataString("SELECT id FROM sample")).Status)
        Dim lRefused = Host.Send("Context/ValidateQuery?aQuery=" & Uri.EscapeDataString("DELETE FROM sample"))
        Assert.Equal(HttpStatusCode.InternalServerError, lRefused.Status)
        Assert.Contains("one SELECT statement", lRefused.Body)
    End Sub

    <Fact>
    Public Sub RunsTheSelectDialogOfATask()
        Dim lKeys = JArray.Parse(Host.Json("SelectDialog/GetSelectDialogData?aTaskId=1400&aVersion=1&aSubstitutionValues=" & Uri.EscapeDataString("{""Context"":""1400""}")).ToString())
        Assert.Equal({"1400", "red"}, lKeys.Select(Function(k) k("Value").ToString()))
        Dim lRoot = New With {.InfoCards = {New With {.Id = 7, .InfoFields = {New With {.Id = 1401, .InfoFieldValue = "blue"}}}}}
        Dim lTask = Host.Json("SelectDialog/OnOpenDialog?aTaskId=1400&aInfoFieldId=1401&aInfoFieldNodeNumber=1&aInfoCardId=7&aInfoCardNodeNumber=1", lRoot)
        Assert.Equal("blue", lTask("TaskKeys")(1)("Value").ToString())
        Assert.Contains("is not on info card 8", Host.Send("SelectDialog/OnOpenDialog?aTaskId=1400&aInfoFieldId=1401&aInfoFieldNodeNumber=1&aInfoCardId=8&aInfoCardNodeNumber=1", lRoot).Body)
    End Sub

    <Fact>
    Public Sub FillsMultiColumnDropDowns()
        Dim lList = Host.Json("MultiColumn/GetFilteredMultiColumnValueList", New With {.columnType = "ContextDTO", .columnID = "Id,Description", .Filter = "req"})
        Assert.Equal(1, lList("Total").Value(Of Integer))
        Assert.Equal("Request", lList("Values")(0)("Description").ToString())
        Dim lExisting = Host.Json("MultiColumn/GetFilteredMultiColumnExistingValueList", New With {.TaskId = 1400, .TaskVersion = 1, .Sequence = 1, .Take = 1})
        Assert.Equal(2, lExisting("Total").Value(Of Integer))
        Assert.Single(lExisting("Values"))
        Assert.Equal({"Id", "Description"}, Host.Json("MultiColumn/GetFilteredMultiColumnMetadata", New With {.columnType = "ContextDTO", .columnID = "Id, Description"})("Columns").Select(Function(c) c.ToString()))
        Assert.Equal(2, Host.Json("MultiColumn/GetFilteredMultiColumnExistingMetadata", New With {.columnType = "ContextDTO", .columnID = "Id"})("Total").Value(Of Integer))
    End Sub
End Class
