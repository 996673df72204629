' Generated WCF contract for sending a file's bytes and name to a remote service and receiving a
' success flag.
Imports System.CodeDom.Compiler

Namespace UnilinkServiceNetTcp
<GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>
<System.ServiceModel.ServiceContractAttribute(ConfigurationName:="UnilinkServiceNetTcp.IUnilinkServiceNetTcp")>
Public Interface IUnilinkServiceNetTcp

    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IUnilinkServiceNetTcp/ProcessFile", ReplyAction:="http://tempuri.org/IUnilinkServiceNetTcp/ProcessFileResponse")>
    Function ProcessFile(ByVal aFileContent() As Byte, ByVal aFileName As String) As Boolean

    ''' <summary>
    ''' The task-returning variant carries the same Action and ReplyAction as ProcessFile, so both
    ''' calls map to one service operation.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IUnilinkServiceNetTcp/ProcessFile", ReplyAction:="http://tempuri.org/IUnilinkServiceNetTcp/ProcessFileResponse")>
    Function ProcessFileAsync(ByVal aFileContent() As Byte, ByVal aFileName As String) As System.Threading.Tasks.Task(Of Boolean)
End Interface
End Namespace
