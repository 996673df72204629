' Returns one sorted, paged list of protocol headers. The call is gated by a user-license check
' for the InterLimsClient access right, and any failure reaches the client as an HTTP 500 carrying
' the exception message.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Model
Imports Microsoft.Web.Http.Data
Imports RnD.Common.Enums
Imports RnDSuiteBackend.Controllers

Namespace Global.RnDSuiteBackend.ODataControllers
Public Class ProtocolsController
    Inherits BaseController


    ''' <summary>
    ''' Provides a list of protocols.
    ''' </summary>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    Public Function [Get](<FromUriAttribute()> filter As TaskFilterDTO()) As ODataWrapper(Of ProtocolFullDTO)
        Try
            ' The filters come from the query string, and OrderBy, Skip and Take come from the
            ' inherited base-class properties. A missing filter array makes ToList throw inside
            ' the Try.
            Return CreateUnitOfWork.Protocols.GetHeaders(filter.ToList, OrderBy, Skip, Take)
        Catch ex As Exception
            Log.Error($"Get failed!", ex)

            Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
        End Try
    End Function


End Class
End Namespace
