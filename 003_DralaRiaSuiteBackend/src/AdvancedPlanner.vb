' Runs a scheduled job that plans all scheduler events in a date window and then attaches test
' plans to the planned items. Execute builds the window from an optional dd/MM/yyyy start date and
' a day count. It plans and saves in one factory, then attaches test plans in a second factory
' only when planning returned items. Failures in either stage are logged, not rethrown to the
' caller.
Imports DralaRiaSuiteBackend
Imports RDnL.Logger
Imports RnD.BusinessLayer.Interfaces.TaskDefinition

Namespace Global.RnDSuiteBackend
Public Class AdvancedPlanner
    Implements IAdvancedPlanner

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(GetType(AdvancedPlanner))


    Public Sub Execute(aDatabase As String, aPlanAheadDays As Integer, aTask As TaskDetails, Optional aSchedulerGroup As String = Nothing, Optional aStartDate As String = Nothing) Implements IAdvancedPlanner.Execute
        Log.Info("AdvancedPlanner job has started.")

        ' This stays Nothing if planning fails, which makes the attach stage below skip.
        Dim lResult As List(Of KeyValuePair(Of Decimal, List(Of RnD.Common.Interfaces.ITestPlanItem))) = Nothing

        'first do planning
        Try
            Using lFactory = ServiceLocator.ServiceLocator.Instance.GetFactory(aDatabase, , , aTask.Task, aTask.TaskType)
                ' A malformed start date throws inside this Try, so the error is caught and logged
                ' by the handler below and no planning happens.
                Dim lStartDate = GetStartDate(aStartDate)
                Dim lPlanAheadDays = GetDaysToPlan(aPlanAheadDays)
                Dim lEndDate = GetEndDate(lStartDate, lPlanAheadDays)

                lResult = lFactory.SchedulerEventPlanner.PlanAllSchedules(lStartDate, lEndDate, aSchedulerGroup)
                lFactory.SaveChanges()
            End Using
        Catch ex As Exception
            Log.[Error](ex)
        End Try

        'these tricks are needed to avoid a lock problem with test plan checksum property
        'first the DB transaction needs to finish, after that we can do the checksum calculations in a separate transaction
        If lResult IsNot Nothing AndAlso lResult.Any Then

            Try
                ' This second factory is opened without the task details and only after the
                ' planning changes were saved.
                Using lFactory = ServiceLocator.ServiceLocator.Instance.GetFactory(aDatabase)
                    lFactory.SchedulerEventPlanner.AttachTestPlans(lResult)
                    lFactory.SaveChanges()
                End Using
            Catch ex As Exception
                Log.[Error](ex)
            End Try
        End If

        Log.Info("AdvancedPlanner job has finished.")
    End Sub

    ''' <summary>
    ''' Returns 23:59:59 on the day lDaysToPlan days after the start; for example, a start on the
    ''' 1st with 6 days gives the 7th at 23:59:59. The start date is passed ByRef but is not
    ''' changed.
    ''' </summary>
    Private Shared Function GetEndDate(ByRef lStartDate As Date, lDaysToPlan As Integer) As DateTime
        Dim lEndDate As Date = lStartDate.AddDays(lDaysToPlan)
        lEndDate = lEndDate.AddHours(23)
        lEndDate = lEndDate.AddMinutes(59)
        lEndDate = lEndDate.AddSeconds(59)
        Return lEndDate
    End Function

    ''' <summary>
    ''' Turns a count of days into an offset from the start day, so 7 days gives 6 and the window
    ''' covers seven calendar days including the start day. Zero or negative counts give 0, a window
    ''' of the start day alone.
    ''' </summary>
    Private Function GetDaysToPlan(aPlanAheadDays As Integer) As Integer
        Dim lDaysToPlan As Integer = 0
        If (aPlanAheadDays > 0) Then
            lDaysToPlan = aPlanAheadDays - 1
        End If
        Return lDaysToPlan
    End Function

    ''' <summary>
    ''' Missing or empty input means today at midnight, local time. Any other text must match
    ''' dd/MM/yyyy exactly, such as 05/03/2024; anything else is logged and rejected with an
    ''' ArgumentException.
    ''' </summary>
    Private Function GetStartDate(aStartDate As String) As Date
        Dim lFormat = "dd/MM/yyyy"

        If aStartDate = Nothing Then
            Return New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0)
        End If

        Dim lStartDate As DateTime
        If DateTime.TryParseExact(aStartDate, lFormat, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, lStartDate) Then
            Return lStartDate
        Else
            Dim lMessage = String.Format("Argument <{0}> is in the wrong form.", "StartDate")
            Log.[Error](lMessage)
            Throw New ArgumentException(lMessage)
        End If

    End Function

End Class
End Namespace
