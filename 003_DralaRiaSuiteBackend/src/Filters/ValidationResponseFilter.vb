Imports DralaRiaSuiteBackend
Imports System.Web.Http.Controllers
Imports System.Web.Http.Filters
Imports System.Net
Imports System.Net.Http


Namespace Global.RnDSuiteBackend.Filters
    ''' <summary>
    ''' When model binding or validation has failed, sets a 400 response carrying the ModelState
    ''' errors. Setting Response before the action runs stops the action from executing.
    ''' </summary>
    Public Class ValidationResponseFilter
        Inherits ActionFilterAttribute

        Public Overrides Sub OnActionExecuting(actionContext As HttpActionContext)
            If Not actionContext.ModelState.IsValid Then
                actionContext.Response = actionContext.Request.CreateErrorResponse(HttpStatusCode.BadRequest, actionContext.ModelState)
            End If
        End Sub
    End Class
End Namespace
