' Serves context lists and details and checks SQL query text; each call creates a unit of work and
' delegates to its Context or SqlQueryMethods object.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common
Imports RnD.Common.Enums
Imports System.Web.Http
Imports RnDSuiteBackend.Filters
Imports System.Web

Namespace Global.RnDSuiteBackend.Controllers
    Public Class ContextController
        Inherits BaseController

        <ActionExceptionMessage("GetContextList")>
        Function GetContextList(Optional ByVal aIsNullable As Boolean = False) As IQueryable(Of ContextDTO)
            Using uow As RnD.BusinessLayer.Interfaces.Factory.IEventAwareObjectFactory = CreateUnitOfWork()
                ' Sorting by Description and ToList both run before the Using block disposes the
                ' unit of work, so the caller gets an in-memory queryable. aIsNullable is False
                ' when the request omits it.
                Return uow.Context.GetContextList(aIsNullable).OrderBy(Function(x) x.Description).ToList.AsQueryable()
            End Using
        End Function

        <ActionExceptionMessage("GetContextDetails")>
        Function GetContextDetails(ByVal aContextId As Decimal) As IQueryable(Of ContextKeyDTO)
            Using uow As RnD.BusinessLayer.Interfaces.Factory.IEventAwareObjectFactory = CreateUnitOfWork()
                ' Details are always requested with the nullable flag set to True; unlike
                ' GetContextList, callers cannot change it.
                Dim aNullables As Boolean = True
                Return uow.Context.GetContextDetails(aContextId, aNullables).ToList.AsQueryable
            End Using
        End Function

        <HttpGet>
        <ActionExceptionMessage("ValidateQuery")>
        Function ValidateQuery(aQuery As String) As HttpResponseMessage
            ' OK is returned only when ValidateQuery completes without throwing; a failed check
            ' reaches the client as an exception instead.
            CreateUnitOfWork().SqlQueryMethods.ValidateQuery(aQuery)
            Return Request.CreateResponse(HttpStatusCode.OK)
        End Function

    End Class
End Namespace
