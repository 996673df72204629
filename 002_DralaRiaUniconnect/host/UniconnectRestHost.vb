' Example host for UniconnectRESTfulService. Under Mono its .svc file cannot be served (WebServiceHostFactory.CreateServiceHost(String, Uri()) is not implemented there), so this opens it as that factory would:
' a WebServiceHost at the given address, configured by the application's Web.config copied beside this program as its .exe.config. Run it from src/ (the service locator reads "IoC Support/" from the working folder).
' Usage: mono UniconnectRestHost.exe http://127.0.0.1:8092/UniconnectRESTfulService.svc
Imports System.ServiceModel.Web
Imports System.Threading

Module UniconnectRestHost
    Sub Main(aArgs As String())
        Dim lHost As New WebServiceHost(GetType(UniconnectRESTfulService), New Uri(aArgs(0)))
        lHost.Open()
        Console.WriteLine($"UniconnectRESTfulService listening on {aArgs(0)}")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
