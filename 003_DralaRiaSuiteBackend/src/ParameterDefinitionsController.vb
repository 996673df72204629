' Web API endpoint that returns a page of parameter definition headers for the task filters in the
' query string, using the base controller's ordering and paging. Failures are logged and returned
' as a 500 response with the exception message.
Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports System.Net.Http
Imports System.Web.Http

Namespace Global.RnDSuiteBackend
Public Class ParameterDefinitionsController
    Inherits Controllers.BaseController

    Public Function [Get](<FromUri()> filter As TaskFilterDTO()) As ODataWrapper(Of ParameterDefinitionFullDTO)
        Try
            Return CreateUnitOfWork(EventManagerType.SampleEventManager).SampleTypeParameterDefinitions.GetHeaders(filter.ToList, MyBase.OrderBy, MyBase.Skip, MyBase.Take, Nothing)
        Catch ex As Exception
            Log.Error(String.Format("Getting parameters type list failed!"), ex) ' this is not odata method removing it will cause errors
            Throw New HttpResponseException(Request.CreateResponse(Of String)(Net.HttpStatusCode.InternalServerError, ex.Message))
        End Try
    End Function


End Class
End Namespace
