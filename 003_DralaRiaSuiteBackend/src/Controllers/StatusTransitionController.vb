' Exposes Web API actions that read, filter, combine, save and delete status transitions, each
' through a unit of work from CreateUnitOfWork with EventManagerType.None. Most actions open that
' unit of work in a Using block and query lUow.StatusTransitions inside it.
' GetStatusTransitionsForAll and GetPossibleLifeCycleTransitions merge several queries: the first
' intersects per-item results by target status name using StatusTransitionComparer, and the second
' unions target status IDs and maps them back to status records. Save and Delete change data and
' then call SaveChanges on the same unit of work before it is disposed.
Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports RnD
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RDnL.Logger
Imports System.Net
Imports System.Net.Http
Imports RnDSuiteBackend.Filters
Imports System.IO
Imports System.Web
Imports RnD.Common.Enums
Imports RnD.BusinessLayer.Interfaces
Imports System.Net.Http.Formatting
Imports Newtonsoft.Json

Namespace Global.RnDSuiteBackend.Controllers
  Public Class StatusTransitionController
    Inherits BaseController

    <ActionExceptionMessage("GetStatuses")>
    Public Function GetStatusTransitions() As List(Of BusinessLayer.Interfaces.Model.StatusTransitionDTO)
      Using lUow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
        ' ToList copies the headers into a list while the unit of work is still open, so the
        ' caller never sees a query over a disposed unit of work.
        Dim lStatusTransitions As List(Of BusinessLayer.Interfaces.Model.StatusTransitionDTO) = lUow.StatusTransitions.GetHeaders().ToList()
        Return lStatusTransitions
      End Using
    End Function

    <ActionExceptionMessage("GetStatusTransitions")>
    Public Function GetStatusTransitions(id As Nullable(Of Decimal), <FromUri> statusFrom As Nullable(Of Decimal)) As List(Of BusinessLayer.Interfaces.Model.StatusTransitionDTO)
      Using lUow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
        Dim lStatusTransitions = lUow.StatusTransitions.GetHeaders(id, 1)
        ' When statusFrom is omitted, every transition returned for id is kept; otherwise only
        ' those leaving that status are kept.
        If statusFrom.HasValue Then
          lStatusTransitions = lStatusTransitions.Where(Function(aX) aX.StatusFrom = statusFrom.Value)
        End If

        ' The filter is applied and the list is built here, inside the Using block.
        Return lStatusTransitions.ToList()
      End Using
    End Function

    <HttpPost> <ActionExceptionMessage("GetStatuses")>
    Public Function GetAvailableManualStatusTransitions(<FromBody()> aStatusChangeHelper As BusinessLayer.Interfaces.Model.StatusChangeHelperDTO) As List(Of BusinessLayer.Interfaces.Model.StatusTransitionDTO)
      Using lUow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
        Dim lStatusTransitions As List(Of BusinessLayer.Interfaces.Model.StatusTransitionDTO) = lUow.StatusTransitions.GetHeaders(aStatusChangeHelper).ToList()
        Return lStatusTransitions
      End Using
    End Function

    <HttpPost> <ActionExceptionMessage("GetStatuses")>
    Public Function GetApproveRejectTransitions(<FromBody()> aStatusChangeHelper As BusinessLayer.Interfaces.Model.StatusChangeHelperDTO) As List(Of BusinessLayer.Interfaces.Model.StatusTransitionDTO)
      Using lUow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
        ' Which transitions count as approve or reject is decided entirely by
        ' GetApproveRejectTransitions for the given helper.
        Dim lStatusTransitions As List(Of BusinessLayer.Interfaces.Model.StatusTransitionDTO) = lUow.StatusTransitions.GetApproveRejectTransitions(aStatusChangeHelper).ToList()

        Return lStatusTransitions
      End Using
    End Function

    ''' <summary>
    ''' Treats two transitions as equal whenever their StatusToName values are equal, whatever their
    ''' source status or IDs.
    ''' </summary>
    Public Class StatusTransitionComparer
      Implements IEqualityComparer(Of BusinessLayer.Interfaces.Model.StatusTransitionDTO)

      Public Overloads Function Equals(x As BusinessLayer.Interfaces.Model.StatusTransitionDTO, y As BusinessLayer.Interfaces.Model.StatusTransitionDTO) As Boolean Implements IEqualityComparer(Of BusinessLayer.Interfaces.Model.StatusTransitionDTO).Equals
        If x.StatusToName = y.StatusToName Then
          Return True
        Else
          Return False
        End If
      End Function


      ''' <summary>
      ''' The function has no Return, so it yields 0 for every item; Intersect therefore falls back
      ''' on Equals, that is on StatusToName, to match items.
      ''' </summary>
      Public Overloads Function GetHashCode(obj As BusinessLayer.Interfaces.Model.StatusTransitionDTO) As Integer Implements IEqualityComparer(Of BusinessLayer.Interfaces.Model.StatusTransitionDTO).GetHashCode

      End Function

    End Class

    <HttpPost> <ActionExceptionMessage("GetStatusTransitionsForAll")>
    Public Function GetStatusTransitionsForAll(data As FormDataCollection) As List(Of BusinessLayer.Interfaces.Model.StatusTransitionDTO)
      Using lUow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
        Dim lStatusTransitions = lUow.StatusTransitions
        ' The form fields "ids" and "statusesFrom" are JSON arrays read in parallel by index, so
        ' statusesFrom needs at least as many entries as ids or statusFrom(s) throws.
        Dim statusIds = JsonConvert.DeserializeObject(Of List(Of Decimal?))(data.Get("ids"))
        Dim statusFrom = JsonConvert.DeserializeObject(Of List(Of Decimal?))(data.Get("statusesFrom"))
        Dim comparer As New StatusTransitionComparer()
        Dim res As New List(Of BusinessLayer.Interfaces.Model.StatusTransitionDTO)

        ' With an empty ids array the loop does not run and an empty list is returned.
        For s As Integer = 0 To statusIds.Count - 1
          Dim itemTransitions = lStatusTransitions.GetHeaders(statusIds(s), 1)
          Dim currentStatusFrom As Decimal? = statusFrom(s)
          ' Keeps only the item's transitions that start from that item's current status.
          Dim tmpRes = itemTransitions.Where(Function(aX) aX.StatusFrom = currentStatusFrom).ToList()
          ' The first item seeds the result, and each later item narrows it. For example, targets
          ' named X and Y for item 0 and Y and Z for item 1 leave only the Y transition taken from
          ' item 0; Intersect also drops repeated names.
          If s = 0 Then
            res.AddRange(tmpRes)
          Else
            res = res.Intersect(tmpRes, comparer).ToList()
          End If
        Next

        Return res
      End Using

    End Function

    <ActionExceptionMessage("GetLifeCycleTransitions")>
    Public Function GetLifeCycleTransitions(id As Nullable(Of Decimal)) As IQueryable(Of BusinessLayer.Interfaces.Model.StatusTransitionDTO)
      Dim lUow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
      ' Returns the query itself rather than a list, so it runs when the result is enumerated.
      Dim lStatusTransitions = lUow.StatusTransitions.GetHeaders(id, 1)
      Return lStatusTransitions

    End Function

    <HttpPost> <ActionExceptionMessage("GetLifeCycleTransitions")>
    Public Function GetPossibleLifeCycleTransitions(<FromBody()> StatusInfos As List(Of BusinessLayer.Interfaces.Model.StatusInfoDTO)) As List(Of BusinessLayer.Interfaces.Model.StatusDTO)
      Dim request = HttpContext.Current.Request

      If StatusInfos.Count > 0 Then
        Dim output = GetContents(request)
      End If

      Dim possibleStatusIDs As New List(Of Nullable(Of Decimal))
      ' Repeated entries are dropped so the same life cycle and status pair is not queried twice.
      StatusInfos = StatusInfos.Distinct.ToList()

      For Each statusInfo In StatusInfos
        ' A separate unit of work is opened and disposed for each entry.
        Using lUow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
          Dim lStatusTransitions = lUow.StatusTransitions.GetHeaders(statusInfo.LifeCycleID, statusInfo.LifeCycleVersion)
          ' Collects the StatusTo IDs of the transitions that leave this entry's StatusFrom within
          ' its life cycle and version.
          Dim temp = lStatusTransitions.Where(Function(i) i.StatusFrom = statusInfo.StatusFrom).Select(Function(i) i.StatusTo).ToList()

          possibleStatusIDs.AddRange(temp)

        End Using
      Next

      ' Several entries can reach the same status, so the collected IDs are de-duplicated before
      ' the lookup.
      possibleStatusIDs = possibleStatusIDs.Distinct().ToList()

      Using lUow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)

        ' A status is kept when some collected ID equals its ID; FirstOrDefault returns an empty
        ' nullable when none matches, which the IsNot Nothing test rejects.
        Return lUow.Statuses.GetHeaders().Where(Function(i) possibleStatusIDs.FirstOrDefault(Function(j) j.Value = i.ID) IsNot Nothing).ToList()
      End Using

    End Function

    <ActionExceptionMessage(" GetAllStatusTransitionConditions")>
    Public Function GetAllStatusTransitionConditions() As List(Of String)
      Dim lUow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
      Dim lStatusTransitionConditions As List(Of String) = lUow.StatusTransitions.GetAllStatusTransitionConditions().ToList()
      Return lStatusTransitionConditions
    End Function

    <ActionExceptionMessage(" GetAllStatusTransitionConditions")>
    Public Function GetAuthorizationFunctions() As List(Of String)
      Dim lUow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
      Dim lAuthorizationFunctions As List(Of String) = lUow.StatusTransitions.GetAuthorizationFunctions().ToList()
      Return lAuthorizationFunctions
    End Function

    ''' <summary>
    ''' Reads the whole request body as UTF-8 text; disposing the reader also closes the request
    ''' input stream.
    ''' </summary>
    Private Function GetContents(Request As HttpRequest) As String
      Using receiveStream As Stream = Request.InputStream
        Using readStream As New StreamReader(receiveStream, System.Text.Encoding.UTF8)
          Return readStream.ReadToEnd()
        End Using
      End Using
    End Function

    <HttpPost> <ActionExceptionMessage("Status")>
    Public Function Save(<FromBody()> aStatusTransition As BusinessLayer.Interfaces.Model.StatusTransitionDTO) As BusinessLayer.Interfaces.Model.StatusTransitionDTO
      Using lUow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
        ' The DTO returned by Save is kept so it can be sent back after the changes are committed.
        Dim lStatusTransitionToReturn As BusinessLayer.Interfaces.Model.StatusTransitionDTO = lUow.StatusTransition.Save(aStatusTransition)

        ' Save alone does not commit; SaveChanges must run before the Using block disposes the
        ' unit of work.
        lUow.SaveChanges(Nothing, True)


        Return lStatusTransitionToReturn

      End Using
    End Function

    <HttpPost> <ActionExceptionMessage("Status")>
    Public Function Delete(<FromBody()> aStatusTransition As BusinessLayer.Interfaces.Model.StatusTransitionDTO) As HttpResponseMessage
      ' The OK response is returned only if Delete and SaveChanges both finish; an exception from
      ' either leaves this method before the return.
      Dim lResponse As HttpResponseMessage = New HttpResponseMessage(HttpStatusCode.OK)
      Using lUow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)

        lUow.StatusTransition.Delete(aStatusTransition)

        lUow.SaveChanges(Nothing, True)
        Return lResponse

      End Using
    End Function

  End Class
End Namespace
