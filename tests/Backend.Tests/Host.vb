Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports Newtonsoft.Json.Linq
Imports Xunit

' Runs the back end with its README start command (fastcgi-mono-server4 behind nginx) and sends requests with the headers BaseController reads.
Public Class BackendHost
    Implements IDisposable

    ''' <summary>
    ''' start.sh is found five folders above the test output folder; the src folder next to it holds
    ''' the application that the host copies.
    ''' </summary>
    Private Shared ReadOnly Script As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../003_DralaRiaSuiteBackend/start.sh"))
    ''' <summary>
    ''' Each host takes its own free port, which also names the temporary copy of the application.
    ''' </summary>
    Private ReadOnly mPort As Integer = FreePort()
    ''' <summary>
    ''' Nothing unless app settings are given; only then do Run and Dispose pass on or delete the
    ''' copy.
    ''' </summary>
    Private ReadOnly mAppRoot As String
    Public ReadOnly Client As New HttpClient With {.Timeout = TimeSpan.FromSeconds(120)}

    ''' aAppSettings, when given, are set in a copy of the application folder's Web.config.
    Public Sub New()
        ' xUnit creates the fixture through this constructor, so the collection runs the
        ' application folder unchanged.
        Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' Files with /obj/ in their path are skipped, and each setting must match exactly one existing
    ''' add key in appSettings, or Single throws.
    ''' </summary>
    Friend Sub New(aAppSettings As Dictionary(Of String, String))
        If aAppSettings IsNot Nothing Then
            mAppRoot = Path.Combine(Path.GetTempPath(), "dralaria-app-" & mPort)
            Dim lSource = Path.Combine(Path.GetDirectoryName(Script), "src")
            For Each lFile In Directory.GetFiles(lSource, "*", SearchOption.AllDirectories).Where(Function(f) Not f.Contains("/obj/"))
                ' The relative path is the file path without the source folder and its separator.
                Dim lTarget = Path.Combine(mAppRoot, lFile.Substring(lSource.Length + 1))
                Directory.CreateDirectory(Path.GetDirectoryName(lTarget))
                File.Copy(lFile, lTarget, True)
            Next
            Dim lConfig = XDocument.Load(Path.Combine(mAppRoot, "Web.config"))
            For Each lSetting In aAppSettings
                lConfig.Root.Element("appSettings").Elements("add").Single(Function(e) e.@key = lSetting.Key).@value = lSetting.Value
            Next
            lConfig.Save(Path.Combine(mAppRoot, "Web.config"))
        End If
        ' Run waits only for the script to exit, so the app may still be starting; the loop below
        ' waits for it.
        Run("")
        Dim lDeadline = Date.Now.AddMinutes(3)
        Do
            Try
                ' Any status below 500 counts as running, even 401 or 404; connection failures are
                ' swallowed and retried once a second.
                If Send("Configuration/GetVersion").Status < HttpStatusCode.InternalServerError Then Exit Do
            Catch ex As Exception
            End Try
            ' After three minutes the assertion throws out of the constructor.
            Assert.True(Date.Now < lDeadline, "The back end did not start.")
            Threading.Thread.Sleep(1000)
        Loop
    End Sub

    Private Sub Run(aArgument As String)
        Dim lStart As New ProcessStartInfo("bash", $"""{Script}"" {aArgument}") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        lStart.EnvironmentVariables("PORT") = mPort.ToString()
        If mAppRoot IsNot Nothing Then lStart.EnvironmentVariables("APP_ROOT") = mAppRoot
        Using lProcess = Process.Start(lStart)
            ' The output is read to its end before waiting, so a full pipe cannot stall the
            ' script.
            lProcess.StandardOutput.ReadToEnd()
            lProcess.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' Port 0 lets the system pick a free port, which is read and released at once so the back end
    ''' can bind it.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim lListener As New TcpListener(IPAddress.Loopback, 0)
        lListener.Start()
        FreePort = CType(lListener.LocalEndpoint, IPEndPoint).Port
        lListener.Stop()
    End Function

    ''' Sends a GET, or a POST of aBody (as JSON unless it is HttpContent); aLeaveOut names a header not to send, aHeader ("Name:value") one more to send.
    Public Function Send(aPath As String, Optional aBody As Object = Nothing, Optional aLeaveOut As String = Nothing, Optional aToken As String = Nothing, Optional aHeader As String = "") As (Status As HttpStatusCode, Body As String)
        ' GET when there is no body and POST otherwise; paths starting with odata skip the api/
        ' prefix.
        Dim lRequest As New HttpRequestMessage(If(aBody Is Nothing, HttpMethod.Get, HttpMethod.Post), $"http://127.0.0.1:{mPort}/{If(aPath.StartsWith("odata"), "", "api/")}{aPath}")
        ' The fixed headers plus aHeader; the empty default is dropped.
        For Each lHeader In {"Database:LIMS", "BrowserGuid:5f0e8f5e-2f64-4a57-9f7a-3a1a1d4c8c11", "Client-TimeZone:W. Europe Standard Time", "UserAppLanguagePref:en-US", aHeader}.Where(Function(h) h <> "")
            ' Only the text up to a second colon is kept, so a header value must not contain a
            ' colon.
            Dim lParts = lHeader.Split(":"c)
            ' A header whose name equals aLeaveOut is not sent.
            If lParts(0) <> aLeaveOut Then lRequest.Headers.Add(lParts(0), lParts(1))
        Next
        If aToken IsNot Nothing Then lRequest.Headers.Authorization = New Headers.AuthenticationHeaderValue("Bearer", aToken)
        ' HttpContent is sent unchanged; anything else is serialized by Json.NET, so a JSON null
        ' token becomes the body null.
        If aBody IsNot Nothing Then lRequest.Content = If(TryCast(aBody, HttpContent), New StringContent(Newtonsoft.Json.JsonConvert.SerializeObject(aBody), Text.Encoding.UTF8, "application/json"))
        Dim lResponse = Client.SendAsync(lRequest).Result
        Return (lResponse.StatusCode, lResponse.Content.ReadAsStringAsync().Result)
    End Function

    Public Function Json(aPath As String, Optional aBody As Object = Nothing) As JToken
        Dim lAnswer = Send(aPath, aBody)
        ' Only 200 and 204 pass, and the failure message names the path, status and body.
        Assert.True(lAnswer.Status = HttpStatusCode.OK OrElse lAnswer.Status = HttpStatusCode.NoContent, $"{aPath}: {lAnswer.Status} {lAnswer.Body}")
        ' An empty body, as with 204, gives a JSON null token.
        Return If(lAnswer.Body = "", JValue.CreateNull(), JToken.Parse(lAnswer.Body))
    End Function

    ''' Asserts that aPath (a POST of aBody when given) is refused with the licence stand-in's message.
    Public Sub LicenceRefuses(aPath As String, Optional aBody As Object = Nothing)
        Dim lAnswer = Send(aPath, aBody)
        Assert.True(lAnswer.Status = HttpStatusCode.Unauthorized AndAlso lAnswer.Body.Contains("No user license available for"), $"{aPath}: {lAnswer.Status} {lAnswer.Body}")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The script with the stop argument shuts the back end down before the copy is deleted.
        Run("stop")
        If mAppRoot IsNot Nothing Then Directory.Delete(mAppRoot, True)
    End Sub
End Class

''' <summary>
''' Links the Backend collection name to a single BackendHost, created before the first test of any
''' class in the collection and disposed after the last; tests in one collection do not run in
''' parallel.
''' </summary>
<CollectionDefinition("Backend")>
Public Class BackendCollection
    Implements ICollectionFixture(Of BackendHost)
End Class
