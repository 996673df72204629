' Web API endpoints that read change history through a fresh unit of work: a page of history
' entries, their total count, and details selected by a posted body. The count takes the same
' object, type, merge and context filters as the list but no paging, so a client can pair the two
' calls to page through results.
Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums

Namespace Global.RnDSuiteBackend.Controllers
    Public Class HistoryController
        Inherits BaseController

        ' GET: api/History
        <HttpGet, Filters.ActionExceptionMessage("GetHistory")>
        Public Function GetHistory(<FromUri()> ByVal objectId As List(Of Decimal), <FromUri()> ByVal objectVersion As Integer,
                               <FromUri()> ByVal objectType As String, <FromUri()> ByVal isMerged As Boolean,
                               <FromUri()> Optional contextKeys As List(Of String) = Nothing) As List(Of HistoryDTO)
            ' Skip and Take come from the base class rather than the method parameters, and ToList
            ' runs the query before the response is written.
            Return CreateUnitOfWork(EventManagerType.None).History.GetHistory(objectId, objectVersion, objectType, Skip, Take, isMerged, contextKeys).ToList()
        End Function

        <HttpGet>
        Public Function GetHistoryCount(<FromUri()> ByVal objectId As List(Of Decimal), <FromUri()> ByVal objectVersion As Integer,
                               <FromUri()> ByVal objectType As String, <FromUri()> ByVal isMerged As Boolean,
                               <FromUri()> Optional contextKeys As List(Of String) = Nothing) As Integer

            Return CreateUnitOfWork(EventManagerType.None).History.GetHistoryCount(objectId, objectVersion, objectType, isMerged, contextKeys)
        End Function

        <HttpPost, Filters.ActionExceptionMessage("GetHistoryDetails")>
        Public Function GetHistoryDetails(<FromBody()> ByVal aDto As Object) As List(Of HistoryDetailsDTO)
            ' The posted body is passed on as its string form instead of being bound to a typed
            ' DTO.
            Return CreateUnitOfWork(EventManagerType.None).History.GetHistoryDetails(aDto.ToString()).ToList()
        End Function

    End Class
End Namespace
