Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports System.Net.Http
Imports System.Web.Http

Namespace Global.RnDSuiteBackend.ODataControllers
''' <summary>
''' Returns study headers that match task filter criteria taken from the query string, paged and
''' ordered by values inherited from the base controller.
''' </summary>
Public Class StudiesController
    Inherits Controllers.BaseController

    ''' <summary>
    ''' Only users whose licence grants APPLIC write access reach this action.
    ''' </summary>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.Write)>
    Public Function [Get](<FromUri()> filter As TaskFilterDTO()) As ODataWrapper(Of StudyFullDTO)
        Try
            ' Each request builds a new unit of work. If no filter array was bound, filter.ToList
            ' throws and the catch below handles it.
            Return CreateUnitOfWork(EventManagerType.SampleEventManager).Studies.GetHeaders(filter.ToList, MyBase.OrderBy, MyBase.Skip, MyBase.Take)
        Catch ex As Exception
            Log.Error(String.Format("Get failed in StudiesController!"), ex)
            ' Any failure is logged and then returned to the client as HTTP 500, with the
            ' exception message as the response body.
            Throw New HttpResponseException(Request.CreateResponse(Of String)(Net.HttpStatusCode.InternalServerError, ex.Message))
        End Try
    End Function
End Class

End Namespace
