' Web API endpoint that returns a page of sample type headers. It uses the task filters, scanned
' element ids and expression from the query string, plus the ordering and paging values from the
' base controller.
Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports System.Net.Http
Imports System.Web.Http

Namespace Global.RnDSuiteBackend.ODataControllers
Public Class SampleTypesController
    Inherits Controllers.BaseController

    Public Function [Get](<FromUri()> filter As TaskFilterDTO(), <FromUri()> scannedElements As Decimal(), <FromUri> expression As String) As ODataWrapper(Of SampleTypeFullDTO)
        Try
            Return CreateUnitOfWork(EventManagerType.SampleEventManager).SampleTypes.GetHeaders(filter.ToList, MyBase.OrderBy, MyBase.Skip, MyBase.Take, scannedElements, expression)
        Catch ex As Exception
            Log.Error(String.Format("Get failed!"), ex) ' this is not odata method removing it will cause errors
            Throw New HttpResponseException(Request.CreateResponse(Of String)(Net.HttpStatusCode.InternalServerError, ex.Message))
        End Try
    End Function

End Class

End Namespace
