' Returns one sorted, paged list of active worksheet type headers. It is narrowed by the
' query-string filters, the scanned element ids and an expression, and any failure reaches the
' client as an HTTP 500 carrying the exception message.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Model
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common.Serialization
Imports RnDSuiteBackend.Filters
Imports RnDSuiteBackend.Controllers

Namespace Global.RnDSuiteBackend.ODataControllers
Public Class WorksheetTypesController
    Inherits BaseController

    Public Function [Get](<FromUriAttribute()> filter As TaskFilterDTO(), <FromUriAttribute()> scannedElements As Decimal(), <FromUriAttribute()> expression As String) As ODataWrapper(Of WorksheetTypeHeaderDTO)
        Try
            ' OrderBy, Skip and Take are the inherited paging values. A missing filter array makes
            ' ToList throw inside the Try.
            Return CreateUnitOfWork.WorksheetTypes.GetActiveHeaders(filter.ToList, OrderBy, Skip, Take, scannedElements, expression)
        Catch ex As Exception
            Log.Error($"Getting Worksheet type list failed!", ex)

            Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
        End Try
    End Function

End Class
End Namespace
