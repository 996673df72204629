Imports DralaRiaSuiteBackend
Imports System.Globalization
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Web.Http.Controllers
Imports System.Web.Http.Filters
Imports System.Net.Http
Imports System.Web.Http
Imports System.Net
Imports Newtonsoft.Json
Imports RDnL.Logger
Imports RnD.Common.Exceptions

Namespace Global.RnDSuiteBackend.Filters
    ''' <summary>
    ''' Exception filter that turns any action exception into an HttpResponseException with a JSON
    ''' HttpError body. Known exception types keep their message; other exceptions use a localized
    ''' message named by the action's ActionExceptionMessageAttribute.
    ''' </summary>
    Public Class ServiceFailedExceptionAttribute
        Inherits ExceptionFilterAttribute

        Private Shared ReadOnly Log As ILog = LogManager.GetLogger(GetType(ServiceFailedExceptionAttribute))

        ''' <summary>
        ''' Every branch ends by throwing, so the first throw reached decides the response. The
        ''' final line runs only when no method or no attribute was found.
        ''' </summary>
        Public Overrides Sub OnException(context As HttpActionExecutedContext)
            Log.Error(context.Exception.Message, context.Exception)
            Dim lException As Exception = context.Exception
            ' Business errors pass their message through unchanged with status 500.
            If TypeOf lException Is BusinessException Then
                ThrowHttpResponseException(lException.Message, HttpStatusCode.InternalServerError)
            ElseIf TypeOf lException Is HttpResponseException Then
                Dim lHttpResponseException As HttpResponseException = lException
                Dim lResponse As HttpResponseMessage = lHttpResponseException.Response
                ThrowHttpResponseException(lResponse.ReasonPhrase, lResponse.StatusCode)
            ElseIf TypeOf lException Is AggregateException Then
                Dim lAggregateException As AggregateException = lException
                ' Outer message plus every flattened inner message, space-separated. Example: "One
                ' or more errors occurred. A B".
                Dim lErrorMessage As String = $"{lAggregateException.Message} {String.Join(" ", lAggregateException.Flatten().InnerExceptions.Select(Function(x) x.Message).ToArray())}"
                ThrowHttpResponseException(lErrorMessage, HttpStatusCode.InternalServerError)
            Else
                Dim lMethodInfo As MethodInfo = GetMatchingMethodInfo(context)
                If lMethodInfo IsNot Nothing Then
                    ' At most one attribute exists per method because AllowMultiple is False.
                    Dim lActionExceptionMessage As ActionExceptionMessageAttribute = lMethodInfo.GetCustomAttributes().OfType(Of ActionExceptionMessageAttribute)().SingleOrDefault()
                    If lActionExceptionMessage IsNot Nothing Then
                        Dim lExceptionMessage As String = Nothing

                        ' A BusinessException while building the message reports its own text. Any
                        ' other failure falls back to the attribute's raw key.
                        Try
                            lExceptionMessage = GetExceptionMessage(context, lActionExceptionMessage)
                        Catch ex As BusinessException
                            Log.Error($"Failed to get exception message {lActionExceptionMessage.Message}", ex)
                            ThrowHttpResponseException(ex.Message, HttpStatusCode.InternalServerError)
                        Catch ex As Exception
                            Log.Error($"Failed to get exception message {lActionExceptionMessage.Message}", ex)
                            ThrowHttpResponseException(lActionExceptionMessage.Message, HttpStatusCode.InternalServerError)
                        End Try

                        ThrowHttpResponseException(lExceptionMessage, HttpStatusCode.InternalServerError)
                    End If
                End If
            End If

            ThrowHttpResponseException("Internal server error!", HttpStatusCode.InternalServerError)
        End Sub

        ''' <summary>
        ''' HttpError.Message is fixed and ExceptionMessage carries the caller's text. The object is
        ''' serialized with Json.NET into StringContent.
        ''' </summary>
        Private Sub ThrowHttpResponseException(aExceptionMessage As String, Optional aStatusCode As HttpStatusCode = HttpStatusCode.InternalServerError)
            Dim lContent As New HttpError() With {
                .Message = "An error has occurred",
                .ExceptionMessage = aExceptionMessage
            }
            Throw New HttpResponseException(New HttpResponseMessage() With {.Content = New StringContent(JsonConvert.SerializeObject(lContent)), .StatusCode = aStatusCode})
        End Sub

        ''' <summary>
        ''' Finds the controller method by reflection. It needs the same name and parameter count,
        ''' and each parameter must match the descriptor's name and full type name at the same
        ''' position. The first match wins; Nothing is returned when none matches.
        ''' </summary>
        Private Function GetMatchingMethodInfo(context As HttpActionExecutedContext) As MethodInfo
            Dim lControllerType As Type = context.ActionContext.ControllerContext.Controller.GetType()
            Dim lMatchingMethodInfo As MethodInfo = Nothing
            Dim lActionName As String = context.ActionContext.ActionDescriptor.ActionName
            Dim lActionParametersCount As Integer = context.ActionContext.ActionDescriptor.GetParameters().Count
            Dim lMatchingParametersCount As Integer = 0
            For Each lMethodInfo As MethodInfo In lControllerType.GetMethods()
                If lMethodInfo.Name = lActionName AndAlso lMethodInfo.GetParameters().Length = lActionParametersCount Then
                    lMatchingParametersCount = 0
                    For i As Integer = 0 To lActionParametersCount - 1
                        Dim lParameterInfoFromMethodInfo As ParameterInfo = lMethodInfo.GetParameters()(i)
                        Dim lParameterInfoFromActionDescriptor As HttpParameterDescriptor = context.ActionContext.ActionDescriptor.GetParameters()(i)
                        If lParameterInfoFromMethodInfo.Name = lParameterInfoFromActionDescriptor.ParameterName AndAlso lParameterInfoFromMethodInfo.ParameterType.FullName = lParameterInfoFromActionDescriptor.ParameterType.FullName Then
                            lMatchingParametersCount += 1
                        End If
                    Next
                    If lMatchingParametersCount = lActionParametersCount Then
                        lMatchingMethodInfo = lMethodInfo
                        Exit For
                    End If
                End If
            Next

            Return lMatchingMethodInfo
        End Function

        Private Shared Function GetExceptionMessage(context As HttpActionExecutedContext, aActionExceptionMessage As ActionExceptionMessageAttribute) As String
            ' Builds a pattern that lazily captures the text between braces, so each {name}
            ' placeholder yields its name.
            Dim lRegexPattern = $"{Regex.Escape("{")}(.*?)\{Regex.Escape("}")}"
            Dim lController As Controllers.BaseController = context.ActionContext.ControllerContext.Controller
            Dim lCultureInfo As CultureInfo = lController.CurrentCulture
            ' The attribute's Message is a key into the ExceptionMessages resource, read in the
            ' controller's current culture.
            Dim lExceptionMessage As String = lController.GetResource("ExceptionMessages").GetString(aActionExceptionMessage.Message, lCultureInfo)
            Dim lMatches As MatchCollection = Regex.Matches(lExceptionMessage, lRegexPattern)
            ' Each placeholder is replaced by the matching action argument's ToString, or by
            ' "null" when the argument is missing or null. Example: "Cannot load {id}" with id=5
            ' gives "Cannot load 5". Keys compare case-sensitively.
            For Each lMatch As Match In lMatches
                Dim lParameterName As String = lMatch.Groups(1).Value
                Dim lParameterInfo As KeyValuePair(Of String, Object) = context.ActionContext.ActionArguments.FirstOrDefault(Function(x) x.Key.Equals(lParameterName))
                Dim lParameterPlaceholder As String = $"{{{lParameterName}}}"
                If lParameterInfo.Value IsNot Nothing Then
                    lExceptionMessage = Regex.Replace(lExceptionMessage, lParameterPlaceholder, lParameterInfo.Value.ToString())
                Else
                    lExceptionMessage = Regex.Replace(lExceptionMessage, lParameterPlaceholder, "null")
                End If
            Next
            Return lExceptionMessage
        End Function
    End Class

    ''' <summary>
    ''' Names, per action method, the resource key of the message ServiceFailedExceptionAttribute
    ''' shows on failure.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=False, Inherited:=True)>
    Public Class ActionExceptionMessageAttribute
        Inherits Attribute

        Private ReadOnly _aMessage As String

        Public Sub New(aMessage As String)
            _aMessage = aMessage
        End Sub

        Public ReadOnly Property Message() As String
            Get
                Return _aMessage
            End Get
        End Property
    End Class

End Namespace
