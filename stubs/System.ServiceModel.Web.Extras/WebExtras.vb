' Stand-in for what .NET's System.ServiceModel.Web has and Mono's build lacks: WebFaultException(Of T), answered with its HTTP status code, and WebGet/WebInvoke attributes read from the service's implementing methods as .NET reads them.
Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Runtime.Serialization.Json
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Configuration
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher

Namespace System.ServiceModel.Web
    Public Interface IWebFaultException
        ReadOnly Property StatusCode As HttpStatusCode
        ReadOnly Property DetailObject As Object
    End Interface

    Public Class WebFaultException(Of T)
        Inherits FaultException(Of T)
        Implements IWebFaultException

        Public Sub New(aDetail As T, aStatusCode As HttpStatusCode)
            MyBase.New(aDetail, aStatusCode.ToString())
            StatusCode = aStatusCode
        End Sub

        Public ReadOnly Property StatusCode As HttpStatusCode Implements IWebFaultException.StatusCode

        Public ReadOnly Property DetailObject As Object Implements IWebFaultException.DetailObject
            Get
                Return Detail
            End Get
        End Property
    End Class

    Public Class WebExtrasBehavior
        Implements IServiceBehavior, IErrorHandler

        Public Sub Validate(aDescription As ServiceDescription, aHost As ServiceHostBase) Implements IServiceBehavior.Validate
            For Each lEndpoint In aDescription.Endpoints.Where(Function(e) e.Contract.ContractType.IsAssignableFrom(aDescription.ServiceType))
                Dim lMap = aDescription.ServiceType.GetInterfaceMap(lEndpoint.Contract.ContractType)
                For Each lOperation In lEndpoint.Contract.Operations
                    Dim lIndex = Array.IndexOf(lMap.InterfaceMethods, lOperation.SyncMethod)
                    If lIndex >= 0 AndAlso {GetType(WebInvokeAttribute), GetType(WebGetAttribute)}.Any(Function(a) lMap.TargetMethods(lIndex).IsDefined(a, True)) Then lOperation.SyncMethod = lMap.TargetMethods(lIndex)
                Next
            Next
        End Sub

        Public Sub AddBindingParameters(aDescription As ServiceDescription, aHost As ServiceHostBase, aEndpoints As Collection(Of ServiceEndpoint), aParameters As BindingParameterCollection) Implements IServiceBehavior.AddBindingParameters
        End Sub

        Public Sub ApplyDispatchBehavior(aDescription As ServiceDescription, aHost As ServiceHostBase) Implements IServiceBehavior.ApplyDispatchBehavior
            For Each lDispatcher As ChannelDispatcher In aHost.ChannelDispatchers
                lDispatcher.ErrorHandlers.Insert(0, Me)
            Next
        End Sub

        Public Function HandleError(aError As Exception) As Boolean Implements IErrorHandler.HandleError
            Return False
        End Function

        Public Sub ProvideFault(aError As Exception, aVersion As MessageVersion, ByRef aFault As Message) Implements IErrorHandler.ProvideFault
            Dim lWebFault = TryCast(aError, IWebFaultException)
            If lWebFault Is Nothing Then Return
            Dim lResponse As New HttpResponseMessageProperty With {.StatusCode = lWebFault.StatusCode}
            If aVersion.Equals(MessageVersion.None) Then
                ' Any web fault detail is written as JSON here, whatever the operation's
                ' ResponseFormat, while .NET's WebHttpBehavior writes it in the response format of
                ' the operation, XML unless set otherwise.
                aFault = Message.CreateMessage(aVersion, Nothing, lWebFault.DetailObject, New DataContractJsonSerializer(lWebFault.DetailObject.GetType()))
                aFault.Properties.Add(WebBodyFormatMessageProperty.Name, New WebBodyFormatMessageProperty(WebContentFormat.Json))
                lResponse.Headers(HttpResponseHeader.ContentType) = "application/json; charset=utf-8"
            Else
                ' Mono answers any fault message with 500, so the SOAP fault goes as a plain body to keep the status code.
                aFault = Message.CreateMessage(aVersion, Nothing, New FaultBodyWriter(DirectCast(aError, FaultException).CreateMessageFault(), aVersion.Envelope))
            End If
            aFault.Properties(HttpResponseMessageProperty.Name) = lResponse
        End Sub
    End Class

    Friend Class FaultBodyWriter
        Inherits BodyWriter
        Private ReadOnly mFault As MessageFault
        Private ReadOnly mEnvelope As EnvelopeVersion
        Public Sub New(aFault As MessageFault, aEnvelope As EnvelopeVersion)
            MyBase.New(True)
            mFault = aFault
            mEnvelope = aEnvelope
        End Sub
        Protected Overrides Sub OnWriteBodyContents(aWriter As Xml.XmlDictionaryWriter)
            mFault.WriteTo(aWriter, mEnvelope)
        End Sub
    End Class

    Public Class WebExtrasElement
        Inherits BehaviorExtensionElement
        Public Overrides ReadOnly Property BehaviorType As Type
            Get
                Return GetType(WebExtrasBehavior)
            End Get
        End Property
        Protected Overrides Function CreateBehavior() As Object
            Return New WebExtrasBehavior()
        End Function
    End Class
End Namespace
