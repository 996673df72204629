' Typed client for the Unilink net.tcp contract. Each constructor passes its arguments to
' ClientBase, which builds the channel from a named endpoint configuration, an address or a
' binding. Both operations forward their arguments unchanged to that channel.
' UniconnectServiceBase uses the parameterless constructor, so the endpoint comes from the
' configuration file. It calls ProcessFile synchronously from its worker and closes the client
' when the worker ends.
Option Strict On
Option Explicit On


Namespace UnilinkServiceNetTcp
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class UnilinkServiceNetTcpClient
    Inherits System.ServiceModel.ClientBase(Of UnilinkServiceNetTcp.IUnilinkServiceNetTcp)
    Implements UnilinkServiceNetTcp.IUnilinkServiceNetTcp
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Returns the service's Boolean answer; the worker in UniconnectServiceBase ignores it and
    ''' reacts only to exceptions.
    ''' </summary>
    Public Function ProcessFile(ByVal aFileContent() As Byte, ByVal aFileName As String) As Boolean Implements UnilinkServiceNetTcp.IUnilinkServiceNetTcp.ProcessFile
        Return MyBase.Channel.ProcessFile(aFileContent, aFileName)
    End Function
    
    ''' <summary>
    ''' Not used by UniconnectServiceBase; the returned task completes with the same Boolean.
    ''' </summary>
    Public Function ProcessFileAsync(ByVal aFileContent() As Byte, ByVal aFileName As String) As System.Threading.Tasks.Task(Of Boolean) Implements UnilinkServiceNetTcp.IUnilinkServiceNetTcp.ProcessFileAsync
        Return MyBase.Channel.ProcessFileAsync(aFileContent, aFileName)
    End Function
End Class
End Namespace
