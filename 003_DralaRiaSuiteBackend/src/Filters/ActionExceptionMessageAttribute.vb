' Turns an unhandled exception from a Web API action into a 500 response and logs it. The message
' joins a fixed text with the label given to the attribute; the exception text is added only when
' the request allows error details, and the model state whenever it is present. Logging goes
' through the configuration's dependency resolver when one is stored for the request, otherwise
' through a shared static logger.
Imports DralaRiaSuiteBackend
Imports System
Imports System.Threading.Tasks
Imports System.Web.Http
Imports System.Web.Http.Controllers
Imports System.Threading
Imports Elmah
Imports System.Web.Http.Filters
Imports System.Web.Http.Hosting
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http.ModelBinding
Imports System.Web
Imports RDnL.Logger
Imports System.Reflection
Imports RnD.BusinessLayer.Interfaces.Common

Namespace Global.RnDSuiteBackend.Filters

Public Class ActionExceptionMessageAttribute
    Inherits ExceptionFilterAttribute

    Private Shared _log As ILogginghub = LoggingFactory.GetLogger(MethodInfo.GetCurrentMethod.DeclaringType)
    Private _customError As String

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal customError As String)
        MyBase.New()

        _customError = customError
    End Sub


    Public Overrides Function OnExceptionAsync(ByVal context As System.Web.Http.Filters.HttpActionExecutedContext, ByVal cancellationToken As System.Threading.CancellationToken) As System.Threading.Tasks.Task
        If context.Exception IsNot Nothing Then

            ' With the parameterless constructor _customError stays Nothing, and & treats it as an
            ' empty string, so the message then ends with the line break.
            Dim msg As String = "RnD Error! Unhandled exception occured in Web API pipeline" & Constants.vbCrLf & _customError

            Dim errMessage As HttpError = New HttpError(msg)
            If context.Exception IsNot Nothing AndAlso context.Request.ShouldIncludeErrorDetail() Then
                errMessage("ExceptionMessage") = context.Exception.ToString()
            End If

            If Not context.ModelState Is Nothing Then
                errMessage("ModelState") = context.ModelState
            End If

            Dim cfg As HttpConfiguration = HttpContext.Current.Items("MS_HttpConfiguration")
            If Not cfg Is Nothing Then
                cfg.DependencyResolver.GetLogger.Error(msg, context.Exception)
            Else
                _log.Error(msg, context.Exception)
            End If

            ' Setting Response replaces the exception with this 500 answer before the base filter
            ' runs.
            context.Response = context.Request.CreateResponse(HttpStatusCode.InternalServerError, errMessage)

        End If

        Return MyBase.OnExceptionAsync(context, cancellationToken)
    End Function
End Class

End Namespace
