' Stand-in for the LIMS business layer's planning: task details, planning of samples and requests from a reference date, planning of scheduler events ahead, maintenance of specifications by planned effective date.
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.TaskDefinition
    Public Class TaskDetails
        Public Property Task As String
        Public Property TaskType As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property SchedulerEventPlanner As SchedulerEventPlannerService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property SchedulerEventPlanner As SchedulerEventPlannerService Implements Interfaces.Factory.IBusinessObjectFactory.SchedulerEventPlanner
            Get
                Return New SchedulerEventPlannerService(Me)
            End Get
        End Property
    End Class

    Partial Public Class SampleService
        Public Function PlanSample(aSampleType As Decimal?, aVersion As Decimal?, aReferenceDate As DateTimeOffset, aNumber As Decimal) As List(Of SampleFullDTO)
            Return PlanSample(aSampleType, aVersion, aReferenceDate.DateTime, aNumber, Nothing)
        End Function
    End Class

    Partial Public Class RequestService
        Public Function PlanRequest(aTemplate As Decimal?, aVersion As Decimal?, aReferenceDate As DateTimeOffset, aNumber As Decimal) As List(Of RequestFullDTO)
            Return PlanRequest(aTemplate, aVersion, aReferenceDate.DateTime, aNumber)
        End Function
    End Class

    Partial Public Class InterspecServices
        Public ReadOnly Property SpecificationMaintainer As SpecificationMaintainerService
            Get
                Return New SpecificationMaintainerService(mUow)
            End Get
        End Property
    End Class

    Partial Public Class SpecificationMaintainerService
        Inherits Table(Of SpecificationFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        ' An approved version whose planned effective date has come becomes current (status 4); the older current versions of the same specification become historic (status 5).
        Public Sub MaintainSpecifications(aNow As DateTimeOffset)
            Dim lAll = All().Select(Function(s) Samples.Copy(Of SpecificationFullDTO)(s)).ToList()
            For Each lDue In lAll.Where(Function(s) Equals(s.Status, 3D) AndAlso s.PlannedEffectiveDate.HasValue AndAlso s.PlannedEffectiveDate.Value <= aNow).ToList()
                For Each lOld In lAll.Where(Function(s) Equals(s.Id, lDue.Id) AndAlso s.Version < lDue.Version AndAlso Equals(s.Status, 4D)).ToList()
                    lOld.Status = 5D : Save(lOld)
                Next
                lDue.Status = 4D : Save(lDue)
            Next
            Uow.Table(Of PEDJobRun)().Save(New PEDJobRun With {.RunDate = aNow.LocalDateTime})
        End Sub
    End Class

    Public Class SchedulerEventPlannerService
        Inherits Table(Of SchedulerEventFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        ' Stores every occurrence within the period of the recurring events of the schedulers (of the group, by id or description; all without one) as an event of its series, once; gives each planned event with the test plan of its series.
        Public Function PlanAllSchedules(aStart As Date, aEnd As Date, aSchedulerGroup As String) As List(Of KeyValuePair(Of Decimal, List(Of ITestPlanItem)))
            Dim lGroups = Uow.Table(Of SchedulerGroupDTO)().All().Where(Function(g) g.Description = aSchedulerGroup).Select(Function(g) g.Id).ToList()
            Dim lSchedulers = Uow.Scheduler.All().Where(Function(s) String.IsNullOrEmpty(aSchedulerGroup) OrElse CStr(s.SchedulerGroup) = aSchedulerGroup OrElse lGroups.Contains(s.SchedulerGroup)).Select(Function(s) s.Id).ToList()
            Dim lEvents = All()
            Dim lResult As New List(Of KeyValuePair(Of Decimal, List(Of ITestPlanItem)))
            For Each lSeries In lEvents.Where(Function(e) lSchedulers.Contains(e.Scheduler) AndAlso Not String.IsNullOrEmpty(e.RecurrenceRule)).ToList()
                For Each lStart In Occurrences(lSeries, New DateTimeOffset(aStart), New DateTimeOffset(aEnd))
                    If lEvents.Any(Function(e) Equals(e.RecurrenceId, lSeries.ID) AndAlso e.Start = lStart) Then Continue For
                    Dim lEvent = Samples.Copy(Of SchedulerEventFullDTO)(lSeries)
                    lEvent.ID = Nothing : lEvent.RecurrenceId = lSeries.ID : lEvent.RecurrenceRule = Nothing : lEvent.RecurrenceException = Nothing
                    lEvent.End = lStart + (lSeries.End - lSeries.Start) : lEvent.Start = lStart
                    Save(lEvent)
                    lResult.Add(New KeyValuePair(Of Decimal, List(Of ITestPlanItem))(lEvent.ID.Value, Uow.TestPlan.All().Where(Function(a) a.Args = CStr(lSeries.ID)).Select(Function(a) CType(a.Item, ITestPlanItem)).ToList()))
                Next
            Next
            Return lResult
        End Function
        ' The starts within the period of a FREQ=DAILY/WEEKLY/MONTHLY[;INTERVAL=n] rule, without the dates of its recurrence exceptions.
        Private Shared Function Occurrences(aSeries As SchedulerEventFullDTO, aStart As DateTimeOffset, aEnd As DateTimeOffset) As List(Of DateTimeOffset)
            Dim lParts = aSeries.RecurrenceRule.Split(";"c).Select(Function(p) p.Split("="c)).Where(Function(p) p.Length = 2).ToDictionary(Function(p) p(0).Trim().ToUpperInvariant(), Function(p) p(1).Trim().ToUpperInvariant())
            Dim lInterval = If(lParts.ContainsKey("INTERVAL"), CInt(lParts("INTERVAL")), 1)
            Dim lFreq = If(lParts.ContainsKey("FREQ"), lParts("FREQ"), "")
            Dim lExceptions = If(aSeries.RecurrenceException, "").Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) DateTimeOffset.ParseExact(x.Trim(), "yyyyMMdd'T'HHmmss'Z'", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)).ToList()
            Dim lResult As New List(Of DateTimeOffset)
            Dim lNext = aSeries.Start
            Dim i = 0
            While lNext <= aEnd AndAlso i < 10000
                If lNext >= aStart AndAlso Not lExceptions.Contains(lNext) Then lResult.Add(lNext)
                i += 1
                Select Case lFreq
                    Case "DAILY" : lNext = aSeries.Start.AddDays(i * lInterval)
                    Case "WEEKLY" : lNext = aSeries.Start.AddDays(7 * i * lInterval)
                    Case "MONTHLY" : lNext = aSeries.Start.AddMonths(i * lInterval)
                    Case Else : Exit While
                End Select
            End While
            Return lResult
        End Function
        ' Assigns each planned event the test plan items given with it.
        Public Sub AttachTestPlans(aPlanned As List(Of KeyValuePair(Of Decimal, List(Of ITestPlanItem))))
            For Each lPair In aPlanned
                For Each lItem As TestPlanItemDTO In lPair.Value
                    Uow.TestPlan.Save(New TestPlanAssignmentDTO With {.Args = CStr(lPair.Key), .Item = lItem})
                Next
            Next
        End Sub
    End Class
End Namespace
