' Stand-in for the sign-in that IIS gives the services (accounts and their role groups): a service behavior that checks the caller's HTTP Basic credentials against the SignInUsers setting ("user:password:Role,Role;...") and makes that user, with those roles, the principal of the call; any other caller stays anonymous.
Imports System.Collections.ObjectModel
Imports System.Configuration
Imports System.Net
Imports System.Security.Principal
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Configuration
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.Text
Imports System.Threading

Namespace PlainSignIn
    Public Class PlainSignInBehavior
        Implements IServiceBehavior, ICallContextInitializer

        Private Shared Function SignIn(aAuthorization As String) As IPrincipal
            If aAuthorization IsNot Nothing AndAlso aAuthorization.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then
                Dim lCredentials = Encoding.UTF8.GetString(Convert.FromBase64String(aAuthorization.Substring(6).Trim())).Split({":"c}, 2)
                For Each lUser In If(ConfigurationManager.AppSettings("SignInUsers"), "").Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(u) u.Split(":"c))
                    If lCredentials.Length = 2 AndAlso lUser(0) = lCredentials(0) AndAlso lUser(1) = lCredentials(1) Then Return New GenericPrincipal(New GenericIdentity(lUser(0), "Basic"), lUser(2).Split(","c))
                Next
            End If
            Return New GenericPrincipal(New GenericIdentity(""), {})
        End Function

        Public Function BeforeInvoke(aInstanceContext As InstanceContext, aChannel As IClientChannel, aMessage As Message) As Object Implements ICallContextInitializer.BeforeInvoke
            Dim lPrevious = Thread.CurrentPrincipal
            Dim lRequest As Object = Nothing
            aMessage.Properties.TryGetValue(HttpRequestMessageProperty.Name, lRequest)
            Thread.CurrentPrincipal = SignIn(TryCast(lRequest, HttpRequestMessageProperty)?.Headers(HttpRequestHeader.Authorization))
            Return lPrevious
        End Function

        Public Sub AfterInvoke(aState As Object) Implements ICallContextInitializer.AfterInvoke
            Thread.CurrentPrincipal = DirectCast(aState, IPrincipal)
        End Sub

        Public Sub ApplyDispatchBehavior(aDescription As ServiceDescription, aHost As ServiceHostBase) Implements IServiceBehavior.ApplyDispatchBehavior
            For Each lDispatcher As ChannelDispatcher In aHost.ChannelDispatchers
                For Each lEndpoint In lDispatcher.Endpoints
                    For Each lOperation In lEndpoint.DispatchRuntime.Operations
                        lOperation.CallContextInitializers.Add(Me)
                    Next
                Next
            Next
        End Sub

        Public Sub AddBindingParameters(aDescription As ServiceDescription, aHost As ServiceHostBase, aEndpoints As Collection(Of ServiceEndpoint), aParameters As BindingParameterCollection) Implements IServiceBehavior.AddBindingParameters
        End Sub

        Public Sub Validate(aDescription As ServiceDescription, aHost As ServiceHostBase) Implements IServiceBehavior.Validate
        End Sub
    End Class

    Public Class PlainSignInElement
        Inherits BehaviorExtensionElement
        Public Overrides ReadOnly Property BehaviorType As Type
            Get
                Return GetType(PlainSignInBehavior)
            End Get
        End Property
        Protected Overrides Function CreateBehavior() As Object
            Return New PlainSignInBehavior()
        End Function
    End Class
End Namespace
