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
End Class
