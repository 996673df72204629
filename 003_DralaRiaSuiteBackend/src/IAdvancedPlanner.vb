' Declares the service contract for the advanced planning job: the database, the days to plan
' ahead, the task details, and an optional scheduler group and start date.
Imports DralaRiaSuiteBackend
Imports System.ServiceModel
Imports RnD.BusinessLayer.Interfaces.TaskDefinition


Namespace Global.RnDSuiteBackend
<ServiceContract()>
Public Interface IAdvancedPlanner

    <OperationContract()>
    <ServiceKnownType(GetType(TaskDetails))>
    Sub Execute(aDatabase As String,
                aPlanAheadDays As Integer,
                aTask As TaskDetails,
                Optional aSchedulerGroup As String = Nothing,
                Optional aStartDate As String = Nothing)

End Interface
End Namespace
