Imports System.IO
Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B15: documents, images, utilities, reports, e-mail and history through the running app.
<Collection("Backend")>
Public Class DocumentUtilityTests
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    <Fact>
    Public Sub ListsAndLooksUpReports()
        Assert.Equal("Sample report", Host.Json("Report/GetReport?id=1")("Description").ToString())
        Assert.Equal(2, Host.Json("Report/GetReports").Count())
        Assert.Equal({"Request report"}, Host.Json("Report/GetReports?type=Request&taskId=7").Select(Function(r) r("Description").ToString()))
    End Sub

    <Fact>
    Public Sub SendsAnEmailToThePickupFolder()
        Dim lFolder = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../003_DralaRiaSuiteBackend/src/App_Data/Mail"))
        Dim lSubject = "Results " & Guid.NewGuid().ToString("N")
        Host.Json("Email/SendEmail", New With {.To = {"lab@example.org"}, .Subject = lSubject, .Body = "Done."})
        Assert.Contains(Directory.GetFiles(lFolder), Function(f) File.ReadAllText(f).Contains("Subject: " & lSubject) AndAlso File.ReadAllText(f).Contains("To: lab@example.org"))
        Assert.NotEqual(HttpStatusCode.OK, Host.Send("Email/SendEmail", New With {.Subject = "Nobody"}).Status)
    End Sub

    <Fact>
    Public Sub ShowsTheChangeHistoryOfAnObject()
        Dim lQuery = "?objectId=5&objectVersion=1&objectType=Document"
        Assert.Equal({"Approved"}, Host.Json($"History/GetHistory{lQuery}&isMerged=false&$top=10").Select(Function(h) h("Comment").ToString()))
        Assert.Equal({"Renamed"}, Host.Json($"History/GetHistory{lQuery}&isMerged=true&$top=1").Select(Function(h) h("Comment").ToString()))
        Assert.Equal("2", Host.Json($"History/GetHistoryCount{lQuery}&isMerged=true").ToString())
        Assert.Equal("0", Host.Json($"History/GetHistoryCount{lQuery}&isMerged=true&contextKeys=Other").ToString())
        Assert.Equal("SOP weighing", Host.Json("History/GetHistoryDetails", New With {.Id = 902})(0)("NewValue").ToString())
    End Sub

    <Fact>
    Public Sub FetchesImagesByLink()
        Dim lImages = Host.Json("Image/GetImages", New With {.ImageLinks = {"5#1", "5#1", "bad"}})
        Assert.Equal({"5#1"}, lImages.Children(Of JProperty)().Select(Function(p) p.Name))
        Assert.Equal("SGVsbG8=", lImages("5#1").ToString())
        Assert.Equal("SGVsbG8=", Host.Json("Image/GetImage", New With {.ImageLink = "5#1"})("Item2").ToString())
    End Sub

    <Fact>
    Public Sub SuppliesLookupListsAndPreferences()
        Assert.Equal({"LossOnDrying"}, Host.Json("Utilities/GetCustomFunctions?objecttype=MethodCell").Select(Function(f) f("Id").ToString()))
        Assert.Equal({"", "CancelSampleMethod"}, Host.Json("Utilities/GetCustomFunctionsByType?aCustomFunctionType=Generic&aInsertBlankFirstValue=true").Select(Function(f) f("Id").ToString()))
        Assert.Contains("kg", Host.Json("Utilities/GetUnits").ToObject(Of String()))
        Assert.Equal({"kg", "h"}, Host.Json("Utilities/GetUnits?aSpecificationId=90&aLocationId=30")("Units").ToObject(Of String()))
        Assert.Equal({"h"}, Host.Json("Utilities/GetTimeBasedUnits").ToObject(Of String()))
        Assert.Equal(2, Host.Json("Utilities/GetBomUsages").Count())
        Assert.Equal("Sample", Host.Json("Utilities/GetObjectTypesMapping")("0")("Name").ToString())
        Assert.True(Host.Json("Utilities/GetAllowAnyPreference").Value(Of Boolean))
    End Sub

    <Fact>
    Public Sub ValidatesADescriptionAndAQuery()
        Dim lValidated = Host.Json("Utilities/ValidateDescription?objecttype=Sample&shortdescription=C1&description=Cheese")
        Assert.True(lValidated("IsSameDescription").Value(Of Boolean))
        Assert.False(lValidated("IsSameShortDescription").Value(Of Boolean))
        Assert.Equal(HttpStatusCode.OK, Host.Send("Utilities/ValidateQuery", "select Id from Sample").Status)
        Assert.NotEqual(HttpStatusCode.OK, Host.Send("Utilities/ValidateQuery", "delete from Sample").Status)
    End Sub

    <Fact>
    Public Sub DownloadsTheServerLog()
        Dim lFolder = Host.Json("Utilities/ExtractLogDirectory", "").ToString()
        Assert.True(File.Exists(Path.Combine(lFolder, "backend.log")), lFolder)
        Dim lZip = Host.Send($"Utilities/DownloadCurrentLog?relativeLog=backend&startSelectedDate={Date.Today:yyyy-MM-dd}&endSelectedDate=Nothing")
        Assert.Equal(HttpStatusCode.OK, lZip.Status)
        Assert.StartsWith("PK", lZip.Body)
    End Sub

    <Fact>
    Public Sub ExportsASpreadsheetToPdfAndChecksThePedJob()
        Dim lPdf = Host.Send("Utilities/ConvertToPDF", New With {.Title = "Grid", .Rows = {({"a", "b"})}}).Body
        Assert.StartsWith("%PDF-1.4", lPdf)
        Assert.Contains("(Grid) Tj", lPdf)
        Assert.False(Host.Json("Utilities/PEDJobDidRunToday").Value(Of Boolean))
    End Sub
End Class
