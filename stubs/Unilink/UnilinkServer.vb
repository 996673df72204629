' Stand-in for the Unilink server that Uniconnect forwards parsed files to: a net.tcp service (no transport security) on the same contract that writes each received file into a folder.
' Usage: UnilinkServer.exe <net.tcp address> <output folder>
Imports System.IO
Imports System.ServiceModel
Imports System.Threading

Namespace Unilink
    <ServiceContract(Namespace:="http://tempuri.org/")>
    Public Interface IUnilinkServiceNetTcp
        <OperationContract>
        Function ProcessFile(aFileContent As Byte(), aFileName As String) As Boolean
    End Interface

    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
    Public Class UnilinkService
        Implements IUnilinkServiceNetTcp
        Private ReadOnly mFolder As String

        Public Sub New(aFolder As String)
            mFolder = aFolder
        End Sub

        Public Function ProcessFile(aFileContent As Byte(), aFileName As String) As Boolean Implements IUnilinkServiceNetTcp.ProcessFile
            File.WriteAllBytes(Path.Combine(mFolder, Path.GetFileName(aFileName)), aFileContent)
            Return True
        End Function

        Public Shared Function Open(aAddress As String, aFolder As String) As ServiceHost
            Directory.CreateDirectory(aFolder)
            Dim lHost As New ServiceHost(New UnilinkService(aFolder))
            lHost.AddServiceEndpoint(GetType(IUnilinkServiceNetTcp), New NetTcpBinding(SecurityMode.None) With {.MaxReceivedMessageSize = 16 * 1024 * 1024, .ReaderQuotas = Xml.XmlDictionaryReaderQuotas.Max}, aAddress)
            lHost.Open()
            Return lHost
        End Function

        Public Shared Sub Main(aArgs As String())
            Open(aArgs(0), aArgs(1))
            Console.WriteLine($"Unilink stand-in listening on {aArgs(0)}, writing to {aArgs(1)}")
            Thread.Sleep(Timeout.Infinite)
        End Sub
    End Class
End Namespace
