Imports System.Net
Imports Xunit

' B0: the running app, its global filters and the checks that every request passes.
<Collection("Backend")>
Public Class StartTests
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    <Fact>
    Public Sub UnhandledExceptionBecomes500WithTheActionsMessage()
        ' An Unit entry with a null Entity makes the action fail. The 500 answer carries the
        ' action's own text in ExceptionMessage.
        Dim lAnswer = Host.Send("Unit/Submit", {New With {.Id = 0, .Entity = CType(Nothing, Object)}})
        Assert.Equal(HttpStatusCode.InternalServerError, lAnswer.Status)
        Assert.Equal("Unit update failed.", Newtonsoft.Json.Linq.JObject.Parse(lAnswer.Body)("ExceptionMessage").ToString())
        ' An action without a message key gets the general text.
        Assert.Contains("Internal server error!", Host.Send("TimeZone/CorrespondentWindowsTimeZone?aIanaId=Nowhere/Atlantis").Body)
    End Sub

    <Theory>
    <InlineData("Database", "No database specified!")>
    <InlineData("BrowserGuid", "No browser guid specified!")>
    <InlineData("Client-TimeZone", "Client timezone not specified")>
    Public Sub MissingHeaderGives400(aHeader As String, aMessage As String)
        ' aLeaveOut drops a single required header from the request.
        Dim lAnswer = Host.Send("Configuration/GetCurrentUser", aLeaveOut:=aHeader)
        Assert.Equal(HttpStatusCode.BadRequest, lAnswer.Status)
        ' The body is a JSON string, so the expected text is wrapped in quotes.
        Assert.Equal($"""{aMessage}""", lAnswer.Body)
    End Sub

    <Fact>
    Public Sub LicensedActionIsRefusedWithTheLicenceMessage()
        Dim lAnswer = Host.Send("Studies/Get")
        Assert.Equal(HttpStatusCode.Unauthorized, lAnswer.Status)
        ' The message names the licence that Studies/Get needs.
        Assert.Contains("No user license available for Write", lAnswer.Body)
    End Sub

    <Fact>
    Public Sub TokenAuthenticationRefusesRequestsWithoutAValidToken()
        ' A separate host gets its own settings, with external authentication switched on and one
        ' token mapped to a user name. Using disposes it at the end.
        Using lHost As New BackendHost(New Dictionary(Of String, String) From {{"ExternalAuthenticationEnabled", "true"}, {"AuthenticationTokens", "t0k3n=lims"}})
            Assert.Equal(HttpStatusCode.Unauthorized, lHost.Send("Configuration/GetDatabases").Status)
            ' A token that is not in the map is refused just like a missing one.
            Assert.Equal(HttpStatusCode.Unauthorized, lHost.Send("Configuration/GetDatabases", aToken:="wrong").Status)
            Assert.Equal(HttpStatusCode.OK, lHost.Send("Configuration/GetDatabases", aToken:="t0k3n").Status)
        End Using
    End Sub
End Class
