' Lists schedulers. Get opens a unit of work with no event manager and forwards filters, layout
' fields, the inherited ordering and paging values, scanned element ids, workspace ids and an
' expression to the scheduler header query. Any failure is logged and returned as HTTP 500 with
' the exception message.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnDSuiteBackend.Controllers
Imports RnDSuiteBackend.Extensions
Imports RnDSuiteBackend.Filters
Namespace Global.RnDSuiteBackend.ODataControllers
    Public Class SchedulersController
        Inherits BaseController

        Public Function [Get](<FromUri> ByVal filter As List(Of TaskFilterDTO), <FromUri> ByVal scannedElements As Decimal(), <FromUri> ByVal layoutFields As List(Of String), <FromUri> ByVal workspaceIds As List(Of Decimal), <FromUri> ByVal expression As String) As ODataWrapper(Of SchedulerFullDTO)
            Try
                Using factory = CreateUnitOfWork(EventManagerType.None)
                    ' workspaceIds goes through unchanged, so a Nothing or empty list is left to
                    ' GetHeaders to interpret.
                    Return factory.Schedulers.GetHeaders(filter.ToList, layoutFields, OrderBy, Skip, Take, scannedElements, workspaceIds, expression)
                End Using
            Catch ex As Exception
                Log.Error("GetSchedulers has failed!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

    End Class
End Namespace
