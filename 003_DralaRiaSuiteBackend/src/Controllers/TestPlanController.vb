' Serves test plan items over Web API, keyed by an object type and an args string taken from the
' URI. Read actions hand these straight to the TestPlan component of a fresh unit of work.
' AssignTestPlan instead opens a disposable unit of work in DatabaseToApplication mode, applies
' the assignment and saves before replying.
Imports DralaRiaSuiteBackend
Imports RnD.Common
Imports RnD.Common.Enums
Imports RnD.Common.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports System.Web.Http.OData.Query
Imports System.Web.Http

Imports System.Net
Imports System.Net.Http
Imports System.Web.Http.OData

Namespace Global.RnDSuiteBackend.Controllers

  Public Class TestPlanController
    Inherits BaseController

    ''' <summary>
    ''' The OData query options are passed to the business layer rather than applied here, so any
    ''' filtering happens inside TestPlan.GetFull.
    ''' </summary>
    <HttpGet>
    Function GetFull(type As ObjectType, args As String, filter As ODataQueryOptions(Of ITestPlanItem)) As List(Of ITestPlanItem)
      Return CreateUnitOfWork(EventManagerType.Default).TestPlan.GetFull(type, args, filter)
    End Function

    <HttpPost>
    Function GetTestPlanParameterProfiles(<FromUri> type As ObjectType, <FromUri> args As String) As List(Of ITestPlanItem)
      Return CreateUnitOfWork(EventManagerType.Default).TestPlan.GetAssignableParameterProfiles(type, args)
    End Function

    ''' <summary>
    ''' The parent item comes from the body and type and args come from the URI; the
    ''' method-definition action below uses the same split.
    ''' </summary>
    <HttpPost>
    Function GetTestPlanParameterDefinitions(<FromBody> parentItem As TestPlanItemDTO, <FromUri> type As ObjectType, <FromUri> args As String) As List(Of ITestPlanItem)
      Return CreateUnitOfWork(EventManagerType.Default).TestPlan.GetChildParameterDefinitions(parentItem, type, args)
    End Function

    <HttpPost>
    Function GetTestPlanMethodDefinitions(<FromBody> parentItem As TestPlanItemDTO, <FromUri> type As ObjectType, <FromUri> args As String) As List(Of ITestPlanItem)
      Return CreateUnitOfWork(EventManagerType.Default).TestPlan.GetChildMethodDefinitions(parentItem, type, args)
    End Function

    <HttpPost>
    Function AssignTestPlan(<FromUri> type As ObjectType, <FromUri> args As String, <FromBody> assigndItems As List(Of TestPlanItemDTO)) As HttpResponseMessage
      ' Cast converts the posted DTOs element by element, so each TestPlanItemDTO must implement
      ' ITestPlanItem or the cast throws.
      Dim assignedItems = assigndItems.Cast(Of ITestPlanItem).ToList
      Using factory = CreateUnitOfWork(DatabaseAccessMode.DatabaseToApplication, Nothing, EventManagerType.Default)
        factory.TestPlan.AssignTestPlan(type, args, assignedItems)
        ' The assignment is persisted only through this SaveChanges call; the OK reply with an
        ' empty string body is built after the unit of work is disposed.
        factory.SaveChanges(Nothing, True)
      End Using
      Return Request.CreateResponse(HttpStatusCode.OK, "")
    End Function


  End Class
End Namespace
