Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B10: method and parameter definitions, parameter profiles, test plans, conditions, condition sets and protocols through the running app.
<Collection("Backend")>
Public Class DefinitionsProtocolTests
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    Private Shared Function Texts(aRows As JToken, aField As String) As String()
        Return aRows.Select(Function(r) r(aField).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub ListsConditions()
        Assert.Equal({"25 °C / 60 % RH", "40 °C / 75 % RH"}, Texts(Host.Json("Condition/GetConditions"), "Description"))
    End Sub

    <Fact>
    Public Sub BrowsesCreatesAndEditsConditionSets()
        Assert.Contains("Accelerated", Texts(Host.Json("ConditionSet/GetHeaders"), "Description"))
        Assert.Equal({"1"}, Host.Json("ConditionSet/GetFull?id=1")("Conditions").ToObject(Of String()))
        Dim lEmpty = Host.Json("ConditionSet/GetEmpty")
        lEmpty("Description") = "Photostability"
        Dim lSaved = Host.Json("ConditionSet/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)
        Assert.Null(lSaved("OriginalEntity").Value(Of String))
        Assert.Equal("Photostability", Host.Json($"ConditionSet/GetFull?id={lSaved("Entity")("Id")}")("Description").ToString())
        ' An unknown condition set is a business error.
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send("ConditionSet/GetFull?id=99").Status)
    End Sub

    <Fact>
    Public Sub BrowsesVersionsAndEditsProtocols()
        Assert.Contains("Stability 6 months", Texts(Host.Json("Protocol/GetHeaders"), "Description"))
        Assert.Equal(2, Host.Json("Protocol/GetFull?id=1&version=1")("TimePoints").Count())
        Dim lEmpty = Host.Json("Protocol/GetEmpty")
        lEmpty("Description") = "Stability 12 months"
        Dim lId = Host.Json("Protocol/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("Id").Value(Of Decimal)
        Assert.Equal("2", Host.Json($"Protocol/CreateNewVersion?id={lId}&version=1")("Version").ToString())
        Assert.Equal("2", Host.Json($"Protocol/GetEditableVersion?id={lId}")("Version").ToString())
        Assert.Equal("Stability 12 months", Host.Json($"Protocol/GetFull?id={lId}&version=1")("Description").ToString())
        ' Listing protocols needs a licence.
        Assert.Equal(HttpStatusCode.Unauthorized, Host.Send("Protocols/Get?filter[0].Field=Description&filter[0].Value=x").Status)
    End Sub

    <Fact>
    Public Sub ShowsAProtocolMatrix()
        Assert.Equal({"T0", "T3M"}, Texts(Host.Json("Protocol/GetMatrixHeader?id=1&version=1"), "Description"))
        Dim lMatrix = Host.Json("Protocol/GetMatrix?id=1&version=1")
        Assert.Equal({"Accelerated", "Long term"}, Texts(lMatrix, "ConditionSet"))
        Assert.Equal({"1", "2"}, {lMatrix(0)("T0").ToString(), lMatrix(0)("T3M").ToString()})
    End Sub
End Class
