Imports System.Collections.Concurrent
Imports System.Data.Entity.Infrastructure
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.NetworkInformation
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Text
Imports System.Threading
Imports DralaRia.Uniconnect
Imports RnD.BusinessLayer
Imports RnD.Common.Model
Imports RnD.CustomFunctions
Imports RnD.CustomFunctionTypes
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs xUnit integration tests against the REST, SOAP and integration WCF services, which it hosts
''' on localhost beside a Unilink TCP host, and checks what each request leaves behind. The evidence
''' is files under "unilink", rows in DataStore, an empty "queues" tree, and call counts.
''' CountingParser and FailingIntegration are test doubles that the services reach by name. They
''' record every call in shared static counters, so the retry and drop tests can count attempts. The
''' Services fixture starts every host once for the whole class. Parallel runs are disabled because
''' all tests share those counters, folders and ports.
''' </summary>
Public Class CountingParser
    Implements ICustomUniconnectFileParser
    ''' <summary>
    ''' Keyed by file name: AddOrUpdate stores 1 on the first call and adds one on each later call,
    ''' so "conflict.log" reads 11 after eleven attempts.
    ''' </summary>
    Public Shared ReadOnly Calls As New ConcurrentDictionary(Of String, Integer)
    Public Sub New(aUow As ObjectFactory)
    End Sub
    Public Function Execute(aContent As String, aConnection As String, aFile As String, aFolder As String) As String Implements ICustomUniconnectFileParser.Execute
        Calls.AddOrUpdate(aFile, 1, Function(k, n) n + 1)
        ' The tests expect "conflict" to be retried and "fail" to be dropped at once, so the two
        ' contents throw different exception types.
        If aContent = "conflict" Then Throw New DbUpdateConcurrencyException(aContent)
        If aContent = "fail" Then Throw New InvalidDataException(aContent)
        Return aContent
    End Function
End Class

Public Class FailingIntegration
    Implements ICustomIntegrationFunction
    ''' <summary>
    ''' Shared across all instances and incremented with Interlocked, so counts from concurrent
    ''' queue work are not lost.
    ''' </summary>
    Public Shared Calls As Integer
    Public Sub New(aUow As ObjectFactory)
    End Sub
    Public Sub Execute(aObject As IntegrationObject) Implements ICustomIntegrationFunction.Execute
        Interlocked.Increment(Calls)
        ' Throws on every call, so each retry made by the integration queue is visible in Calls.
        Throw New InvalidOperationException(aObject.Data)
    End Sub
End Class

Public Class Services
    Implements IDisposable
    Public Const Url = "http://127.0.0.1:47390/"
    Public ReadOnly Hosts As New List(Of ServiceHost)
    Public Unilink As ServiceHost

    Public Sub New()
        ' Makes the relative "queues" and "unilink" paths resolve beside the test binaries,
        ' whatever directory the runner started in.
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        ' Removes files left from an earlier run, so that QueuesEmpty and Forwarded only see what
        ' this run produced.
        For Each lFolder In {"queues", "unilink"}.Where(AddressOf Directory.Exists)
            Directory.Delete(lFolder, True)
        Next
        Directory.CreateDirectory("queues/uniconnect")
        Directory.CreateDirectory("queues/integrationcall")
        OpenUnilink()
        ' The three hosts share one port and are told apart by the path suffix that Send appends
        ' to Url.
        Hosts.AddRange({New WebServiceHost(GetType(UniconnectRESTfulService), New Uri(Url & "rest")), New ServiceHost(GetType(UniconnectSOAPService), New Uri(Url & "soap")), New ServiceHost(GetType(UniconnectIntegrationService), New Uri(Url & "integration"))})
        Hosts.ForEach(Sub(h) h.Open())
    End Sub

    Public Sub OpenUnilink()
        Unilink = Global.Unilink.UnilinkService.Open("net.tcp://127.0.0.1:47334/UnilinkService", "unilink")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Unilink is read here, when the fixture is disposed, so a host reopened by OpenUnilink
        ' after an abort is the one shut down.
        Hosts.Concat({Unilink}).ToList().ForEach(Sub(h) h.Abort())
    End Sub
End Class

Public Class UniconnectTests
    Implements IClassFixture(Of Services)
    Private ReadOnly mServices As Services

    Public Sub New(aServices As Services)
        mServices = aServices
    End Sub

    Private Shared Function Send(aPath As String, aContent As HttpContent, aUser As String, Optional aSoapAction As String = Nothing) As HttpResponseMessage
        Using lClient As New HttpClient()
            ' A fresh connection each call: a request on a kept-alive connection that the listener dropped may be sent again.
            lClient.DefaultRequestHeaders.ConnectionClose = True
            If aUser IsNot Nothing Then lClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes(aUser)))
            ' SOAP 1.1 over HTTP takes the action as a quoted SOAPAction header, which WCF uses to
            ' pick the operation.
            If aSoapAction IsNot Nothing Then aContent.Headers.Add("SOAPAction", $"""{aSoapAction}""")
            ' No content means a GET, otherwise a POST; .Result blocks, so each test stays
            ' synchronous.
            Return If(aContent Is Nothing, lClient.GetAsync(Services.Url & aPath), lClient.PostAsync(Services.Url & aPath, aContent)).Result
        End Using
    End Function

    Private Shared Function Upload(aFile As String, aText As String, aParser As String, aDatabase As String, Optional aUser As String = "lab:pw") As HttpStatusCode
        ' A single multipart part named "files" carries the text as UTF-8 bytes, with aFile as its
        ' file name.
        Dim lBody As New MultipartFormDataContent From {{New ByteArrayContent(Encoding.UTF8.GetBytes(aText)), "files", aFile}}
        Return Send($"rest/ProcessUniconnectFile?ParserName={aParser}&ConnectionName={aDatabase}&TimeZoneId=UTC", lBody, aUser).StatusCode
    End Function

    Private Shared Function Soap(aService As String, aAction As String, aBody As String, Optional aUser As String = "lab:pw") As HttpResponseMessage
        Dim lEnvelope = $"<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body>{aBody}</s:Body></s:Envelope>"
        Return Send(aService, New StringContent(lEnvelope, Encoding.UTF8, "text/xml"), aUser, aAction)
    End Function

    Private Shared Function SoapUpload(aFile As String, aText As String, Optional aUser As String = "lab:pw") As HttpResponseMessage
        Return Soap("soap", "http://tempuri.org/IUniconnectSOAPService/ProcessUniconnectFile", "<ProcessUniconnectFile xmlns=""http://tempuri.org/""><aFileProcessParameters xmlns:d=""http://schemas.datacontract.org/2004/07/DralaRia.Uniconnect"">" &
            $"<d:ConnectionName>LimsSoap</d:ConnectionName><d:Data>{Convert.ToBase64String(Encoding.UTF8.GetBytes(aText))}</d:Data><d:FileName>{aFile}</d:FileName><d:ParserName>PlainTextParser</d:ParserName><d:SourceFolderPath>in</d:SourceFolderPath><d:TimeZoneId>Europe/Brussels</d:TimeZoneId></aFileProcessParameters></ProcessUniconnectFile>", aUser)
    End Function

    Private Shared Function Execute(aId As Integer, aFunction As String, aData As String) As String
        ' Passes Nothing as the user, so the integration service is called with no Authorization
        ' header.
        Return Soap("integration", "RnD.Uniconnect/UniconnectIntegrationService/Execute", "<Execute xmlns=""RnD.Uniconnect""><aIntegrationObject xmlns:d=""http://schemas.datacontract.org/2004/07/RnD.Common.Model"">" &
            $"<d:CustomFunctionName>{aFunction}</d:CustomFunctionName><d:Data>{aData}</d:Data><d:DatabaseName>LimsIntegration</d:DatabaseName><d:ID>{aId}</d:ID></aIntegrationObject></Execute>", Nothing).Content.ReadAsStringAsync().Result
    End Function

    Private Shared Sub WaitUntil(aCondition As Func(Of Boolean))
        Dim lEnd = DateTime.UtcNow.AddSeconds(30)
        ' Polls every 50 ms for up to 30 seconds and returns quietly on timeout, so callers assert
        ' the state afterwards.
        While Not aCondition() AndAlso DateTime.UtcNow < lEnd
            Thread.Sleep(50)
        End While
    End Sub

    Private Shared Function QueuesEmpty() As Boolean
        ' Searches every subfolder, so a file waiting in either queue counts as not empty.
        Return Not Directory.EnumerateFiles("queues", "*", SearchOption.AllDirectories).Any()
    End Function

    Private Shared Function Forwarded(aFile As String) As String
        WaitUntil(Function() File.Exists("unilink/" & aFile))
        Return File.ReadAllText("unilink/" & aFile)
    End Function

    <Fact>
    Public Sub RestUploadIsParsedSavedAndForwardedToUnilink()
        Assert.Equal(HttpStatusCode.OK, Upload("rest.csv", "temp;21.5" & vbCrLf & "ph,7.1", "PlainTextParser", "LimsRest"))
        ' The test expects each forwarded line to start with the file name, with both ";" and ","
        ' read as separators.
        Assert.Equal("rest.csv;temp;21.5" & vbCrLf & "rest.csv;ph;7.1", Forwarded("rest.csv"))
        Assert.Equal({"temp", "ph"}, DataStore.For("LimsRest").Table(Of ParsedValue)().Select(Function(v) v.Name))
    End Sub

    <Fact>
    Public Sub AFileJobClosesItsUnilinkConnectionWhenItEnds()
        ' Counts established TCP connections to port 47334, the port OpenUnilink listens on.
        Dim lOpen = Function() IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().Count(Function(c) c.RemoteEndPoint.Port = 47334 AndAlso c.State = TcpState.Established)
        Upload("closed.csv", "a;1", "PlainTextParser", "LimsClose")
        Forwarded("closed.csv")
        ' Waits for the count to reach zero first, so the assert does not race the job's teardown.
        WaitUntil(Function() lOpen() = 0)
        Assert.Equal(0, lOpen())
    End Sub

    <Fact>
    Public Sub SoapUploadIsParsedAndForwardedToUnilink()
        Assert.Contains("<ProcessUniconnectFileResult>true<", SoapUpload("soap.txt", "a;1").Content.ReadAsStringAsync().Result)
        Assert.Equal("soap.txt;a;1", Forwarded("soap.txt"))
    End Sub

    <Fact>
    Public Sub BothServicesListTheParserTypesSettingDroppingTextAfterASecondColon()
        ' The expected list is csv/PlainTextParser then log/CountingParser, in that order, on both
        ' services.
        Assert.Equal("[{""ExtensionName"":""csv"",""ParserName"":""PlainTextParser""},{""ExtensionName"":""log"",""ParserName"":""CountingParser""}]", Send("rest/GetFormatTypes", Nothing, "lab:pw").Content.ReadAsStringAsync().Result)
        Dim lSoap = XDocument.Parse(Soap("soap", "http://tempuri.org/IUniconnectSOAPService/GetFormatTypes", "<GetFormatTypes xmlns=""http://tempuri.org/""/>").Content.ReadAsStringAsync().Result)
        ' Takes the leaf elements in document order, which flattens each extension/parser pair of
        ' the SOAP reply into a flat list.
        Assert.Equal({"csv", "PlainTextParser", "log", "CountingParser"}, lSoap.Descendants().Where(Function(e) Not e.HasElements).Select(Function(e) e.Value))
    End Sub

    <Fact>
    Public Sub ExecuteAnswersOkAndTheNamedFunctionRunsAndIsSaved()
        Assert.Contains("<ExecuteResult>OK</ExecuteResult>", Execute(42, "StoreIntegrationData", "batch 7 released"))
        WaitUntil(Function() DataStore.For("LimsIntegration").Table(Of IntegrationRecord)().Any())
        Dim lRecord = Assert.Single(DataStore.For("LimsIntegration").Table(Of IntegrationRecord)())
        ' The "0" format turns the numeric Id into "42", so all three fields compare as strings.
        Assert.Equal({"42", "StoreIntegrationData", "batch 7 released"}, {$"{lRecord.Id:0}", lRecord.FunctionName, lRecord.Data})
    End Sub

    <Fact>
    Public Sub CallersWithoutTheRoleGet403OnBothUploadServices()
        ' Tries no credentials, a user without the role, and a wrong password, each against both
        ' upload services.
        For Each lUser In {Nothing, "viewer:pw", "lab:wrong"}
            Assert.Equal(HttpStatusCode.Forbidden, Upload("denied.csv", "a;1", "PlainTextParser", "LimsDenied", lUser))
            Assert.Equal(HttpStatusCode.Forbidden, SoapUpload("denied.txt", "a;1", lUser).StatusCode)
        Next
        ' An empty queue tree shows that no denied upload was enqueued.
        Assert.True(QueuesEmpty())
    End Sub

    <Fact>
    Public Sub UploadsWithoutAFileAnswerFalseOnBothServices()
        Assert.Equal("false", Send("rest/ProcessUniconnectFile?ParserName=PlainTextParser&ConnectionName=LimsNoFile&TimeZoneId=UTC", New StringContent("a;1"), "lab:pw").Content.ReadAsStringAsync().Result)
        Assert.Contains("<ProcessUniconnectFileResult>false<", Soap("soap", "http://tempuri.org/IUniconnectSOAPService/ProcessUniconnectFile", "<ProcessUniconnectFile xmlns=""http://tempuri.org/""><aFileProcessParameters/></ProcessUniconnectFile>").Content.ReadAsStringAsync().Result)
        Assert.True(QueuesEmpty())
    End Sub

    <Fact>
    Public Sub MissingParserParserFailureAndUnilinkFailureDropTheFileAtOnce()
        Upload("missing.log", "a;1", "NoSuchParser", "LimsDrop")
        Upload("failing.log", "fail", "CountingParser", "LimsDrop")
        ' Lets the first two files drain before Unilink goes down, so the outage only affects
        ' offline.log.
        WaitUntil(AddressOf QueuesEmpty)
        ' Aborting the host makes forwarding fail; Finally reopens it so that later tests can
        ' still forward.
        mServices.Unilink.Abort()
        Try
            Upload("offline.log", "a;1", "CountingParser", "LimsDrop")
            WaitUntil(AddressOf QueuesEmpty)
        Finally
            mServices.OpenUnilink()
        End Try
        ' The indexer throws if a key was never added, so this also proves each file reached the
        ' parser; a count of 1 shows no retry. missing.log never reaches CountingParser.
        Assert.Equal({1, 1}, {CountingParser.Calls("failing.log"), CountingParser.Calls("offline.log")})
        Assert.Empty(Directory.GetFiles("unilink", "*.log"))
    End Sub

    <Fact>
    Public Sub OtherFailuresAreRetriedUpToTheLimitOfEachQueue()
        Upload("conflict.log", "conflict", "CountingParser", "LimsRetry")
        Assert.Contains("<ExecuteResult>OK</ExecuteResult>", Execute(7, "FailingIntegration", "always fails"))
        ' GetOrAdd is used while polling because "conflict.log" may not be in the dictionary yet,
        ' and the indexer would throw.
        WaitUntil(Function() CountingParser.Calls.GetOrAdd("conflict.log", 0) = 11 AndAlso FailingIntegration.Calls = 4 AndAlso QueuesEmpty())
        ' Waits after the limits are reached, so any attempt beyond 11 or 4 would show up in the
        ' assert.
        Thread.Sleep(500)
        Assert.Equal({11, 4}, {CountingParser.Calls("conflict.log"), FailingIntegration.Calls})
        Assert.True(QueuesEmpty())
    End Sub
End Class
