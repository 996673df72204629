' Returns info profile headers as an OData wrapper, filtered by the query-string filters and an
' optional info field type. Ordering, paging and IncludeCount come from the base controller, and
' failures are logged and returned as HTTP 500.
Imports DralaRiaSuiteBackend
Imports System.Net.Http
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces
Imports RnD.Common
Namespace Global.RnDSuiteBackend.ODataControllers
Public Class InfoProfilesController
    Inherits RnDSuiteBackend.Controllers.BaseController

    ''' <summary>
    ''' When the caller omits infoFieldType, 0 is passed through to GetHeaders.
    ''' </summary>
    Public Function [Get](<FromUri()> filter As Model.TaskFilterDTO(), Optional infoFieldType As Decimal = 0D) As Model.ODataWrapper(Of InfoProfileHeaderDTO)
        Try
            Return CreateUnitOfWork(Enums.EventManagerType.None).InfoProfile.GetHeaders(filter.ToList(), OrderBy, Skip, Take, infoFieldType, IncludeCount)
        Catch ex As Exception
            Log.Error("Get failed in InfoProfilesController!", ex)
            Throw New HttpResponseException(Me.Request.CreateResponse(Net.HttpStatusCode.InternalServerError, ex.Message))
        End Try
    End Function

End Class
End Namespace
