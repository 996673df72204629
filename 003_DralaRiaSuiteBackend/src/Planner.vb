' Exposes on-demand planning of samples and requests as a service, with a new instance for each
' call. Each operation opens a factory for the given database and task, hands the planning to it,
' saves the changes and returns the planned items. Exceptions are rethrown to the caller
' unchanged.
Imports DralaRiaSuiteBackend
Imports System.ServiceModel
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.TaskDefinition
Imports RnD.Common.Enums
Imports RnD.Common.Utils

Namespace Global.RnDSuiteBackend
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall)>
Public Class Planner
    Implements IPlanner

    Public Function PlanSample(aDatabase As String, aSampleTypeId As Decimal, aSampleTypeVersion As Decimal, aReferenceDate As DateTimeOffset, aNumberOfSamples As Decimal, aTask As TaskDetails) As List(Of SampleFullDTO) Implements IPlanner.PlanSample
        Try
            Using factory = ServiceLocator.ServiceLocator.Instance.GetFactory(aDatabase, , , aTask.Task, aTask.TaskType)
                ' The result is returned only after SaveChanges succeeds, so a failed save
                ' produces an exception instead of unsaved items.
                Dim lResult = factory.Sample.PlanSample(aSampleTypeId, aSampleTypeVersion, aReferenceDate, aNumberOfSamples)
                factory.SaveChanges()

                Return lResult
            End Using

        Catch ex As Exception
            ' A bare Throw keeps the original exception and its stack trace.
            Throw
        End Try
    End Function

    Public Function PlanRequest(aDatabase As String, aRequestTemplateId As Decimal, aRequestTemplateVersion As Decimal, aReferenceDate As DateTimeOffset, aNumberOfRequests As Decimal, aTask As TaskDetails) As List(Of RequestFullDTO) Implements IPlanner.PlanRequest
        Try
            Using factory = ServiceLocator.ServiceLocator.Instance.GetFactory(aDatabase, , , aTask.Task, aTask.TaskType)
                Dim lResult = factory.Request.PlanRequest(aRequestTemplateId, aRequestTemplateVersion, aReferenceDate, aNumberOfRequests)
                factory.SaveChanges()

                Return lResult
            End Using

        Catch ex As Exception
            ' This behaves the same as PlanSample: a failed plan or save reaches the caller, and
            ' no partial result is returned.
            Throw
        End Try
    End Function

End Class
End Namespace
