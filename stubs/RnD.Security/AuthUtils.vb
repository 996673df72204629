' Stand-in for RnD.Security's sign-in: a bearer token is valid when the AuthenticationTokens app setting ("token=user;token=user") lists it.
Imports System.Configuration
Imports System.Net
Imports System.Net.Http
Imports System.Security.Principal
Imports System.Threading
Imports System.Web.Http

Namespace RnD.Security.Helpers
    Public Class AuthUtils
        Public Shared Function GetAuthParameter(aRequest As HttpRequestMessage) As String
            Dim lAuthorization = aRequest.Headers.Authorization
            Return If(lAuthorization IsNot Nothing AndAlso lAuthorization.Scheme.Equals("Bearer", StringComparison.OrdinalIgnoreCase), lAuthorization.Parameter, Nothing)
        End Function

        Public Shared Function CreatePrincipal(aToken As String) As IPrincipal
            If String.IsNullOrEmpty(aToken) Then Return Nothing
            Dim lEntry = If(ConfigurationManager.AppSettings("AuthenticationTokens"), "").Split(";"c).Select(Function(e) e.Split("="c)).FirstOrDefault(Function(e) e.Length = 2 AndAlso e(0).Trim() = aToken)
            Return If(lEntry Is Nothing, Nothing, New GenericPrincipal(New GenericIdentity(lEntry(1).Trim(), "Bearer"), {}))
        End Function
    End Class
End Namespace

Namespace RnD.Security.Filters
    ''' Adds the Bearer challenge to a 401 answer.
    Public Class ResultWithChallenge
        Implements IHttpActionResult
        Private ReadOnly mInner As IHttpActionResult
        Public Sub New(aInner As IHttpActionResult)
            mInner = aInner
        End Sub

        Public Async Function ExecuteAsync(aCancellationToken As CancellationToken) As Task(Of HttpResponseMessage) Implements IHttpActionResult.ExecuteAsync
            Dim lResponse = Await mInner.ExecuteAsync(aCancellationToken)
            If lResponse.StatusCode = HttpStatusCode.Unauthorized Then lResponse.Headers.WwwAuthenticate.Add(New Headers.AuthenticationHeaderValue("Bearer"))
            Return lResponse
        End Function
    End Class
End Namespace
