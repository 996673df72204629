Imports System.Net
Imports System.Net.Http
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq
Imports Xunit

' B17: the planning and maintenance services (.svc, SOAP 1.1 over basicHttpBinding) through the running app; their effects are read through api/.
<Collection("Backend")>
Public Class PlanningServicesTests
    ''' <summary>
    ''' Holds the host that xUnit passes in for the "Backend" collection; it is shared with the
    ''' other test classes of that collection.
    ''' </summary>
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    ''' <summary>
    ''' The task argument in data-contract form, with task 17 of type Planning. It is added to every
    ''' planning call.
    ''' </summary>
    Private Const TaskXml = "<aTask xmlns:t=""http://schemas.datacontract.org/2004/07/RnD.BusinessLayer.Interfaces.TaskDefinition""><t:Task>17</t:Task><t:TaskType>Planning</t:TaskType></aTask>"
    ''' <summary>
    ''' The reference date in data-contract form, as a DateTime plus an offset of zero minutes. The
    ''' samples planned from it are checked against the same day.
    ''' </summary>
    Private Const ReferenceDateXml = "<aReferenceDate xmlns:a=""http://schemas.datacontract.org/2004/07/System""><a:DateTime>2030-05-01T00:00:00Z</a:DateTime><a:OffsetMinutes>0</a:OffsetMinutes></aReferenceDate>"

    ' Calls an operation of a service with its arguments (XML of the parameters) and gives the answer's body; "api/../" leads Host.Send to the app root.
    Private Function Soap(aService As String, aOperation As String, aArguments As String, Optional aExpected As HttpStatusCode = HttpStatusCode.OK) As XElement
        ' Every operation gets the argument aDatabase first, followed by the given argument
        ' elements, inside an element named after the operation.
        Dim lContent As New StringContent($"<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body><{aOperation} xmlns=""http://tempuri.org/""><aDatabase>LIMS</aDatabase>{aArguments}</{aOperation}></s:Body></s:Envelope>", Text.Encoding.UTF8, "text/xml")
        lContent.Headers.Add("SOAPAction", $"""http://tempuri.org/I{aService}/{aOperation}""")
        Dim lAnswer = Host.Send($"../{aService}.svc", lContent)
        ' The failure message carries the status and body, so an unexpected fault shows its text.
        Assert.True(lAnswer.Status = aExpected, $"{aService}.{aOperation}: {lAnswer.Status} {lAnswer.Body}")
        ' The Body element is found by its local name, whatever its namespace prefix, so a fault
        ' body can be read the same way as a success.
        Return XDocument.Parse(lAnswer.Body).Descendants().First(Function(e) e.Name.LocalName = "Body")
    End Function

    ''' <summary>
    ''' Gathers the text of the Id child of each element with the given local name, without regard
    ''' to namespaces. First throws if such an element has no Id.
    ''' </summary>
    Private Shared Function Ids(aBody As XElement, aType As String) As List(Of String)
        Return aBody.Descendants().Where(Function(e) e.Name.LocalName = aType).Select(Function(e) e.Elements().First(Function(x) x.Name.LocalName = "Id").Value).ToList()
    End Function

    <Fact>
    Public Sub PlansSamplesAndRequestsFromAReferenceDate()
        ' Two samples of sample type 10 are planned in one call, and their ids are taken from the
        ' SampleFullDTO elements.
        Dim lSamples = Ids(Soap("Planner", "PlanSample", $"<aSampleTypeId>10</aSampleTypeId><aSampleTypeVersion>1</aSampleTypeVersion>{ReferenceDateXml}<aNumberOfSamples>2</aNumberOfSamples>{TaskXml}"), "SampleFullDTO")
        Assert.Equal(2, lSamples.Count)
        For Each lId In lSamples
            Dim lSample = Host.Json($"Sample/GetSampleLazy/{CDec(lId)}")
            Assert.Equal(10D, lSample("SampleType").Value(Of Decimal))
            ' Each planned sample carries the reference date as its planned day.
            Assert.Equal("2030-05-01", lSample("PlannedDate").Value(Of Date).ToString("yyyy-MM-dd"))
        Next
        Dim lRequests = Ids(Soap("Planner", "PlanRequest", $"<aRequestTemplateId>60</aRequestTemplateId><aRequestTemplateVersion>1</aRequestTemplateVersion>{ReferenceDateXml}<aNumberOfRequests>1</aNumberOfRequests>{TaskXml}"), "RequestFullDTO")
        Assert.Equal(60D, Host.Json($"Request/GetRequest/{CDec(lRequests.Single())}")("RequestTemplate").Value(Of Decimal))
        ' A failure reaches the caller as a fault.
        Soap("Planner", "PlanSample", $"<aSampleTypeId>999</aSampleTypeId><aSampleTypeVersion>1</aSampleTypeVersion>{ReferenceDateXml}<aNumberOfSamples>1</aNumberOfSamples>{TaskXml}", HttpStatusCode.InternalServerError)
        ' The fault shows up as a Fault element inside Body.
        Assert.NotEmpty(Soap("Planner", "PlanRequest", $"<aRequestTemplateId>999</aRequestTemplateId><aRequestTemplateVersion>1</aRequestTemplateVersion>{ReferenceDateXml}<aNumberOfRequests>1</aNumberOfRequests>{TaskXml}", HttpStatusCode.InternalServerError).Elements().Where(Function(e) e.Name.LocalName = "Fault"))
    End Sub

    <Fact>
    Public Sub PlansTheRecurringEventsOfASchedulerGroupAheadOnce()
        ' This query window covers the whole planning span, so the events of both runs are
        ' visible.
        Dim lPeriod = "SchedulerId=17&StartDate=2030-03-01T00:00:00Z&EndDate=2030-04-01T00:00:00Z"
        ' The same planning runs twice, so the check below can show that the second run adds
        ' nothing.
        For i = 1 To 2
            Soap("AdvancedPlanner", "Execute", $"<aPlanAheadDays>6</aPlanAheadDays>{TaskXml}<aSchedulerGroup>17</aSchedulerGroup><aStartDate>01/03/2030</aStartDate>")
        Next
        ' Every other day from 1 March through 6 March, without the excepted 3 March; planning again adds none.
        Dim lPlanned = Host.Json($"SchedulerEvents/GetSchedulerEvents?{lPeriod}").Where(Function(e) e("RecurrenceId").ToString() = "170")
        ' Only events of recurrence 170 are counted, compared by their day of month in UTC.
        Assert.Equal({"01", "05"}, lPlanned.Select(Function(e) e("Start").Value(Of Date).ToUniversalTime().ToString("dd")))
        ' A start date in another form is only logged.
        Soap("AdvancedPlanner", "Execute", $"<aPlanAheadDays>30</aPlanAheadDays>{TaskXml}<aSchedulerGroup>17</aSchedulerGroup><aStartDate>2030-03-01</aStartDate>")
        ' The period holds three events in all, two of which were counted above, so the run with
        ' the other date form planned nothing.
        Assert.Equal(3, Host.Json($"SchedulerEvents/GetSchedulerEvents?{lPeriod}").Count())
    End Sub

    <Fact>
    Public Sub MaintainsSpecificationsWhosePlannedEffectiveDateHasCome()
        ' The operation takes no argument besides the database.
        Soap("SpecPEDMaintainer", "Execute", "")
        ' Version 1 of specification 517 now has status 5.
        Assert.Equal(5D, Host.Json("SignOffSpecifications/GetPendingApprovals?id=517&v=1")("Status").Value(Of Decimal))
        ' Version 2 now has status 4, so the one run changed both versions.
        Assert.Equal(4D, Host.Json("SignOffSpecifications/GetPendingApprovals?id=517&v=2")("Status").Value(Of Decimal))
        ' The run is recorded, so the check of whether the job ran today turns true.
        Assert.True(Host.Json("Utilities/PEDJobDidRunToday").Value(Of Boolean))
    End Sub
End Class
