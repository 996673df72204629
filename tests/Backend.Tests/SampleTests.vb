Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B2: samples, their parameter groups, parameters and methods, and comments through the running app.
<Collection("Backend")>
Public Class SampleTests
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    ' The parameter-group and parameter actions are licensed: the licence stand-in refuses them.
    <Fact>
    Public Sub LicensedParameterActionsAreRefused()
        Dim lAnswer = Host.Send("ParameterGroup/GetParameters?aSampleId=1&aParameterGroup=20&aParameterGroupNode=1")
        Assert.Equal(HttpStatusCode.Unauthorized, lAnswer.Status)
        Assert.Contains("No user license available for InterLimsClient", lAnswer.Body)
    End Sub

    <Fact>
    Public Sub ReadsCommentsAndTheirRules()
        Assert.Equal({"Contaminated", "Retest requested"}, Host.Json("Comment/GetAllComments?commentGroup=Sample").Select(Function(c) c("Comment").ToString()))
        Assert.True(Host.Json("Comment/GetCommentRequiredForReanalysis?ssfrom=2&lc=1").Value(Of Boolean))
        Assert.False(Host.Json("Comment/GetCommentRequiredForReanalysis?ssfrom=1&lc=1").Value(Of Boolean))
    End Sub

    <Fact>
    Public Sub AddsCommentsToARecordsHistory()
        Dim lRecord = New With {.TypeName = "SampleFullDTO", .Id = 3}
        Host.Json("Comment/Add", New With {.DTO = lRecord, .Comment = "Checked twice"})
        Host.Json("Comment/AddComment", New With {.DTO = {lRecord}, .Comment = "Batch note"})
        Dim lHistory = Host.Json("Comment/GetAll", lRecord).Select(Function(h) h("Comment").ToString()).ToList()
        Assert.Equal({"Batch note", "Checked twice"}, lHistory.Take(2))
    End Sub

    <Fact>
    Public Sub ListsTheUsersResultValidationAttributes()
        Assert.Equal({"routine"}, Host.Json("Parameter/GetUserAttributesForResultValidation").ToObject(Of String()))
    End Sub
End Class
