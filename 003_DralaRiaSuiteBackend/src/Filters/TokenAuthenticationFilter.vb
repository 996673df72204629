' Authenticates Web API requests from a token. AuthenticateAsync hands the request's auth
' parameter to AuthUtils.CreatePrincipal and attaches the resulting principal to the context. When
' no principal comes back it sets a 401 error result instead. ChallengeAsync then wraps whatever
' result the pipeline produced in ResultWithChallenge, so the challenge is added on the way out.
Imports DralaRiaSuiteBackend
Imports System.Net.Http.Headers
Imports System.Security.Claims
Imports System.Security.Principal
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Web.Http
Imports System.Web.Http.Filters
Imports System.Web.Http.Results
Imports RnD.Security.Filters
Imports RnD.Security.Helpers

Namespace Global.RnDSuiteBackend.Filters

    Public Class TokenAuthenticationFilter : Implements IAuthenticationFilter
        Public ReadOnly Property AllowMultiple As Boolean Implements IAuthenticationFilter.AllowMultiple
            Get
                ' False means this filter may be applied at most once per action or controller
                ' scope.
                Return False
            End Get
        End Property

        Public Function AuthenticateAsync(context As HttpAuthenticationContext, cancellationToken As CancellationToken) As Task Implements IAuthenticationFilter.AuthenticateAsync

            Dim principal = AuthUtils.CreatePrincipal(AuthUtils.GetAuthParameter(context.Request))
            If (Not principal Is Nothing) Then
                context.Principal = principal
            Else
                ' An empty challenge array is passed here because ChallengeAsync adds the
                ' challenge later by wrapping the result.
                context.ErrorResult =
                    New UnauthorizedResult(New AuthenticationHeaderValue() {}, context.Request)
            End If
            ' Both methods finish synchronously, so a completed task is returned.
            Return Task.FromResult(0)

        End Function

        Public Function ChallengeAsync(context As HttpAuthenticationChallengeContext, cancellationToken As CancellationToken) As Task Implements IAuthenticationFilter.ChallengeAsync
            context.Result = New ResultWithChallenge(context.Result)
            Return Task.FromResult(0)
        End Function
    End Class

End Namespace
