Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B13: users, user profiles, access rights, workspaces and launchpads through the running app.
<Collection("Backend")>
Public Class UserAccessTests
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    Private Shared Function Ids(aRows As JToken) As String()
        Return aRows.Select(Function(r) r("Id").ToString()).ToArray()
    End Function

    <Fact>
    Public Sub BrowsesAndEditsUserProfiles()
        Assert.Equal({"2"}, Ids(Host.Json("UserProfile/GetHeaders?$filter=Description eq 'Lab manager'")))
        Assert.Equal({"1"}, Ids(Host.Json("UserProfile/GetHeaders?filter=analyst&skip=0&take=5")))
        Assert.Equal("Lab analyst", Host.Json("UserProfile/GetFull?id=1&version=1")("Description").ToString())
        Dim lEmpty = Host.Json("UserProfile/GetEmpty")
        lEmpty("Description") = "Auditor"
        Dim lSaved = Host.Json("UserProfile/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)
        Assert.Equal("Auditor", Host.Json($"UserProfile/GetFull?id={lSaved("Entity")("Id")}&version=1")("Description").ToString())
    End Sub
End Class
