Imports DralaRiaSuiteBackend
Imports System.ServiceModel
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.TaskDefinition

Namespace Global.RnDSuiteBackend
''' <summary>
''' Implementations save before returning, so the returned items are already stored. aTask must not
''' be Nothing because its Task and TaskType are passed to the factory.
''' </summary>
<ServiceContract()>
Public Interface IPlanner

    ''' <summary>
    ''' Plans samples, creates, persists and returns them to the caller
    ''' </summary>
    ''' <param name="aDatabase">Target DB connection string</param>
    ''' <param name="aTask">Target task</param>
    ''' <param name="aReferenceDate">Date base for planning</param>
    ''' <returns>Planned samples</returns>
    <OperationContract()>
    <ServiceKnownType(GetType(TaskDetails))>
    Function PlanSample(aDatabase As String, aSampleTypeId As Decimal, aSampleTypeVersion As Decimal, aReferenceDate As DateTimeOffset, aNumberOfSamples As Decimal, aTask As TaskDetails) As List(Of SampleFullDTO)

    ''' <summary>
    ''' Plans requests, stores, persists and returns them to the caller
    ''' </summary>
    ''' <param name="aDatabase">Target DB connection string</param>
    ''' <param name="aTask">Target task</param>
    ''' <param name="aReferenceDate">Date base for planning</param>
    ''' <returns>Planned requests</returns>
    <OperationContract()>
    <ServiceKnownType(GetType(TaskDetails))>
    Function PlanRequest(aDatabase As String, aRequestTemplateId As Decimal, aRequestTemplateVersion As Decimal, aReferenceDate As DateTimeOffset, aNumberOfRequests As Decimal, aTask As TaskDetails) As List(Of RequestFullDTO)

End Interface
End Namespace
