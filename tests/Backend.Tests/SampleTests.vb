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
End Class
