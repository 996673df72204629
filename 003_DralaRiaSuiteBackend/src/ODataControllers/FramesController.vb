' Returns frame headers as an OData wrapper, restricted by the query-string filters and the
' requested layout fields. Ordering, paging and the IncludeCount flag come from the base
' controller, and failures are logged and returned as HTTP 500.
Imports DralaRiaSuiteBackend
Imports System.Net.Http
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Interspec.Model

Namespace Global.RnDSuiteBackend.ODataControllers
Public Class FramesController
    Inherits RnDSuiteBackend.Controllers.BaseController

    Public Function [Get](<FromUri()> filter As Model.TaskFilterDTO(), <FromUri()> layoutFields As List(Of String)) As Model.ODataWrapper(Of FrameHeaderDTO)
        Try
            ' IncludeCount is passed through, so whether a total count is computed is decided by
            ' the caller's request.
            Return CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None).Interspec.Frame.GetHeaders(filter.ToList(), OrderBy, Skip, Take, layoutFields, IncludeCount)
        Catch ex As Exception
            Log.Error("Get failed in FramesController!", ex)
            Throw New HttpResponseException(Me.Request.CreateResponse(Net.HttpStatusCode.InternalServerError, ex.Message))
        End Try
    End Function

End Class
End Namespace
