' Runs the specification maintenance job as a single shared service instance. It maintains
' specifications as of the current time and saves them in one factory. It logs the start, the
' finish and any error instead of rethrowing.
Imports DralaRiaSuiteBackend
Imports System.ServiceModel
Imports RDnL.Logger

Namespace Global.RnDSuiteBackend
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public Class SpecPEDMaintainer
    Implements ISpecPEDMaintainer

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(GetType(SpecPEDMaintainer))

    Public Sub Execute(aDatabase As String) Implements ISpecPEDMaintainer.Execute
        Log.Info("SpecPEDMaintainer job has started.")

        Try
            ' The factory is requested with the entity manager event type and without task
            ' details.
            Using lFactory = ServiceLocator.ServiceLocator.Instance.GetFactory(aDatabase, , EventManagerType.EntityManager)
                lFactory.Interspec.SpecificationMaintainer.MaintainSpecifications(DateTimeOffset.Now)
                lFactory.SaveChanges()
            End Using
        Catch ex As Exception
            Log.[Error](ex)
        End Try

        Log.Info("SpecPEDMaintainer job has finished.")
    End Sub
End Class
End Namespace
